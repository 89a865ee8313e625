Option Strict Off
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Common
Imports ZXing
Imports System.Drawing.Imaging
Partial Public Class Funcion

    ''' <summary>
    ''' Copies each chicken production detail's cost onto the adjustment line it links to,
    ''' converting between exchange rates when the currencies differ, and then rebuilds that
    ''' adjustment's total. condiciones is appended as-is after the WHERE clause, so it must be
    ''' empty or start with AND. canDecimalesImporte sets the rounding of the total unless the
    ''' adjustment's currency has zero decimals. Returns True once every row has been processed. Any
    ''' exception is shown in a message box and returns False, and updates already executed for
    ''' earlier rows stay in the database.
    ''' </summary>
    Public Function ActualizarCostoPromedioAjustes(ByVal codEmpresa As Long, ByVal condiciones As String, ByVal canDecimalesImporte As Integer) As Boolean
        ' Variables 
        Dim dtLista, dtDetalle As DataTable
        Dim codProducto As Long
        Dim despProducto As String
        Dim fechaProduccion, fechaAjuste As String
        Dim nroAjuste As Long
        Dim codNroAjuste As Long
        Dim codMonedaProduccion, codMonedaAjuste As Long
        Dim cotizacionProduccion, cotizacionAjuste As Decimal
        Dim cantidadProduccion, cantidadAjuste As Decimal
        Dim costoPromedioProduccion, costoPromedioAjuste As Decimal
        Dim decimales As Integer
        Dim canDecimales As Integer
        ' Holds the production cost in the adjustment's currency; it is both compared with and
        ' written to the adjustment line.
        Dim costoPromedio As Decimal
        Dim pCostoPromedio As String
        Dim CodMonedaKilo As Integer

        ' Both tables are created once per call; dtDetalle is reused for every production row and
        ' cleared before each refill.
        dtLista = New DataTable("PRODUCCION")
        dtDetalle = New DataTable("AJUSTE")

        Try

            ' Recuperando las Producciones con Ajustes 
            sql = ""
            ' Returns one row per production detail that carries an adjustment code. Ordering by
            ' product, start date and production code processes each product's adjustments oldest
            ' first.
            sql = " SELECT PPD.CODPRODUCTO AS CODPRODUCTO, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, " & vbCrLf _
                & "       PP.FECHAINICIO AS FECHA, PPD.COSTO AS COSTO,  PPD.CODAJUSTE AS CODAJUSTE, " & vbCrLf _
                & "       PP.CODMONEDA AS CODMONEDAPRODUCCION, PP.COTIZACION1 AS COTIZACION " & vbCrLf _
                & "       FROM PRODUCCIONPOLLO PP " & vbCrLf _
                & "       INNER JOIN PRODUCCIONPOLLODETALLE PPD ON PPD.CODPRODUCCION = PP.CODPRODUCCION " & vbCrLf _
                & "       INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = PPD.CODPRODUCTO " & vbCrLf _
                & "       WHERE PPD.CODAJUSTE IS NOT NULL " & vbCrLf _
                & condiciones _
                & "       ORDER BY P.CODPRODUCTO, PP.FECHAINICIO, PP.CODPRODUCCION "
            ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' A zero timeout means the command waits indefinitely. Because cmd is a shared field,
            ' this setting also stays in effect for the later commands this method sends through
            ' it.
            cmd.CommandTimeout = 0
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtLista)
            ' The list is fully loaded into memory before the loop, so the connection can be
            ' closed here and reopened for each query inside the loop.
            ser.Cerrar(cnn)

            ' Recorriendo las Produciones con Ajustes 
            For Each vFila As DataRow In dtLista.Rows
                ' Variables 
                codProducto = vFila("CODPRODUCTO")
                despProducto = vFila("DESPRODUCTO")
                fechaProduccion = vFila("FECHA")
                codMonedaProduccion = vFila("CODMONEDAPRODUCCION")
                cotizacionProduccion = vFila("COTIZACION")

                ' Recuperando Ajustes 
                sql = ""
                ' Reads the linked adjustment's header and its detail line for this same product;
                ' only the first returned row is used below.
                sql = " SELECT A.FECHAAJUSTE, A.NUMAJUSTE, A.CODAJUSTE, AD.CANTIDADAJUSTE AS CANTIDAD, " & vbCrLf _
                    & "       AD.COSTOPROMEDIO AS COSTO, A.CODMONEDA AS CODMONEDAAJUSTE, A.COTIZACION1 AS COTIZACION " & vbCrLf _
                    & "       FROM AJUSTE A INNER JOIN AJUSTEDETALLE AD ON A.CODAJUSTE = AD.CODAJUSTE " & vbCrLf _
                    & "       WHERE AD.CODPRODUCTO = " & codProducto & vbCrLf _
                    & "       AND AD.CODAJUSTE = " & vFila("CODAJUSTE") & " "
                ser.Abrir(cnn)
                cmd.Connection = cnn
                cmd.CommandText = sql
                da = New SqlClient.SqlDataAdapter(cmd)
                ' Fill appends to a table that has no key. Without this Clear, Rows(0) would keep
                ' returning the adjustment read on the first iteration.
                dtDetalle.Clear()
                da.Fill(dtDetalle)
                ser.Cerrar(cnn)
                ' Expects the query above to return at least one row; if it returns none, this
                ' access throws and the method ends through the Catch, returning False.
                codNroAjuste = dtDetalle.Rows(0).Item("CODAJUSTE")
                cantidadAjuste = dtDetalle.Rows(0).Item("CANTIDAD")
                costoPromedioAjuste = dtDetalle.Rows(0).Item("COSTO")
                codMonedaAjuste = dtDetalle.Rows(0).Item("CODMONEDAAJUSTE")
                cotizacionAjuste = dtDetalle.Rows(0).Item("COTIZACION")

                ' The value looked up for the adjustment's currency only chooses between 0 and
                ' canDecimalesImporte. For example, 0 leads to ROUND(..., 0) in the total, and any
                ' other value leads to ROUND(..., canDecimalesImporte).
                decimales = Descripcion_Tabla("DECIMALES", "MONEDA", "CODMONEDA", codMonedaAjuste, codEmpresa)
                If decimales = 0 Then
                    canDecimales = 0
                Else
                    canDecimales = canDecimalesImporte
                End If

                ' Conversion de Moneda del Ajuste
                If codMonedaAjuste <> codMonedaProduccion Then
                    ' Multiplies the production cost by the production rate divided by the
                    ' adjustment rate. For example, cost 10 with production COTIZACION 6.96 and
                    ' adjustment COTIZACION 6.86 gives 10 × 6.96 / 6.86 ≈ 10.1458.
                    costoPromedio = CDec(vFila("COSTO")) * CDec(vFila("COTIZACION") / CDec(dtDetalle.Rows(0).Item("COTIZACION")))
                Else
                    costoPromedio = vFila("COSTO")
                End If

                ' Nothing is written when the stored adjustment cost already equals the computed
                ' one, so rerunning over unchanged data sends no updates.
                If costoPromedioAjuste <> costoPromedio Then
                    pCostoPromedio = CStr(costoPromedio)
                    ' The value is formatted with the shared formato pattern, and the next line
                    ' turns any comma into a period so the SQL numeric literal parses under a
                    ' culture that uses a comma as the decimal separator.
                    pCostoPromedio = CDec(pCostoPromedio).ToString(formato)
                    pCostoPromedio = pCostoPromedio.Replace(",", ".")
                    ' Actualizar el Costo Promedio del Ajuste 
                    ser.Abrir(cnn)
                    cmd.Connection = cnn
                    sql = ""
                    sql = " UPDATE AJUSTEDETALLE SET COSTOPROMEDIO = " & pCostoPromedio & vbCrLf _
                        & "       WHERE CODAJUSTE = " & codNroAjuste & vbCrLf _
                        & "       AND CODPRODUCTO = " & codProducto
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                    ' Actualizar el Total del Ajuste
                    sql = ""
                    ' The total is rebuilt from every line of the adjustment, not only this
                    ' product's line. For example, lines of 2 × 10.1458 and 3 × 4 give 32.2916,
                    ' which becomes 32 when canDecimales is 0.
                    sql = " UPDATE AJUSTE " & vbCrLf _
                        & "       SET TOTALCOSTOAJUSTE = ROUND((SELECT SUM(AD.COSTOPROMEDIO * AD.CANTIDADAJUSTE)" & _
                                                                " FROM AJUSTEDETALLE AD" & _
                                                                " WHERE AD.CODAJUSTE = " & codNroAjuste & "), " & canDecimales & ") " & vbCrLf _
                        & "       WHERE CODAJUSTE = " & codNroAjuste
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    ser.Cerrar(cnn)
                End If
            Next
            Return True
        Catch ex As Exception
            ' The message box is the only error report; callers see just the False result.
            MsgBox("Error" & vbCrLf & ex.Message)
            Return False
        Finally
            ' Closes the connection again in case an exception left it open partway through the
            ' loop.
            ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Propagates production cost to slaughterhouse transfers, limited to production detail lines
    ''' for the product codPollo. For each linked transfer it rewrites the transfer line and the
    ''' matching slaughterhouse intake row when their cost differs. It then always upserts
    ''' COSTOPROMEDIO for both the origin and the destination branch on the transfer date, stamping
    ''' those rows with codUsuario and codEmpresa. condiciones must be empty or start with AND.
    ''' Errors are shown in a message box and return False.
    ''' </summary>
    Public Function ActualizarCostoPromedioTransferenciaMatadero(ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal codPollo As Long, ByVal condiciones As String, ByVal canDecimalesImporte As Integer) As Boolean
        ' Variables 
        Dim dtLista, dtDetalle As DataTable
        Dim codProducto As Long
        Dim despProducto As String
        Dim fechaProduccion, fechaTransferencia As String
        Dim nroTransferencia As Long
        Dim codNroTransferencia As Long
        Dim codMonedaProduccion, codMonedaTransferencia As Long
        Dim cotizacionProduccion, cotizacionTransferencia As Decimal
        Dim cantidadProduccion, cantidadTransferencia As Decimal
        Dim costoPromedioProduccion, costoPromedioTransferencia As Decimal
        Dim decimales As Integer
        Dim canDecimales As Integer
        Dim costoPromedio As Decimal
        Dim pCostoPromedio As String
        Dim CodMonedaKilo As Integer

        dtLista = New DataTable("PRODUCCION")
        dtDetalle = New DataTable("TRANSFERENCIA")

        Try

            ' Recuperando las Producciones con Transferencias 
            sql = ""
            ' Same production selection as the adjustment routine, with an added filter on
            ' codPollo, ordered so that each transfer is handled in production date order.
            sql = " SELECT PPD.CODPRODUCTO AS CODPRODUCTO, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, " & vbCrLf _
                & "       PP.FECHAINICIO AS FECHA, PPD.COSTO AS COSTO,  PPD.CODTRANSFERENCIA AS CODTRANSFERENCIA, " & vbCrLf _
                & "       PP.CODMONEDA AS CODMONEDAPRODUCCION, PP.COTIZACION1 AS COTIZACION " & vbCrLf _
                & "       FROM PRODUCCIONPOLLO PP " & vbCrLf _
                & "       INNER JOIN PRODUCCIONPOLLODETALLE PPD ON PPD.CODPRODUCCION = PP.CODPRODUCCION " & vbCrLf _
                & "       INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = PPD.CODPRODUCTO " & vbCrLf _
                & "       WHERE PPD.CODTRANSFERENCIA IS NOT NULL " & vbCrLf _
                & "       AND PPD.CODPRODUCTO = " & codPollo & " " & vbCrLf _
                & condiciones _
                & "       ORDER BY P.CODPRODUCTO, PP.FECHAINICIO, PP.CODPRODUCCION "
            ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' Zero disables the timeout for this command and for every later command that reuses
            ' the shared cmd.
            cmd.CommandTimeout = 0
            da = New SqlClient.SqlDataAdapter(cmd)
            da.Fill(dtLista)
            ser.Cerrar(cnn)

            ' Recorriendo las Produciones con Transferencias 
            For Each vFila As DataRow In dtLista.Rows
                ' Variables 
                codProducto = vFila("CODPRODUCTO")
                despProducto = vFila("DESPRODUCTO")
                fechaProduccion = vFila("FECHA")
                codMonedaProduccion = vFila("CODMONEDAPRODUCCION")
                cotizacionProduccion = vFila("COTIZACION")

                ' Recuperando Transferencias 
                sql = ""
                ' Header columns come from TRANFERENCIA and line columns from
                ' TRANSFERENCIASDETALLE, with the table and column names spelled as the schema has
                ' them. Only row 0 of the result is used.
                sql = " SELECT T.CODSUCURSAL, T.SUCURSALDESTINO, T.FECHATRANSFERENCIA, T.NUMTRANSFERENCIA, T.CODTRANSFERENCIA, TD.CANTIDADTRANFERENCIA AS CANTIDAD, " & vbCrLf _
                    & "       TD.COSTOPROMEDIO AS COSTO, T.CODMONEDA AS CODMONEDATRANSFERENCIA, T.COTIZACION1 AS COTIZACION " & vbCrLf _
                    & "       FROM TRANFERENCIA T INNER JOIN TRANSFERENCIASDETALLE TD ON T.CODTRANSFERENCIA = TD.CODTRANSFERENCIA " & vbCrLf _
                    & "       WHERE TD.CODPRODUCTO = " & codProducto & vbCrLf _
                    & "       AND T.CODTRANSFERENCIA = " & vFila("CODTRANSFERENCIA") & " "
                ser.Abrir(cnn)
                cmd.Connection = cnn
                cmd.CommandText = sql
                da = New SqlClient.SqlDataAdapter(cmd)
                ' Cleared so that Rows(0) always refers to the current transfer rather than to
                ' rows left from an earlier iteration.
                dtDetalle.Clear()
                da.Fill(dtDetalle)
                ser.Cerrar(cnn)
                ' Expects a matching transfer line; if there is none, this access throws and the
                ' whole method returns False.
                codNroTransferencia = dtDetalle.Rows(0).Item("CODTRANSFERENCIA")
                cantidadTransferencia = dtDetalle.Rows(0).Item("CANTIDAD")
                costoPromedioTransferencia = dtDetalle.Rows(0).Item("COSTO")
                codMonedaTransferencia = dtDetalle.Rows(0).Item("CODMONEDATRANSFERENCIA")
                cotizacionTransferencia = dtDetalle.Rows(0).Item("COTIZACION")

                decimales = Descripcion_Tabla("DECIMALES", "MONEDA", "CODMONEDA", codMonedaTransferencia, codEmpresa)
                If decimales = 0 Then
                    canDecimales = 0
                Else
                    canDecimales = canDecimalesImporte
                End If

                ' Conversion de Moneda de la Transferencia
                If codMonedaTransferencia <> codMonedaProduccion Then
                    ' Same rescaling as for adjustments: production cost × production rate /
                    ' transfer rate. For example, 10 × 6.96 / 6.86 ≈ 10.1458.
                    costoPromedio = CDec(vFila("COSTO")) * CDec(vFila("COTIZACION") / CDec(dtDetalle.Rows(0).Item("COTIZACION")))
                Else
                    costoPromedio = vFila("COSTO")
                End If
                ' The literal is built before the If because the branch upserts below need it even
                ' when the transfer line is already up to date. The comma is replaced by a period
                ' so the SQL numeric literal parses.
                pCostoPromedio = CStr(costoPromedio)
                pCostoPromedio = CDec(pCostoPromedio).ToString(formato)
                pCostoPromedio = pCostoPromedio.Replace(",", ".")

                ' When the costs are equal, the transfer line and the intake row are left
                ' untouched, but the COSTOPROMEDIO upserts below still run.
                If costoPromedioTransferencia <> costoPromedio Then
                    ' Actualizar el Costo Promedio de las Transferencias 
                    ser.Abrir(cnn)
                    cmd.Connection = cnn
                    sql = ""
                    sql = " UPDATE TRANSFERENCIASDETALLE SET COSTOPROMEDIO = " & pCostoPromedio & vbCrLf _
                        & "       WHERE CODTRANSFERENCIA = " & codNroTransferencia & vbCrLf _
                        & "       AND CODPRODUCTO = " & codProducto
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                    ' Actualizar el Costo de Ingreso del Matadero 
                    sql = ""
                    ' The slaughterhouse intake rows for the same transfer and product receive the
                    ' same cost, which keeps them equal to the transfer line.
                    sql = " UPDATE PRODUCCIONMATADEROINGRESO SET COSTO = " & pCostoPromedio & vbCrLf _
                        & "       WHERE CODTRANSFERENCIA = " & codNroTransferencia & vbCrLf _
                        & "       AND CODPRODUCTO = " & codProducto
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    ser.Cerrar(cnn)
                End If

                ' Actualizar el Costo Promedio de las Sucursales
                ser.Abrir(cnn)
                cmd.Connection = cnn
                ' Upserts the origin branch row keyed by product, transfer date and branch. The
                ' date is inserted as the row value's text and converted by CAST on the server.
                sql = " IF EXISTS (SELECT CODPRODUCTO FROM COSTOPROMEDIO " & vbCrLf _
                    & " WHERE CODPRODUCTO = " & codProducto & " AND " & vbCrLf _
                    & " FECHA = CAST('" & dtDetalle.Rows(0).Item("FECHATRANSFERENCIA") & "' AS DATETIME) " & vbCrLf _
                    & " AND CODSUCURSAL = " & dtDetalle.Rows(0).Item("CODSUCURSAL") & ") " & vbCrLf _
                    & " BEGIN " & vbCrLf _
                    & "   UPDATE COSTOPROMEDIO SET COSTOPROMEDIO = " & pCostoPromedio & " " & vbCrLf _
                    & "   WHERE CODPRODUCTO = " & codProducto & " " & vbCrLf _
                    & "   AND FECHA = CAST('" & dtDetalle.Rows(0).Item("FECHATRANSFERENCIA") & "' AS DATETIME) " & vbCrLf _
                    & "   AND CODSUCURSAL = " & dtDetalle.Rows(0).Item("CODSUCURSAL") & " " & vbCrLf _
                    & " END " & vbCrLf _
                    & " ELSE " & vbCrLf _
                    & " BEGIN " & vbCrLf _
                    & "   INSERT COSTOPROMEDIO (CODPRODUCTO, FECHA, CODSUCURSAL, COSTOPROMEDIO, CODUSUARIO, CODEMPRESA, FECGRA) " & vbCrLf _
                    & "   VALUES(" & codProducto & ", '" & dtDetalle.Rows(0).Item("FECHATRANSFERENCIA") & "', " & vbCrLf _
                    & "   " & dtDetalle.Rows(0).Item("CODSUCURSAL") & ", " & pCostoPromedio & ", " & codUsuario & ", " & codEmpresa & ", GETDATE()) " & vbCrLf _
                    & " END "
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                ' Repeats the upsert for the destination branch. Different branches end up with
                ' two rows holding the same cost; if origin and destination are the same branch,
                ' the second statement just updates the row the first one wrote.
                sql = " IF EXISTS (SELECT CODPRODUCTO FROM COSTOPROMEDIO " & vbCrLf _
                    & " WHERE CODPRODUCTO = " & codProducto & " AND " & vbCrLf _
                    & " FECHA = CAST('" & dtDetalle.Rows(0).Item("FECHATRANSFERENCIA") & "' AS DATETIME) " & vbCrLf _
                    & " AND CODSUCURSAL = " & dtDetalle.Rows(0).Item("SUCURSALDESTINO") & ") " & vbCrLf _
                    & " BEGIN " & vbCrLf _
                    & "   UPDATE COSTOPROMEDIO SET COSTOPROMEDIO = " & pCostoPromedio & " " & vbCrLf _
                    & "   WHERE CODPRODUCTO = " & codProducto & " " & vbCrLf _
                    & "   AND FECHA = CAST('" & dtDetalle.Rows(0).Item("FECHATRANSFERENCIA") & "' AS DATETIME) " & vbCrLf _
                    & "   AND CODSUCURSAL = " & dtDetalle.Rows(0).Item("SUCURSALDESTINO") & " " & vbCrLf _
                    & " END " & vbCrLf _
                    & " ELSE " & vbCrLf _
                    & " BEGIN " & vbCrLf _
                    & "   INSERT COSTOPROMEDIO (CODPRODUCTO, FECHA, CODSUCURSAL, COSTOPROMEDIO, CODUSUARIO, CODEMPRESA, FECGRA) " & vbCrLf _
                    & "   VALUES(" & codProducto & ", '" & dtDetalle.Rows(0).Item("FECHATRANSFERENCIA") & "', " & vbCrLf _
                    & "   " & dtDetalle.Rows(0).Item("SUCURSALDESTINO") & ", " & pCostoPromedio & ", " & codUsuario & ", " & codEmpresa & ", GETDATE()) " & vbCrLf _
                    & " END "
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                ' Closed at the end of every iteration and reopened at the start of the next one.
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

End Class
