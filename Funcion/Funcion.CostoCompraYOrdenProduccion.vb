Imports System.Data.SqlClient
Imports BD.ABD
Imports System.Math
Imports System.Convert
Imports VB = Microsoft.VisualBasic
Partial Public Class Funcion

    ''' <summary>
    ''' Recomputes the weighted average cost of each stock-tracked product for each purchase date,
    ''' skipping the product codes CODPOLLITO and CODPOLLO. For each product and date group, it
    ''' blends the stock held before that date with the day's purchases. It writes the new and the
    ''' previous average onto that day's purchase lines, converting them for purchases in another
    ''' currency, then sets PRODUCTOS.COSTOPP and upserts COSTOPROMEDIO. condiciones must refer to
    ''' FECHA, which is renamed to FECHACOMPRA, and must start with AND. Errors are shown in a
    ''' message box and return False.
    ''' </summary>
    Public Function ActualizarCostoPromedioCompra(ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal CODPOLLITO As Long, ByVal CODPOLLO As Long, ByVal condiciones As String) As Boolean
        Dim dtt As New DataTable("COMPRAS")
        Try

            Dim CANTIDADAUX, CBARRA As String
            Dim CODPRODUCTO, CODMONEDA, CODMONEDAAUX As Long
            Dim CANTIDADSTOCK, CANTIDADCOMPRADA, COSTOCOMPRA As Decimal
            Dim COSTOPROMEDIONUEVO, COSTOPROMEDIOPRODUCTO, COSTOPROMEDIOANTERIOR As Decimal
            Dim COSTONUEVO, COSTOPROMEDIONUEVO1 As Decimal
            Dim FECHADOC As String
            Dim CODCOMPRA As Long
            sql = ""

            ' Groups purchase lines by product and purchase date. COSTOCOMPRAMONPRODUCTO converts
            ' each line by its purchase COTIZACION1 and divides by the latest FACTORVENTA of the
            ' product's currency dated on or before the purchase. For example, 10 units at 7 plus
            ' factor 0.5, with COTIZACION1 6.96 and FACTORVENTA 6.96, give 7.5. COTIZACIONFECHA is
            ' that same rate, filtered to CODEMPRESA 1, or 0 when no rate exists.
            sql = " DECLARE @CODPOLLO AS NUMERIC(9), " & vbCrLf & _
                   "              @CODPOLLITO AS NUMERIC(9) " & vbCrLf & _
                   "      SET" & vbTab & "    @CODPOLLITO = " & CODPOLLITO & " " & vbCrLf & _
                   "      SET" & vbTab & "    @CODPOLLO = " & CODPOLLO & " " & vbCrLf & _
                   "      SELECT MAX(C.CODSUCURSAL) AS SUCURSAL, MAX(CD.CODPRODUCTO) AS CODPRODUCTO, MAX(P.CODIGOBARRA) AS CODIGOBARRA, MAX(RTRIM(P.DESPRODUCTO)) AS DESPRODUCTO, " & vbCrLf & _
                   "      MAX(C.FECHACOMPRA) AS FECHA, MAX(C.CODCOMPRA) AS CODCOMPRA, " & vbCrLf & _
                   "      SUM(CD.CANTIDADCOMPRA) AS CANTIDADCOMPRADA, " & vbCrLf & _
                   "(SUM((CD.COSTOUNITARIO + ISNULL(CD.FACTORPROMEDIO, 0)) * CD.CANTIDADCOMPRA) / SUM(CD.CANTIDADCOMPRA)) AS COSTOCOMPRA, " & vbCrLf & _
                   "((SUM((CD.COSTOUNITARIO + ISNULL(CD.FACTORPROMEDIO, 0)) * CD.CANTIDADCOMPRA * C.COTIZACION1) / " & vbCrLf & _
                   "ISNULL((SELECT FACTORVENTA FROM COTIZACION CO WHERE FECHAMOVIMIENTO = (SELECT MAX(FECHAMOVIMIENTO) AS MAXIMO FROM COTIZACION COO " & vbCrLf & _
                   "WHERE(COO.CODMONEDA = max(P.CODMONEDA)) " & vbCrLf & _
                   "AND FECHAMOVIMIENTO <= C.FECHACOMPRA) " & vbCrLf & _
                   "AND CO.CODMONEDA = MAX(P.CODMONEDA)),0))/ SUM(CD.CANTIDADCOMPRA)) AS COSTOCOMPRAMONPRODUCTO, " & vbCrLf & _
                   "      MAX(P.CODMONEDA) AS CODMONEDAPRODUCTO, " & vbCrLf & _
                   "ISNULL((SELECT FACTORVENTA FROM COTIZACION CO WHERE FECHAMOVIMIENTO = (SELECT MAX(FECHAMOVIMIENTO) AS MAXIMO FROM COTIZACION COO " & vbCrLf & _
                   "WHERE(COO.CODMONEDA = max(P.CODMONEDA))" & vbCrLf & _
                   "AND FECHAMOVIMIENTO <= C.FECHACOMPRA) AND CODEMPRESA = 1 " & vbCrLf & _
                   "AND CO.CODMONEDA = MAX(P.CODMONEDA)),0) AS COTIZACIONFECHA " & vbCrLf & _
                   "      FROM COMPRAS C INNER JOIN COMPRASDETALLE CD ON CD.CODCOMPRA = C.CODCOMPRA " & vbCrLf & _
                   "      INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = CD.CODPRODUCTO " & vbCrLf & _
                   "      WHERE P.CODPRODUCTO NOT IN (@CODPOLLITO, @CODPOLLO) " & vbCrLf & _
                   "      AND P.ACTUALIZARSTOCK = 1 " & vbCrLf & _
                    condiciones.Replace("FECHA", "FECHACOMPRA") & vbCrLf & _
                   "      GROUP BY P.CODPRODUCTO, C.FECHACOMPRA        ORDER BY P.CODPRODUCTO, C.FECHACOMPRA "

            ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' Zero means no timeout; the setting persists on the shared cmd for the updates in the
            ' loop.
            cmd.CommandTimeout = 0
            da = New SqlDataAdapter(cmd)
            da.Fill(dtt)
            ser.Cerrar(cnn)

            For i As Integer = 0 To dtt.Rows.Count - 1

                CODPRODUCTO = dtt.Rows(i)("CODPRODUCTO")
                CANTIDADAUX = dtt.Rows(i)("DESPRODUCTO")
                CBARRA = dtt.Rows(i).Item("CODIGOBARRA")
                FECHADOC = dtt.Rows(i).Item("FECHA")
                CODMONEDAAUX = dtt.Rows(i).Item("CODMONEDAPRODUCTO")
                Dim COTIZACIONFECHA As Decimal = dtt.Rows(i).Item("COTIZACIONFECHA")
                CANTIDADCOMPRADA = dtt.Rows(i).Item("CANTIDADCOMPRADA")
                ' Uses the amount already converted to the product's currency; the query's plain
                ' COSTOCOMPRA column is not read.
                COSTOCOMPRA = dtt.Rows(i).Item("COSTOCOMPRAMONPRODUCTO")

                'VERIFICAR STOCK ANTES DE ESA FECHA Y COSTO PROMEDIO TAMBIEN ANTES DE ESA FECHA
                CANTIDADSTOCK = CalcularStockAntesFecha(CODPRODUCTO, FECHADOC, codEmpresa, CODPOLLITO, CODPOLLO, 0)

                If CANTIDADSTOCK < 0 Then
                    'YA SE FUE EN NEGATIVO
                End If

                Dim COD As String

                ' When no COSTOPROMEDIO row exists before this date, the previous average is
                ' derived by CalcularCostoAnterior with currency 1 and rate 1. Otherwise it comes
                ' from the product's most recent earlier COSTOPROMEDIO date. Because rows run
                ' oldest date first per product, that can be the row this loop just wrote for the
                ' product's previous purchase date.
                If Validar_Tabla("CODPRODUCTO", "COSTOPROMEDIO", "CODPRODUCTO = " & CODPRODUCTO & " AND FECHA < CAST('" & FECHADOC & "' AS DATETIME) ---", "", "") = 0 Then
                    COSTOPROMEDIOANTERIOR = CalcularCostoAnterior(CODPRODUCTO, FECHADOC, 1, 1)
                Else
                    'BUSCAR FECHA ULTIMO COSTO PROMEDIO
                    COD = Descripcion_Tabla("CONVERT(VARCHAR(10), MAX(FECHA), 103)", "COSTOPROMEDIO", "CODPRODUCTO = " & CODPRODUCTO & " AND FECHA < CAST('" & FECHADOC & "' AS DATETIME) ---", "", 0)
                    COSTOPROMEDIOANTERIOR = Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", "CODPRODUCTO = " & CODPRODUCTO & " AND FECHA = CAST('" & COD & "' AS DATETIME) ---", "", 0)
                End If

                ' Zero or negative prior stock discards the previous average and takes the day's
                ' purchase cost. Positive stock blends the two by quantity; for example, 100 in
                ' stock at 5 plus 50 bought at 8 gives (500 + 400) / 150 = 6.
                Select Case CANTIDADSTOCK
                    Case 0
                        COSTOPROMEDIONUEVO = COSTOCOMPRA
                    Case Is < 0
                        COSTOPROMEDIONUEVO = COSTOCOMPRA
                    Case Is > 0
                        COSTOPROMEDIONUEVO = Round((CANTIDADSTOCK * COSTOPROMEDIOANTERIOR + (CANTIDADCOMPRADA * COSTOCOMPRA)) / (CANTIDADSTOCK + CANTIDADCOMPRADA), 5)
                End Select

                Dim costopromedio, COSTOPROMEDIOMAESTRO As String

                ' Rounded to 5 places, formatted with formato, and given a period decimal
                ' separator so it can be embedded as a SQL literal.
                costopromedio = Round(COSTOPROMEDIONUEVO, 5)
                costopromedio = CDec(costopromedio).ToString(formato)
                costopromedio = costopromedio.Replace(",", ".")

                ' The pre-purchase average is kept so that every purchase line records both its
                ' before and its after value.
                COSTOPROMEDIOMAESTRO = Round(COSTOPROMEDIOANTERIOR, 5)
                COSTOPROMEDIOMAESTRO = CDec(COSTOPROMEDIOMAESTRO).ToString(formato)
                COSTOPROMEDIOMAESTRO = COSTOPROMEDIOMAESTRO.Replace(",", ".")

                ser.Abrir(cnn)
                cmd.Connection = cnn
                sql = ""
                ' The first UPDATE covers that day's purchases made in the product's currency. The
                ' cursor then visits that day's purchases in any other currency and scales both
                ' values by COTIZACIONFECHA over the purchase's COTIZACION1; for example, 7.5 ×
                ' 6.96 / 6.86 ≈ 7.6093. Str is used for the rate because it always writes a period
                ' as the decimal separator.
                sql = " UPDATE COMPRASDETALLE SET COSTOPROMEDIO = " & costopromedio & ", " & vbCrLf & _
                          "       COSTOPROMEDIOMAESTRO = " & COSTOPROMEDIOMAESTRO & " " & vbCrLf & _
                          "       WHERE CODCOMPRA IN (SELECT C.CODCOMPRA " & _
                          "                           FROM COMPRAS C INNER JOIN COMPRASDETALLE CD ON CD.CODCOMPRA = C.CODCOMPRA " & _
                          "                           WHERE C.FECHACOMPRA = CAST('" & FECHADOC & "' AS DATETIME) " & _
                          "                           AND CD.CODPRODUCTO = " & CODPRODUCTO & " AND C.CODMONEDA = " & CODMONEDAAUX & " )" & vbCrLf & _
                          "       AND CODPRODUCTO = " & CODPRODUCTO & " " & vbCrLf & _
                          " DECLARE @CODCOMPRA  NUMERIC(18), @COTIZACION1 NUMERIC(18,5), @AUX NUMERIC(18,5), @COTI NUMERIC(18,5), @AUX1 NUMERIC(18,5) " & vbCrLf & _
                          " SET @COTI = " & Str(COTIZACIONFECHA) & " " & vbCrLf & _
                          " DECLARE CURSORCOMPRAS CURSOR STATIC FOR " & vbCrLf & _
                          " SELECT C.CODCOMPRA, C.COTIZACION1  FROM COMPRAS C INNER JOIN COMPRASDETALLE CD ON CD.CODCOMPRA = C.CODCOMPRA " & vbCrLf & _
                          " WHERE C.FECHACOMPRA = CAST('" & FECHADOC & "' AS DATETIME) " & vbCrLf & _
                          " AND CD.CODPRODUCTO =  " & CODPRODUCTO & "  " & vbCrLf & _
                          " AND C.CODMONEDA <> " & CODMONEDAAUX & " " & vbCrLf & _
                          " OPEN CURSORCOMPRAS " & vbCrLf & _
                          " FETCH NEXT FROM CURSORCOMPRAS INTO @CODCOMPRA, @COTIZACION1 " & vbCrLf & _
                          " WHILE @@FETCH_STATUS = 0 " & vbCrLf & _
                          " BEGIN " & vbCrLf & _
                          " SET @AUX = " & costopromedio & "  *  @COTI / @COTIZACION1 " & vbCrLf & _
                          " SET @AUX1 = " & COSTOPROMEDIOMAESTRO & "  *  @COTI / @COTIZACION1 " & vbCrLf & _
                          " UPDATE COMPRASDETALLE SET COSTOPROMEDIO = @AUX, " & vbCrLf & _
                          " COSTOPROMEDIOMAESTRO =  @AUX1 " & vbCrLf & _
                          " WHERE CODCOMPRA = @CODCOMPRA AND CODPRODUCTO = " & CODPRODUCTO & "  " & vbCrLf & _
                          " FETCH NEXT FROM CURSORCOMPRAS INTO @CODCOMPRA, @COTIZACION1 " & vbCrLf & _
                          " END " & vbCrLf & _
                          " CLOSE CURSORCOMPRAS " & vbCrLf & _
                          " DEALLOCATE CURSORCOMPRAS "

                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                sql = ""
                ' Since each product's dates are processed in ascending order, the last write
                ' leaves COSTOPP at the average of the product's latest purchase date within the
                ' selection.
                sql = " UPDATE PRODUCTOS SET COSTOPP = " & costopromedio & "        WHERE CODPRODUCTO = " & CODPRODUCTO
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                ' Upsert keyed by product and date only. A new row takes the group's SUCURSAL,
                ' which is the highest branch code among that day's purchases because the query
                ' uses MAX.
                sql = " IF EXISTS (SELECT CODPRODUCTO FROM COSTOPROMEDIO " & vbCrLf & _
                " WHERE CODPRODUCTO = " & CODPRODUCTO & " AND " & vbCrLf & _
                " FECHA = CAST('" & FECHADOC & "' AS DATETIME)) " & vbCrLf & _
                " BEGIN " & vbCrLf & _
                "   UPDATE COSTOPROMEDIO SET COSTOPROMEDIO = " & costopromedio & " " & vbCrLf & _
                "   WHERE CODPRODUCTO = " & CODPRODUCTO & " " & vbCrLf & _
                "   AND FECHA = CAST('" & FECHADOC & "' AS DATETIME) " & vbCrLf & _
                " END " & vbCrLf & _
                " ELSE " & vbCrLf & _
                " BEGIN " & vbCrLf & _
                "   INSERT COSTOPROMEDIO (CODPRODUCTO, FECHA, CODSUCURSAL, COSTOPROMEDIO, CODUSUARIO, CODEMPRESA, FECGRA) " & vbCrLf & _
                "   VALUES(" & CODPRODUCTO & ", '" & FECHADOC & "', " & vbCrLf & _
                "   " & dtt.Rows(i)("SUCURSAL") & ", " & costopromedio & ", " & codUsuario & ", " & codEmpresa & ", GETDATE()) " & vbCrLf & _
                " END "

                cmd.CommandText = sql
                cmd.ExecuteNonQuery()


                'TERMINA DE ACTUALIZAR EL COSTO PROMEDIO
                ser.Cerrar(cnn)
            Next
            Return True
        Catch ex As Exception
            ' The error is only shown in a message box; the caller receives False, and updates
            ' already made for earlier groups remain.
            MsgBox("Error" & vbNewLine & ex.Message)
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Returns the average cost stored on the product's most recent purchase before fecha. With no
    ''' such purchase it falls back to the most recent type-1 adjustment, and it returns 0 when
    ''' neither exists. When that document's currency differs from codMonedaCompra, the cost is
    ''' multiplied by the document's COTIZACION1 and divided by cotizacionCompra. Callers here pass
    ''' 1 and 1, so, for example, 2.0 on a document with rate 6.96 becomes 13.92. On an error it
    ''' shows the message and returns whatever cost had been read up to that point.
    ''' </summary>
    Public Function CalcularCostoAnterior(codProducto As Long, fecha As String, ByVal codMonedaCompra As Long, ByVal cotizacionCompra As Decimal) As Decimal
        Dim costoproducto As Decimal
        Try
            Dim fecha2 As String = ""
            costoproducto = 0
            Dim codCompra As Long = 0

            Dim auxMoneda As Long
            Dim cotizacionCosto As Decimal
            ' The string '0' means no earlier purchase exists; otherwise the date comes back as
            ' dd/mm/yyyy text.
            fecha2 = Descripcion_Tabla("ISNULL(CONVERT(VARCHAR(10), MAX(FECHACOMPRA), 103), '0')", "COMPRAS C INNER JOIN COMPRASDETALLE CD ON CD.CODCOMPRA = C.CODCOMPRA ", "CD.CODPRODUCTO = " & codProducto & " AND C.FECHACOMPRA < CAST('" & fecha & "' AS DATETIME) ---", "", 0)
            If fecha2 <> "0" Then
                'hay compra
                codCompra = Maximo("C.CODCOMPRA", "COMPRAS C INNER JOIN COMPRASDETALLE CD ON CD.CODCOMPRA = C.CODCOMPRA WHERE CD.CODPRODUCTO = " & codProducto & " AND C.FECHACOMPRA = CAST('" & fecha2 & "' AS DATETIME)")
                costoproducto = Descripcion_Tabla("''), (COSTOPROMEDIO", "COMPRASDETALLE", "CODPRODUCTO = " & codProducto & " AND CODCOMPRA = " & codCompra & " ---", codCompra, 0)
                auxMoneda = Validar_Tabla("CODMONEDA", "COMPRAS", "CODCOMPRA = " & codCompra & " ---", codCompra, 0)
                If auxMoneda <> codMonedaCompra Then
                    cotizacionCosto = CDec(Descripcion_Tabla("''), (COTIZACION1", "COMPRAS", "CODCOMPRA = " & codCompra & " ---", codCompra, 0))
                    costoproducto = costoproducto * cotizacionCosto / cotizacionCompra
                End If
            Else
                'aca buscar costo promedio del ultimo ajuste
                fecha2 = Descripcion_Tabla("ISNULL(CONVERT(VARCHAR(10), MAX(FECHAAJUSTE), 103), '0')", "AJUSTE A INNER JOIN AJUSTEDETALLE AD ON AD.CODAJUSTE = A.CODAJUSTE ", "A.TIPOAJUSTE = 1 AND AD.CODPRODUCTO = " & codProducto & " AND A.FECHAAJUSTE < CAST('" & fecha & "' AS DATETIME) ---", "", 0)
                ' Only adjustments with TIPOAJUSTE 1 are considered, using the same latest-date
                ' and highest-code rule as for purchases.
                If fecha2 <> "0" Then
                    'hay ajuste
                    codCompra = Maximo("A.CODAJUSTE", "AJUSTE A INNER JOIN AJUSTEDETALLE AD ON AD.CODAJUSTE = A.CODAJUSTE WHERE A.TIPOAJUSTE = 1 AND AD.CODPRODUCTO = " & codProducto & " AND A.FECHAAJUSTE = CAST('" & fecha2 & "' AS DATETIME)")
                    costoproducto = Descripcion_Tabla("''), (COSTOPROMEDIO", "AJUSTEDETALLE", "CODPRODUCTO = " & codProducto & " AND CODAJUSTE = " & codCompra & " ---", codCompra, 0)
                    auxMoneda = Validar_Tabla("CODMONEDA", "AJUSTE", "CODAJUSTE = " & codCompra & " ---", codCompra, 0)
                    If auxMoneda <> codMonedaCompra Then
                        cotizacionCosto = CDec(Descripcion_Tabla("''), (COTIZACION1", "AJUSTE", "CODAJUSTE = " & codCompra & " ---", codCompra, 0))
                        costoproducto = costoproducto * cotizacionCosto / cotizacionCompra
                    End If
                End If
            End If
            Return costoproducto
        Catch ex As Exception
            MsgBox("Error" & vbNewLine & ex.Message)
            Return costoproducto
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Refreshes raw-material costs on the production orders of codEmpresa and passes them on. Each
    ''' material line's COSTO is set, the order detail's unit cost is recomputed from all of the
    ''' order's materials, and the order's production intake lines copy that unit cost. condiciones
    ''' must use FECHA, which is renamed to FECHAOP, and must start with AND. Errors are shown in a
    ''' message box and return False.
    ''' </summary>
    Public Function ActualizarCostoPromedioOrdenProduccion(ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal condiciones As String) As Boolean
        Dim dtt As New DataTable("ORDEN")
        Try

            Dim CANTIDADAUX, CBARRA As String
            Dim CODPRODUCTO, CODMONEDA, CODMONEDAAUX As Long
            Dim CANTIDADSTOCK As Decimal
            Dim COSTOOP As Decimal
            Dim COSTOPROMEDIONUEVO, COSTOPROMEDIOPRODUCTO, COSTOPROMEDIOANTERIOR As Decimal
            Dim COSTONUEVO, COSTOPROMEDIONUEVO1 As Decimal
            Dim FECHADOC As String
            Dim CODORDENPRODUCCION As Long
            sql = ""

            ' One row per material line of each order, ordered by material product and order date,
            ' so that each product's orders are costed chronologically.
            sql = " SELECT OP.CODSUCURSAL, OP.CODORDENPRODUCCION, OPM.CODPRODUCTOMATERIAPRIMA AS CODPRODUCTO, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, " & vbCrLf & _
                   "       OP.FECHAOP AS FECHA, OPM.COSTO, OP.CODMONEDA AS CODMONEDAORDEN, P.CODMONEDA AS CODMONEDAPRODUCTO, OP.COTIZACION1 AS COTIZACION, " & vbCrLf & _
                   "       P.ACTUALIZARSTOCK, P.COSTOPP " & vbCrLf & _
                   "       FROM ORDENPRODUCCION OP INNER JOIN ORDENPRODUCCIONDETALLE OPD ON OP.CODORDENPRODUCCION = OPD.CODORDENPRODUCCION " & vbCrLf & _
                   "       INNER JOIN ORDENPRODUCCIONMATERIAPRIMA OPM ON OPM.CODORDENPRODUCCION = OPD.CODORDENPRODUCCION        INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = OPM.CODPRODUCTOMATERIAPRIMA " & vbCrLf & _
                   "       WHERE OP.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
                   condiciones.Replace("FECHA", "FECHAOP") & vbCrLf & _
                   "       ORDER BY P.CODPRODUCTO, OP.FECHAOP"

            ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 0
            da = New SqlDataAdapter(cmd)
            da.Fill(dtt)
            ser.Cerrar(cnn)

            For i As Integer = 0 To dtt.Rows.Count - 1

                CODPRODUCTO = dtt.Rows(i)("CODPRODUCTO")
                CANTIDADAUX = dtt.Rows(i)("DESPRODUCTO")
                FECHADOC = dtt.Rows(i).Item("FECHA")

                ' A product that does not track stock keeps the master cost COSTOPP from
                ' PRODUCTOS, with no history lookup.
                If Val(dtt.Rows(i)("ACTUALIZARSTOCK")) = 0 Then
                    COSTOOP = dtt.Rows(i).Item("COSTOPP")
                Else

                    Dim COD As String

                    ' Uses FECHA <=, so an average recorded on the order date itself counts; the
                    ' purchase routine looks strictly before the date.
                    If Validar_Tabla("CODPRODUCTO", "COSTOPROMEDIO", "CODPRODUCTO = " & CODPRODUCTO & " AND FECHA <= CAST('" & FECHADOC & "' AS DATETIME) ---", "", "") = 0 Then
                        COSTOOP = CalcularCostoAnterior(CODPRODUCTO, FECHADOC, 1, 1)
                    Else
                        'buscar fecha ultimo costo promedio
                        COD = Descripcion_Tabla("CONVERT(VARCHAR(10), MAX(FECHA), 103)", "COSTOPROMEDIO", "CODPRODUCTO = " & CODPRODUCTO & " AND FECHA <= CAST('" & FECHADOC & "' AS DATETIME) ---", "", 0)
                        COSTOOP = Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", "CODPRODUCTO = " & CODPRODUCTO & " AND FECHA = CAST('" & COD & "' AS DATETIME) ---", "", 0)
                    End If

                End If

                CODORDENPRODUCCION = dtt.Rows(i)("CODORDENPRODUCCION")

                ' The Decimal becomes text through the implicit conversion allowed by Option
                ' Strict Off, is then formatted with formato, and gets a period decimal separator
                ' for the SQL literal.
                Dim costo As String = COSTOOP
                costo = CDec(costo).ToString(formato)
                costo = costo.Replace(",", ".")

                ser.Abrir(cnn)
                cmd.Connection = cnn
                sql = ""
                sql = " UPDATE ORDENPRODUCCIONMATERIAPRIMA SET COSTO = " & costo & vbCrLf & _
                      "       WHERE CODORDENPRODUCCION = " & CODORDENPRODUCCION & vbCrLf & _
                      "       AND CODPRODUCTOMATERIAPRIMA = " & CODPRODUCTO
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                sql = ""
                ' Unit cost is the order's total material cost divided by the detail CANTIDAD,
                ' rounded to 5 places. For example, 10 × 2.5 plus 4 × 1.25 over CANTIDAD 6 gives
                ' 30 / 6 = 5. It must run after the material update so the sum includes the new
                ' cost.
                sql = " UPDATE ORDENPRODUCCIONDETALLE SET COSTO = " & _
                       "       ROUND(((SELECT SUM(MP.CANTIDAD * MP.COSTO) FROM ORDENPRODUCCIONMATERIAPRIMA MP " & _
                       "       WHERE MP.CODORDENPRODUCCION = " & CODORDENPRODUCCION & ") / CANTIDAD), 5) " & _
                       "       WHERE CODORDENPRODUCCION = " & CODORDENPRODUCCION
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                sql = ""
                ' Copies the order's detail cost to its intake lines. The subquery must return a
                ' single value, so it expects one detail row per order, and it must run after the
                ' detail update above.
                sql = " UPDATE PRODUCCIONINGRESOPRODUCTODET SET COSTO = " & _
                       "       ROUND((SELECT OPD.COSTO FROM ORDENPRODUCCIONDETALLE OPD " & _
                       "       WHERE OPD.CODORDENPRODUCCION = " & CODORDENPRODUCCION & "), 5) " & _
                       "       WHERE CODORDENPRODUCCION = " & CODORDENPRODUCCION
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                'TERMINA DE ACTUALIZAR EL COSTO PROMEDIO
                ser.Cerrar(cnn)
            Next
            Return True
        Catch ex As Exception
            ' The error is only shown in a message box; the caller gets False, and orders updated
            ' before the failure keep their new costs.
            MsgBox("Error" & vbNewLine & ex.Message)
            Return False
        Finally
        End Try
    End Function

End Class
