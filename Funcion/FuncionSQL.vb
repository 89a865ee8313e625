Imports System.Windows.Forms

Partial Public Class Funcion
    ''' <summary>
    ''' Returns "0" when the range is valid or either box is blank. Otherwise it returns the
    ''' message, clears Hasta and focuses it. Numeric values are compared as numbers, so "9" to "10"
    ''' is valid.
    ''' </summary>
    Public Function validacion_rango_informe(ByRef textbox_rango_desde As Control, ByRef textbox_rango_hasta As Control) As String
        validacion_rango_informe = "0"
        If textbox_rango_desde.Text.Trim.Length <> 0 And textbox_rango_hasta.Text.Trim.Length <> 0 Then
            If IsNumeric(textbox_rango_desde.Text) And IsNumeric(textbox_rango_hasta.Text) Then
                If Val(textbox_rango_desde.Text) > Val(textbox_rango_hasta.Text) Then
                    validacion_rango_informe = "El Hasta no puede ser menor al desde. Favor Verifique...."
                    textbox_rango_hasta.Text = ""
                    textbox_rango_hasta.Focus()
                End If
            Else
                ' When either value is not numeric the comparison is by text, so "A100" to "A20"
                ' is valid because "1" sorts before "2".
                If textbox_rango_desde.Text > textbox_rango_hasta.Text Then
                    validacion_rango_informe = "El Hasta no puede ser menor al desde. Favor Verifique...."
                    textbox_rango_hasta.Text = ""
                    textbox_rango_hasta.Focus()
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Multiplies the cost by the FACTORVENTA of the currency's latest COTIZACION row. A factor of
    ''' 7000 and a cost of 2 give 14000. The cost is sent as a text parameter, which SQL Server
    ''' converts when multiplying. A currency with no quotation gives a NULL price, the conversion
    ''' fails, a message is shown, and the result is 0.
    ''' </summary>
    Function calcular_precio_moneda_principal(ByVal ultimo_costo_articulo As String, ByVal codigo_de_moneda_del_articulo As Long, ByVal codigo_empresa As String) As Decimal
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = " SELECT @PCOSTO *  (SELECT ISNULL(FACTORVENTA,0) FROM COTIZACION WHERE CODMONEDA = " & codigo_de_moneda_del_articulo & "  AND FECHAMOVIMIENTO = (SELECT MAX(FECHAMOVIMIENTO) FROM COTIZACION WHERE CODMONEDA = " & codigo_de_moneda_del_articulo & ")) AS PRECIO "
        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@PCOSTO", If(ultimo_costo_articulo, ""))
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                a = dr.Item("Precio")
                calcular_precio_moneda_principal = dr.Item("Precio")
            Catch Y As Exception
                MsgBox("Error" & vbCrLf & Y.Message)
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try
        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Adds up, over every branch and product row: initial stock, plus purchases, minus sales with
    ''' ESTADO 0 or 9, plus TIPOAJUSTE 1 adjustments, minus TIPOAJUSTE 0 adjustments, plus returns.
    ''' Each movement counts from ULTIMOINVENTARIO through Hasta. A row with 10, 5, 3, 2, 1 and 1
    ''' gives 14. The selected CANTIDAD column is not added.
    ''' </summary>
    Public Function StockActual(ByVal EmpCodigo As Long, ByVal DesNumSucursal As String, ByVal HasNumSucursal As String, ByVal HastaFecha As String, ByVal DesCodBarraProducto As String) As Decimal
        ser = New BD.ABD
        ' A local connection leaves the shared cnn field untouched.
        Dim cnn2 As SqlClient.SqlConnection = ser.Abrir
        sql = ""
        ' Both @DESPRODUCTO and @HASPRODUCTO take @PDESPRODUCTO, so the product range is the
        ' single barcode passed in, while branches form a text range. CONVERT style 103 followed
        ' by a cast strips the time, so whole days are compared.
        sql = "DECLARE @HASTA DATETIME, @DESPRODUCTO VARCHAR(25), @HASPRODUCTO VARCHAR(25), @DESSUCURSAL VARCHAR(5), @HASSUCURSAL VARCHAR(5), @empre numeric(9) " & "SET @EMPRE  = " & EmpCodigo & " " & "SET @HASTA  = @PHASTA " & "SET @DESPRODUCTO = @PDESPRODUCTO " & "SET @HASPRODUCTO = @PDESPRODUCTO " & "SET @DESSUCURSAL = @PDESSUCURSAL " & "SET @HASSUCURSAL = @PHASSUCURSAL " & "SELECT PS.CODSUCURSAL, PS.CODPRODUCTO, PS.STOCKINICIAL, PS.ULTIMOINVENTARIO, PS.CANTIDAD, RTRIM(S.NUMSUCURSAL) AS NUMSUCURSAL, RTRIM(S.DESSUCURSAL) AS DESSUCURSAL, RTRIM(P.CODIGOBARRA) AS CODIGOBARRA, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, isnull((select sum(CD.CANTIDADCOMPRA) from COMPRASDETALLE cd, COMPRAS C where C.codempresa = @empre and C.codcompra = cd.codcompra AND p.codproducto = cd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = C.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA, 103) AS DATETIME) >= CAST(CONVERT(CHAR(10), PS.ULTIMOINVENTARIO, 103) AS DATETIME)  AND CAST(CONVERT(CHAR(10), C.FECHACOMPRA, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) as cantidadcom, isnull((select sum(VD.CANTIDADVENTA) from VENTASDETALLE Vd, VENTAS V where (V.ESTADO = 0 OR V.ESTADO = 9) and V.codempresa = @empre and V.codventa = Vd.codventa AND p.codproducto = vd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = v.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), v.FECHAVENTA,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),PS.ULTIMOINVENTARIO,103) AS DATETIME) AND CAST(CONVERT(CHAR(10), v.fechaventa,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) as cantidadven, isnull((select sum(AD.CANTIDADAJUSTE) from AJUSTEDETALLE Ad, AJUSTE A where A.TIPOAJUSTE = 1 and A.codempresa = @empre and A.codajuste = Ad.codajuste AND p.codproducto = ad.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = a.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), a.FECHAAJUSTE,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),PS.ULTIMOINVENTARIO, 103) AS DATETIME) AND CAST(CONVERT(CHAR(10), a.fechaajuste,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) as cantidadmas, isnull((select sum(AD.CANTIDADAJUSTE) from AJUSTEDETALLE Ad, AJUSTE A where A.TIPOAJUSTE = 0 and A.codempresa = @empre and A.codajuste = Ad.codajuste AND p.codproducto = ad.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = a.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), a.FECHAAJUSTE,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),PS.ULTIMOINVENTARIO, 103) AS DATETIME) AND CAST(CONVERT(CHAR(10), a.fechaajuste,103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) as cantidadmenos, isnull((select sum(DD.CANTIDADDEVUELTA) from DEVOLUCIONDETALLE Dd, DEVOLUCION D where D.codempresa = @empre and D.coddevolucion = dd.coddevolucion AND p.codproducto = dd.codproducto AND P.CODPRODUCTO = PS.CODPRODUCTO AND PS.CODSUCURSAL = D.CODSUCURSAL  AND CAST(CONVERT(CHAR(10), D.FECHADEVOLUCION,103) AS DATETIME) >= CAST(CONVERT(CHAR(10),PS.ULTIMOINVENTARIO, 103) AS DATETIME) AND CAST(CONVERT(CHAR(10), D.fechadevolucion, 103) AS DATETIME) <= (CAST(@HASTA AS DATETIME))), 0) as cantidaddev FROM PRODUCTOSUCURSAL PS, SUCURSAL S, PRODUCTOS P " & "WHERE PS.CODSUCURSAL = S.CODSUCURSAL AND  P.CODPRODUCTO = PS.CODPRODUCTO AND S.NUMSUCURSAL BETWEEN @DESSUCURSAL AND @HASSUCURSAL AND P.CODIGOBARRA BETWEEN @DESPRODUCTO AND @HASPRODUCTO" & " order by s.numsucursal, p.codigobarra"
        Try
            Dim VStockActual As Decimal
            cmd = New SqlClient.SqlCommand(sql, cnn2)
            cmd.Parameters.AddWithValue("@PHASTA", If(HastaFecha, ""))
            cmd.Parameters.AddWithValue("@PDESPRODUCTO", If(DesCodBarraProducto, ""))
            cmd.Parameters.AddWithValue("@PDESSUCURSAL", If(DesNumSucursal, ""))
            cmd.Parameters.AddWithValue("@PHASSUCURSAL", If(HasNumSucursal, ""))
            dr = cmd.ExecuteReader
            While dr.Read()
                VStockActual = VStockActual + dr("stockinicial")
                VStockActual = VStockActual + dr("cantidadcom")
                VStockActual = VStockActual - dr("cantidadven")
                VStockActual = VStockActual + dr("cantidadmas")
                VStockActual = VStockActual - dr("cantidadmenos")
                VStockActual = VStockActual + dr("cantidaddev")
            End While
            Return VStockActual
        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
            ' Any error shows a message and returns 0, the same value as a product with no stock.
            Return 0
        Finally
            If dr IsNot Nothing Then dr.Close()
            cnn2.Close()
            ser.Cerrar(cnn2)
        End Try
    End Function
    ''' <summary>
    ''' Returns the column's minimum as text. An empty table gives NULL, the conversion fails and
    ''' the 0 returned becomes "0". An error before the reader opens shows a message and returns
    ''' Nothing.
    ''' </summary>
    Public Function MinimoFecha(ByVal nombre_campo As String, ByVal nombre_tabla As String) As String
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT MIN(" & nombre_campo & ") AS minimo FROM " & nombre_tabla & ""
        sql = sql & " "
        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                Dim minimo As String
                minimo = dr.Item("minimo")
                Return minimo
            Catch ex As Exception
                Return 0
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try
        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Opens a reader of code, trimmed number and description. With no condition it filters by
    ''' CODEMPRESA. With a condition, the company code is written right after it, so the condition
    ''' must end expecting it, as in "&lt;condition&gt; AND CODEMPRESA =". Orden 0 sorts by padded
    ''' number and 1 by description; other values leave the SQL empty. Reader and connection stay
    ''' open for the caller.
    ''' </summary>
    Public Function Buscar_Where(ByVal nombre_campo_codigo As String, ByVal nombre_campo_numcodigo As String, ByVal nombre_campo_descripcion As String, ByVal nombre_tabla As String, ByVal sentencia_where As String, ByVal codigo_empresa As Long, Optional ByVal Orden As Integer = 0) As SqlClient.SqlDataReader
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        Select Case Orden
            Case 0
                If sentencia_where.Trim = "" Then
                    ' Zero-padding to ten characters makes codes sort numerically: "7" becomes
                    ' "0000000007", ahead of "12". REPLICATE returns NULL for a negative count, so
                    ' codes longer than ten characters get a NULL sort key.
                    sql = "SELECT " & nombre_campo_codigo & " as Codigo, rtrim(" & nombre_campo_numcodigo & ") as NumCodigo, " & nombre_campo_descripcion & " AS Descripcion, " & "/*Para ordene correctamente by renvotor 16/03/2006*/" & "replicate('0',10-len(" & nombre_campo_numcodigo & "))+ltrim(rtrim(" & nombre_campo_numcodigo & ")) as NumCodigoOrden" & " FROM " & nombre_tabla & " where CODEMPRESA = " & codigo_empresa & " " & sentencia_where & " ORDER BY NumCodigoOrden " & "/*end orden*/"
                Else
                    sql = "SELECT " & nombre_campo_codigo & " as Codigo, rtrim(" & nombre_campo_numcodigo & ") as NumCodigo, " & nombre_campo_descripcion & " AS Descripcion, " & "/*Para ordene correctamente by renvotor 16/03/2006*/" & "replicate('0',10-len(" & nombre_campo_numcodigo & "))+ltrim(rtrim(" & nombre_campo_numcodigo & ")) as NumCodigoOrden" & " FROM " & nombre_tabla & " where " & sentencia_where & " " & codigo_empresa & "  ORDER BY NumCodigoOrden " & "/*end orden*/"
                End If
            Case 1
                If sentencia_where.Trim = "" Then
                    sql = "SELECT " & nombre_campo_codigo & " as Codigo, rtrim(" & nombre_campo_numcodigo & ") as NumCodigo, " & nombre_campo_descripcion & " AS Descripcion FROM " & nombre_tabla & " where CODEMPRESA = " & codigo_empresa & " " & sentencia_where & " ORDER BY " & nombre_campo_descripcion & " "
                Else
                    sql = "SELECT " & nombre_campo_codigo & " as Codigo, rtrim(" & nombre_campo_numcodigo & ") as NumCodigo, " & nombre_campo_descripcion & " AS Descripcion FROM " & nombre_tabla & " where " & sentencia_where & " " & codigo_empresa & " ORDER BY " & nombre_campo_descripcion & " "
                End If
        End Select
        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader
            Buscar_Where = dr
        Catch dbexError As SqlClient.SqlException
            MsgBox(dbexError.Message)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Builds the same SQL as Buscar_Where with the description trimmed, fills a DATOS table and
    ''' closes the connection. On error it shows a message and the result stays Nothing.
    ''' </summary>
    Public Function Buscar_Datos(ByVal nombre_campo_codigo As String, ByVal nombre_campo_numcodigo As String, ByVal nombre_campo_descripcion As String, ByVal nombre_tabla As String, ByVal sentencia_where As String, ByVal codigo_empresa As Long, Optional ByVal Orden As Integer = 0) As DataTable
        Dim VDatos As New DataTable("DATOS")

        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        ' toma el parámetro indicado para armar la sentencia
        Select Case Orden
            Case 0
                If sentencia_where.Trim = "" Then
                    sql = "SELECT " & nombre_campo_codigo & " AS CODIGO, RTRIM(" & nombre_campo_numcodigo & ") AS NUMCODIGO, RTRIM(" & nombre_campo_descripcion & ") AS DESCRIPCION, " & "/*PARA ORDENE CORRECTAMENTE BY RENVOTOR 16/03/2006*/" & "REPLICATE('0',10-LEN(" & nombre_campo_numcodigo & "))+LTRIM(RTRIM(" & nombre_campo_numcodigo & ")) AS NUMCODIGOORDEN" & " FROM " & nombre_tabla & " WHERE CODEMPRESA = " & codigo_empresa & " " & sentencia_where & " ORDER BY NUMCODIGOORDEN " & "/*END ORDEN*/"
                Else
                    sql = "SELECT " & nombre_campo_codigo & " AS CODIGO, RTRIM(" & nombre_campo_numcodigo & ") AS NUMCODIGO, RTRIM(" & nombre_campo_descripcion & ") AS DESCRIPCION, " & "/*PARA ORDENE CORRECTAMENTE BY RENVOTOR 16/03/2006*/" & "REPLICATE('0',10-LEN(" & nombre_campo_numcodigo & "))+LTRIM(RTRIM(" & nombre_campo_numcodigo & ")) AS NUMCODIGOORDEN" & " FROM " & nombre_tabla & " WHERE " & sentencia_where & " " & codigo_empresa & "  ORDER BY NUMCODIGOORDEN " & "/*END ORDEN*/"
                End If
            Case 1
                If sentencia_where.Trim = "" Then
                    sql = "SELECT " & nombre_campo_codigo & " AS CODIGO, RTRIM(" & nombre_campo_numcodigo & ") AS NUMCODIGO, RTRIM(" & nombre_campo_descripcion & ") AS DESCRIPCION FROM " & nombre_tabla & " WHERE CODEMPRESA = " & codigo_empresa & " " & sentencia_where & " ORDER BY " & nombre_campo_descripcion & " "
                Else
                    sql = "SELECT " & nombre_campo_codigo & " AS CODIGO, RTRIM(" & nombre_campo_numcodigo & ") AS NUMCODIGO, RTRIM(" & nombre_campo_descripcion & ") AS DESCRIPCION FROM " & nombre_tabla & " WHERE " & sentencia_where & " " & codigo_empresa & " ORDER BY " & nombre_campo_descripcion & " "
                End If
        End Select
        Try
            da = New SqlClient.SqlDataAdapter(sql, cnn)
            da.Fill(VDatos)
            Buscar_Datos = VDatos
        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Finds the user's permissions on a module, matched by description within the system number.
    ''' Returns the module code if any of the nine flags is nonzero. All flags zero, no row, or a
    ''' read error gives 0, and only the first row is examined.
    ''' </summary>
    Public Function Entrar_OpciondeMenu(ByVal CodUsuario As Long, ByVal CodModulo As String, ByVal CodEmpresa As Long, ByVal NumSistema As String) As Long
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        ' @CodModulo is CHAR(40), so the description is padded or cut to forty characters before
        ' it is compared with DESMODULO.
        sql = "declare @CodUsuario as numeric(18), @CodEmpresa as numeric(18), @CodModulo as CHAR(40) " & "set @CodUsuario = " & CodUsuario & " set @codempresa = " & CodEmpresa & " set @codmodulo  = @PCODMODULO " & "select isnull(MU.codmodulo,0) as modulo, (MU.[SELECT]) AS S, (MU.[INSERT]) AS I , (MU.[UPDATE]) AS U, (MU.[DELETE]) AS D, " & "(MU.[PRINT]) AS P, (MU.VENCIDAS) AS V, (MU.LIMITECREDITO) AS L, (MU.[DESC]) AS DS,(MU.ANULAR) AS A " & "from MODULOUSUARIO MU, MODULOS M, SISTEMAS S " & "WHERE MU.CODUSUARIO = @CODUSUARIO AND MU.CODMODULO = M.CODMODULO AND S.NUMSISTEMAS = @PNUMSISTEMA AND M.CODSISTEMAS = S.CODSISTEMAS AND MU.CODEMPRESA = @CODEMPRESA AND M.DESMODULO = @CODMODULO "
        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@PCODMODULO", If(CodModulo, ""))
            cmd.Parameters.AddWithValue("@PNUMSISTEMA", If(NumSistema, ""))
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                If dr.Item("S") = 0 And dr.Item("I") = 0 And dr.Item("U") = 0 And dr.Item("D") = 0 And dr.Item("P") = 0 And dr.Item("V") = 0 And dr.Item("L") = 0 And dr.Item("DS") = 0 And dr.Item("A") = 0 Then
                    Return 0
                Else
                    Return dr.Item("modulo")
                End If
            Catch ex As Exception
                Return 0
            Finally
                dr.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Reads DECIMALES for the company's main currency, CONFIGURACION.MONEDA1 joined to MONEDA. The
    ''' returned 0 or 1 converts to Boolean, so 2 gives True. A missing row throws on read, shows a
    ''' message and gives False.
    ''' </summary>
    Public Function DecimalPrincipal(ByVal Codigo_Empresa As Long) As Boolean
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT DECIMALES AS DECIMALES FROM CONFIGURACION C INNER JOIN MONEDA M ON C.MONEDA1 = M.CODMONEDA WHERE C.CODEMPRESA = " & Codigo_Empresa & ""
        sql = sql & " "
        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader
            dr.Read()
            If dr.Item("DECIMALES") = 0 Then
                Return 0
            Else
                Return 1
            End If
        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
        Finally
            dr.Close()
            ser.Cerrar(cnn)
        End Try
    End Function
End Class
