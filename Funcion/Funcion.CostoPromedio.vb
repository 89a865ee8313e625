Imports System.Data.SqlClient
Imports BD.ABD
Imports System.Security.Cryptography
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Math
Imports ZXing

Partial Public Class Funcion
#Region "COSTO PROMEDIO PONDERADO"
    ''' <summary>
    ''' Computes a product's weighted average cost by replaying its stock movements since the last
    ''' inventory, and adds small report and lookup helpers: currency and client-type readers, range
    ''' checks, WHERE-clause builders, a single-amount lookup, rounding, month names, payroll
    ''' settings and sale data for reprints. CostoPromedio first reads the product's opening stock,
    ''' closing cost, last cost and currency decimals, then walks sales, purchases, adjustments and
    ''' returns in date order while keeping a running quantity and value. Reader-returning helpers
    ''' open their connection with CommandBehavior.CloseConnection, so the caller must close the
    ''' reader. The other helpers close their own connection. Many methods reuse the shared ser,
    ''' cnn, sql, cmd, dr and da variables, so their calls must not overlap.
    ''' </summary>
    Public Function CostoPromedio(ByVal EmpCodigo As Long, ByVal HastaFecha As String, ByVal codproducto As Long, ByVal candecimal As Integer) As Decimal
        ' Three BD.ABD objects each give a separate connection: cnn1 for the product header, cnn
        ' for the movement list and cnn2 for the first-purchase cost. dr2 stays open on cnn while
        ' the cnn2 query runs, and a plain SqlConnection allows only one open reader.
        Dim objcon As New BD.ABD
        Dim objcon1 As New BD.ABD
        Dim objcon2 As New BD.ABD

        Dim cnn As New SqlConnection
        Dim cnn1 As New SqlConnection
        Dim cnn2 As New SqlConnection


        Dim dr, dr1 As SqlDataReader
        Dim dr2 As SqlDataReader
        Dim CostoP As Decimal
        Dim costo, ultimocosto As Decimal
        Dim Sql1 As String
        Dim cnn3 As New SqlConnection
        Sql1 = ""


        ' The header query returns one row per branch in PRODUCTOSUCURSAL for the product, joined
        ' to PRODUCTOS for the last cost and currency and to MONEDA for that currency's decimal
        ' count.
        Sql1 = "DECLARE @HASTA DATETIME, " &
       "@PRODUCTO numeric(9), " &
       "@DESSUCURSAL VARCHAR(5), " &
       "@HASSUCURSAL VARCHAR(5), " &
       "@empre numeric(9) " &
       "SET @EMPRE  = " & EmpCodigo & " " &
       "SET @HASTA  = @FECHAHASTA " &
    "SET @PRODUCTO = '" & codproducto & "' " &
      "SELECT PS.CODSUCURSAL, PS.CODPRODUCTO, PS.STOCKINICIAL, P.ULTIMOCOSTO, P.CODMONEDA, PS.ULTIMOINVENTARIO, PS.CANTIDAD, isnull(PS.COSTOPPALCIERRE,0) as COSTOPPALCIERRE, M.DECIMALES " &
    "FROM PRODUCTOSUCURSAL PS, SUCURSAL S, PRODUCTOS P, MONEDA M WHERE PS.CODSUCURSAL = S.CODSUCURSAL AND " &
    " P.CODPRODUCTO = PS.CODPRODUCTO AND P.CODPRODUCTO = @PRODUCTO AND P.CODMONEDA = M.CODMONEDA "
        cnn1 = objcon1.Abrir
        cmd = New SqlCommand(Sql1, cnn1)
        ' The text date is bound as a parameter and assigned to the DATETIME variable in the
        ' batch, so SQL Server does the conversion. A null HastaFecha is sent as an empty string.
        cmd.Parameters.AddWithValue("@FECHAHASTA", If(HastaFecha, ""))
        dr = cmd.ExecuteReader
        Dim cantidadmovimiento As Decimal = Decimal.Zero
        Dim costounitario As Decimal = Decimal.Zero
        Dim acostoinventario As Decimal = Decimal.Zero
        Dim saldoimporte As Decimal = Decimal.Zero
        Dim acostounitario As Decimal = Decimal.Zero
        Dim stockinicial As Decimal = Decimal.Zero
        Dim aCostoP_cierre As Decimal = Decimal.Zero
        Dim cod_moneda As Long

        ' Every branch row overwrites the previous values, so with several branches only the last
        ' row read is kept. When there are no rows, all four values stay at zero and candecimal
        ' stays as the caller passed it.
        While dr.Read
            If IsDBNull(dr("STOCKINICIAL")) Then
                stockinicial = Decimal.Zero
            Else
                stockinicial = CDec(dr("STOCKINICIAL"))
            End If
            If IsDBNull(dr("COSTOPPALCIERRE")) Then
                aCostoP_cierre = Decimal.Zero
            Else
                aCostoP_cierre = CDec(dr("COSTOPPALCIERRE"))
            End If
            If IsDBNull(dr("ULTIMOCOSTO")) Then
                ultimocosto = Decimal.Zero
            Else
                ultimocosto = CDec(dr("ULTIMOCOSTO"))
            End If
            If IsDBNull(dr("CODMONEDA")) Then
                cod_moneda = 0
            Else
                cod_moneda = CLng(dr("CODMONEDA"))
            End If


            ' The caller's candecimal is overridden here: a currency with zero decimals rounds to
            ' 0 places and any other currency rounds to 5. For example, DECIMALES = 2 gives
            ' 5-place averages.
            If dr("DECIMALES") = 0 Then
                candecimal = 0
            Else
                candecimal = 5
            End If
        End While
        dr.Close()
        sql = ""
        ' The movement query joins four sources with UNION ALL: sales (only ESTADO 0 or 9),
        ' purchases, adjustments and returns. Each source is limited to dates from its branch's
        ' ULTIMOINVENTARIO up to @HASTA, cut to the day through a style-103 text round trip, and
        ' the result is sorted by date. TIPOMOVIMIENTO is 1 for purchases and returns, 0 for
        ' sales, and TIPOAJUSTE for adjustments. Only purchases carry a cost: unit cost ×
        ' COTIZACION1 ÷ the product currency's FACTORVENTA at its latest quote on or before the
        ' purchase date, or ÷ 1 when there is no quote.
        sql = "DECLARE @HASTA DATETIME, " &
       "@PRODUCTO NUMERIC(9), " &
       "@DESSUCURSAL VARCHAR(5), " &
       "@HASSUCURSAL VARCHAR(5), " &
       "@EMPRE NUMERIC(9), " &
       "@MONE NUMERIC(9) " &
       "SET @EMPRE  = " & EmpCodigo & " " &
       "SET @HASTA  = @FECHAHASTA " &
    "SET @PRODUCTO = '" & codproducto & "' " &
"SET @MONE = '" & cod_moneda & "' " &
" SELECT T.DESCOMPROBANTE AS DESCOMPROBANTE, V.NUMVENTA AS NUMMOVIMIENTO, V.FECHAVENTA AS FECHAMOVIMIENTO, " &
" VD.CANTIDADVENTA AS CANTIDADMOVIMIENTO, 0 AS TIPOMOVIMIENTO, 'VENTA' AS TIPOMOV, " &
" 0.00 AS COSTO, 0.00 AS COSTOPRO " &
" FROM VENTAS V, VENTASDETALLE VD, TIPOCOMPROBANTE T, PRODUCTOSUCURSAL PS  " &
" WHERE VD.CODPRODUCTO = @PRODUCTO AND V.CODEMPRESA = @EMPRE  " &
" AND V.CODVENTA = VD.CODVENTA AND V.CODCOMPROBANTE = T.CODCOMPROBANTE  " &
" AND (V.ESTADO = 0 OR V.ESTADO = 9) " &
" AND VD.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = V.CODSUCURSAL " &
" AND CAST(CONVERT(CHAR(10), V.FECHAVENTA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10), PS.ULTIMOINVENTARIO,103) AS DATETIME) " &
" AND CAST(CONVERT(CHAR(10), V.FECHAVENTA,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME)) " &
" UNION ALL " &
" SELECT T.DESCOMPROBANTE AS DESCOMPROBANTE, C.NUMCOMPRA AS NUMMOVIMIENTO, C.FECHACOMPRA AS FECHAMOVIMIENTO, " &
" CD.CANTIDADCOMPRA AS CANTIDADMOVIMIENTO, 1 AS TIPOMOVIMIENTO, 'COMPRA' AS TIPOMOV, " &
" (CD.COSTOUNITARIO*C.COTIZACION1) / " &
" ISNULL((SELECT FACTORVENTA " &
"FROM COTIZACION " &
"WHERE FECHAMOVIMIENTO = (SELECT MAX(FECHAMOVIMIENTO) AS MAXIMO FROM COTIZACION WHERE CODEMPRESA = @EMPRE AND CODMONEDA = @MONE " &
" AND FECHAMOVIMIENTO <= C.FECHACOMPRA)AND CODEMPRESA = @EMPRE AND CODMONEDA = @MONE),1) " &
" AS COSTO, 0.00 AS COSTOPRO " &
" FROM COMPRAS C, COMPRASDETALLE CD, TIPOCOMPROBANTE T, PRODUCTOSUCURSAL PS  " &
" WHERE CD.CODPRODUCTO = @PRODUCTO AND C.CODEMPRESA = @EMPRE  " &
" AND C.CODCOMPRA = CD.CODCOMPRA AND C.CODCOMPROBANTE = T. CODCOMPROBANTE  " &
" AND CD.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = C.CODSUCURSAL " &
" AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10), PS.ULTIMOINVENTARIO,103) AS DATETIME) " &
" AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME)) " &
" UNION ALL " &
" SELECT T.DESCOMPROBANTE AS DESCOMPROBANTE, A.NUMAJUSTE AS  NUMMOVIMIENTO,  A.FECHAAJUSTE AS FECHAMOVIMIENTO, " &
" AD.CANTIDADAJUSTE AS CANTIDADMOVIMIENTO, A.TIPOAJUSTE AS TIPOMOVIMIENTO, 'AJUSTE' AS TIPOMOV, " &
" 0.00 AS COSTO, 0.00 AS COSTOPRO " &
" FROM AJUSTE A, AJUSTEDETALLE AD, TIPOCOMPROBANTE T, PRODUCTOSUCURSAL PS  " &
" WHERE AD.CODPRODUCTO = @PRODUCTO AND A.CODEMPRESA = @EMPRE " &
" AND A.CODAJUSTE = AD.CODAJUSTE  " &
" AND A.CODCOMPROBANTE = T.CODCOMPROBANTE " &
" AND AD.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = A.CODSUCURSAL " &
" AND CAST(CONVERT(CHAR(10), A.FECHAAJUSTE,103) AS DATETIME) >= CAST(CONVERT(CHAR(10), PS.ULTIMOINVENTARIO,103) AS DATETIME) " &
" AND CAST(CONVERT(CHAR(10), A.FECHAAJUSTE,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME)) " &
" UNION ALL " &
" SELECT T.DESCOMPROBANTE AS DESCOMPROBANTE, D.NUMDEVOLUCION AS NUMMOVIMIENTO, D.FECHADEVOLUCION AS FECHAMOVIMIENTO, " &
" DD.CANTIDADDEVUELTA AS CANTIDADMOVIMIENTO, 1 AS TIPOMOVIMIENTO, 'DEVOLUCION' AS TIPOMOV, " &
"0.00 AS COSTO, 0.00 AS COSTOPRO " &
" FROM DEVOLUCION D, DEVOLUCIONDETALLE DD, TIPOCOMPROBANTE T, PRODUCTOSUCURSAL PS  " &
" WHERE DD.CODPRODUCTO = @PRODUCTO AND D.CODEMPRESA = @EMPRE  " &
" AND D.CODDEVOLUCION = DD.CODDEVOLUCION AND D.CODCOMPROBANTE = T. CODCOMPROBANTE  " &
" AND DD.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = D.CODSUCURSAL " &
" AND CAST(CONVERT(CHAR(10), D.FECHADEVOLUCION,103) AS DATETIME) >= CAST(CONVERT(CHAR(10), PS.ULTIMOINVENTARIO,103) AS DATETIME) " &
" AND CAST(CONVERT(CHAR(10), D.FECHADEVOLUCION,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME)) ORDER BY FECHAMOVIMIENTO"

        Try
            cnn = objcon.Abrir
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@FECHAHASTA", If(HastaFecha, ""))
            dr2 = cmd.ExecuteReader

            ' Sets the opening position: quantity = initial stock, value = stock × closing average
            ' and unit cost = closing average. For example, 10 units at 4.5 give a value of 45.
            acostoinventario = stockinicial
            saldoimporte = stockinicial * aCostoP_cierre
            acostounitario = aCostoP_cierre
            ' A zero opening value (no stock or no closing cost) falls back to the converted cost
            ' of the earliest purchase in the window.
            If (saldoimporte = 0) Then
                Sql1 = ""
                Sql1 = "DECLARE @HASTA DATETIME, " &
                         "@PRODUCTO numeric(9), " &
                         "@DESSUCURSAL VARCHAR(5), " &
                         "@HASSUCURSAL VARCHAR(5), " &
                         "@empre numeric(9), " &
                         "@mone numeric(9) " &
                         "SET @EMPRE  = " & EmpCodigo & " " &
                         "SET @HASTA  = @FECHAHASTA " &
                      "SET @PRODUCTO = '" & codproducto & "' " &
                  "SET @MONE = '" & cod_moneda & "' " &
                        "SELECT  (CD.COSTOUNITARIO*C.COTIZACION1) / " &
                                 " ISNULL((SELECT FACTORVENTA " &
                                 "FROM COTIZACION " &
                                 "WHERE FECHAMOVIMIENTO = (SELECT MAX(FECHAMOVIMIENTO) AS MAXIMO FROM COTIZACION WHERE CODEMPRESA = @EMPRE AND CODMONEDA = @MONE " &
                                 " AND FECHAMOVIMIENTO <= C.FECHACOMPRA)AND CODEMPRESA = @EMPRE AND CODMONEDA = @MONE),1) " &
                                 " AS COSTOUNITARIO   FROM COMPRASDETALLE CD, COMPRAS C, PRODUCTOSUCURSAL PS" &
                       " WHERE C.FECHACOMPRA = " &
                                    " (SELECT MIN(C.FECHACOMPRA) AS MINIMO" &
                                    " FROM COMPRASDETALLE CD, COMPRAS C, PRODUCTOSUCURSAL PS" &
                                    " WHERE " &
                                    " CD.CODPRODUCTO = @PRODUCTO AND " &
                                    " C.CODEMPRESA = @EMPRE  AND C.CODCOMPRA = CD.CODCOMPRA " &
                                    " AND CD.CODPRODUCTO = PS.CODPRODUCTO " &
                                    " AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10), PS.ULTIMOINVENTARIO,103) AS DATETIME) " &
                                    " AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))) " &
                                        " AND CD.CODPRODUCTO = @PRODUCTO AND " &
                               " C.CODEMPRESA = @EMPRE  AND C.CODCOMPRA = CD.CODCOMPRA " &
                               " AND CD.CODPRODUCTO = PS.CODPRODUCTO " &
                               " AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10), PS.ULTIMOINVENTARIO,103) AS DATETIME) " &
                               " AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME)) " &
                               " ORDER BY NUMCOMPRA DESC "
                cnn2 = objcon2.Abrir
                cmd = New SqlCommand(Sql1, cnn2)
                cmd.Parameters.AddWithValue("@FECHAHASTA", If(HastaFecha, ""))


                ' Each row overwrites costo, and rows come by NUMCOMPRA descending, so on the
                ' earliest date the lowest purchase number's cost is kept. With no rows, costo
                ' keeps its default of zero.
                dr1 = cmd.ExecuteReader
                While dr1.Read
                    costo = CDec(dr1("COSTOUNITARIO"))
                End While
                dr1.Close()

                ' The opening value is rebuilt only for positive stock. The unit cost takes the
                ' purchase cost in any case, so a sale before any purchase is valued at it.
                If (stockinicial > 0) Then
                    saldoimporte = stockinicial * costo
                End If
                acostounitario = costo
            End If
            Dim valorunitario As String
            ' This is the last fallback, used only when there is still no value and no unit cost:
            ' the product's ULTIMOCOSTO becomes the unit cost, and with positive stock the opening
            ' value becomes stock × last cost, rounded to candecimal places.
            If ((saldoimporte = 0) And (ultimocosto > 0) And (acostounitario = 0)) Then
                acostounitario = ultimocosto

                valorunitario = ultimocosto
                valorunitario = CDec(valorunitario).ToString(formato)
                valorunitario = valorunitario.Replace(",", ".")

                If stockinicial > 0 Then
                    saldoimporte = stockinicial * ultimocosto
                    saldoimporte = Math.Round(saldoimporte, candecimal)
                End If
            End If

            If dr2.HasRows = True Then
                ' Purchases enter at their own converted cost. Every other movement moves value at
                ' the current running average, so it changes the average only through rounding.
                ' Example: 10 units worth 45, buy 10 at 5.5 → 20 units worth 100, average 5; sell
                ' 5 → 15 units worth 75, still 5.
                Do While (dr2.Read())
                    cantidadmovimiento = CDec(dr2("CANTIDADMOVIMIENTO"))
                    If dr2("TIPOMOV") = "COMPRA" Then
                        costounitario = CDec(dr2("COSTO"))
                    Else
                        costounitario = acostounitario
                    End If
                    ' Only TIPOMOVIMIENTO 1 adds stock and value. Any other value, including
                    ' adjustment types other than 1, subtracts both.
                    If dr2("TIPOMOVIMIENTO") = 1 Then
                        acostoinventario = acostoinventario + cantidadmovimiento
                        saldoimporte = saldoimporte + (costounitario * cantidadmovimiento)
                    Else
                        acostoinventario = acostoinventario - cantidadmovimiento
                        saldoimporte = saldoimporte - (costounitario * cantidadmovimiento)
                    End If
                    ' Skipping the division when quantity reaches zero avoids dividing by zero and
                    ' carries the last average forward to the next movement.
                    If acostoinventario <> 0 Then
                        acostounitario = Math.Round(saldoimporte / acostoinventario, candecimal)
                    End If
                Loop
            Else
                ' With no movements, the average is recomputed from the opening value. This gives
                ' the opening unit cost rounded to candecimal places.
                If acostoinventario <> 0 And saldoimporte <> 0 Then
                    acostounitario = Math.Round(saldoimporte / acostoinventario, candecimal)
                End If
            End If
            CostoP = acostounitario
        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
            CostoP = 0
        Finally
            dr.Close()
            If dr1 IsNot Nothing Then dr1.Close()
            If dr2 IsNot Nothing Then dr2.Close()
            cnn.Close()
            cnn1.Close()
            cnn2.Close()
            objcon.Cerrar(cnn)
            objcon1.Cerrar(cnn1)
            objcon2.Cerrar(cnn2)
        End Try
        Return CostoP
    End Function
#End Region
    ''' <summary>
    ''' Returns an open reader over the company's currencies, highest PRIORIDAD first. Closing the
    ''' reader also closes the connection.
    ''' </summary>
    Public Function lista_moneda(ByVal codigo_empresa As Long) As SqlDataReader
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT CODMONEDA, NUMMONEDA, RTRIM(DESMONEDA) AS DESMONEDA, PRIORIDAD FROM MONEDA WHERE CODEMPRESA = '" & codigo_empresa & "' ORDER BY PRIORIDAD DESC"
        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Returns an open reader over the company's client types in no set order. Closing the reader
    ''' also closes its connection.
    ''' </summary>
    Public Function lista_TipoCliente(ByVal codigo_empresa As Long) As SqlDataReader
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT CODTIPOCLIENTE, NUMTIPOCLIENTE, RTRIM(DESTIPOCLIENTE) AS TIPOCLIENTE FROM TIPOCLIENTE WHERE CODEMPRESA = '" & codigo_empresa & "' "
        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Finally

        End Try
    End Function
#Region "Infor_Infor_Validaciones"
    ''' <summary>
    ''' Left-pads both trimmed texts with zeros to 10 characters and compares them as strings, so
    ''' numeric codes compare by value: "9" vs "12" becomes "0000000009" &lt; "0000000012" and
    ''' passes. When desde is greater, the method selects and focuses hasta and returns False. An
    ''' empty box returns True, and a text longer than 10 characters makes Left throw.
    ''' </summary>
    Public Function validated_rango_informe(ByRef textbox_desde As Windows.Forms.TextBox, ByRef textbox_hasta As Windows.Forms.TextBox) As Boolean
        Dim cant_ceros As String = "0"
        Dim cant_cod_tabla As String = "0000000000"

        If textbox_desde.Text.Trim.Length <> 0 And textbox_hasta.Text.Trim.Length <> 0 Then
            If (Left(cant_cod_tabla, Len(cant_cod_tabla) - Len(textbox_desde.Text.Trim)) & textbox_desde.Text.Trim > Left(cant_cod_tabla, Len(cant_cod_tabla) - Len(textbox_hasta.Text.Trim)) & textbox_hasta.Text.Trim) Then
                textbox_hasta.SelectionStart = 0
                textbox_hasta.SelectionLength = Len(textbox_hasta.Text)
                textbox_hasta.Focus()
                Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Appends an AND range condition on the column or expression tabla_num_or_des for whichever
    ''' bounds are filled, and returns condiciones unchanged when both are empty. Single quotes in
    ''' the bounds are doubled. control 0 compares zero-padded strings, control 1 compares against a
    ''' quoted literal, and any other control value returns Nothing.
    ''' </summary>
    Public Function armar_condiciones_informe(ByVal condiciones As String, ByVal tabla_num_or_des As String, ByRef objeto_desde As Windows.Forms.Control, ByRef objeto_hasta As Windows.Forms.Control, Optional ByVal cantidad_ceros As Integer = 10, Optional ByVal control As Integer = 0) As String
        Dim str As String = condiciones
        Dim desde As String = objeto_desde.Text.Trim.Replace("'", "''")
        Dim hasta As String = objeto_hasta.Text.Trim.Replace("'", "''")
        Select Case control
            Case 0
                'Para Numericos
                If objeto_desde.Text.Trim.Length <> 0 And objeto_hasta.Text.Trim.Length <> 0 Then
                    ' Both sides are padded with zeros to cantidad_ceros characters. For example,
                    ' a column value '7' against desde '5' with 10 compares '0000000007' >=
                    ' '0000000005'. ltrim drops the space placed before the bound inside the
                    ' literal.
                    str = str & " AND replicate('0'," & cantidad_ceros & "-len(" & tabla_num_or_des & "))+ltrim(rtrim(" + tabla_num_or_des + ")) >= replicate('0'," & cantidad_ceros & "-len('" & desde & "'))+ltrim(rtrim(' " & desde & "')) AND replicate('0'," & cantidad_ceros & "-len(" & tabla_num_or_des & "))+ltrim(rtrim(" + tabla_num_or_des + ")) <= replicate('0'," & cantidad_ceros & "-len('" & hasta & "'))+ltrim(rtrim(' " & hasta & "'))"
                End If
                If objeto_desde.Text.Trim.Length <> 0 And objeto_hasta.Text.Trim.Length = 0 Then
                    str = str & " AND replicate('0'," & cantidad_ceros & "-len(" & tabla_num_or_des & "))+ltrim(rtrim(" + tabla_num_or_des + ")) >= replicate('0'," & cantidad_ceros & "-len('" & desde & "'))+ltrim(rtrim(' " & desde & "'))"
                End If
                If objeto_desde.Text.Trim.Length = 0 And objeto_hasta.Text.Trim.Length <> 0 Then
                    str = str & " AND replicate('0'," & cantidad_ceros & "-len(" & tabla_num_or_des & "))+ltrim(rtrim(" + tabla_num_or_des + ")) <= replicate('0'," & cantidad_ceros & "-len('" & hasta & "'))+ltrim(rtrim(' " & hasta & "'))"
                End If
                Return str
            Case 1
                'Para Cantidad           (str)
                If objeto_desde.Text.Trim.Length <> 0 And objeto_hasta.Text.Trim.Length <> 0 Then
                    ' Bounds are compared as quoted literals. Against a numeric column, SQL Server
                    ' converts the literal to the column type, so '5' compares as 5.
                    str = str & " AND " & tabla_num_or_des & " >= '" & desde & "' AND " & tabla_num_or_des & " <= '" & hasta & "'"
                End If
                If objeto_desde.Text.Trim.Length <> 0 And objeto_hasta.Text.Trim.Length = 0 Then
                    str = str & " AND " & tabla_num_or_des & " >= '" & desde & "'"
                End If
                If objeto_desde.Text.Trim.Length = 0 And objeto_hasta.Text.Trim.Length <> 0 Then
                    str = str & " AND " & tabla_num_or_des & " <= '" & hasta & "'"
                End If
                Return str
        End Select
    End Function
    ''' <summary>
    ''' Compares the numeric Tag values that codigo_rango stores, not the visible text. When hasta
    ''' is smaller, it clears and focuses hasta and returns the message. Otherwise, including when a
    ''' Tag is not numeric, it returns "0".
    ''' </summary>
    Public Function validacion_rango_informe_por_COD(ByRef textbox_rango_desde As Windows.Forms.TextBox, ByRef textbox_rango_hasta As Windows.Forms.TextBox) As String
        Dim c_mensaje As String = "0"
        If textbox_rango_desde.Text.Trim.Length <> 0 And textbox_rango_hasta.Text.Trim.Length <> 0 Then
            If IsNumeric(textbox_rango_desde.Tag) = True And IsNumeric(textbox_rango_hasta.Tag) = True Then
                If Val(textbox_rango_desde.Tag) > Val(textbox_rango_hasta.Tag) Then
                    c_mensaje = "El Hasta no puede ser menor al desde. Favor Verifique...."

                    textbox_rango_hasta.Text = ""
                    textbox_rango_hasta.Focus()
                    Return c_mensaje
                End If
            End If
        End If
        Return c_mensaje
    End Function
    ''' <summary>
    ''' Stores in the textbox's Tag whatever Descripcion_Tabla returns for the typed code, ready for
    ''' validacion_rango_informe_por_COD. An empty box leaves the Tag untouched. The return value is
    ''' always "0".
    ''' </summary>
    Public Function codigo_rango(ByRef textbox_rango As Windows.Forms.TextBox, ByVal nombre_campo_codigo As String, ByVal nombre_tabla As String, ByVal nombre_campo_numcodigo As String, ByVal codigo_empresa As String) As String
        Dim fuc_ As Funcion = New Funcion
        Dim c_mensaje As String = "0"
        If Not textbox_rango.Text.Trim = "" Then
            textbox_rango.Tag = fuc_.Descripcion_Tabla(nombre_campo_codigo, nombre_tabla, nombre_campo_numcodigo, textbox_rango.Text, codigo_empresa)
        End If
        Return c_mensaje
    End Function
#End Region
    ''' <summary>
    ''' Table and column names are joined into the text. The value and company are parameters. The
    ''' first row's column is read as a Decimal, and no row, a null or a non-numeric value all give
    ''' 0 through the inner Catch.
    ''' </summary>
    Public Function TraeImporte(ByVal nombre_campo As String, ByVal nombre_tabla As String, ByVal campo_buscado As String, ByVal variable_ingresada As String, ByVal codigo_empresa As String) As Decimal
        Dim codigo As Long = 1
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT " & nombre_campo & " AS importe FROM " & nombre_tabla & " where " & campo_buscado & " = @VALOR and codempresa = @CODEMPRESA "
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@VALOR", If(variable_ingresada, ""))
            cmd.Parameters.AddWithValue("@CODEMPRESA", If(codigo_empresa, ""))
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                Return CDec(dr("importe"))
            Catch
                Return 0
            Finally
                dr.Close()
                cnn.Close()
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try
    End Function
#Region "Funciones Conta"
    ''' <summary>
    ''' With 0 decimals and a fractional part of exactly .5, adds 0.01 so that Math.Round's default
    ''' to-even rounding goes up: 2.5 → 2.51 → 3 instead of 2. For -2.5, Int gives -3, the
    ''' difference is 0.5, and the result is -2.49 → -2.
    ''' </summary>
    Public Function Ajuste(ByVal importe As Decimal, ByVal candecimales As Integer)
        If candecimales = 0 AndAlso Convert.ToDouble(importe - Int(importe)) = 0.5 Then
            importe = Convert.ToDouble(importe) + 0.01
        End If
        importe = Math.Round(importe, candecimales)
        Return importe
    End Function
#End Region
    ''' <summary>
    ''' Maps 1–12 to Spanish month names. Index 0 is never filled, so 0 returns Nothing, and any
    ''' value outside 0–12 throws IndexOutOfRangeException.
    ''' </summary>
    Public Function textomes(ByRef mes As Integer) As String
        Dim mesestring(12) As String
        mesestring(1) = "Enero"
        mesestring(2) = "Febrero"
        mesestring(3) = "Marzo"
        mesestring(4) = "Abril"
        mesestring(5) = "Mayo"
        mesestring(6) = "Junio"
        mesestring(7) = "Julio"
        mesestring(8) = "Agosto"
        mesestring(9) = "Setiembre"
        mesestring(10) = "Octubre"
        mesestring(11) = "Noviembre"
        mesestring(12) = "Diciembre"
        Return mesestring(mes)
    End Function
#Region "CONFIGURACIONES SUELDOS"
    ''' <summary>
    ''' Fills a table with the company's payroll settings, defaulting to 8 hours, 30 days and 0 for
    ''' each MOVI column under its alias. On an error it shows a message and returns Nothing. The
    ''' connection is closed in either case.
    ''' </summary>
    Public Function Sueldo(ByRef empresa As Long) As DataTable
        Dim dt As New DataTable("SUELDOS")
        dt.Rows.Clear()
        ser = New BD.ABD
        cnn = ser.Abrir
        Try
            sql = ""
            sql = "SELECT ISNULL(HORASLABORALES, 8) AS HORASLABORALES, ISNULL(DIASLABORALES, 30) AS DIASLABORALES, " &
                   "ISNULL(MOVI1, 0) AS AUSENCIAS, ISNULL(MOVI2, 0) AS HORASEXTRASNORMALES, " &
                   "ISNULL(MOVI3, 0) AS HORASEXTRASNOCTURNAS, ISNULL(MOVI4, 0) AS BONIFICACIONFAMILIAR, " &
                   "ISNULL(MOVI5, 0) AS VACACIONES, ISNULL(MOVI6, 0) AS AGUINALDO, ISNULL(MOVI7, 0) AS SUELDO, " &
                   "ISNULL(MOVI8, 0) AS IPS, ISNULL(MOVI9, 0) AS MASCULINO, ISNULL(MOVI10, 0) AS FEMENINO, " &
                   "ISNULL(MOVI11, 0) AS SUPERVISOR, ISNULL(MOVI12, 0) AS EMPLEADOS, ISNULL(MOVI13, 0) AS OBRERO, " &
                   "ISNULL(MOVI14, 0) AS MENOR FROM SUELDOCONFIG WHERE CODEMPRESA = " & empresa & ""
            cmd = New SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)
            Return dt
        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
#End Region
#Region "VENTAS"
    ''' <summary>
    ''' Loads one sale with its stamp number, date as dd/mm/yyyy text, client and net total =
    ''' gravada + IVA + exenta − descuento (e.g. 100 + 10 + 5 − 15 = 100). A sale whose client is
    ''' missing gives no row. An error shows a message and returns Nothing.
    ''' </summary>
    Public Function DtDatosVentaAutorizarReimpresion(ByVal codVenta As Long, ByVal codEmpresa As Long) As DataTable
        Dim dt As New DataTable("DATOSVENTA")
        dt.Rows.Clear()
        ser = New BD.ABD
        cnn = ser.Abrir
        Try
            sql = ""
            sql = "SELECT V.NROTIMBRADO AS TIMBRADO, CONVERT(VARCHAR(10), V.FECHAVENTA, 103) AS FECHAVENTA, " & vbCrLf &
"V.CODCLIENTE AS CODCLIENTE, C.NUMCLIENTE AS NUMCLIENTE, RTRIM(C.APELLIDO) + ' ' + RTRIM(C.NOMBRE) AS NOMBRECLIENTE, " & vbCrLf &
"((V.TOTALGRAVADA + V.TOTALIVA + V.TOTALEXENTA) - V.TOTALDESCUENTO) AS IMPORTE" & vbCrLf &
"FROM VENTAS V" & vbCrLf &
"INNER JOIN CLIENTES C ON V.CODCLIENTE = C.CODCLIENTE" & vbCrLf &
"WHERE CODVENTA = " & codVenta & " AND V.CODEMPRESA = " & codEmpresa
            cmd = New SqlCommand
            cmd.Connection = cnn
            cmd.CommandText = sql
            da = New SqlDataAdapter(cmd)
            da.Fill(dt)
            Return dt
        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
            Return Nothing
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
#End Region
End Class
