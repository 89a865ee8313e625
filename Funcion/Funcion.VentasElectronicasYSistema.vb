Option Strict Off
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Security.Cryptography
Imports zxing
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Convert
Imports System.DBNull
Imports System.Type
Imports System.Data.DataSet
Imports System.Data.DataTable
Imports System.Data.DataRow
Imports System.Data.OleDb
Imports System.Text.RegularExpressions


Partial Public Class Funcion

    ''' <summary>
    ''' Recomputes the weighted average cost of products received from derived production, one
    ''' product and receipt date at a time. The result is stored in PRODUCTOS.COSTOPP and in the
    ''' COSTOPROMEDIO row for that date. Each row reads the latest cost stored before its date and
    ''' then stores its own, so ascending date order chains each average into the next. Returns True
    ''' when all rows are processed and False after showing an error.
    ''' </summary>
    Public Function ActualizarCostoPromedioIngresoProduccionDerivado(ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal condiciones As String, ByVal CODPOLLITO As Long, ByVal CODPOLLO As Long) As Boolean
        Dim dtIngresoPollo As New System.Data.DataTable("INGRESO")
        Dim costoCero As String
        Dim i As Integer
        Dim codigoProducto As Long
        Dim nombreProducto As String
        Dim fechaComprobante As String
        Dim costoPromedio As Decimal
        Try
            sql = ""
            ' Only products with ACTUALIZARSTOCK = 1 are included. condiciones must start with
            ' AND, and any FECHA in it is renamed FECHACOMPROBANTE. For each product and date,
            ' quantities are summed and COSTO is a plain average of the lines, not weighted by
            ' quantity.
            sql = " SELECT MAX(IP.CODSUCURSAL) AS CODSUCURSAL, MAX(IP.CODINGRESOPROTER) AS CODINGRESOPROTER, MAX(IPD.CODPRODUCTO) AS CODPRODUCTO, MAX(RTRIM(P.CODIGOBARRA)) AS PRODUCTO, MAX(RTRIM(P.DESPRODUCTO)) AS DESPRODUCTO, 
       MAX(IP.FECHACOMPROBANTE) AS FECHA, SUM(IPD.CANTIDAD) AS CANTIDAD, AVG(IPD.COSTO) AS COSTO, MAX(IP.CODMONEDA) AS CODMONEDAINGRESO, MAX(P.CODMONEDA) AS CODMONEDAPRODUCTO, MAX(IP.COTIZACION1) AS COTIZACION 
       FROM PRODUCCIONDERIVADOINGRESOPRODUCTO IP INNER JOIN PRODUCCIONDERIVADOINGRESOPRODUCTODET IPD ON IP.CODINGRESOPROTER = IPD.CODINGRESOPROTER 
       INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = IPD.CODPRODUCTO 
       WHERE P.ACTUALIZARSTOCK = 1 
" & condiciones.Replace("FECHA", "FECHACOMPROBANTE") & "
       GROUP BY P.CODPRODUCTO, IP.FECHACOMPROBANTE
       ORDER BY P.CODPRODUCTO, IP.FECHACOMPROBANTE"

            Dim costoAnterior, costoActual, stockAnterior, cantidadActual As Decimal

            ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 0
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtIngresoPollo)
            ser.Cerrar(cnn)
            For i = 0 To dtIngresoPollo.Rows.Count - 1
                stockAnterior = 0
                cantidadActual = 0
                costoAnterior = 0
                costoActual = 0
                codigoProducto = dtIngresoPollo.Rows(i).Item("CODPRODUCTO")
                nombreProducto = dtIngresoPollo.Rows(i).Item("DESPRODUCTO")
                fechaComprobante = dtIngresoPollo.Rows(i).Item("FECHA")
                ' The earlier cost is looked up strictly before the receipt date, so a value
                ' already stored for this same date is not used as its own starting point.
                If Validar_Tabla("CODPRODUCTO", "COSTOPROMEDIO", "CODPRODUCTO = " & codigoProducto & " AND FECHA < CAST('" & fechaComprobante & "' AS DATETIME) ---", "", "") = 0 Then
                    costoAnterior = CalcularCostoAnterior(codigoProducto, fechaComprobante, 1, 1)
                Else
                    Dim fechaUltimoCosto As String = Descripcion_Tabla("CONVERT(VARCHAR(10), MAX(FECHA), 103)", "COSTOPROMEDIO", "CODPRODUCTO = " & codigoProducto & " AND FECHA < CAST('" & fechaComprobante & "' AS DATETIME) ---", "", 0)
                    costoAnterior = CDec(Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", "CODPRODUCTO = " & codigoProducto & " AND FECHA = CAST('" & fechaUltimoCosto & "' AS DATETIME) ---", "", 0))
                End If

                ' Stock on hand before the receipt, which weights the earlier cost in the average.
                stockAnterior = CalcularStockAntesFecha(codigoProducto, fechaComprobante, codEmpresa, CODPOLLITO, CODPOLLO, 0)

                ' Negative stock only shows a notice dated the day before the receipt; processing
                ' goes on using the receipt's own cost.
                If stockAnterior < 0 Then
                    MsgBox("Cantidad negativa encontrada en fecha " & CDate(fechaComprobante).AddDays(-1).ToShortDateString() & vbCrLf & "para el producto " & dtIngresoPollo.Rows(i).Item("PRODUCTO").Trim & "", MsgBoxStyle.Information, "Negativos")
                End If

                cantidadActual = CDec(dtIngresoPollo.Rows(i).Item("CANTIDAD"))
                costoActual = CDec(dtIngresoPollo.Rows(i).Item("COSTO"))

                ' With positive stock the new cost is the quantity-weighted mean rounded to 5
                ' decimals: 10 units at 5.00 plus 30 units received at 7.00 gives (50 + 210) / 40
                ' = 6.5. With zero or negative stock the receipt's cost is used alone.
                Select Case stockAnterior
                    Case Is = 0
                        costoPromedio = costoActual
                    Case Is < 0
                        costoPromedio = costoActual
                    Case Is > 0
                        costoPromedio = Round(((stockAnterior * costoAnterior) + (cantidadActual * costoActual)) / (stockAnterior + cantidadActual), 5)
                End Select

                ' Option Strict Off lets the decimal go straight into the string. It is then
                ' formatted with formato, and commas become dots to form a SQL number literal.
                costoCero = costoPromedio

                costoCero = CDec(costoCero).ToString(formato)
                costoCero = costoCero.Replace(",", ".")

                ' A product with no COSTOPROMEDIO row at all first gets one dated day 1 of the
                ' receipt's month with the new cost, which later lookups for earlier dates in that
                ' month can find. The batch below then adds the row for the receipt date, or
                ' updates this seed row when the receipt falls on day 1.
                If Validar_Tabla("CODPRODUCTO", "COSTOPROMEDIO", "CODPRODUCTO = " & codigoProducto & " ---", "", "") = 0 Then
                    sql = "   INSERT COSTOPROMEDIO (CODPRODUCTO, FECHA, CODSUCURSAL, COSTOPROMEDIO, CODUSUARIO, " & _
                          "CODEMPRESA, FECGRA) " & vbCrLf & _
                          "   VALUES(" & codigoProducto & ", '" & CDate("01/" & CDate(fechaComprobante).Month & "/" & CDate(fechaComprobante).Year).ToShortDateString() & "', " & vbCrLf & _
                          "   " & dtIngresoPollo.Rows(i).Item("CODSUCURSAL") & ", " & costoCero & ", " & codUsuario & _
                          ", " & codEmpresa & ", GETDATE()) " & vbCrLf
                    ser.Abrir(cnn)
                    cmd.Connection = cnn
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    ser.Cerrar(cnn)
                End If

                ser.Abrir(cnn)
                cmd.Connection = cnn
                sql = ""
                ' COSTOPP is overwritten on every row, so after the loop it holds the average from
                ' each product's latest receipt date.
                sql = " UPDATE PRODUCTOS SET COSTOPP = " & costoCero & "   WHERE CODPRODUCTO = " & codigoProducto
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                ' In one batch, updates the cost stored for this product and date if a row exists,
                ' and otherwise inserts one.
                sql = " IF EXISTS (SELECT CODPRODUCTO FROM COSTOPROMEDIO " & vbCrLf & _
                      " WHERE CODPRODUCTO = " & codigoProducto & " AND " & vbCrLf & _
                      " FECHA = CAST('" & fechaComprobante & "' AS DATETIME)) " & vbCrLf & _
                      " BEGIN " & vbCrLf & _
                      "   UPDATE COSTOPROMEDIO SET COSTOPROMEDIO = " & costoCero & vbCrLf & _
                      "   WHERE CODPRODUCTO = " & codigoProducto & " " & vbCrLf & _
                      "   AND FECHA = CAST('" & fechaComprobante & "' AS DATETIME) " & vbCrLf & _
                      " END " & vbCrLf & _
                      " ELSE " & vbCrLf & _
                      " BEGIN " & vbCrLf & _
                      "   INSERT COSTOPROMEDIO (CODPRODUCTO, FECHA, CODSUCURSAL, COSTOPROMEDIO, CODUSUARIO, " & _
                      "CODEMPRESA, FECGRA) " & vbCrLf & _
                      "   VALUES(" & codigoProducto & ", '" & fechaComprobante & "', " & vbCrLf & _
                      "   " & dtIngresoPollo.Rows(i).Item("CODSUCURSAL") & ", " & costoCero & ", " & codUsuario & _
                      ", " & codEmpresa & ", GETDATE()) " & vbCrLf & _
                      " END "
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                ser.Cerrar(cnn)
            Next

            Return True
        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Returns an open reader over the SISTEMAS row for the given code, with FECHA as the date only
    ''' and HORA as the full date and time of FECHAACTUALIZACION. CloseConnection means that closing
    ''' the reader also closes its connection, so the caller must close the reader. Errors are
    ''' rethrown with the full exception text as the message.
    ''' </summary>
    Function FechaSistema(ByVal Codigo_De_Sistemas As Long, _
                      ByVal CODEMPRESA As Long) As SqlClient.SqlDataReader
        Dim cmd As New SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection
        ser.Abrir(cnn)
        Try
            sql = ""
            sql = "SELECT RTRIM(S.NUMSISTEMAS) AS NUMSISTEMAS, RTRIM(S.DESSISTEMAS) AS DESSISTEMAS, S.VERSION AS NROVERSION, " & _
                  "  CONVERT(DATE,S.FECHAACTUALIZACION,103) AS FECHA, CONVERT(DATETIME,S.FECHAACTUALIZACION,103) AS HORA, " & _
                  " S.FECHAACTUALIZACION " & _
                  "  FROM SISTEMAS S WHERE  S.CODSISTEMAS = " & Codigo_De_Sistemas & " "

            cmd.Connection = cnn
            cmd.CommandText = sql
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Catch ex As Exception
            Throw New Exception(ex.ToString())
        End Try
    End Function


    ''' <summary>
    ''' Writes both sale numbers only when they differ after trimming; when they are equal nothing
    ''' is sent. The values go as parameters and CodVenta goes into the text. ExecuteReader still
    ''' runs the UPDATE even though no rows are read, and the connection is closed afterwards in
    ''' both cases.
    ''' </summary>
    Public Sub ActualizaNumVenta(ByVal NumventaNuevo As String, ByVal NumventaAjerure As String, ByVal CodVenta As Long)

        Me.ser = New BD.ABD
        Me.cnn = Me.ser.Abrir
        Me.sql = ""

        Me.sql = "UPDATE VENTAS SET NUMVENTA = @NUMVENTA, NUMVENTAAJERURE = @NUMVENTAAJERURE " & _
                 " WHERE CODVENTA = " & CodVenta

        If NumventaNuevo.Trim.ToString <> NumventaAjerure.Trim.ToString Then

            Try
                Me.cmd = New SqlClient.SqlCommand(Me.sql, Me.cnn)
                Me.cmd.Parameters.AddWithValue("@NUMVENTA", NumventaNuevo)
                Me.cmd.Parameters.AddWithValue("@NUMVENTAAJERURE", NumventaAjerure)
                Me.dr = Me.cmd.ExecuteReader

            Catch ex As Exception

                MsgBox("Error" & vbCrLf & ex.Message)

            Finally

            End Try

        End If
        Me.ser.Cerrar(Me.cnn)
    End Sub

    ''' <summary>
    ''' Returns the CODVENTA of the company's sales that match condicion. condicion is appended
    ''' after the company filter and may refer to the table as V. On an error a notice is shown and
    ''' Nothing is returned.
    ''' </summary>
    Public Function getVentas(ByVal condicion As String, ByVal codEmpresa As Short) As DataTable
        Me.ser = New BD.ABD
        Me.cnn = Me.ser.Abrir
        Me.sql = ""

        Me.sql = "SELECT CODVENTA FROM VENTAS V WHERE CODEMPRESA = " & codEmpresa & condicion

        Try
            Dim daVentas As SqlClient.SqlDataAdapter
            Dim dtVentas As DataTable
            dtVentas = New DataTable

            daVentas = New SqlClient.SqlDataAdapter(Me.sql, Me.cnn)
            daVentas.Fill(dtVentas)
            Return dtVentas
        Catch ex As Exception
            MsgBox("Error al recuperar las ventas.", vbInformation)
        End Try
        Return Nothing
    End Function

    'Tarjetas de crédito/débito
    Function TarjetaDE() As DataSet

        ' Loads the card types as Nombre and Codigo and adds a "NO ASIGNADO" row with code 0.
        ' Sorting by Codigo puts that row ahead of positive codes. The sorted copy is returned
        ' inside a new DataSet held in the shared ds field.
        Dim dt As New System.Data.DataTable("Table")
        Me.cnn = New SqlClient.SqlConnection
        Me.cnn = Me.ser.Abrir
        Me.sql = ""
        Me.sql = "select rtrim(DESTIPOTARJETADE) as Nombre, CODTIPOTARJETADE as Codigo from TIPOTARJETADE " & _
                 " ORDER BY CODIGO"
        Me.da = New SqlClient.SqlDataAdapter(Me.sql, Me.cnn)
        Me.ds = New DataSet
        Me.da.Fill(dt)
        Dim row As DataRow
        row = dt.NewRow()
        row("Nombre") = "NO ASIGNADO"
        row("Codigo") = "0"
        dt.Rows.Add(row)
        dt.DefaultView.Sort = "Codigo"
        dt = dt.DefaultView.ToTable
        Me.ds.Tables.Add(dt.Copy)
        Me.ser.Cerrar(Me.cnn)
        Return Me.ds

    End Function
    Function Procesadora() As DataSet

        ' Same pattern as TarjetaDE for card processors: the list plus a "NO ASIGNADO" entry with
        ' code 0, sorted by code.
        Dim dt As New System.Data.DataTable("Table")
        Me.cnn = New SqlClient.SqlConnection
        Me.cnn = Me.ser.Abrir
        Me.sql = ""
        Me.sql = "select rtrim(DESPROCESADORATARJETA) as Nombre, CODPROCESADORATARJETA as Codigo from PROCESADORATARJETA " & _
                 " ORDER BY CODIGO"
        Me.da = New SqlClient.SqlDataAdapter(Me.sql, Me.cnn)
        Me.ds = New DataSet
        Me.da.Fill(dt)
        Dim row As DataRow
        row = dt.NewRow()
        row("Nombre") = "NO ASIGNADO"
        row("Codigo") = "0"
        dt.Rows.Add(row)
        dt.DefaultView.Sort = "Codigo"
        dt = dt.DefaultView.ToTable
        Me.ds.Tables.Add(dt.Copy)
        Me.ser.Cerrar(Me.cnn)
        Return Me.ds

    End Function
    ''' <summary>
    ''' True when the voucher type is flagged ELECTRONICO. A null flag counts as 0, and any error
    ''' returns False.
    ''' </summary>
    Public Function verificarelectronico(codcomprobante As Integer) As Boolean

        Dim result As Boolean
        Try
            result = ExecuteScalar("SELECT ISNULL(ELECTRONICO,0) FROM TIPOCOMPROBANTE WHERE CODCOMPROBANTE = " & codcomprobante & " ")
            Return result
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Apostrophes in both values are doubled so they stay inside the SQL string literals. Returns
    ''' True when the pending-reply view has a row with this movement type and code, and False when
    ''' it has none or on error.
    ''' </summary>
    Public Function comprobarVistaPendienteRespuesta(numero As String, tipo As String) As Boolean

        Dim result As Boolean
        Try
            result = ExecuteScalar("IF EXISTS (SELECT 1 
          FROM VISTA_PENDIENTES_DE_RESPUESTA 
          WHERE TIPOMOVIMIENTO = '" & Replace(tipo, "'", "''") & "' and CODIGO = '" & Replace(numero, "'", "''") & "') 
   SELECT 1 AS RESULTADO 
ELSE 
   SELECT 0 AS RESULTADO")
            Return result
        Catch ex As Exception
            Return False
        End Try

    End Function


    Function TipoPagoDE() As DataSet


        ' Same pattern for the TIPOPAGODE entries, with "NO ASIGNADO" as code 0 sorted first.
        Dim dt As New System.Data.DataTable("Table")
        Me.cnn = New SqlClient.SqlConnection
        Me.cnn = Me.ser.Abrir
        Me.sql = ""
        Me.sql = "select rtrim(DESTIPOPAGODE) as Nombre, CODTIPOPAGODE as Codigo from TIPOPAGODE " & _
                 " ORDER BY CODIGO"
        Me.da = New SqlClient.SqlDataAdapter(Me.sql, Me.cnn)
        Me.ds = New DataSet
        Me.da.Fill(dt)
        Dim row As DataRow
        row = dt.NewRow()
        row("Nombre") = "NO ASIGNADO"
        row("Codigo") = "0"
        dt.Rows.Add(row)
        dt.DefaultView.Sort = "Codigo"
        dt = dt.DefaultView.ToTable
        Me.ds.Tables.Add(dt.Copy)
        Me.ser.Cerrar(Me.cnn)
        Return Me.ds

    End Function
    ''' <summary>
    ''' Returns a new bitmap of exactly width by height with the image stretched to fill it,
    ''' ignoring its proportions. With no image the result is a blank bitmap of that size.
    ''' </summary>
    Public Function tamañoimagen(image As Image,
                           width As Integer,
                           height As Integer) As Image
        Dim resizedImage = New Bitmap(width, height)
        If image IsNot Nothing Then
            Using g As Graphics = Graphics.FromImage(resizedImage)
                g.DrawImage(image, 0, 0, width, height)
            End Using
        End If

        Return resizedImage

    End Function

End Class

#Region "Sistema"
    ''' <summary>
    ''' Reports the folder and file name of running assemblies. AppPath and AppExeName use the
    ''' calling assembly, so they report the main program only when called from it directly. DLLPath
    ''' and DLLName use the executing assembly, which is the one holding this class.
    ''' </summary>
    Public Class Sistema

        'Direccionmiento logico:
        Public Function AppPath(Optional backSlash As Boolean = False) As String
            'Funciona solo en la aplicacion principal:
            AppPath = IO.Path.GetDirectoryName(
                         System.Reflection.Assembly.GetCallingAssembly().Location)
            ' The optional trailing backslash lets callers append a file name directly.
            If backSlash Then AppPath &= "\"
        End Function

        Public Function AppExeName(Optional fullPath As Boolean = False) As String
            'Funciona solo en la aplicacion principal:
            AppExeName = System.Reflection.Assembly.GetCallingAssembly().Location
            Dim fi As New IO.FileInfo(AppExeName)
            ' fullPath gives the full path; otherwise only the file name with its extension is
            ' returned.
            If fullPath Then AppExeName = fi.FullName Else AppExeName = fi.Name
        End Function

        Public Function DLLPath(Optional backSlash As Boolean = False) As String
            'Funciona  en las librerias dll3
            DLLPath = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            If backSlash Then DLLPath &= "\"
        End Function

        Public Function DLLName(Optional fullPath As Boolean = False) As String
            'Funciona solo en las libreria dll
            DLLName = System.Reflection.Assembly.GetExecutingAssembly().Location
            Dim fi As New IO.FileInfo(DLLName)
            If fullPath Then DLLName = fi.FullName Else DLLName = fi.Name
        End Function

    End Class
#End Region
