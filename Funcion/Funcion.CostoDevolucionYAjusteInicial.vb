Imports System.Data.SqlClient

Partial Public Class Funcion

    ''' <summary>
    ''' Restamps the cost on returned-sale detail lines. Returns are grouped by product and return
    ''' date, the average cost in force for each group is found, and that cost is written as both
    ''' COSTOPROMEDIO and COSTOULTIMO. condiciones is appended after the company filter, so it must
    ''' begin with AND or be empty. It is written against a column called FECHA, which is renamed to
    ''' FECHADEVOLUCION here. Returns True when every group is processed, or False after showing the
    ''' first error.
    ''' </summary>
    Public Function ActualizarCostoDevolucionVenta(ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal condiciones As String, ByVal CODPOLLITO As Long, ByVal CODPOLLO As Long) As Boolean

        Dim dato As New DataTable("PRODUCTOS")
        Dim i As Integer
        Dim cod As Long
        Dim des As String
        Dim fecha As String
        Dim codigo As String
        Dim comprobante As String
        Dim numdoc As String
        Dim codmoneda_ajuste As Long
        Dim codmoneda_producto As Long
        Dim cotizacion As Decimal
        Dim cantidad As Decimal
        Dim costo As Decimal
        Dim nuevo_costo As String
        Dim costo_anterior As Decimal
        Dim fecha_ant As String
        Dim fecha_sgte As String
        Dim cod_sucursal As String
        Dim nueva_fecha_ant As String
        Dim nueva_fecha_sgte As String
        Dim costo_diferencia As Decimal
        Dim costo_resultado As Decimal
        Dim costo_resultado_dev As Decimal

        Try
            sql = ""
            ' GROUP BY makes each row one product on one return date, and ORDER BY handles each
            ' product oldest first. The MAX on date, product and branch only satisfies the
            ' grouping. The inner joins also drop details whose product has no matching FAMILIA,
            ' LINEA or RUBRO row, and they make those tables' columns available to condiciones.
            sql = " SELECT MAX(D.FECHADEVOLUCION) AS FECHA, MAX(DD.CODPRODUCTO) AS PRODUCTO, " & _
                  " MAX(D.CODSUCURSAL) AS SUCURSAL, SUM(DD.CANTIDADDEVUELTA) AS CANTIDAD " & _
                  " FROM DEVOLUCION D INNER JOIN SUCURSAL S ON S.CODSUCURSAL = D.CODSUCURSAL " & _
                  " INNER JOIN DEVOLUCIONDETALLE DD ON DD.CODDEVOLUCION = D.CODDEVOLUCION " & _
                  " INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = DD.CODPRODUCTO " & _
                  " INNER JOIN FAMILIA F ON F.CODFAMILIA = P.CODFAMILIA " & _
                  " INNER JOIN LINEA L ON L.CODLINEA = P.CODLINEA " & _
                  " INNER JOIN RUBRO R ON R.CODRUBRO = P.CODRUBRO " & _
                  " WHERE D.CODEMPRESA = " & codEmpresa & condiciones.Replace("FECHA", "FECHADEVOLUCION") & _
                  " GROUP BY DD.CODPRODUCTO, D.FECHADEVOLUCION " & _
                  " ORDER BY PRODUCTO, FECHA "

            ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = sql
            ' A timeout of 0 lets this grouping query run without a time limit.
            cmd.CommandTimeout = 0
            da = New SqlDataAdapter(cmd)
            da.Fill(dato)
            ' The connection is closed before the loop because each update below opens and closes
            ' it again on its own.
            ser.Cerrar(cnn)

            For i = 0 To dato.Rows.Count - 1

                ' These are reset per group so a value from the previous product never carries
                ' into this one.
                costo = 0
                cantidad = 0
                costo_diferencia = 0
                costo_resultado = 0
                nuevo_costo = "0"

                ' When Validar_Tabla returns 0 for COSTOPROMEDIO rows dated on or before the
                ' return, the cost comes from CalcularCostoAnterior. Otherwise it comes from the
                ' row at the MAX(FECHA) found below. The return date is turned into text with the
                ' client's culture before being cast on the server.
                If Validar_Tabla("CODPRODUCTO", "COSTOPROMEDIO", "CODPRODUCTO = " & dato.Rows(i)("PRODUCTO") & " AND " & _
                                 "FECHA <= CAST('" & dato.Rows(i)("FECHA") & "' AS DATETIME) ---", "", "") = 0 Then
                    costo = CalcularCostoAnterior(dato.Rows(i)("PRODUCTO"), dato.Rows(i)("FECHA"), 1, 1)
                Else
                    ' The MAX(FECHA) comes back as dd/mm/yyyy text (style 103) and is cast back to
                    ' DATETIME in the next lookup, so the server must read that text day-first.
                    fecha_ant = Descripcion_Tabla("CONVERT(VARCHAR(10), MAX(FECHA), 103)", "COSTOPROMEDIO", "CODPRODUCTO = " & dato.Rows(i)("PRODUCTO") & " AND " & _
                                                  "FECHA <= CAST('" & dato.Rows(i)("FECHA") & "' AS DATETIME) ---", "", 0)
                    costo = Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", "CODPRODUCTO = " & dato.Rows(i)("PRODUCTO") & " AND " & _
                                              "FECHA = CAST('" & fecha_ant & "' AS DATETIME) ---", "", 0)
                End If

                ' A zero cost means the backward lookup gave nothing usable, so the else branch
                ' looks forward in COSTOPROMEDIO instead.
                If costo <> 0 Then
                    nuevo_costo = costo
                    ' Formatting with formato and then swapping comma for dot gives a literal that
                    ' SQL Server reads as a decimal whatever the client culture is, e.g. 12,34567
                    ' becomes 12.34567.
                    nuevo_costo = CDec(nuevo_costo).ToString(formato)
                    nuevo_costo = nuevo_costo.Replace(",", ".")

                    ser.Abrir(cnn)
                    cmd.Connection = cnn
                    ' Every detail line of this product, in any return of the company dated that
                    ' day, gets the same cost, which matches how the query grouped them.
                    sql = " UPDATE DEVOLUCIONDETALLE SET COSTOPROMEDIO = " & nuevo_costo & ", " & _
                          " COSTOULTIMO = " & nuevo_costo & " " & _
                          " WHERE CODPRODUCTO = " & dato.Rows(i)("PRODUCTO") & " AND " & _
                          "CODDEVOLUCION IN (SELECT CODDEVOLUCION FROM DEVOLUCION WHERE CODEMPRESA = " & codEmpresa & " AND FECHADEVOLUCION = CAST('" & dato.Rows(i)("FECHA") & "' AS DATETIME)) "
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    ser.Cerrar(cnn)

                Else
                    ' Fallback uses the earliest COSTOPROMEDIO row on or after the return date. A
                    ' return dated before the product's first recorded average is therefore costed
                    ' at that first average.
                    fecha_sgte = Descripcion_Tabla("CONVERT(VARCHAR(10), MIN(FECHA), 103)", "COSTOPROMEDIO", "CODPRODUCTO = " & dato.Rows(i)("PRODUCTO") & " AND " & _
                                                  "FECHA >= CAST('" & dato.Rows(i)("FECHA") & "' AS DATETIME) ---", "", 0)
                    costo = Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", "CODPRODUCTO = " & dato.Rows(i)("PRODUCTO") & " AND " & _
                                              "FECHA = CAST('" & fecha_sgte & "' AS DATETIME) ---", "", 0)
                    nuevo_costo = costo
                    nuevo_costo = CDec(nuevo_costo).ToString(formato)
                    nuevo_costo = nuevo_costo.Replace(",", ".")

                    ser.Abrir(cnn)
                    cmd.Connection = cnn
                    ' This is the same update as in the branch above; only the source of the cost
                    ' differs.
                    sql = " UPDATE DEVOLUCIONDETALLE SET COSTOPROMEDIO = " & nuevo_costo & ", " & _
                          " COSTOULTIMO = " & nuevo_costo & " " & _
                          " WHERE CODPRODUCTO = " & dato.Rows(i)("PRODUCTO") & " AND " & _
                          "CODDEVOLUCION IN (SELECT CODDEVOLUCION FROM DEVOLUCION WHERE CODEMPRESA = " & codEmpresa & " AND FECHADEVOLUCION = CAST('" & dato.Rows(i)("FECHA") & "' AS DATETIME)) "
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    ser.Cerrar(cnn)
                End If
            Next

            ' This line is reached only after every group was written. The Catch shows the first
            ' exception in a message box and returns False.
            ActualizarCostoDevolucionVenta = True
        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
            ActualizarCostoDevolucionVenta = False
        Finally
            ' Cerrar runs again here so the connection is closed even when an exception is thrown
            ' between Abrir and Cerrar.
            ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the company's COSTOPROMEDIO rows that match condiciones, which must start with AND;
    ''' an empty condiciones removes every row of the company. The cost methods in this class read
    ''' COSTOPROMEDIO to find the cost in force on a date, so removing rows changes what they find.
    ''' Returns False after showing the error.
    ''' </summary>
    Public Function EliminarCostoPromedio(ByVal codEmpresa As Long, ByVal condiciones As String) As Boolean
        Try
            sql = ""
            sql = "DELETE FROM COSTOPROMEDIO WHERE CODEMPRESA = " & codEmpresa & condiciones
            ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            ser.Cerrar(cnn)
            EliminarCostoPromedio = True
        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
            EliminarCostoPromedio = False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

    ''' <summary>
    ''' Seeds average costs from type-1 adjustments. Each adjustment line with a nonzero cost
    ''' becomes the product's COSTOPP and the COSTOPROMEDIO row for that product and adjustment
    ''' date. Only stock-tracked products are read, the CODPOLLITO and CODPOLLO products are
    ''' excluded, and only adjustments up to a fixed cutoff date are taken.
    ''' </summary>
    Public Function ActualizarCostoPromedioAjusteInicial(ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal CODPOLLITO As Long, ByVal CODPOLLO As Long, ByVal condiciones As String) As Boolean

        Dim dato As New DataTable("AJUSTES")
        Dim i As Integer
        Dim cod As Long
        Dim des As String
        Dim fecha As String
        Dim codigo As String
        Dim comprobante As String
        Dim numdoc As String
        Dim codmoneda_ajuste As Long
        Dim codmoneda_producto As Long
        Dim cotizacion As Decimal
        Dim cantidad As Decimal
        Dim costo As Decimal
        Dim nuevo_costo As String
        Dim costo_anterior As Decimal
        Dim fecha_ant As String
        Dim fecha_sgte As String
        Dim cod_sucursal As String
        Dim nueva_fecha_ant As String
        Dim nueva_fecha_sgte As String
        Dim costo_diferencia As Decimal
        Dim costo_resultado As Decimal
        Dim costo_resultado_dev As Decimal


        Try
            sql = ""
            ' The two excluded product codes reach the query through T-SQL variables declared and
            ' set in the same batch. Ordering by product, date and CODAJUSTE makes each product's
            ' lines run oldest first.
            sql = " DECLARE @CODPOLLO AS NUMERIC(9), " & vbCrLf & _
                  "               @CODPOLLITO AS NUMERIC(9) " & vbCrLf & _
                  "       SET" & vbTab & "    @CODPOLLITO = " & CODPOLLITO & " " & vbCrLf & _
                  "       SET" & vbTab & "    @CODPOLLO = " & CODPOLLO & " " & vbCrLf & _
                  "       SELECT A.CODSUCURSAL AS SUCURSAL, AD.CODPRODUCTO AS CODPRODUCTO, RTRIM(P.DESPRODUCTO) AS DESPRODUCTO, " & vbCrLf & _
                  "       A.FECHAAJUSTE AS FECHA, A.CODAJUSTE, RTRIM(T.NUMTIPOCOMPRO) AS COMPROBANTE, RTRIM(A.NUMAJUSTE) AS NUMAJUSTE, " & vbCrLf & _
                  "       AD.CANTIDADAJUSTE AS CANTIDADAJUSTEDA, AD.COSTOPROMEDIO AS COSTOAJUSTE, " & vbCrLf & _
                  "       A.CODMONEDA AS CODMONEDAAJUSTE, P.CODMONEDA AS CODMONEDAPRODUCTO, A.COTIZACION1 AS COTIZACION " & vbCrLf & _
                  "       FROM AJUSTE A INNER JOIN TIPOCOMPROBANTE T ON T.CODCOMPROBANTE = A.CODCOMPROBANTE " & vbCrLf & _
                  "       INNER JOIN AJUSTEDETALLE AD ON AD.CODAJUSTE = A.CODAJUSTE " & vbCrLf & _
                  "       INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = AD.CODPRODUCTO " & vbCrLf & _
                  "       WHERE A.TIPOAJUSTE = 1 AND P.CODPRODUCTO NOT IN (@CODPOLLITO, @CODPOLLO) " & vbCrLf & _
                  "       AND A.CODEMPRESA = " & codEmpresa & " " & vbCrLf & _
                  "       AND P.ACTUALIZARSTOCK = 1 " & vbCrLf & _
                  "       AND A.FECHAAJUSTE <= CAST('31/12/2007' AS DATETIME) " & vbCrLf & _
                  "       ORDER BY P.CODPRODUCTO, A.FECHAAJUSTE, A.CODAJUSTE "

            ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 0
            da = New SqlDataAdapter(cmd)
            da.Fill(dato)
            ser.Cerrar(cnn)

            ' Because of that order, the last adjustment of a product is the one that stays in
            ' COSTOPP, e.g. costs of 4.2 then 4.5 leave 4.5. Two adjustments on the same date
            ' share one COSTOPROMEDIO row, and the higher CODAJUSTE wins.
            For i = 0 To dato.Rows.Count - 1
                cod = dato.Rows(i)("CODPRODUCTO")
                des = dato.Rows(i)("DESPRODUCTO")
                fecha = dato.Rows(i)("FECHA")
                codigo = dato.Rows(i)("CODAJUSTE")
                comprobante = dato.Rows(i)("COMPROBANTE")
                numdoc = dato.Rows(i)("NUMAJUSTE")
                codmoneda_ajuste = dato.Rows(i)("CODMONEDAAJUSTE")
                codmoneda_producto = dato.Rows(i)("CODMONEDAPRODUCTO")
                cotizacion = dato.Rows(i)("COTIZACION")
                cantidad = dato.Rows(i)("CANTIDADAJUSTEDA")
                costo = dato.Rows(i)("COSTOAJUSTE")
                ' The cost is rounded to 5 decimals, then formatted with formato with comma
                ' replaced by dot, which gives a culture-independent decimal literal for the SQL
                ' text.
                nuevo_costo = Math.Round(costo, 5)
                nuevo_costo = CDec(nuevo_costo).ToString(formato)
                nuevo_costo = nuevo_costo.Replace(",", ".")

                ' Zero-cost lines are skipped entirely, so they never overwrite a cost already
                ' written for the product.
                If costo <> 0 Then

                    ser.Abrir(cnn)
                    cmd.Connection = cnn
                    sql = ""
                    sql = " UPDATE PRODUCTOS SET COSTOPP = " & nuevo_costo & "        WHERE CODPRODUCTO = " & cod
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    ' This upsert runs in one batch: it updates the product-and-date row if it
                    ' exists, otherwise it inserts it with the adjustment's branch, the user and
                    ' the company.
                    sql = " IF EXISTS (SELECT CODPRODUCTO FROM COSTOPROMEDIO " & vbCrLf & " WHERE CODPRODUCTO = " & cod & " AND " & vbCrLf & _
                                                    " FECHA = CAST('" & fecha & "' AS DATETIME)) " & vbCrLf & " BEGIN " & vbCrLf & _
                                                    "   UPDATE COSTOPROMEDIO SET COSTOPROMEDIO = " & nuevo_costo & " " & vbCrLf & _
                                                    "   WHERE CODPRODUCTO = " & cod & " " & vbCrLf & "   AND FECHA = CAST('" & fecha & "' AS DATETIME) " & vbCrLf & " END " & vbCrLf & " ELSE " & vbCrLf & " BEGIN " & vbCrLf & _
                                                    "   INSERT COSTOPROMEDIO (CODPRODUCTO, FECHA, CODSUCURSAL, COSTOPROMEDIO, CODUSUARIO, CODEMPRESA, FECGRA) " & vbCrLf & _
                                                    "   VALUES(" & cod & ", '" & fecha & "', " & vbCrLf & "   " & dato.Rows(i)("SUCURSAL") & ", " & nuevo_costo & ", " & codUsuario & ", " & codEmpresa & ", GETDATE()) " & vbCrLf & _
                                                    " END "
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    ser.Cerrar(cnn)
                End If

            Next

            ActualizarCostoPromedioAjusteInicial = True
        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
            ActualizarCostoPromedioAjusteInicial = False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

End Class
