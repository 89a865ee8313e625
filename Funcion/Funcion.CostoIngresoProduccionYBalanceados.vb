Imports System.Data.SqlClient
Imports ZXing
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Math
Imports System.Drawing.Printing

Partial Public Class Funcion

#Region "PRODUCCION"



    ''' <summary>
    ''' Recomputes the moving average cost of stock-tracked products at each production intake.
    ''' Entries are grouped by product and entry date, with quantity summed and cost averaged. Each
    ''' group is blended with the stock and cost in force before that date, and the result goes to
    ''' PRODUCTOS.COSTOPP and to COSTOPROMEDIO for that date. Groups of one product run in date
    ''' order, so each can read the COSTOPROMEDIO row the previous group wrote. condiciones must
    ''' start with AND and uses FECHA, renamed to FECHACOMPROBANTE.
    ''' </summary>
    Public Function ActualizarCostoPromedioIngresoProduccion(ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal condiciones As String, CODPOLLITO As Long, CODPOLLO As Long) As Boolean
        Dim dt As New DataTable("INGRESO")

        Try
            sql = ""
            ' AVG(IPD.COSTO) is a plain average of line costs, not weighted by quantity. For
            ' example, lines of 10 at 2 and 30 at 4 give 3, not 3.5.
            sql = " SELECT MAX(IP.CODSUCURSAL) AS CODSUCURSAL, MAX(IP.CODINGRESOPROTER) AS CODINGRESOPROTER, MAX(IPD.CODPRODUCTO) AS CODPRODUCTO, MAX(RTRIM(P.CODIGOBARRA)) AS PRODUCTO, MAX(RTRIM(P.DESPRODUCTO)) AS DESPRODUCTO, 
       MAX(IP.FECHACOMPROBANTE) AS FECHA, SUM(IPD.CANTIDAD) AS CANTIDAD, AVG(IPD.COSTO) AS COSTO, MAX(IP.CODMONEDA) AS CODMONEDAINGRESO, MAX(P.CODMONEDA) AS CODMONEDAPRODUCTO, MAX(IP.COTIZACION1) AS COTIZACION 
       FROM PRODUCCIONINGRESOPRODUCTO IP INNER JOIN PRODUCCIONINGRESOPRODUCTODET IPD ON IP.CODINGRESOPROTER = IPD.CODINGRESOPROTER 
       INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = IPD.CODPRODUCTO 
       WHERE P.ACTUALIZARSTOCK = 1 
" & condiciones.Replace("FECHA", "FECHACOMPROBANTE") & "
       GROUP BY P.CODPRODUCTO, IP.FECHACOMPROBANTE
       ORDER BY P.CODPRODUCTO, IP.FECHACOMPROBANTE"

            ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 0
            da = New SqlDataAdapter(cmd)
            ' The connection is closed here because each insert and update below opens its own
            ' connection.
            da.Fill((dt))
            ser.Cerrar(cnn)
            Dim codProducto, CodSucursal As Long
            Dim nombre_producto, fechaDesde As String
            Dim resul As String
            Dim CostoAnterior, CostoIngreso As Decimal
            Dim stockAnterior, StockIngreso As Decimal

            For i As Integer = 0 To dt.Rows.Count - 1
                stockAnterior = 0
                StockIngreso = 0
                CostoAnterior = 0
                CostoIngreso = 0
                codProducto = dt.Rows(i).Item("CODPRODUCTO")
                nombre_producto = dt.Rows(i).Item("DESPRODUCTO")
                fechaDesde = dt.Rows(i).Item("FECHA")

                'buscar costo promedio de produccion en su 1° ingresso, si es que ya esta en costopromedio buscare en la ultima  fecha
                If Validar_Tabla("CODPRODUCTO", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA < CAST('" & fechaDesde & "' AS DATETIME) ---", "", "") = 0 Then
                    ' The check uses a strict less-than, so a COSTOPROMEDIO row already on the
                    ' entry date is never taken as the prior cost. Only rows from earlier dates
                    ' count.
                    CostoAnterior = CalcularCostoAnterior(codProducto, fechaDesde, 1, 1D)
                Else
                    ' Style 103 yields dd/mm/yyyy text that the next lookup casts back to
                    ' DATETIME, so the server must read that text day-first.
                    Dim fechaAnterior As String = Descripcion_Tabla("CONVERT(VARCHAR(10), MAX(FECHA), 103)", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA < CAST('" & fechaDesde & "' AS DATETIME) ---", "", 0)
                    CostoAnterior = Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA = CAST('" & fechaAnterior & "' AS DATETIME) ---", "", 0)
                End If

                'el stock existente debe ser solo de pollitos q egresaron a engorde, si es perdida por factor transferencia tiene que ser cero, 
                'pero si en la transferencia se encontro perdida entonces lo considero como stock para sacar el costo desde esta fecha
                StockIngreso = CalcularStockAntesFecha(codProducto, fechaDesde, codEmpresa, CODPOLLITO, CODPOLLO, 0)
                ' Negative stock is only reported, naming the day before the entry and the
                ' product's trimmed CODIGOBARRA. Processing continues, and the Select below costs
                ' this case like zero stock.
                If StockIngreso < 0 Then
                    MsgBox("Cantidad negativa encontrada en fecha " & (CDate(fechaDesde)).AddDays(-1).ToShortDateString & vbCrLf & "para el producto " & dt.Rows(i).Item("PRODUCTO").Trim & "", vbInformation, "Negativos")
                End If

                ' stockAnterior receives the grouped entry quantity, while StockIngreso holds the
                ' stock before the date; the formula below uses them in that sense.
                stockAnterior = dt.Rows(i).Item("CANTIDAD")
                CostoIngreso = dt.Rows(i).Item("COSTO")

                'nuevo costo = ( (StockIngreso * CostoAnterior) + (CostoKilos * CostoIngreso) )  /  (StockIngreso + CostoKilos)
                Select Case StockIngreso
                    ' Weighted average rounded to 5 decimals. For example, stock of 100 at 2.00
                    ' plus an entry of 50 at 3.50 gives (200 + 175) / 150 = 2.5. With zero or
                    ' negative prior stock, the entry's own cost is used as it is.
                    Case 0 : resul = CostoIngreso
                    Case < 0 : resul = CostoIngreso
                    Case > 0 : resul = Math.Round((((StockIngreso * CostoAnterior) + (stockAnterior * CostoIngreso)) / (StockIngreso + stockAnterior)), 5)
                End Select
                ' Formatting with formato and replacing comma by dot gives a decimal literal SQL
                ' Server reads whatever the client culture is.
                resul = CDec(resul).ToString(formato)
                resul = resul.Replace(",", ".")

                'registro el costo en COSTOPROMEDIO
                If Validar_Tabla("CODPRODUCTO", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " ---", "", "") = 0 Then
                    ' When Validar_Tabla returns 0 for the product, an extra row dated the first
                    ' of the entry's month is inserted. An entry on 15/03 thus also creates 01/03,
                    ' which a later group on 10/03 finds as a prior cost. If the entry is on the
                    ' first, the upsert below updates that same row. The date text follows the
                    ' client's short date format.
                    sql = "   INSERT COSTOPROMEDIO (CODPRODUCTO, FECHA, CODSUCURSAL, COSTOPROMEDIO, CODUSUARIO, CODEMPRESA, FECGRA) 
   VALUES(" & codProducto & ", '" & (CDate("01/" & (CDate(fechaDesde)).Month & "/" & (CDate(fechaDesde)).Year)).ToShortDateString & "', 
   " & dt.Rows(i).Item("CODSUCURSAL") & ", " & resul & ", " & codUsuario & ", " & codEmpresa & ", GETDATE()) " & vbCrLf
                    ser.Abrir(cnn)
                    cmd.Connection = cnn
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    ser.Cerrar(cnn)
                End If

                'actualizo o inserto un nuevo costo promedio en PRODUCTOS y COSTOPROMEDIO
                ser.Abrir(cnn)
                cmd.Connection = cnn
                sql = ""
                sql = " UPDATE PRODUCTOS SET COSTOPP = " & resul & "   WHERE CODPRODUCTO = " & codProducto
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                ' The upsert keys on product and entry date, so running again over the same range
                ' overwrites rows instead of duplicating them.
                sql = " IF EXISTS (SELECT CODPRODUCTO FROM COSTOPROMEDIO 
 WHERE CODPRODUCTO = " & codProducto & " AND 
 FECHA = CAST('" & fechaDesde & "' AS DATETIME)) 
 BEGIN 
   UPDATE COSTOPROMEDIO SET COSTOPROMEDIO = " & resul & "
   WHERE CODPRODUCTO = " & codProducto & " 
   AND FECHA = CAST('" & fechaDesde & "' AS DATETIME) 
 END 
 ELSE 
 BEGIN 
   INSERT COSTOPROMEDIO (CODPRODUCTO, FECHA, CODSUCURSAL, COSTOPROMEDIO, CODUSUARIO, CODEMPRESA, FECGRA) 
   VALUES(" & codProducto & ", '" & fechaDesde & "', 
   " & dt.Rows(i).Item("CODSUCURSAL") & ", " & resul & ", " & codUsuario & ", " & codEmpresa & ", GETDATE()) " & vbCrLf &
                    " END "

                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                ser.Cerrar(cnn)

            Next

            ' On any exception the Catch shows it and returns False, and the Finally block closes
            ' the connection in both cases.
            ActualizarCostoPromedioIngresoProduccion = True

        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
            ActualizarCostoPromedioIngresoProduccion = False

        Finally
            ser.Cerrar(cnn)
        End Try

    End Function

    ''' <summary>
    ''' Copies the average cost in force on each transfer date onto the transfer's detail lines, and
    ''' onto PRODUCCIONPOLLODETALLE lines linked to that transfer and product. Each transfer line is
    ''' handled on its own. The two given product codes and any product listed in
    ''' PRODUCCIONMATADEROSALIDA are skipped. COSTOPROMEDIO is only read here, so the result
    ''' reflects whatever it holds when this runs.
    ''' </summary>
    Public Function ActualizarCostoPromedioTransferenciasBalanceados(ByVal codEmpresa As Long, ByVal condiciones As String, CODPOLLITO As Long, CODPOLLO As Long) As Boolean
        Dim dt As New DataTable("TRANSFERENCIA")
        Try
            sql = ""
            ' condiciones must start with AND, and its FECHA becomes FECHATRANSFERENCIA. There is
            ' no grouping, so a product on several lines of one transfer is handled once per line,
            ' each time with the same cost.
            sql = " SELECT TR.CODTRANSFERENCIA, TR.CODSUCURSAL, TR.FECHATRANSFERENCIA AS FECHA, TR.NUMTRANSFERENCIA, TR.CODTRANSFERENCIA, " &
                  "       TRD.CODPRODUCTO, TRD.CANTIDADTRANFERENCIA AS CANTIDAD, TRD.COSTOPROMEDIO AS COSTO, 
       TR.CODMONEDA, TR.COTIZACION1 AS COTIZACION " &
                  "       FROM TRANFERENCIA TR INNER JOIN TRANSFERENCIASDETALLE TRD ON TR.CODTRANSFERENCIA = TRD.CODTRANSFERENCIA 
       WHERE TR.CODEMPRESA = " & codEmpresa & "
" & condiciones.Replace("FECHA", "FECHATRANSFERENCIA") &
                  "       AND TRD.CODPRODUCTO NOT IN (" & CODPOLLITO & ", " & CODPOLLO & ") " &
                  "       AND TRD.CODPRODUCTO NOT IN (SELECT CODPRODUCTO FROM PRODUCCIONMATADEROSALIDA) " &
                  "       ORDER BY TRD.CODPRODUCTO, TR.FECHATRANSFERENCIA"

            ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 0
            da = New SqlDataAdapter(cmd)
            da.Fill((dt))
            ser.Cerrar(cnn)
            Dim codProducto As Long
            Dim nombre_producto, fechaDesde As String
            Dim CostoAnterior As Decimal
            Dim codTransferencia As Long
            Dim resulStr As String
            For i As Integer = 0 To dt.Rows.Count - 1
                codProducto = dt.Rows(i).Item("CODPRODUCTO")
                fechaDesde = dt.Rows(i).Item("FECHA")
                ' If Validar_Tabla returns 0 for rows on or before the transfer date,
                ' CalcularCostoAnterior is tried first. When that gives 0, the earliest
                ' COSTOPROMEDIO row after the date is used. Otherwise the row at the latest date
                ' on or before the transfer applies.
                If Validar_Tabla("CODPRODUCTO", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA <= CAST('" & fechaDesde & "' AS DATETIME) ---", "", "") = 0 Then
                    CostoAnterior = CalcularCostoAnterior(codProducto, fechaDesde, 1, 1D)

                    If CostoAnterior = 0 Then
                        Dim fechaAnterior As String = Descripcion_Tabla("CONVERT(VARCHAR(10), MIN(FECHA), 103)", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA >= CAST('" & fechaDesde & "' AS DATETIME) ---", "", 0)
                        CostoAnterior = Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA = CAST('" & fechaAnterior & "' AS DATETIME) ---", "", 0)
                    End If
                Else
                    Dim fechaAnterior As String = Descripcion_Tabla("CONVERT(VARCHAR(10), MAX(FECHA), 103)", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA <= CAST('" & fechaDesde & "' AS DATETIME) ---", "", 0)
                    CostoAnterior = Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", "CODPRODUCTO = " & codProducto & " AND FECHA = CAST('" & fechaAnterior & "' AS DATETIME) ---", "", 0)

                End If


                codTransferencia = dt.Rows(i).Item("CODTRANSFERENCIA")
                ' The Decimal is assigned to a String, formatted with formato and has comma
                ' replaced by dot, which gives the decimal literal for both updates.
                resulStr = CostoAnterior
                resulStr = CDec(resulStr).ToString(formato)
                resulStr = resulStr.Replace(",", ".")


                ser.Abrir(cnn)
                cmd.Connection = cnn
                sql = ""
                ' Both updates key on transfer and product, so every matching line in either table
                ' gets this cost, including lines an earlier row of dt already set.
                sql = " UPDATE TRANSFERENCIASDETALLE SET COSTOPROMEDIO = " & resulStr & "
       WHERE CODTRANSFERENCIA = " & codTransferencia & "
       AND CODPRODUCTO = " & codProducto
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                sql = ""
                sql = " UPDATE PRODUCCIONPOLLODETALLE SET COSTO = " & resulStr & "
       WHERE CODTRANSFERENCIA = " & codTransferencia & "
       AND CODPRODUCTO = " & codProducto
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                ser.Cerrar(cnn)

            Next

            ' Returns True once every transfer line is written; on any exception the message is
            ' shown and False is returned.
            ActualizarCostoPromedioTransferenciasBalanceados = True

        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
            ActualizarCostoPromedioTransferenciasBalanceados = False

        Finally

        End Try

    End Function

#End Region

End Class
