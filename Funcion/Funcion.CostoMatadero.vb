Imports System.Drawing.Imaging
Imports System.Drawing.Bitmap
Imports ZXing
Imports System.Data.OleDb
Partial Public Class Funcion
    ''' <summary>
    ''' Recomputes slaughter-plant costs one production at a time, in FECHAPRODUCCION order, and
    ''' feeds each output's unit cost into that product's running average. Input lines that are
    ''' neither purchases nor transfers are first priced at their product's current COSTOPP. Each
    ''' production's total input cost is then split over its output lines in proportion to sale
    ''' value. That unit cost is blended with prior stock into PRODUCTOS.COSTOPP and into a
    ''' COSTOPROMEDIO row dated on the production. Returns True when the loops finish; any exception
    ''' shows its message and yields False.
    ''' </summary>
    Public Function ActualizarCostoPromedioMatadero(codUsuario As Long,
                                                    codEmpresa As Long, ByVal condiciones As String,
                                                    CODPOLLITO As Long, CODPOLLO As Long) As Boolean
        Dim dts As New DataTable("PRODUCCION")
        Dim dti As New DataTable("PRODUCCIONDETALLE")
        Dim i As Integer, j As Integer
        Dim CODPRODUCCION As Long = 0, CODPRODUCTO As Long = 0
        Dim CANTIDADTOTAL As Decimal = 0, PRECIOTOTAL As Decimal = 0, COSTOTOTAL As Decimal = 0
        Dim CANTIDAD As Decimal = 0, PRECIO As Decimal = 0, PORCPRECIO As Decimal = 0, COSTO As Decimal = 0
        Dim COSTOANTERIOR As Decimal, STOCKANTERIOR As Decimal
        Try
            sql = ""
            ' condiciones is appended right after the company filter, so it must be empty or begin
            ' with a connector such as AND. Its FECHA placeholder is rewritten to the production
            ' date column.
            sql &= " SELECT PMI.CODPRODUCCION, PMI.CODPRODUCTO, P.COSTOPP " & _
" FROM PRODUCCIONMATADERO PM INNER JOIN PRODUCCIONMATADEROINGRESO PMI ON PMI.CODPRODUCCION = PM.CODPRODUCCION " & _
" INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = PMI.CODPRODUCTO " & _
" WHERE PMI.CODCOMPRA IS NULL " & _
" AND PMI.CODTRANSFERENCIA IS NULL " & _
" AND PM.CODEMPRESA = " & codEmpresa & " " & condiciones.Replace("FECHA", "PM.FECHAPRODUCCION") & _
" ORDER BY PM.FECHAPRODUCCION"
            ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 0
            da = New SqlClient.SqlDataAdapter(cmd)
            dts.Clear()
            da.Fill(dts)
            For i = 0 To dts.Rows.Count - 1
                ' The Decimal is held as text, reformatted with formato, and any comma is turned
                ' into a dot, so the number reads as a SQL literal whatever the regional decimal
                ' separator is.
                Dim COSTO1 As String = CType(dts.Rows(i)("COSTOPP"), Decimal)
                COSTO1 = CDec(COSTO1).ToString(formato)
                COSTO1 = COSTO1.Replace(",", ".")
                ' Each such input line takes the product's COSTOPP as it stands before this run.
                ' The COSTOPP updates made further down do not reach these lines until the next
                ' call.
                sql = " UPDATE PRODUCCIONMATADEROINGRESO " & _
" SET COSTO = " & COSTO1 & " " & _
"     WHERE CODPRODUCCION = " & dts.Rows(i)("CODPRODUCCION") & " " & _
"     AND CODPRODUCTO = " & dts.Rows(i)("CODPRODUCTO")
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            Next
            Dim costoTexto As String = ""
            sql = ""
            ' Same condiciones filter, here mapped to the unaliased date column. Date order
            ' matters because each production reads COSTOPROMEDIO rows that earlier iterations of
            ' this loop may have just written.
            sql = " SELECT PM.CODSUCURSAL, PM.CODPRODUCCION, PM.FECHAPRODUCCION, PM.CODMONEDA, PM.COTIZACION1 " & _
" FROM PRODUCCIONMATADERO PM " & _
" WHERE PM.CODEMPRESA = " & codEmpresa & " " & condiciones.Replace("FECHA", "FECHAPRODUCCION") & _
" ORDER BY PM.FECHAPRODUCCION"
            cmd.CommandText = sql
            cmd.CommandTimeout = 0
            da = New SqlClient.SqlDataAdapter(cmd)
            dts.Clear()
            da.Fill(dts)
            ' The connection is closed here and reopened for each production below. From this
            ' point, dts.Rows(i) refers to these production rows.
            ser.Cerrar(cnn)
            For i = 0 To dts.Rows.Count - 1
                CODPRODUCCION = Val(dts.Rows(i)("CODPRODUCCION"))
                CODPRODUCTO = 0
                CANTIDADTOTAL = 0 : PRECIOTOTAL = 0 : COSTOTOTAL = 0
                CANTIDAD = 0 : PRECIO = 0 : PORCPRECIO = 0 : COSTO = 0
                ' Total input cost of the production: purchase lines are weighted by PESO, while
                ' transfer lines and the remaining lines are weighted by CANTIDAD. Each ISNULL
                ' turns a missing kind into 0; for example, purchases worth 800 plus transfers
                ' worth 200 and nothing else give 1000.
                sql = "" : sql &= " SELECT ISNULL((SELECT SUM(PMI.PESO * PMI.COSTO) AS COSTO " & _
" FROM PRODUCCIONMATADEROINGRESO PMI " & _
" WHERE PMI.CODCOMPRA IS NOT NULL " & _
" AND PMI.CODPRODUCCION = " & CODPRODUCCION & "), 0) + " & _
" ISNULL((SELECT SUM(PMI.CANTIDAD * PMI.COSTO) AS COSTO " & _
" FROM PRODUCCIONMATADEROINGRESO PMI " & _
" WHERE PMI.CODTRANSFERENCIA IS NOT NULL " & _
" AND PMI.CODPRODUCCION = " & CODPRODUCCION & "), 0) + " & _
" ISNULL((SELECT SUM(PMI.CANTIDAD * PMI.COSTO) AS COSTO " & _
" FROM PRODUCCIONMATADEROINGRESO PMI " & _
" WHERE PMI.CODCOMPRA IS NULL " & _
" AND PMI.CODTRANSFERENCIA IS NULL " & _
" AND PMI.CODPRODUCCION = " & CODPRODUCCION & "), 0) AS COSTOTOTAL " : ser.Abrir(cnn)
                cmd.Connection = cnn
                cmd.CommandText = sql
                dr = cmd.ExecuteReader()
                If dr.HasRows = True Then
                    dr.Read()
                    COSTOTOTAL = CType(dr("COSTOTOTAL"), Decimal)
                Else
                    COSTOTOTAL = 0
                End If
                dr.Close()
                sql = ""
                ' The summed sale value of the outputs (CANTIDAD × PRECIO) is the denominator for
                ' splitting the input cost below.
                sql &= " SELECT ISNULL(SUM(PMS.CANTIDAD), 0) AS CANTIDADTOTAL, " & _
                    " ISNULL(SUM(PMS.CANTIDAD * PMS.PRECIO), 0) AS PRECIOTOTAL " & _
                    " FROM PRODUCCIONMATADEROSALIDA PMS " & _
                    " WHERE PMS.CODPRODUCCION = " & CODPRODUCCION
                cmd.CommandText = sql
                dr = cmd.ExecuteReader()
                If dr.HasRows = True Then
                    dr.Read()
                    PRECIOTOTAL = CType(dr("PRECIOTOTAL"), Decimal)
                    CANTIDADTOTAL = CType(dr("CANTIDADTOTAL"), Decimal)
                Else
                    PRECIOTOTAL = 0
                    CANTIDADTOTAL = 0
                End If
                dr.Close()
                sql = ""
                sql &= " SELECT PMS.CODPRODUCTO, PMS.CANTIDAD, PMS.PRECIO " & _
" FROM PRODUCCIONMATADEROSALIDA PMS " & _
" WHERE CODPRODUCCION = " & CODPRODUCCION & " ORDER BY PMS.CODPRODUCTO"
                cmd.CommandText = sql
                da = New SqlClient.SqlDataAdapter(cmd)
                ' Rows are cleared so that dti holds only this production's outputs.
                dti.Rows.Clear()
                da.Fill(dti)
                ser.Cerrar(cnn)
                For j = 0 To dti.Rows.Count - 1
                    CODPRODUCTO = Val(dti.Rows(j)("CODPRODUCTO"))
                    CANTIDAD = CType(dti.Rows(j)("CANTIDAD"), Decimal)
                    PRECIO = CType(dti.Rows(j)("PRECIO"), Decimal)
                    ' Each output gets the share of total cost that matches its share of sale
                    ' value, turned into a unit cost. Example: COSTOTOTAL 1000, output A is 10 at
                    ' 30 and B is 20 at 35, so PRECIOTOTAL is 1000. A gets 0.3, giving 1000 × 0.3
                    ' / 10 = 30; B gets 0.7, giving 700 / 20 = 35. A zero PRECIOTOTAL or CANTIDAD
                    ' throws DivideByZeroException, which ends the run through the Catch.
                    PORCPRECIO = ((PRECIO * CANTIDAD) / PRECIOTOTAL)
                    COSTO = ((COSTOTOTAL * PORCPRECIO) / CANTIDAD)

                    costoTexto = COSTO : costoTexto = CDec(costoTexto).ToString(formato) : costoTexto = costoTexto.Replace(",", ".")
                    ' The update is keyed on production and product, so every output row of that
                    ' product in this production receives the same cost.
                    sql = "" : sql &= " UPDATE PRODUCCIONMATADEROSALIDA SET COSTO = " & costoTexto & " " & _
" WHERE CODPRODUCCION = " & CODPRODUCCION & _
" AND CODPRODUCTO = " & CODPRODUCTO : ser.Abrir(cnn) : cmd.Connection = cnn
                    cmd.CommandText = sql : cmd.ExecuteNonQuery() : ser.Cerrar(cnn)
                    ' Picks the previous average cost. CalcularCostoAnterior is used when
                    ' Validar_Tabla yields 0 for COSTOPROMEDIO rows of this product dated before
                    ' the production; otherwise the value stored at the latest such date is used.
                    ' The trailing dashes start a T-SQL line comment, so anything a helper appends
                    ' after the condition on that line is ignored.
                    If Validar_Tabla("CODPRODUCTO", "COSTOPROMEDIO",
                                     "CODPRODUCTO = " & CODPRODUCTO &
                                     " AND FECHA < CAST('" & dts.Rows(i)("FECHAPRODUCCION") & "' AS DATETIME) ---",
                                     "", "") = 0 Then
                        COSTOANTERIOR = CalcularCostoAnterior(CODPRODUCTO, dts.Rows(i)("FECHAPRODUCCION"), 1, 1)
                    Else
                        ' Style 103 turns the latest earlier date into dd/mm/yyyy text, which the
                        ' next lookup casts back to DATETIME to find the row on that exact day.
                        Dim fechaMaxima As String = Descripcion_Tabla("CONVERT(VARCHAR(10), MAX(FECHA), 103)", "COSTOPROMEDIO",
                                                     "CODPRODUCTO = " & CODPRODUCTO &
                                                     " AND FECHA < CAST('" & dts.Rows(i)("FECHAPRODUCCION") & "' AS DATETIME) ---",
                                                     "", 0)
                        COSTOANTERIOR = CType(Descripcion_Tabla("''), (COSTOPROMEDIO",
                                                                "COSTOPROMEDIO",
                                                                "CODPRODUCTO = " & CODPRODUCTO &
                                                                " AND FECHA = CAST('" & fechaMaxima & "' AS DATETIME) ---",
                                                                "", 0), Decimal)
                    End If

                    ' Stock held before the production date; it is the weight given to the
                    ' previous average cost.
                    STOCKANTERIOR = CalcularStockAntesFecha(CODPRODUCTO, dts.Rows(i)("FECHAPRODUCCION"), codEmpresa, CODPOLLITO, CODPOLLO, 0)
                    Dim CODIGOBARRA As String = Descripcion_Tabla("CODIGOBARRA", "PRODUCTOS", "CODPRODUCTO",
                                                                  CODPRODUCTO, codEmpresa)
                    ' A negative stock only raises an informational message naming the day before
                    ' the production. The loop carries on, and the Select below treats the
                    ' negative stock like zero stock.
                    If STOCKANTERIOR < 0 Then
                        MsgBox("Cantidad negativa encontrada en fecha " & CDate(dts.Rows(i)("FECHAPRODUCCION")).AddDays(-1).ToShortDateString & vbCrLf &
               "para el producto " & CODIGOBARRA.Trim & "" & "", MsgBoxStyle.Information, "Negativos")
                    End If
                    ' With no positive prior stock, the new unit cost replaces the average;
                    ' otherwise the result is a quantity-weighted mean rounded to 5 decimals.
                    ' Example: 50 in stock at 20 plus 10 produced at 30 gives (1000 + 300) / 60 =
                    ' 21.66667.
                    Select Case STOCKANTERIOR
                        Case 0
                            costoTexto = COSTO
                        Case Is < 0
                            costoTexto = COSTO
                        Case Is > 0
                            costoTexto = Math.Round((((STOCKANTERIOR * COSTOANTERIOR) + (CANTIDAD * COSTO)) / (STOCKANTERIOR + CANTIDAD)), 5)
                    End Select
                    costoTexto = CDec(costoTexto).ToString(formato) : costoTexto = costoTexto.Replace(",", ".")

                    ser.Abrir(cnn) : cmd.Connection = cnn
                    ' COSTOPP is overwritten for each output, so after the loops it holds the
                    ' average from the latest production of each product.
                    sql = " UPDATE PRODUCTOS SET COSTOPP = " & costoTexto & " " & _
                        " WHERE CODPRODUCTO = " & CODPRODUCTO
                    cmd.CommandText = sql : cmd.ExecuteNonQuery()

                    ' Upserts the dated average, keyed on product and date only. CODSUCURSAL is
                    ' written only when a new row is inserted.
                    sql = " IF EXISTS (SELECT CODPRODUCTO FROM COSTOPROMEDIO " & vbCrLf &
                          " WHERE CODPRODUCTO = " & CODPRODUCTO & " AND " & vbCrLf &
                          " FECHA = CAST('" & dts.Rows(i)("FECHAPRODUCCION") & "' AS DATETIME)) " & vbCrLf &
                          " BEGIN " & vbCrLf &
                          "   UPDATE COSTOPROMEDIO SET COSTOPROMEDIO = " & costoTexto & " " & vbCrLf &
                          "   WHERE CODPRODUCTO = " & CODPRODUCTO & " " & vbCrLf &
                          "   AND FECHA = CAST('" & dts.Rows(i)("FECHAPRODUCCION") & "' AS DATETIME) " & vbCrLf &
                          " END " & vbCrLf &
                          " ELSE " & vbCrLf &
                          " BEGIN " & vbCrLf &
                          "   INSERT COSTOPROMEDIO (CODPRODUCTO, FECHA, CODSUCURSAL, COSTOPROMEDIO, CODUSUARIO, CODEMPRESA, FECGRA) " & vbCrLf &
                          "   VALUES(" & CODPRODUCTO & ", '" & dts.Rows(i)("FECHAPRODUCCION") & "', " & vbCrLf &
                          "   " & dts.Rows(i)("CODSUCURSAL") & ", " & costoTexto & ", " & codUsuario & ", " & codEmpresa & ", GETDATE()) " & vbCrLf &
                          " END "
                    cmd.CommandText = sql : cmd.ExecuteNonQuery()
                    ser.Cerrar(cnn)
                Next
            Next
            Return True
        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
            Return False
        Finally
            ' ser.Cerrar is called on every exit path, including after an exception in the middle
            ' of an iteration.
            ser.Cerrar(cnn)
        End Try
    End Function
End Class
