Imports BD
Imports System.Data.SqlClient

Partial Public Class Funcion

    ''' <summary>
    ''' Creates one transfer per slaughterhouse production at SucursalOrigen that has no transfer
    ''' yet. Each transfer gets one detail line per product it produced, and the stock moves from
    ''' origin to destination. The condiciones text is added to the WHERE clause just before GROUP
    ''' BY, so it must be empty or begin with AND.
    ''' </summary>
    Public Function InsertarTransferenciasPorProduccion(ByVal codSucursalPertenece As Int64, ByVal SucursalOrigen As Int64,
                                        ByVal SucursalDestino As Int64, ByVal TipoComprobante As Int64, ByVal desdeFecha As String,
                                    ByVal hastaFecha As String, ByVal CodMoneda As Int64, ByVal Cotizacion1 As String,
                                        ByVal Cotizacion2 As String, ByVal CodEmpresa As Int64, ByVal CodUsuario As Int64, ByVal ip As String, ByVal CODPOLLITO As Long, ByVal CODPOLLO As Long, ByVal cuentaMercaderia As Int64, ByVal condiciones As String) As Boolean
        Dim dt As New DataTable("PRODUCTOS")
        Dim tran As SqlTransaction
        Try
            sql = ""
            ' Output rows are summed per production date, production and product, so a product
            ' produced twice in one production gives one row. The subquery skips any production
            ' whose NUMPRODUCCION already appears as a NUMTRANSFERENCIA under TipoComprobante. The
            ' ORDER BY keeps the rows of one production next to each other, which the header check
            ' in the loop relies on.
            sql = " SELECT MAX(PM.FECHAPRODUCCION) AS FECHA, " & _
                  "       MAX(PM.CODPRODUCCION) AS CODPRODUCCION, MAX(PM.NUMPRODUCCION) AS NUMPRODUCCION, " & _
                  "       MAX(PMS.CODPRODUCTO) AS CODPRODUCTO, SUM(PMS.CANTIDAD) AS CANTIDAD " & vbCrLf & _
                  "       FROM PRODUCCIONMATADERO PM INNER JOIN PRODUCCIONMATADEROSALIDA PMS ON PMS.CODPRODUCCION = PM.CODPRODUCCION " & vbCrLf & _
                  "       INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = PMS.CODPRODUCTO " & _
                  "       WHERE P.ACTUALIZARSTOCK = 1 " & _
                  "        AND P.CUENTAMERCADERIA = " & cuentaMercaderia & " " & vbCrLf & _
                  "       AND PM.CODSUCURSAL = " & SucursalOrigen & vbCrLf & _
                  "       AND (SELECT COUNT(*) FROM TRANFERENCIA TR " & _
                  "       WHERE TR.NUMTRANSFERENCIA = PM.NUMPRODUCCION " & _
                  "       AND TR.CODCOMPROBANTE = " & TipoComprobante & ") = 0 " & _
                condiciones & _
                  "       GROUP BY PM.FECHAPRODUCCION, PM.CODPRODUCCION, PMS.CODPRODUCTO " & _
                  "       ORDER BY FECHA, NUMPRODUCCION, CODPRODUCTO"
            ' The candidate rows are read before any transaction starts. The connection is then
            ' closed and reopened for the write phase.
            ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)
            ser.Cerrar(cnn)
            ser.Abrir(cnn)
            Dim i As Integer
            Dim Numero As Int64
            Dim codTranferencia As Long
            Dim cantidad As String
            Dim lineaNumero As Integer
            Numero = 0
            lineaNumero = 0
            ' All headers, details and stock moves of this call share this single transaction.
            ' Commit is reached only after the last row has been written.
            tran = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertTransferencias")
            cmd.Connection = cnn
            cmd.Transaction = tran
            For i = 0 To dt.Rows.Count - 1
                ' A new header starts whenever the production number changes from the previous
                ' row. Numero starts at 0, so the first row opens a header unless its number is 0.
                If Numero <> Val(dt.Rows(i).Item("NUMPRODUCCION")) Then
                    Numero = CLng(Val(dt.Rows(i).Item("NUMPRODUCCION")))
                    lineaNumero = 0
                    sql = ""
                    ' The header's NUMTRANSFERENCIA is the production number and its
                    ' CODCOMPROBANTE is TipoComprobante. These are exactly what the exclusion
                    ' subquery above tests, so a second run skips productions already transferred.
                    ' CODTRANSFERENCIA is the table maximum plus one, and the header is dated with
                    ' the production date.
                    sql = " DECLARE @CODIGO AS NUMERIC(18) " & _
                          "       SET     @CODIGO = (SELECT ISNULL(MAX(CODTRANSFERENCIA), 0) + 1 FROM TRANFERENCIA) " & _
                          "       INSERT INTO TRANFERENCIA(CODTRANSFERENCIA, CODUSUARIO, CODEMPRESA, CODSUCURSAL, " & _
                          "       NUMTRANSFERENCIA, FECHATRANSFERENCIA, SUCURSALDESTINO,COTIZACION1,COTIZACION2, " & _
                          "       FECGRA,CODCOMPROBANTE,CODMONEDA) " & _
                          "       VALUES (@CODIGO," & CodUsuario & ", " & CodEmpresa & ", " & _
                          "       " & SucursalOrigen & ", " & Numero & ", '" & CDate(dt.Rows(i).Item("FECHA")).ToShortDateString() & "', " & _
                          "       " & SucursalDestino & ", " & Cotizacion1 & ", " & Cotizacion2 & ", GETDATE(), " & _
                          "       " & TipoComprobante & ", " & CodMoneda & ") " & _
                          "       SELECT @CODIGO AS CODTRANSFERENCIA "

                    ' The reader returns the new code, and every detail row of this production
                    ' uses it until the number changes.
                    cmd.CommandText = sql
                    dr = cmd.ExecuteReader
                    While dr.Read
                        codTranferencia = CLng(dr("CODTRANSFERENCIA"))
                    End While
                    dr.Close()
                End If

                ' Line numbers restart at 1 for each new header.
                lineaNumero = lineaNumero + 1
                ' cantidad is a String. The summed quantity is formatted, then any comma decimal
                ' separator is turned into a dot for the SQL literal: 12,5 becomes 12.5.
                cantidad = CDec(dt.Rows(i).Item("CANTIDAD"))
                cantidad = CDec(cantidad).ToString(formato)
                cantidad = cantidad.Replace(",", ".")
                sql = ""
                ' The detail stores the quantity as gross and transferred amounts, subtracts it at
                ' the origin and adds it at the destination. Any new PRODUCTOSUCURSAL row is dated
                ' with the production date.
                sql = " DECLARE @CODPRODUCTO NUMERIC(18) " & _
                      "       DECLARE @CODSUCURSAL NUMERIC(18) " & _
                      "       DECLARE @FECHA VARCHAR(10) " & _
                      "       DECLARE @CANTIDAD NUMERIC(18,5) " & _
                      "       " & _
                      "       INSERT INTO TRANSFERENCIASDETALLE(CODTRANSFERENCIA, CODPRODUCTO, " & _
                      "       CANTIDADBRUTA, CANTIDADMINIMA, CANTIDADTRANFERENCIA, CANTIDADENVASE, " & _
                      "       COSTOPROMEDIO, COSTOULTIMO, LINEANUMERO) " & _
                      "       VALUES (" & codTranferencia & ", " & dt.Rows(i).Item("CODPRODUCTO") & ", " & _
                      "       " & cantidad & ", " & 0 & ", " & cantidad & ", " & 0 & ", " & _
                      "       " & 0 & ", " & 0 & ", " & lineaNumero & ") " & _
                      "       " & _
                      "       SET @CODPRODUCTO = " & dt.Rows(i).Item("CODPRODUCTO") & " " & _
                      "       SET @CODSUCURSAL = " & SucursalOrigen & " " & _
                      "       SET @FECHA = '" & CDate(dt.Rows(i).Item("FECHA")).ToShortDateString() & "'" & _
                      "       SET @CANTIDAD  = " & cantidad & " " & _
                      "       " & _
                      "       IF EXISTS(SELECT CODPRODUCTO " & _
                      "       FROM PRODUCTOSUCURSAL " & _
                      "       WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL) " & _
                      "       BEGIN " & _
                      "	        UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - @CANTIDAD " & _
                      "	        WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL " & _
                      "       END " & _
                      "       ELSE " & _
                      "       BEGIN " & _
                      "	        INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, CANTIDAD, STOCKINICIAL, " & _
                      "           ULTIMOINVENTARIO, UBICACION, FECGRA, COSTOPPALCIERRE, CANTIDADLIMITE) " & _
                      "	        VALUES(@CODPRODUCTO, @CODSUCURSAL, - @CANTIDAD, 0, @FECHA, NULL, GETDATE(), 0, NULL)  " & _
                      "       END " & _
                      "       " & _
                      "       SET @CODPRODUCTO = " & dt.Rows(i).Item("CODPRODUCTO") & " " & _
                      "       SET @CODSUCURSAL = " & SucursalDestino & " " & _
                      "       SET @FECHA = '" & CDate(dt.Rows(i).Item("FECHA")).ToShortDateString() & "'" & _
                      "       SET @CANTIDAD  = " & cantidad & " " & _
                      "       IF EXISTS(SELECT CODPRODUCTO " & _
                      "       FROM PRODUCTOSUCURSAL " & _
                      "       WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL) " & _
                      "       BEGIN " & _
                      "	        UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @CANTIDAD " & _
                      "	        WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL " & _
                      "       END " & _
                      "       ELSE " & _
                      "       BEGIN " & _
                      "	        INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO, CODSUCURSAL, CANTIDAD, STOCKINICIAL, " & _
                      "           ULTIMOINVENTARIO, UBICACION, FECGRA, COSTOPPALCIERRE, CANTIDADLIMITE) " & _
                      "	        VALUES(@CODPRODUCTO, @CODSUCURSAL, @CANTIDAD, 0, @FECHA, NULL, GETDATE(), 0, NULL)  " & _
                      "       END "
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

            Next
            ' One commit covers every production found. If the loop throws, this line is not
            ' reached.
            tran.Commit()
            ser.Cerrar(cnn)

            Return True
        Catch ex As Exception
            ' An error shows a message and returns False; it gives no partial count.
            MsgBox("Error" & vbCrLf & ex.Message)
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function

    ''' <summary>
    ''' Recomputes costs for derived production orders. Each raw-material row gets a unit cost, and
    ''' the order's finished-product cost is then rebuilt from its materials. That cost is copied to
    ''' the production intake detail rows of the same order. Returns True after every row, or False
    ''' after showing the error message.
    ''' </summary>
    Public Function ActualizarCostoPromedioOrdenProduccionDerivado(ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal condiciones As String) As Boolean
        Dim dt As New DataTable("ORDEN")
        Try
            sql = ""
            ' A raw material appears once per detail row of its order, because the join goes
            ' through ORDENPRODUCCIONDERIVADODETALLE. Every occurrence of FECHA in condiciones is
            ' rewritten as FECHAOP, so callers write date filters against FECHA. Rows are ordered
            ' by product, then order date, not grouped by order.
            sql = " SELECT OP.CODSUCURSAL, OP.CODORDENPRODUCCION, OPM.CODPRODUCTOMATERIAPRIMA AS CODPRODUCTO, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, " & vbCrLf & _
                  "       OP.FECHAOP AS FECHA, OPM.COSTO, OP.CODMONEDA AS CODMONEDAORDEN, P.CODMONEDA AS CODMONEDAPRODUCTO, OP.COTIZACION1 AS COTIZACION, " & vbCrLf & _
                  "       P.ACTUALIZARSTOCK, P.COSTOPP " & vbCrLf & _
                  "       FROM ORDENPRODUCCIONDERIVADO OP INNER JOIN ORDENPRODUCCIONDERIVADODETALLE OPD ON OP.CODORDENPRODUCCION = OPD.CODORDENPRODUCCION " & vbCrLf & _
                  "       INNER JOIN ORDENPRODUCCIONDERIVADOMATERIAPRIMA OPM ON OPM.CODORDENPRODUCCION = OPD.CODORDENPRODUCCION " & _
                  "       INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = OPM.CODPRODUCTOMATERIAPRIMA " & vbCrLf & _
                  "       WHERE OP.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
                            condiciones.Replace("FECHA", "FECHAOP") & vbCrLf & _
                  "       ORDER BY P.CODPRODUCTO, OP.FECHAOP"
            ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' A timeout of 0 removes the time limit for this query and for the updates that reuse
            ' cmd.
            cmd.CommandTimeout = 0
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)
            ser.Cerrar(cnn)
            Dim i As Integer
            Dim codProducto As Long
            Dim desProducto, fecha As String
            Dim codOrdenProduccion As Long
            Dim costo As Decimal
            Dim costoString As String

            For i = 0 To dt.Rows.Count - 1
                codProducto = dt.Rows(i).Item("CODPRODUCTO")
                desProducto = dt.Rows(i).Item("DESPRODUCTO")
                fecha = dt.Rows(i).Item("FECHA")

                ' Products that do not track stock take their COSTOPP directly, with no dated
                ' lookup.
                If Val(dt.Rows(i).Item("ACTUALIZARSTOCK")) = 0 Then
                    costo = dt.Rows(i).Item("COSTOPP")
                Else
                    ' When COSTOPROMEDIO has no entry for the product on or before the order date,
                    ' the cost comes from CalcularCostoAnterior instead.
                    If Validar_Tabla("CODPRODUCTO", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA <= CAST('" & fecha & "' AS DATETIME) ---", "", "") = 0 Then
                        costo = CalcularCostoAnterior(codProducto, fecha, 1, 1D)
                    Else
                        'ACA OBTENGO EL ULTIMO CRITERIO Y CALCULO EL COSTO DE MERCADERIA

                        Dim maximoFecha As String = Descripcion_Tabla("CONVERT(VARCHAR(10), MAX(FECHA), 103)", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA <= CAST('" & fecha & "' AS DATETIME) ---", "", 0)
                        ' maximoFecha is the latest COSTOPROMEDIO date on or before the order
                        ' date, returned as dd/mm/yyyy by SQL Server style 103. The cost is then
                        ' read from the entry on that date.
                        costo = Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA = CAST('" & maximoFecha & "' AS DATETIME) ---", "", 0)
                    End If
                End If

                codOrdenProduccion = dt.Rows(i).Item("CODORDENPRODUCCION")
                ' The Decimal is turned into text, formatted, and any comma is replaced by a dot
                ' so it can be embedded as a SQL number.
                costoString = costo
                costoString = CDec(costoString).ToString(formato)
                costoString = costoString.Replace(",", ".")
                ' Each row runs its updates on its own connection with no transaction. Rows
                ' finished before an error keep their new costs.
                ser.Abrir(cnn)
                cmd.Connection = cnn
                'GUARDO EL COSTO DE LA PRODUCCION
                sql = ""
                ' Only this material's row in this order is changed. A product used twice in the
                ' same order gets the same cost on both rows.
                sql = " UPDATE ORDENPRODUCCIONDERIVADOMATERIAPRIMA SET COSTO = " & costoString & vbCrLf & _
                      "       WHERE CODORDENPRODUCCION = " & codOrdenProduccion & vbCrLf & _
                      "       AND CODPRODUCTOMATERIAPRIMA = " & codProducto
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                sql = ""
                ' Unit cost is total material cost over the detail quantity, rounded to 5 places.
                ' For example, materials 2×10 and 3×5 total 35, and a CANTIDAD of 7 gives 5. This
                ' runs again for every material row of the order, so the value after the order's
                ' last row includes all updated material costs.
                sql = " UPDATE ORDENPRODUCCIONDERIVADODETALLE SET COSTO = " & _
                      "       ROUND(((SELECT SUM(MP.CANTIDAD * MP.COSTO) FROM ORDENPRODUCCIONDERIVADOMATERIAPRIMA MP " & _
                      "       WHERE MP.CODORDENPRODUCCION = " & codOrdenProduccion & ") / CANTIDAD), 5) " & _
                      "       WHERE CODORDENPRODUCCION = " & codOrdenProduccion
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                sql = ""
                ' The intake detail takes the unit cost just computed for the order, again rounded
                ' to 5 places.
                sql = " UPDATE PRODUCCIONDERIVADOINGRESOPRODUCTODET SET COSTO = " & _
                      "       ROUND((SELECT OPD.COSTO FROM ORDENPRODUCCIONDERIVADODETALLE OPD " & _
                      "       WHERE OPD.CODORDENPRODUCCION = " & codOrdenProduccion & "), 5) " & _
                      "       WHERE CODORDENPRODUCCION = " & codOrdenProduccion
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                ser.Cerrar(cnn)

            Next
            ' True means every row was processed; an empty result also returns True.
            Return True

        Catch ex As Exception
            ' Rows not yet reached keep their old costs.
            MsgBox("Error" & vbCrLf & ex.Message)
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

End Class
