Imports System.Data.SqlClient

Partial Public Class Funcion
    ''' <summary>
    ''' Returns the stock of one product in one company, summed over every branch row in
    ''' PRODUCTOSUCURSAL, or over just one branch when codSucursal is not 0. With an empty
    ''' desdeFecha the result is STOCKINICIAL plus the net movements after PS.ULTIMOINVENTARIO. With
    ''' a date given, it is only the net movement after that date, up to Hastafecha. CODPOLLO and
    ''' CODPOLLITO get their own transfer terms, because the other terms would not count these two
    ''' products correctly.
    ''' </summary>
    Public Function CalcularStockDesdeFecha(ByVal codProducto As Int64, ByVal desdeFecha As String, ByVal Hastafecha As String, ByVal codEmpresa As Int64, ByVal CODPOLLITO As Int64, ByVal CODPOLLO As Int64, Optional ByVal codSucursal As Int64 = 0) As Decimal
        'FUNCION PARA CALCULAR EL STOCK DESDE UNA FECHA HASTA UNA FECHA
        Dim canStockDesdeFechaHastaFecha As Decimal = 0.0
        Dim consultaInicio As String
        Dim fechaDesdeValor As String = ""
        ' The start of the range is chosen here. An empty desdeFecha means counting from the
        ' branch's last inventory and including its initial stock. A given date means counting
        ' movements only, with no base stock added.
        If desdeFecha = "" Then
            ' This text is pasted right after each movement's date column in the query below,
            ' giving for example "C.FECHACOMPRA > PS.ULTIMOINVENTARIO". Because the comparison is
            ' strict, movements dated on the start date itself are left out.
            desdeFecha = " > PS.ULTIMOINVENTARIO"
            ' The base stock column is added only in the inventory-date form. The trailing "+"
            ' joins it to the purchases term that follows.
            consultaInicio = " SELECT PS.STOCKINICIAL + "
        Else
            fechaDesdeValor = desdeFecha
            ' The start date goes in as a parameter and is cast on the server. This means its text
            ' is read according to the server session's date format, not the client's.
            desdeFecha = " > CAST(@FECHADESDEVALOR AS DATETIME)"
            consultaInicio = " SELECT "
        End If
        Try
            ' cnn, cmd, sql and dr are not locals of this method. The connection is opened here
            ' and closed in the Finally block, whatever path the method takes to return.
            ser.Abrir(cnn)
            cmd = New SqlClient.SqlCommand
            cmd.Connection = cnn
            ' In ADO.NET a CommandTimeout of 0 removes the time limit, so a long correlated query
            ' is never cut off by the client.
            cmd.CommandTimeout = 0
            ' Both parameters are added in both branches. In the inventory-date form the SQL never
            ' references @FECHADESDEVALOR.
            cmd.Parameters.AddWithValue("@FECHADESDEVALOR", fechaDesdeValor)
            cmd.Parameters.AddWithValue("@FECHAHASTAVALOR", If(Hastafecha, ""))
            ' The query returns one row per PRODUCTOSUCURSAL row of the product within the
            ' company. Each row's CANTIDADCALCULADA is built from correlated subqueries tied to
            ' PS.CODSUCURSAL and PS.CODPRODUCTO. Every subquery is wrapped in ISNULL(...,0), so a
            ' movement type with no rows adds zero instead of turning the whole sum NULL.
            sql = ""
            ' Signs of the terms: purchases +, sales with ESTADO = 0 −, adjustments of type 1 +,
            ' adjustments of type 0 −, outgoing transfers −, incoming transfers by destination
            ' branch +, sales returns +, purchase returns −, raw material used by production
            ' orders −, production entries +, then the poultry, slaughterhouse and
            ' derived-production terms. For example, STOCKINICIAL 100 with purchases 50, sales 30
            ' and a positive adjustment of 5 gives 100 + 50 − 30 + 5 = 125. For CODPOLLO, the "+"
            ' transfer term equals the outgoing-transfer term, so outgoing transfers never lower
            ' its stock. For CODPOLLITO, outgoing transfers of CODPOLLO from the same branch are
            ' subtracted.
            sql = " DECLARE	@EMPRESA NUMERIC(9,0), " _
                & "               @CODPRODUCTO NUMERIC(18), " _
                & "               @FECHAHASTA DATETIME " _
                & "       SET     @EMPRESA = " & (codEmpresa) _
                & "       SET     @CODPRODUCTO = " & (codProducto) _
                & "       SET     @FECHAHASTA = CAST(@FECHAHASTAVALOR AS DATETIME) " _
                & consultaInicio _
                & " /*COMPRA*/ " _
                & " ISNULL((SELECT SUM(CD.CANTIDADCOMPRA) " _
                & " FROM COMPRAS C INNER JOIN COMPRASDETALLE CD ON C.CODCOMPRA = CD.CODCOMPRA " _
                & " WHERE C.CODSUCURSAL = PS.CODSUCURSAL " _
                & " AND CD.CODPRODUCTO = PS.CODPRODUCTO " _
                & " AND C.FECHACOMPRA " & (desdeFecha) & " " _
                & " AND C.FECHACOMPRA <= @FECHAHASTA), 0) " _
                & " - " _
                & " /*VENTAS*/ " _
                & " ISNULL((SELECT SUM(VD.CANTIDADVENTA) " _
                & " FROM VENTAS V INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " _
                & " WHERE V.CODSUCURSAL = PS.CODSUCURSAL " _
                & " AND VD.CODPRODUCTO = PS.CODPRODUCTO " _
                & " AND V.ESTADO = 0 " _
                & " AND V.FECHAVENTA " & (desdeFecha) & " " _
                & " AND V.FECHAVENTA <= @FECHAHASTA), 0) " _
                & " + " _
                & " /*AJUSTE POSITIVO*/ " _
                & " ISNULL((SELECT SUM(AD.CANTIDADAJUSTE) " _
                & " FROM AJUSTE A INNER JOIN AJUSTEDETALLE AD ON AD.CODAJUSTE = A.CODAJUSTE " _
                & " WHERE A.CODSUCURSAL = PS.CODSUCURSAL " _
                & " AND AD.CODPRODUCTO = PS.CODPRODUCTO " _
                & " AND A.TIPOAJUSTE = 1 " _
                & " AND A.FECHAAJUSTE " & (desdeFecha) & " " _
                & " AND A.FECHAAJUSTE <= @FECHAHASTA), 0) " _
                & " - " _
                & " /*AJUSTE NEGATIVO*/ " _
                & " ISNULL((SELECT SUM(AD.CANTIDADAJUSTE) " _
                & " FROM AJUSTE A INNER JOIN AJUSTEDETALLE AD ON AD.CODAJUSTE = A.CODAJUSTE " _
                & " WHERE A.CODSUCURSAL = PS.CODSUCURSAL " _
                & " AND AD.CODPRODUCTO = PS.CODPRODUCTO " _
                & " AND A.TIPOAJUSTE = 0 " _
                & " AND A.FECHAAJUSTE " & (desdeFecha) & " " _
                & " AND A.FECHAAJUSTE <= @FECHAHASTA), 0) " _
                & " - " _
                & " /*TRANSFERENCIA DE SALIDA*/ " _
                & " ISNULL((SELECT SUM(TD.CANTIDADTRANFERENCIA) " _
                & " FROM TRANFERENCIA T INNER JOIN TRANSFERENCIASDETALLE TD ON TD.CODTRANSFERENCIA = T.CODTRANSFERENCIA " _
                & " WHERE T.CODSUCURSAL = PS.CODSUCURSAL " _
                & " AND TD.CODPRODUCTO = PS.CODPRODUCTO " _
                & " AND T.FECHATRANSFERENCIA " & (desdeFecha) & " " _
                & " AND T.FECHATRANSFERENCIA <= @FECHAHASTA), 0) " _
                & " + " _
                & " /*TRANSFERENCIA DE ENTRADA*/ " _
                & " ISNULL((SELECT SUM(TD.CANTIDADTRANFERENCIA) " _
                & " FROM TRANFERENCIA T INNER JOIN TRANSFERENCIASDETALLE TD ON TD.CODTRANSFERENCIA = T.CODTRANSFERENCIA " _
                & " WHERE T.SUCURSALDESTINO = PS.CODSUCURSAL " _
                & " AND TD.CODPRODUCTO = PS.CODPRODUCTO " _
                & " AND T.FECHATRANSFERENCIA " & (desdeFecha) & " " _
                & " AND T.FECHATRANSFERENCIA <= @FECHAHASTA), 0) " _
                & " + " _
                & " /*DEVOLUCION DE VENTA*/ " _
                & " ISNULL((SELECT SUM(DD.CANTIDADDEVUELTA) " _
                & " FROM DEVOLUCION D INNER JOIN DEVOLUCIONDETALLE DD ON DD.CODDEVOLUCION = D.CODDEVOLUCION " _
                & " WHERE D.CODSUCURSAL = PS.CODSUCURSAL " _
                & " AND DD.CODPRODUCTO = PS.CODPRODUCTO " _
                & " AND D.FECHADEVOLUCION " & (desdeFecha) & " " _
                & " AND D.FECHADEVOLUCION <= @FECHAHASTA), 0) " _
                & " - " _
                & " /*DEVOLUCION DE COMPRA*/ " _
                & " ISNULL((SELECT SUM(DD.CANTIDADDEVUELTA) " _
                & " FROM DEVOLUCIONCOMPRA D INNER JOIN DEVOLUCIONCOMPRADETALLE DD ON DD.CODDEVOLUCION = D.CODDEVOLUCION " _
                & " WHERE D.CODSUCURSAL = PS.CODSUCURSAL " _
                & " AND DD.CODPRODUCTO = PS.CODPRODUCTO " _
                & " AND D.FECHADEVOLUCION " & (desdeFecha) & " " _
                & " AND D.FECHADEVOLUCION <= @FECHAHASTA), 0) " _
                & " - " _
                & " /*ORDEN PRODUCCION*/ " _
                & " ISNULL((SELECT SUM(OPM.CANTIDAD) " _
                & " FROM ORDENPRODUCCION OP " _
                & " INNER JOIN ORDENPRODUCCIONDETALLE OPD ON OPD.CODORDENPRODUCCION = OP.CODORDENPRODUCCION " _
                & " INNER JOIN ORDENPRODUCCIONMATERIAPRIMA OPM ON OPD.CODORDENPRODUCCION = OPM.CODORDENPRODUCCION " _
                & " AND OPD.CODPRODUCTO = OPM.CODPRODUCTO " _
                & " WHERE OPM.CODSUCURSAL = PS.CODSUCURSAL " _
                & " AND OPM.CODPRODUCTOMATERIAPRIMA = PS.CODPRODUCTO " _
                & " AND OP.FECHAOP " & (desdeFecha) & " " _
                & " AND OP.FECHAOP <= @FECHAHASTA), 0) " _
                & " + " _
                & " /*INGRESO DE PRODUCCION*/ " _
                & " ISNULL((SELECT SUM(IPD.CANTIDAD) " _
                & " FROM PRODUCCIONINGRESOPRODUCTO IP INNER JOIN PRODUCCIONINGRESOPRODUCTODET IPD ON IP.CODINGRESOPROTER = IPD.CODINGRESOPROTER " _
                & " WHERE IP.CODSUCURSAL = PS.CODSUCURSAL " _
                & " AND IPD.CODPRODUCTO = PS.CODPRODUCTO " _
                & " AND IP.FECHACOMPROBANTE " & (desdeFecha) & " " _
                & " AND IP.FECHACOMPROBANTE <= @FECHAHASTA), 0) " _
                & " - " _
                & " /*PRODUCCION DE POLLITOS*/ " _
                & " ISNULL((SELECT SUM(PPD.CANTIDAD) " _
                & " FROM PRODUCCIONPOLLODETALLE PPD INNER JOIN PRODUCCIONPOLLO PP ON PP.CODPRODUCCION = PPD.CODPRODUCCION " _
                & " WHERE PP.CODSUCURSAL = PS.CODSUCURSAL " _
                & " AND PPD.CODPRODUCTO = PS.CODPRODUCTO " _
                & " AND PPD.CODPRODUCTO NOT IN(" & (CODPOLLITO) & ", " & (CODPOLLO) & ") " _
                & " AND PPD.FECHA " & (desdeFecha) & " " _
                & " AND PPD.FECHA <= @FECHAHASTA), 0) " _
                & " + " _
                & " /*PREPARACION PARA TRANSFERENCIA EN PRODUCCION DE POLLOS*/ " _
                & " ISNULL((SELECT SUM(TD.CANTIDADTRANFERENCIA) " _
                & " FROM TRANFERENCIA T INNER JOIN TRANSFERENCIASDETALLE TD ON TD.CODTRANSFERENCIA = T.CODTRANSFERENCIA " _
                & " WHERE T.CODSUCURSAL = PS.CODSUCURSAL " _
                & " AND TD.CODPRODUCTO = PS.CODPRODUCTO " _
                & " AND PS.CODPRODUCTO = " & (CODPOLLO) & " " _
                & " AND T.FECHATRANSFERENCIA " & (desdeFecha) & " " _
                & " AND T.FECHATRANSFERENCIA <= @FECHAHASTA), 0) " _
                & " - " _
                & " /*PREPARACION PARA TRANSFERENCIA EN PRODUCCION DE POLLITOS*/ " _
                & " ISNULL((SELECT SUM(TD.CANTIDADTRANFERENCIA) " _
                & " FROM TRANFERENCIA T INNER JOIN TRANSFERENCIASDETALLE TD ON TD.CODTRANSFERENCIA = T.CODTRANSFERENCIA " _
                & " WHERE T.CODSUCURSAL = PS.CODSUCURSAL " _
                & " AND PS.CODPRODUCTO = " & (CODPOLLITO) & " " _
                & " AND TD.CODPRODUCTO = " & (CODPOLLO) & " " _
                & " AND T.FECHATRANSFERENCIA " & (desdeFecha) & " " _
                & " AND T.FECHATRANSFERENCIA <= @FECHAHASTA), 0) " _
                & " - " _
                & " /*PRODUCCION DEL MATADERO - COMPRA DE PRODUCTOS*/ " _
                & " ISNULL((SELECT SUM(PMI.PESO) " _
                & " FROM PRODUCCIONMATADERO PM INNER JOIN PRODUCCIONMATADEROINGRESO PMI ON PM.CODPRODUCCION = PMI.CODPRODUCCION " _
                & " INNER JOIN COMPRAS C ON C.CODCOMPRA = PMI.CODCOMPRA " _
                & " WHERE C.CODSUCURSAL = PS.CODSUCURSAL " _
                & " AND PMI.CODPRODUCTO = PS.CODPRODUCTO " _
                & " AND PMI.CODCOMPRA IS NOT NULL " _
                & " AND PM.FECHAPRODUCCION " & (desdeFecha) & " " _
                & " AND PM.FECHAPRODUCCION <= @FECHAHASTA), 0)  " _
                & " - " _
                & " /*PRODUCCION DEL MATADERO - TRANSFERENCIA DE PRODUCTOS*/ " _
                & " ISNULL((SELECT SUM(PMI.CANTIDAD) " _
                & " FROM PRODUCCIONMATADERO PM INNER JOIN PRODUCCIONMATADEROINGRESO PMI ON PM.CODPRODUCCION = PMI.CODPRODUCCION " _
                & " INNER JOIN TRANFERENCIA TR ON TR.CODTRANSFERENCIA = PMI.CODTRANSFERENCIA " _
                & " WHERE TR.SUCURSALDESTINO = PS.CODSUCURSAL " _
                & " AND PMI.CODPRODUCTO = PS.CODPRODUCTO " _
                & " AND PMI.CODTRANSFERENCIA IS NOT NULL " _
                & " AND PM.FECHAPRODUCCION " & (desdeFecha) & " " _
                & " AND PM.FECHAPRODUCCION <= @FECHAHASTA), 0) " _
                & " + " _
                & " /*PRODUCCION DEL MATADERO - SALIDA*/ " _
                & " ISNULL((SELECT SUM(PMS.CANTIDAD) " _
                & " FROM PRODUCCIONMATADERO PM INNER JOIN PRODUCCIONMATADEROSALIDA PMS ON PM.CODPRODUCCION = PMS.CODPRODUCCION " _
                & " WHERE PM.CODSUCURSAL = PS.CODSUCURSAL " _
                & " AND PMS.CODPRODUCTO = PS.CODPRODUCTO " _
                & " AND PM.FECHAPRODUCCION " & (desdeFecha) & " " _
                & " AND PM.FECHAPRODUCCION <= @FECHAHASTA), 0) " _
                & " - " _
                & " /*ORDEN PRODUCCION*/ " _
                & " ISNULL((SELECT SUM(OPM.CANTIDAD) " _
                & " FROM ORDENPRODUCCIONDERIVADO OP " _
                & " INNER JOIN ORDENPRODUCCIONDERIVADODETALLE OPD ON OPD.CODORDENPRODUCCION = OP.CODORDENPRODUCCION " _
                & " INNER JOIN ORDENPRODUCCIONDERIVADOMATERIAPRIMA OPM ON OPD.CODORDENPRODUCCION = OPM.CODORDENPRODUCCION " _
                & " AND OPD.CODPRODUCTO = OPM.CODPRODUCTO " _
                & " WHERE OPM.CODSUCURSAL = PS.CODSUCURSAL " _
                & " AND OPM.CODPRODUCTOMATERIAPRIMA = PS.CODPRODUCTO " _
                & " AND OP.FECHAOP " & (desdeFecha) & " " _
                & " AND OP.FECHAOP <= @FECHAHASTA), 0) " _
                & " + " _
                & " /*INGRESO DE PRODUCCION*/ " _
                & " ISNULL((SELECT SUM(IPD.CANTIDAD) " _
                & " FROM PRODUCCIONDERIVADOINGRESOPRODUCTO IP INNER JOIN PRODUCCIONDERIVADOINGRESOPRODUCTODET IPD ON IP.CODINGRESOPROTER = IPD.CODINGRESOPROTER " _
                & " WHERE IP.CODSUCURSAL = PS.CODSUCURSAL " _
                & " AND IPD.CODPRODUCTO = PS.CODPRODUCTO " _
                & " AND IP.FECHACOMPROBANTE " & (desdeFecha) & " " _
                & " AND IP.FECHACOMPROBANTE <= @FECHAHASTA), 0) " _
                & " AS CANTIDADCALCULADA " _
                & " FROM PRODUCTOSUCURSAL PS INNER JOIN SUCURSAL S ON S.CODSUCURSAL = PS.CODSUCURSAL " _
                & " INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = PS.CODPRODUCTO " _
                & " WHERE P.CODEMPRESA = @EMPRESA " _
                & " AND P.CODPRODUCTO = @CODPRODUCTO "
            ' A codSucursal of 0 applies no branch filter, so the rows for every branch of the
            ' product are returned and added together below.
            If codSucursal <> 0 Then
                sql = sql & " AND PS.CODSUCURSAL = " & (codSucursal) & ""
            End If
            cmd.CommandText = sql
            ' dr is a reader held outside this method, and it is read until the last branch row.
            dr = cmd.ExecuteReader
            ' The total is reset before reading, so the value returned on an error before this
            ' point is the initial 0.
            canStockDesdeFechaHastaFecha = 0.0
            If dr.HasRows Then
                Do While dr.Read
                    ' The branch totals are added one by one: for example, rows of 40 and −5
                    ' return 35. The column comes back as Object and is added to the Decimal
                    ' through late binding.
                    canStockDesdeFechaHastaFecha = canStockDesdeFechaHastaFecha + dr("CANTIDADCALCULADA")
                Loop
                dr.Close()
                Return canStockDesdeFechaHastaFecha
            Else
                Return canStockDesdeFechaHastaFecha
            End If


        Catch ex As Exception
            ' Any failure is only shown in a message box. The running total at that moment is
            ' still returned, so callers receive a number on both the success path and the failure
            ' path.
            MsgBox("Error" & vbNewLine & ex.Message)
            Return canStockDesdeFechaHastaFecha
        Finally
            ' The Finally block also runs after the Return statements above, so the connection is
            ' closed on every exit.
            ser.Cerrar(cnn)
        End Try

    End Function

    ''' <summary>
    ''' Loads the adjustment lines selected by the fixed filters plus the caller's conditions, and
    ''' processes them ordered by product, date and adjustment. For each line it looks up the
    ''' product's cost as of the adjustment date and writes that cost into
    ''' AJUSTEDETALLE.COSTOPROMEDIO. It then recomputes the parent AJUSTE.TOTALCOSTOAJUSTE. It
    ''' returns True once every row is processed and False after the first error.
    ''' </summary>
    Public Function ActualizarCostoPromedioAjustePositivoNegativo(ByVal codUsuario As Int64, ByVal codEmpresa As Int64, ByVal CODPOLLITO As Int64, ByVal CODPOLLO As Int64, ByVal condiciones As String) As Boolean
        Dim dttAjustes As New DataTable("AJUSTES")
        Try
            sql = ""
            ' Every occurrence of "FECHA" in condiciones becomes "FECHAAJUSTE", and the result is
            ' appended unchanged after the fixed WHERE clauses. The caller must therefore write
            ' conditions that begin with AND and refer to the column as FECHA. For example, " AND
            ' FECHA >= ..." turns into " AND FECHAAJUSTE >= ...", while text already saying
            ' FECHAAJUSTE would become FECHAAJUSTEAJUSTE.
            sql = " DECLARE @CODPOLLO AS NUMERIC(9), " & vbCrLf _
                & "               @CODPOLLITO AS NUMERIC(9) " & vbCrLf _
                & "       SET	    @CODPOLLITO = " & (CODPOLLITO) & " " & vbCrLf _
                & "       SET	    @CODPOLLO = " & (CODPOLLO) & " " & vbCrLf _
                & "       SELECT A.CODSUCURSAL AS SUCURSAL, AD.CODPRODUCTO AS CODPRODUCTO, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, " & vbCrLf _
                & "       A.FECHAAJUSTE AS FECHA, A.CODAJUSTE, RTRIM(T.NUMTIPOCOMPRO) AS COMPROBANTE, RTRIM(A.NUMAJUSTE) AS NUMAJUSTE, " & vbCrLf _
                & "       AD.CANTIDADAJUSTE AS CANTIDADAJUSTEDA, AD.COSTOPROMEDIO AS COSTOAJUSTE, " & vbCrLf _
                & "       A.CODMONEDA AS CODMONEDAAJUSTE, P.CODMONEDA AS CODMONEDAPRODUCTO, A.COTIZACION1 AS COTIZACION, " & vbCrLf _
                & "      /* (SELECT ISNULL(MAX(PFD.CODPRODUCTO), 0) " & vbCrLf _
                & "       FROM PRODUCCIONDERIVADOFORMULA PF INNER JOIN PRODUCCIONDERIVADOFORMULADETALLE PFD ON PFD.CODFORMULA = PF.CODFORMULA " & vbCrLf _
                & "       WHERE PF.ESTADO = 1 AND PF.CODPRODUCTO = P.CODPRODUCTO) */ 0 AS CODPRODUCTOFORMULA " & vbCrLf _
                & "       FROM AJUSTE A INNER JOIN TIPOCOMPROBANTE T ON T.CODCOMPROBANTE = A.CODCOMPROBANTE " & vbCrLf _
                & "       INNER JOIN AJUSTEDETALLE AD ON AD.CODAJUSTE = A.CODAJUSTE " & vbCrLf _
                & "       INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = AD.CODPRODUCTO " & vbCrLf _
                & "       WHERE P.CODPRODUCTO NOT IN (@CODPOLLITO, @CODPOLLO) " & vbCrLf _
                & "       AND P.ACTUALIZARSTOCK = 1 " & vbCrLf _
                & "       AND A.FECHAAJUSTE > CAST('31/12/2007' AS DATETIME) " & vbCrLf _
                & (condiciones.Replace("FECHA", "FECHAAJUSTE")) _
                & "       ORDER BY P.CODPRODUCTO, A.FECHAAJUSTE, A.CODAJUSTE "

            ' The connection is opened only for the fill and closed again before the loop. Each
            ' row then opens and closes it again around its own two updates.
            ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = (sql)
            cmd.CommandTimeout = 0
            da = New SqlClient.SqlDataAdapter(cmd)
            ' All selected lines are loaded into memory first. The loop below therefore updates
            ' the same tables it read from without disturbing the row set it walks.
            da.Fill(dttAjustes)
            ser.Cerrar(cnn)

            Dim rowIndex As Integer
            Dim codProd As Int64
            Dim codProd_Formula As Int64
            Dim desProd As String
            Dim fechaAjuste As String
            Dim codAjuste As String
            Dim tipoComprobante As String
            Dim numAjuste As String
            Dim codMonedaAjuste As Int64
            Dim codMonedaProducto As Int64
            Dim cotizacion As Decimal
            Dim costoAjuste As Decimal

            ' Each iteration updates one line and then recomputes that adjustment's total. An
            ' adjustment with several lines is re-totalled once per line, and only the total after
            ' its last line reflects every new cost.
            For rowIndex = 0 To dttAjustes.Rows.Count - 1
                codProd = dttAjustes.Rows(rowIndex).Item("CODPRODUCTO")
                codProd_Formula = 0
                desProd = dttAjustes.Rows(rowIndex).Item("DESPRODUCTO")
                ' The date is turned into text in the client's culture format and later pasted
                ' into CAST('...' AS DATETIME). The lookups are correct only if the server reads
                ' that text as the same date.
                fechaAjuste = dttAjustes.Rows(rowIndex).Item("FECHA")
                codAjuste = dttAjustes.Rows(rowIndex).Item("CODAJUSTE")
                tipoComprobante = dttAjustes.Rows(rowIndex).Item("COMPROBANTE")
                numAjuste = dttAjustes.Rows(rowIndex).Item("NUMAJUSTE")
                codMonedaAjuste = dttAjustes.Rows(rowIndex).Item("CODMONEDAAJUSTE")
                codMonedaProducto = dttAjustes.Rows(rowIndex).Item("CODMONEDAPRODUCTO")
                cotizacion = dttAjustes.Rows(rowIndex).Item("COTIZACION")

                If codProd_Formula = 0 Then
                    ' A count of 0 means COSTOPROMEDIO has no row for the product on or before the
                    ' adjustment date, so the cost comes from CalcularCostoAnterior instead. The
                    ' trailing "---" starts a T-SQL line comment, so anything the helper appends
                    ' after the condition on the same line is ignored.
                    If Validar_Tabla("CODPRODUCTO", "COSTOPROMEDIO", "CODPRODUCTO = " & (codProd) & " AND FECHA <= CAST('" & fechaAjuste & "' AS DATETIME) ---", "", "") = 0 Then
                        costoAjuste = CalcularCostoAnterior(codProd, fechaAjuste, 1, 1)
                    Else
                        ' The lookup is done in two steps: first the latest cost date on or before
                        ' the adjustment, formatted dd/mm/yyyy by style 103, and then the
                        ' COSTOPROMEDIO value stored on exactly that date.
                        Dim maxFechaCosto As String = Descripcion_Tabla("CONVERT(VARCHAR(10), MAX(FECHA), 103)", "COSTOPROMEDIO", "CODPRODUCTO = " & (codProd) & " AND FECHA <= CAST('" & fechaAjuste & "' AS DATETIME) ---", "", 0)
                        costoAjuste = Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", "CODPRODUCTO = " & (codProd) & " AND FECHA = CAST('" & maxFechaCosto & "' AS DATETIME) ---", "", 0)
                    End If
                Else
                    If Validar_Tabla("CODPRODUCTO", "COSTOPROMEDIO", "CODPRODUCTO = " & (codProd_Formula) & " AND FECHA <= CAST('" & fechaAjuste & "' AS DATETIME) ---", "", "") = 0 Then
                        costoAjuste = CalcularCostoAnterior(codProd_Formula, fechaAjuste, 1, 1)
                    Else
                        Dim maxFechaCosto As String = Descripcion_Tabla("CONVERT(VARCHAR(10), MAX(FECHA), 103)", "COSTOPROMEDIO", "CODPRODUCTO = " & (codProd_Formula) & " AND FECHA <= CAST('" & fechaAjuste & "' AS DATETIME) ---", "", 0)
                        costoAjuste = Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", "CODPRODUCTO = " & (codProd_Formula) & " AND FECHA = CAST('" & maxFechaCosto & "' AS DATETIME) ---", "", 0)
                    End If
                End If

                ' The cost is rounded to 5 decimals and formatted with formato. Any comma is then
                ' replaced with a dot so the text works as a SQL numeric literal; for example,
                ' "12,5" becomes "12.5".
                Dim costoPromedio As String = CStr(Math.Round(costoAjuste, 5))
                costoPromedio = CDec(costoPromedio).ToString(formato)
                costoPromedio = costoPromedio.Replace(",", ".")


                ser.Abrir(cnn)
                cmd.Connection = cnn
                sql = ""
                ' The new cost is written to every line of this adjustment that has this product,
                ' not to one detail row only.
                sql = " UPDATE AJUSTEDETALLE SET COSTOPROMEDIO = " & (costoPromedio) & vbCrLf _
                    & "       WHERE CODAJUSTE = " & (codAjuste) & vbCrLf _
                    & "       AND CODPRODUCTO = " & (codProd)
                cmd.CommandText = (sql)
                cmd.ExecuteNonQuery()

                sql = ""
                ' The total is recomputed from all lines of the adjustment and rounded to whole
                ' units. For example, lines of 2 × 10.4 and 3 × 5.25 give 20.8 + 15.75 = 36.55,
                ' stored as 37.
                sql = " UPDATE AJUSTE " & vbCrLf _
                    & "       SET TOTALCOSTOAJUSTE = ROUND((SELECT SUM(AD.COSTOPROMEDIO * AD.CANTIDADAJUSTE) FROM AJUSTEDETALLE AD WHERE AD.CODAJUSTE = " & (codAjuste) & "), 0) " & vbCrLf _
                    & "       WHERE CODAJUSTE = " & (codAjuste)
                cmd.CommandText = (sql)
                cmd.ExecuteNonQuery()
                ser.Cerrar(cnn)

            Next

            ' True is reached only after every loaded row has been updated.
            Return True
        Catch ex As Exception
            ' An exception stops the loop at that row. No transaction is used here, so rows
            ' updated before the failure keep their new cost and totals.
            MsgBox("Error" & vbNewLine & ex.Message)
            Return False
        Finally
            ' The connection is closed again here, covering the case where an error left it open
            ' between the two updates of a row.
            ser.Cerrar(cnn)
        End Try
    End Function
End Class
