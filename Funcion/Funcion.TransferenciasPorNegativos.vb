' Generates stock transfers that cover negative stock at a destination branch, one day at a time,
' and computes a product's stock from its movements before a date.
' InsertarTransferenciasPorNegativos loads candidate products once. For each day it finds those
' with negative stock, writes one TRANFERENCIA header plus one TRANSFERENCIASDETALLE line per
' product, and moves PRODUCTOSUCURSAL quantities from origin to destination.
' CalcularStockAntesFecha rebuilds stock from the last inventory plus purchases, sales,
' adjustments, transfers and returns. Both methods share the class members cnn, cmd, sql, dr and
' da, and call ser.Abrir before using cnn and ser.Cerrar after.
Imports System.Data.SqlClient

Partial Public Class Funcion

    ''' <summary>
    ''' Returns True once every day in the range is processed, and False after showing a message box
    ''' if any step throws; rows committed before the exception stay written because each product is
    ''' committed on its own.
    ''' </summary>
    Public Function InsertarTransferenciasPorNegativos( _
ByVal codSucursalPertenece As Long, _
ByVal SucursalOrigen As Long, _
ByVal SucursalDestino As Long, _
ByVal TipoComprobante As Long, _
ByVal desdeFecha As String, _
ByVal hastaFecha As String, _
ByVal CodMoneda As Long, _
ByVal Cotizacion1 As String, _
ByVal Cotizacion2 As String, _
ByVal CodEmpresa As Long, _
ByVal CodUsuario As Long, _
ByVal ip As String, _
ByVal CODPOLLITO As Long, _
ByVal CODPOLLO As Long, _
ByVal cuentaMercaderia As Long) As Boolean
        Try
            ' Working table with one row per candidate product. CANTIDAD holds the quantity to
            ' transfer on the day being processed and goes back to 0 after each product is
            ' handled.
            Dim dt As New DataTable("PRODUCTOS")
            sql = ""


            '-----------------------------------------SELECT PARA OBTENER BASE DE PRODUCTOS PARA LA TRANSFERENCIA 
            sql = " SELECT P.CODPRODUCTO AS CODPRODUCTO, 0.00000 AS CANTIDAD " &
                  "       FROM PRODUCTOS P INNER JOIN PRODUCTOSUCURSAL PS ON PS.CODPRODUCTO = P.CODPRODUCTO " &
                  "       WHERE P.ACTUALIZARSTOCK = 1 " &
                  "         AND P.CUENTAMERCADERIA = " & cuentaMercaderia & " " &
                  "       AND PS.CODSUCURSAL = " & SucursalDestino &
                  "       ORDER BY P.CODIGOBARRA "
            Me.ser.Abrir(Me.cnn)
            Me.cmd.Connection = Me.cnn
            Me.cmd.CommandText = Me.sql
            Me.da = New SqlDataAdapter(Me.cmd)
            Me.da.Fill(dt)
            Me.ser.Cerrar(Me.cnn)

            Dim trans As SqlTransaction
            Dim stock As Decimal
            Dim ordenComprobante As String
            Dim codTransferencia As Long
            Dim numeroComprobante As String

            ' Days counts whole days between the parsed dates, so a range two days apart gives 2
            ' and the loop runs for i = 0, 1, 2 (three days, both ends included). If hastaFecha is
            ' earlier than desdeFecha, the count is negative, nothing is inserted, and the method
            ' returns True.
            Dim diferenciaEnDias As Integer = CDate(hastaFecha).Subtract(CDate(desdeFecha)).Days
            Dim fechaComprobante As DateTime = CDate(desdeFecha)

            For i As Integer = 0 To diferenciaEnDias
                For K As Integer = 0 To dt.Rows.Count - 1

                    ' Stock is evaluated per product at SucursalDestino for the current
                    ' fechaComprobante.
                    stock = CalcularStockDesdeFecha(dt.Rows(K).Item("CODPRODUCTO"), "", fechaComprobante.ToShortDateString, CodEmpresa, CODPOLLITO, CODPOLLO, SucursalDestino)

                    ' Only negative stock produces a quantity: a stock of -3.5 gives CANTIDAD 3.5,
                    ' while zero or positive stock leaves the row at 0 so it is skipped below.
                    If stock < 0 Then
                        dt.Rows(K).Item("CANTIDAD") = stock * -1
                    End If
                Next

                ' Counts the detail lines written for the current day. It decides when the header
                ' is created and supplies LINEANUMERO.
                Dim contador As Integer = 0

                For K As Integer = 0 To dt.Rows.Count - 1
                    If dt.Rows(K).Item("CANTIDAD") > 0 Then

                        Me.ser.Abrir(Me.cnn)
                        ' Each product with a quantity gets its own transaction. The first one
                        ' also carries the header insert, so the header and the first detail line
                        ' commit together.
                        trans = Me.cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertTransferencias")
                        cmd.Connection = Me.cnn
                        cmd.Transaction = trans
                        ' Only the first qualifying product of the day creates a header; later
                        ' products reuse codTransferencia and numeroComprobante from that insert.
                        If contador = 0 Then
                            sql = ""

                            '---------------------------------------------------------------------------------------------INSERTAMOS EN TRANSFERENCIA
                            sql = "DECLARE @EXISTE INTEGER, " &
                                  "@CONDICION INTEGER, " &
                                  "@NUMEROCOMPROBANTE INTEGER, " &
                                  "@NUMORDEN INTEGER, " &
                                  "@CODIGO AS NUMERIC(18) " &
                                  "SET @CODIGO = (SELECT ISNULL(MAX(CODTRANSFERENCIA), 0) + 1 FROM TRANFERENCIA) " &
                                  "SET @CONDICION = 10 " &
                                  "SET @NUMORDEN = (SELECT ISNULL(MAX(NUMTRANSFERENCIA) + 1 ,1) FROM TRANFERENCIA WHERE CODEMPRESA =  " & CodEmpresa & " And CODCOMPROBANTE = 42 )/*(SELECT ISNULL(D.ULTIMO+1,1) AS ULTIMO FROM DETPC D WHERE D.CODEMPRESA = " & CodEmpresa & " AND D.CODSUCURSAL = " & codSucursalPertenece & " AND D.IP = '" & Replace(ip, "*", "") & "' AND D.CODCOMPROBANTE = " & TipoComprobante & ")*/ " &
                                  "WHILE @CONDICION = 10 " &
                                  "	BEGIN " &
                                  "		SELECT @EXISTE=ISNULL(MAX(CODTRANSFERENCIA),0) FROM TRANFERENCIA " &
                                  "       WHERE NUMTRANSFERENCIA = @NUMORDEN AND CODCOMPROBANTE = " & TipoComprobante & " " &
                                  "		IF @EXISTE = 0 " &
                                  "			BEGIN " &
                                  "				SET @NUMEROCOMPROBANTE = @NUMORDEN " &
                                  "				SET @CONDICION=20 " &
                                  "			END " &
                                  "		ELSE " &
                                  "			BEGIN " &
                                  "				SET @NUMORDEN=@NUMORDEN + 1 " &
                                  "			END " &
                                  "		END " & _
                                  "INSERT INTO TRANFERENCIA(CODTRANSFERENCIA, CODUSUARIO, CODEMPRESA, CODSUCURSAL, NUMTRANSFERENCIA, FECHATRANSFERENCIA, SUCURSALDESTINO,COTIZACION1,COTIZACION2, FECGRA,CODCOMPROBANTE,CODMONEDA) " &
                                  "VALUES (" &
                                  "@CODIGO," & CodUsuario & ", " & CodEmpresa & ", " & SucursalOrigen & ", @NUMEROCOMPROBANTE, '" & fechaComprobante & "', " & SucursalDestino & ", @COTIZACION1, @COTIZACION2,GETDATE(), " & TipoComprobante & ", " & CodMoneda & ") " &
                                  "SELECT @CODIGO AS CODTRANSFERENCIAS, " &
                                  "@NUMEROCOMPROBANTE AS NUMERO "
                            ' Clearing first keeps parameters from an earlier day's header off
                            ' this command; only the two quotation values are passed as
                            ' parameters.
                            Me.cmd.Parameters.Clear()
                            Me.cmd.Parameters.AddWithValue("@COTIZACION1", If(Cotizacion1, ""))
                            Me.cmd.Parameters.AddWithValue("@COTIZACION2", If(Cotizacion2, ""))
                            Me.cmd.CommandText = Me.sql
                            ' The batch ends with one SELECT, so the loop reads a single row
                            ' carrying the new code and the assigned number.
                            Me.dr = Me.cmd.ExecuteReader()
                            While Me.dr.Read()
                                codTransferencia = Me.dr.Item("CODTRANSFERENCIAS")
                                numeroComprobante = Me.dr.Item("NUMERO")
                            End While
                            Me.dr.Close()

                        End If
                        ' Incrementing before the detail insert makes LINEANUMERO start at 1 for
                        ' the first line of each header.
                        contador = contador + 1
                        ' The SQL literal needs a dot decimal point. The quantity is written with
                        ' the es-PY comma first, whatever the current culture: 3,5 becomes 3.5.
                        ordenComprobante = dt.Rows(K).Item("CANTIDAD")
                        ordenComprobante = CDec(ordenComprobante).ToString(formato)
                        ordenComprobante = ordenComprobante.Replace(",", ".")
                        ' The detail stores the quantity as both gross and transferred amount,
                        ' with costs set to 0. In the same batch it subtracts the quantity from
                        ' the origin branch and adds it to the destination. When a branch has no
                        ' PRODUCTOSUCURSAL row, one is created with -quantity or +quantity and the
                        ' day's date as ULTIMOINVENTARIO. For example, 3.5 lowers the origin by
                        ' 3.5 and raises the destination by 3.5.
                        sql = " DECLARE @CODPRODUCTO NUMERIC(18) " &
                              "       DECLARE @CODSUCURSAL NUMERIC(18) " &
                              "       DECLARE @FECHA VARCHAR(10) " &
                              "       DECLARE @CANTIDAD NUMERIC(18,5) " &
                              "       " &
                              "       INSERT INTO TRANSFERENCIASDETALLE(CODTRANSFERENCIA, CODPRODUCTO, " &
                              "       CANTIDADBRUTA, CANTIDADMINIMA, CANTIDADTRANFERENCIA, CANTIDADENVASE, " &
                              "       COSTOPROMEDIO, COSTOULTIMO, LINEANUMERO) " &
                              "       VALUES (" & codTransferencia & ", " & dt.Rows(K).Item("CODPRODUCTO") & ", " &
                              "       " & ordenComprobante & ", " & 0 & ", " & ordenComprobante & ", " & 0 & ", " &
                              "       " & 0 & ", " & 0 & ", " & contador & ") " &
                              "       " &
                              "       SET @CODPRODUCTO = " & dt.Rows(K).Item("CODPRODUCTO") & " " &
                              "       SET @CODSUCURSAL = " & SucursalOrigen & " " &
                              "       SET @FECHA = '" & fechaComprobante.ToShortDateString & "'" &
                              "       SET @CANTIDAD  = " & ordenComprobante & " " &
                              "       " &
                              "       IF EXISTS(SELECT CODPRODUCTO " &
                              "       FROM PRODUCTOSUCURSAL " &
                              "       WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL) " &
                              "       BEGIN " &
                              "	        UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD - @CANTIDAD " &
                              "	        WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL " &
                              "       END " &
                              "       ELSE " &
                              "       BEGIN " &
                              "	        INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO,CODSUCURSAL,CANTIDAD,STOCKINICIAL, " &
                              "           ULTIMOINVENTARIO,UBICACION,FECGRA,COSTOPPALCIERRE,CANTIDADLIMITE) " &
                              "	        VALUES(@CODPRODUCTO,@CODSUCURSAL,- @CANTIDAD,0,@FECHA,NULL,GETDATE(),0,NULL)  " &
                              "       END " &
                              "       " &
                              "       SET @CODPRODUCTO = " & dt.Rows(K).Item("CODPRODUCTO") & " " &
                              "       SET @CODSUCURSAL = " & SucursalDestino & " " &
                              "       SET @FECHA = '" & fechaComprobante.ToShortDateString & "'" &
                              "       SET @CANTIDAD  = " & ordenComprobante & " " &
                              "       IF EXISTS(SELECT CODPRODUCTO " &
                              "       FROM PRODUCTOSUCURSAL " &
                              "       WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL) " &
                              "       BEGIN " &
                              "	        UPDATE PRODUCTOSUCURSAL SET CANTIDAD = CANTIDAD + @CANTIDAD " &
                              "	        WHERE CODPRODUCTO = @CODPRODUCTO AND CODSUCURSAL = @CODSUCURSAL " &
                              "       END " &
                              "       ELSE " &
                              "       BEGIN " &
                              "	        INSERT INTO PRODUCTOSUCURSAL(CODPRODUCTO,CODSUCURSAL,CANTIDAD,STOCKINICIAL, " &
                              "           ULTIMOINVENTARIO,UBICACION,FECGRA,COSTOPPALCIERRE,CANTIDADLIMITE) " &
                              "	        VALUES(@CODPRODUCTO,@CODSUCURSAL,@CANTIDAD,0,@FECHA,NULL,GETDATE(),0,NULL)  " &
                              "       END "


                        '----------------------------------------------------------------------------------REALIZAMOS LA INSERCIÓN EN LA TRANSFERENCIA
                        cmd.CommandText = sql
                        cmd.ExecuteNonQuery()
                        ' Committing per product means a failure on a later product leaves the
                        ' header and the earlier lines already saved.
                        trans.Commit()

                        '-------------------------------------------------------- ACTUALIZAN EL VALOR DEL PRODUCTO QUE TIENE NEGATIVO O STOCK CERO PARA QUE NO VUELVA A SER TOMADO EN EL FOR
                        ser.Cerrar(cnn)
                    End If
                    ' Resetting every row, including skipped ones, makes the next day's quantities
                    ' depend only on that day's stock check.
                    dt.Rows(K).Item("CANTIDAD") = 0
                Next
                ' Advances to the next day; each day that has negative products gets its own
                ' header dated with that day.
                fechaComprobante = fechaComprobante.AddDays(1)
            Next

            Return True
        Catch ex As Exception
            ' Errors are reported to the user and turned into a False result instead of being
            ' rethrown.
            MsgBox("Error" & vbCrLf & ex.Message)
            Return False
        Finally
            ' Runs on success and failure alike, so ser.Cerrar(cnn) is reached even when an
            ' exception occurs inside an open transaction.
            ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Returns the product's computed stock at one branch, or summed over all branches of the
    ''' company when codSucursal is 0. Returns 0 when no PRODUCTOSUCURSAL row matches. When an
    ''' exception occurs, it shows a message box and returns whatever was summed before the failure.
    ''' </summary>
    Public Function CalcularStockAntesFecha(ByVal codProducto As Long, ByVal fecha As String, ByVal codEmpresa As Long, ByVal CODPOLLITO As Long, ByVal CODPOLLO As Long, Optional ByVal codSucursal As Long = 0) As Decimal
        Dim cantidad As Decimal
        Try
            Me.ser.Abrir(Me.cnn)
            ' A fresh command drops any parameters and transaction left on the shared cmd by
            ' earlier calls, so @FECHATEXTO is the only parameter here.
            Me.cmd = New SqlCommand()
            Me.cmd.Connection = Me.cnn
            ' A timeout of 0 lets the query run without a time limit, since it aggregates several
            ' movement tables per row.
            Me.cmd.CommandTimeout = 0

            sql = ""
            ' Stock = STOCKINICIAL + purchases - sales with ESTADO 0 + adjustments with TIPOAJUSTE
            ' 1 - adjustments with TIPOAJUSTE 0 - transfers out + transfers in + sales returns.
            ' Each movement must be strictly after ULTIMOINVENTARIO and strictly before
            ' @FECHAHASTA, so movements at that exact moment are excluded. For example, 10 + 5 - 8
            ' - 3 gives 4.
            sql = " DECLARE	@EMPRESA NUMERIC(9,0), " &
                  "                @CODPRODUCTO NUMERIC(18), " &
                  "                @FECHAHASTA DATETIME " & _
                  "        SET     @EMPRESA = " & codEmpresa &
                  "       SET     @CODPRODUCTO = " & codProducto & " " &
                  "       SET     @FECHAHASTA = CAST(@FECHATEXTO AS DATETIME) " &
                  " SELECT PS.STOCKINICIAL  +  " &
                  " /*COMPRA*/  " &
                  " ISNULL((SELECT SUM(CD.CANTIDADCOMPRA)  " &
                  " FROM COMPRAS C INNER JOIN COMPRASDETALLE CD ON C.CODCOMPRA = CD.CODCOMPRA  " &
                  " WHERE C.CODSUCURSAL = PS.CODSUCURSAL  " &
                  " AND CD.CODPRODUCTO = PS.CODPRODUCTO  " &
                  " AND C.FECHACOMPRA > PS.ULTIMOINVENTARIO  " &
                  " AND C.FECHACOMPRA < @FECHAHASTA), 0)  " &
                  " -  " &
                  " /*VENTAS*/  " &
                  " ISNULL((SELECT SUM(VD.CANTIDADVENTA)  " &
                  " FROM VENTAS V INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA  " &
                  " WHERE V.CODSUCURSAL = PS.CODSUCURSAL  " &
                  " AND VD.CODPRODUCTO = PS.CODPRODUCTO  " &
                  " AND V.ESTADO = 0  " &
                  " AND V.FECHAVENTA > PS.ULTIMOINVENTARIO  " &
                  " AND V.FECHAVENTA < @FECHAHASTA), 0)  " &
                  " +  " &
                  " /*AJUSTE POSITIVO*/  " &
                  " ISNULL((SELECT SUM(AD.CANTIDADAJUSTE)  " &
                  " FROM AJUSTE A INNER JOIN AJUSTEDETALLE AD ON AD.CODAJUSTE = A.CODAJUSTE  " &
                  " WHERE A.CODSUCURSAL = PS.CODSUCURSAL  " &
                  " AND AD.CODPRODUCTO = PS.CODPRODUCTO  " &
                  " AND A.TIPOAJUSTE = 1  " &
                  " AND A.FECHAAJUSTE > PS.ULTIMOINVENTARIO  " &
                  " AND A.FECHAAJUSTE < @FECHAHASTA), 0)  " &
                  " -  " &
                  " /*AJUSTE NEGATIVO*/  " &
                  " ISNULL((SELECT SUM(AD.CANTIDADAJUSTE)  " &
                  " FROM AJUSTE A INNER JOIN AJUSTEDETALLE AD ON AD.CODAJUSTE = A.CODAJUSTE  " &
                  " WHERE A.CODSUCURSAL = PS.CODSUCURSAL  " &
                  " AND AD.CODPRODUCTO = PS.CODPRODUCTO  " &
                  " AND A.TIPOAJUSTE = 0  " &
                  " AND A.FECHAAJUSTE > PS.ULTIMOINVENTARIO  " &
                  " AND A.FECHAAJUSTE < @FECHAHASTA), 0)  " &
                  " -  " &
                  " /*TRANSFERENCIA DE SALIDA*/  " &
                  " ISNULL((SELECT SUM(TD.CANTIDADTRANFERENCIA)  " &
                  " FROM TRANFERENCIA T INNER JOIN TRANSFERENCIASDETALLE TD ON TD.CODTRANSFERENCIA = T.CODTRANSFERENCIA  " &
                  " WHERE T.CODSUCURSAL = PS.CODSUCURSAL  " &
                  " AND TD.CODPRODUCTO = PS.CODPRODUCTO  " &
                  " AND T.FECHATRANSFERENCIA > PS.ULTIMOINVENTARIO  " &
                  " AND T.FECHATRANSFERENCIA < @FECHAHASTA), 0)  " &
                  " +  " &
                  " /*TRANSFERENCIA DE ENTRADA*/  " &
                  " ISNULL((SELECT SUM(TD.CANTIDADTRANFERENCIA)  " &
                  " FROM TRANFERENCIA T INNER JOIN TRANSFERENCIASDETALLE TD ON TD.CODTRANSFERENCIA = T.CODTRANSFERENCIA  " &
                  " WHERE T.SUCURSALDESTINO = PS.CODSUCURSAL  " &
                  " AND TD.CODPRODUCTO = PS.CODPRODUCTO  " &
                  " AND T.FECHATRANSFERENCIA > PS.ULTIMOINVENTARIO  " &
                  " AND T.FECHATRANSFERENCIA < @FECHAHASTA), 0)  " &
                  " +  " &
                  " /*DEVOLUCION DE VENTA*/  " &
                  " ISNULL((SELECT SUM(DD.CANTIDADDEVUELTA)  " &
                  " FROM DEVOLUCION D INNER JOIN DEVOLUCIONDETALLE DD ON DD.CODDEVOLUCION = D.CODDEVOLUCION  " &
                  " WHERE D.CODSUCURSAL = PS.CODSUCURSAL  " &
                  " AND DD.CODPRODUCTO = PS.CODPRODUCTO  " &
                  " AND D.FECHADEVOLUCION > PS.ULTIMOINVENTARIO  " &
                  " AND D.FECHADEVOLUCION < @FECHAHASTA), 0)  " &
                  " AS CANTIDADCALCULADA  " &
                  " FROM PRODUCTOSUCURSAL PS INNER JOIN SUCURSAL S ON S.CODSUCURSAL = PS.CODSUCURSAL  " &
                  " INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = PS.CODPRODUCTO  " &
                  " WHERE P.CODEMPRESA = @EMPRESA  " &
                  " AND P.CODPRODUCTO = @CODPRODUCTO "

            ' Without a branch filter, one row comes back per branch holding the product, and the
            ' loop below adds them together.
            If codSucursal <> 0 Then sql &= " AND PS.CODSUCURSAL = " & codSucursal

            ' The date text is cast to DATETIME on the server, so its format must be one the
            ' server's date settings accept; a Nothing fecha becomes an empty string.
            Me.cmd.Parameters.AddWithValue("@FECHATEXTO", If(fecha, ""))
            Me.cmd.CommandText = Me.sql
            Me.dr = Me.cmd.ExecuteReader()
            cantidad = 0
            ' Adds CANTIDADCALCULADA from each returned row; with a branch filter there is at most
            ' one such row per PRODUCTOSUCURSAL entry.
            If Me.dr.HasRows Then
                While Me.dr.Read()

                    cantidad = cantidad + Me.dr.Item("CANTIDADCALCULADA")

                End While
                Me.dr.Close()

                Return cantidad

            End If
            ' Reached only when the reader has no rows, so the result is 0.
            Return cantidad
        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
            Return cantidad
        Finally
            Me.ser.Cerrar(Me.cnn)
        End Try
    End Function
End Class
