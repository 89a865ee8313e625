Imports System.Data.SqlClient

Namespace Global.SentInformes
    ''' <summary>
    ''' Arma los DataSet de los KuDE: la tabla Cabecera con el encabezado del comprobante y la tabla
    ''' Detalle con sus lineas, con el esquema de DsBalance.xsd.
    ''' </summary>
    Public Class Informes

        ''' <summary>
        ''' Builds the printable data set for one sale, keyed only by codventa; empresa and sucursal
        ''' are echoed back as header columns. The LEFT JOIN to VENTASDE keeps the header row when
        ''' the sale has no CDC row yet, leaving CDC null. Because of ISNULL, a client with a null
        ''' APELLIDO and NOMBRE "ANA" comes out as " ANA", with a leading space.
        ''' </summary>
        Public Function ImpfacturaautoimpresorDE(ByVal rutaXsd As String, ByVal codempresa As String, ByVal empresa As String, ByVal codsucursal As String, ByVal sucursal As String, ByVal codventa As Long, ByVal copias As Integer, ByVal desde As String, ByVal hasta As String, ByVal usuario As String, ByVal original As Integer, ByVal observacion As String) As DataSet
            Return Llenar(rutaXsd, empresa, sucursal, codventa,
                "SELECT @empresa AS EMPRESA, @sucursal AS SUCURSAL, ISNULL(RTRIM(C.APELLIDO),'') + ' ' + ISNULL(RTRIM(C.NOMBRE),'') AS CLIENTE, V.NUMVENTA AS NUMERO, V.FECHAVENTA AS FECHA, DE.CDC AS CDC, V.TOTALGRAVADA AS TOTALGRAVADA, V.TOTALIVA AS TOTALIVA, V.TOTALEXENTA AS TOTALEXENTA FROM VENTAS V JOIN CLIENTES C ON C.CODCLIENTE = V.CODCLIENTE LEFT JOIN VENTASDE DE ON DE.CODVENTA = V.CODVENTA WHERE V.CODVENTA = @codigo",
                "SELECT D.CODPRODUCTO AS CODPRODUCTO, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, D.CANTIDADVENTA AS CANTIDAD FROM VENTASDETALLE D JOIN PRODUCTOS P ON P.CODPRODUCTO = D.CODPRODUCTO WHERE D.CODVENTA = @codigo")
        End Function

        ''' <summary>
        ''' Same shape as the invoice, but for one return keyed by coddevolucion. The header query
        ''' selects no totals, so any total columns in the schema stay empty for returns.
        ''' </summary>
        Public Function ImpDevolucionNvoFormatoAUT_2022(ByVal rutaXsd As String, ByVal codempresa As String, ByVal empresa As String, ByVal codsucursal As String, ByVal sucursal As String, ByVal coddevolucion As Long, ByVal copias As Integer, ByVal usuario As String, ByVal codventa As String, ByVal desde As String, ByVal hasta As String, ByVal observacion As String, ByVal motivo As String, ByVal timbrado As String, ByVal opcion1 As Integer, ByVal opcion2 As Integer) As DataSet
            Return Llenar(rutaXsd, empresa, sucursal, coddevolucion,
                "SELECT @empresa AS EMPRESA, @sucursal AS SUCURSAL, ISNULL(RTRIM(C.APELLIDO),'') + ' ' + ISNULL(RTRIM(C.NOMBRE),'') AS CLIENTE, D.NUMDEVOLUCION AS NUMERO, D.FECHADEVOLUCION AS FECHA, DE.CDC AS CDC FROM DEVOLUCION D JOIN CLIENTES C ON C.CODCLIENTE = D.CODCLIENTE LEFT JOIN DEVOLUCIONDE DE ON DE.CODDEVOLUCION = D.CODDEVOLUCION WHERE D.CODDEVOLUCION = @codigo",
                "SELECT D.CODPRODUCTO AS CODPRODUCTO, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, D.CANTIDADDEVUELTA AS CANTIDAD FROM DEVOLUCIONDETALLE D JOIN PRODUCTOS P ON P.CODPRODUCTO = D.CODPRODUCTO WHERE D.CODDEVOLUCION = @codigo")
        End Function

        Public Function ImpEntregaMercaderiaElectronico(ByVal rutaXsd As String, ByVal codempresa As String, ByVal numremision As String, ByVal opcion As Integer, ByVal codventa As Long) As DataSet
            Return Llenar(rutaXsd, "", "", codventa,
                "SELECT ISNULL(RTRIM(C.APELLIDO),'') + ' ' + ISNULL(RTRIM(C.NOMBRE),'') AS CLIENTE, E.NUMREMISION AS NUMERO, V.FECHAVENTA AS FECHA, DE.CDC AS CDC FROM VENTASENTREGA E JOIN VENTAS V ON V.CODVENTA = E.CODVENTA JOIN CLIENTES C ON C.CODCLIENTE = V.CODCLIENTE LEFT JOIN VENTASENTREGADE DE ON DE.CODENTREGA = E.CODENTREGA WHERE E.CODVENTA = @codigo AND E.NUMREMISION = @numremision",
                "SELECT D.CODPRODUCTO AS CODPRODUCTO, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, D.CANTIDADVENTA AS CANTIDAD FROM VENTASDETALLE D JOIN PRODUCTOS P ON P.CODPRODUCTO = D.CODPRODUCTO WHERE D.CODVENTA = @codigo", numremision)
        End Function

        ''' <summary>
        ''' Both queries run on one connection, header first and then lines. Each SQL must alias its
        ''' columns to the names of the Cabecera and Detalle tables in the schema.
        ''' </summary>
        Private Function Llenar(ByVal rutaXsd As String, ByVal empresa As String, ByVal sucursal As String, ByVal codigo As Long, ByVal sqlCabecera As String, ByVal sqlDetalle As String, Optional ByVal numremision As String = "") As DataSet
            Dim ds As New DataSet
            ' The schema is loaded before any fill, so ds.Tables("Cabecera") and
            ' ds.Tables("Detalle") exist with their typed columns.
            ds.ReadXmlSchema(rutaXsd)
            Dim ser As New BD.ABD
            Dim cnn As SqlConnection = ser.Abrir()
            Try
                For Each par In {New KeyValuePair(Of String, String)("Cabecera", sqlCabecera), New KeyValuePair(Of String, String)("Detalle", sqlDetalle)}
                    Dim da As New SqlDataAdapter(par.Value, cnn)
                    ' All four parameters are added to both commands, so either SQL may use any of
                    ' them. A parameter that the text never references is simply ignored.
                    da.SelectCommand.Parameters.AddWithValue("@empresa", If(empresa, ""))
                    da.SelectCommand.Parameters.AddWithValue("@sucursal", If(sucursal, ""))
                    ' The code goes as text, so 1234 is sent as "1234" and SQL Server converts it
                    ' when comparing it with the key column.
                    da.SelectCommand.Parameters.AddWithValue("@codigo", codigo.ToString)
                    da.SelectCommand.Parameters.AddWithValue("@numremision", If(numremision, ""))
                    ' Fill adds rows to the existing schema table instead of creating a new one.
                    da.Fill(ds.Tables(par.Key))
                Next
            Finally
                ' Runs even when a query throws, so the connection is closed and the exception
                ' still reaches the caller.
                ser.Cerrar(cnn)
            End Try
            Return ds
        End Function

    End Class
End Namespace
