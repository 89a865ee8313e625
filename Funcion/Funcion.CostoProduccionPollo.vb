Partial Public Class Funcion

    ''' <summary>
    ''' Rebuilds chicken-growing production costs in two passes over all PRODUCCIONPOLLODETALLE
    ''' lines of the company. The first pass renumbers each production's lines into a fixed
    ''' processing order and zeroes CODPOLLITO averages. The second pass walks the lines in that
    ''' order, accumulating a per-bird cost in PRODUCCIONPOLLO.COSTOACTUAL and a running bird count
    ''' in TOTALENTRADAFECHA. The Integer exito is converted on return, so 1 becomes True and 0
    ''' becomes False.
    ''' </summary>
    Public Function ActualizarCostoPromedioProduccionPollo(ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal CODPOLLITO As Long, ByVal CODPOLLO As Long, ByVal condiciones As String) As Boolean

        Dim dtPollo As New DataTable("PRODUCCION")
        Dim fila As Integer
        Dim exito As Integer
        Dim CODPRODUCCION As Long = 0
        Dim LINEANUMERO As Long = 0
        Dim CODPRODUCTO As Long = 0
        Dim CANTIDAD As Decimal = 0.0
        Dim COSTO As Decimal = 0.0
        Dim TOTALENTRADAFECHA As Decimal = 0.0
        Dim COSTOPROMEDIO As Decimal = 0.0
        Dim valorCosto As String

        Try
            sql = ""
            ' The sort defines the processing order. Within a production and date, purchase lines
            ' come first, because CODCOMPRA descending puts non-zero codes before 0. Remaining
            ' ties are broken in turn: products other than CODPOLLO before CODPOLLO, lines without
            ' a return before returns, transfers before non-transfers, and lines without an
            ' adjustment before adjustments.
            sql = " SELECT P.CODSUCURSAL, PPD.CODPRODUCCION, " &
                "       ISNULL(PPD.CODCOMPRA, 0) AS CODCOMPRA, " &
                "       ISNULL(PPD.CODDEVOLUCIONCOMPRA, 0) AS CODDEVOLUCIONCOMPRA, " &
                "       ISNULL(PPD.CODTRANSFERENCIA, 0) AS CODTRANSFERENCIA, " &
                "       ISNULL(PPD.CODAJUSTE, 0) AS CODAJUSTE, " &
                "       (CASE WHEN PPD.CODPRODUCTO = " & CODPOLLO & " THEN 1 ELSE 0 END) AS ORDENPRODUCTO " &
                "       FROM PRODUCCIONPOLLODETALLE PPD INNER JOIN PRODUCCIONPOLLO P ON P.CODPRODUCCION = PPD.CODPRODUCCION " &
                "       WHERE P.CODEMPRESA = " & codEmpresa & " " &
                "      ORDER BY PPD.CODPRODUCCION, PPD.FECHA, CODCOMPRA DESC, ORDENPRODUCTO, CODDEVOLUCIONCOMPRA, CODTRANSFERENCIA DESC, CODAJUSTE "

            ser.Abrir(cnn)
            cmd.Connection = cnn
            cmd.CommandText = sql
            cmd.CommandTimeout = 0
            da = New SqlClient.SqlDataAdapter(cmd)
            dtPollo.Clear()
            da.Fill(dtPollo)

            For fila = 0 To dtPollo.Rows.Count - 1

                ' First row of a new production in the sorted data. The counter restarts, and the
                ' existing line numbers are multiplied by 100 before the lines are renumbered 1,
                ' 2, 3 in the order above.
                If CODPRODUCCION <> Val(dtPollo.Rows(fila).Item("CODPRODUCCION")) Then
                    CODPRODUCCION = Val(dtPollo.Rows(fila).Item("CODPRODUCCION"))
                    LINEANUMERO = 0
                    sql = " UPDATE PRODUCCIONPOLLODETALLE " &
                        " SET LINEANUMERO = LINEANUMERO * 100 " &
                        " WHERE CODPRODUCCION = " & CODPRODUCCION
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                    ' Zeroes every CODPOLLITO average in this production's branch, for all dates,
                    ' before the second pass writes them again.
                    sql = " UPDATE COSTOPROMEDIO " &
                        " SET COSTOPROMEDIO = 0 " &
                        " WHERE CODSUCURSAL = " & dtPollo.Rows(fila).Item("CODSUCURSAL") &
                        " AND CODPRODUCTO = " & CODPOLLITO
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                End If

                ' The update targets lines by the first non-zero reference, checked in the order
                ' purchase, return, transfer, adjustment, so all lines sharing that reference get
                ' the same number. A row with no reference at all matches every line of the
                ' production.
                LINEANUMERO = LINEANUMERO + 1
                sql = " UPDATE PRODUCCIONPOLLODETALLE " &
                    " SET LINEANUMERO = " & LINEANUMERO &
                    " WHERE CODPRODUCCION = " & CODPRODUCCION
                If Val(dtPollo.Rows(fila).Item("CODCOMPRA")) <> 0.0 Then
                    sql = sql &
                        " AND CODCOMPRA = " & Val(dtPollo.Rows(fila).Item("CODCOMPRA"))
                ElseIf Val(dtPollo.Rows(fila).Item("CODDEVOLUCIONCOMPRA")) <> 0.0 Then
                    sql = sql &
                        " AND CODDEVOLUCIONCOMPRA = " & Val(dtPollo.Rows(fila).Item("CODDEVOLUCIONCOMPRA"))
                ElseIf Val(dtPollo.Rows(fila).Item("CODTRANSFERENCIA")) <> 0.0 Then
                    sql = sql &
                        " AND CODTRANSFERENCIA = " & Val(dtPollo.Rows(fila).Item("CODTRANSFERENCIA"))
                ElseIf Val(dtPollo.Rows(fila).Item("CODAJUSTE")) <> 0.0 Then
                    sql = sql &
                        " AND CODAJUSTE = " & Val(dtPollo.Rows(fila).Item("CODAJUSTE"))
                End If
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()

                ' Detects the last row of a production, either because the next row belongs to
                ' another production or because this is the final row. Rows are ordered by date
                ' and purchases sort first within a date, so a purchase in that last position
                ' means the production's latest date holds only purchase lines. Those lines of
                ' that purchase are deleted.
                If fila <> dtPollo.Rows.Count - 1 Then
                    If Val(dtPollo.Rows(fila + 1).Item("CODPRODUCCION")) <> CODPRODUCCION Then
                        If Val(dtPollo.Rows(fila).Item("CODCOMPRA")) <> 0.0 Then
                            sql = " DELETE FROM PRODUCCIONPOLLODETALLE " &
                                " WHERE CODPRODUCCION = " & CODPRODUCCION &
                                " AND CODCOMPRA = " & Val(dtPollo.Rows(fila).Item("CODCOMPRA"))
                            cmd.CommandText = sql
                            cmd.ExecuteNonQuery()
                        End If
                    End If
                Else
                    If Val(dtPollo.Rows(fila).Item("CODCOMPRA")) <> 0.0 Then
                        sql = " DELETE FROM PRODUCCIONPOLLODETALLE " &
                            " WHERE CODPRODUCCION = " & CODPRODUCCION &
                            " AND CODCOMPRA = " & Val(dtPollo.Rows(fila).Item("CODCOMPRA"))
                        cmd.CommandText = sql
                        cmd.ExecuteNonQuery()
                    End If
                End If
            Next

            sql = ""
            ' The data is re-read in the new LINEANUMERO order, which now drives the cost walk.
            ' COSTO and CANTIDADFECHA are read fresh after the renumbering and deletions.
            sql = " SELECT P.CODSUCURSAL, P.FECHAINICIO, PPD.FECHA, PPD.CODPRODUCCION, PPD.LINEANUMERO, " &
                "       ISNULL(PPD.CODCOMPRA, 0) AS CODCOMPRA, " &
                "       ISNULL(PPD.CODDEVOLUCIONCOMPRA, 0) AS CODDEVOLUCIONCOMPRA, " &
                "       ISNULL(PPD.CODTRANSFERENCIA, 0) AS CODTRANSFERENCIA, " &
                "       ISNULL(PPD.CODAJUSTE, 0) AS CODAJUSTE, " &
                "       PPD.CODPRODUCTO, PPD.CANTIDAD, PPD.COSTO, PPD.CANTIDADFECHA " &
                "       FROM PRODUCCIONPOLLODETALLE PPD INNER JOIN PRODUCCIONPOLLO P ON P.CODPRODUCCION = PPD.CODPRODUCCION" &
                "       WHERE P.CODEMPRESA = " & codEmpresa & " " &
                "      ORDER BY PPD.CODPRODUCCION, PPD.LINEANUMERO "

            cmd.CommandText = sql
            da = New SqlClient.SqlDataAdapter(cmd)
            dtPollo.Clear()
            da.Fill(dtPollo)
            ' The connection is closed here; each write below opens and closes it around its own
            ' statements.
            ser.Cerrar(cnn)

            CODPRODUCCION = 0
            LINEANUMERO = 0
            For fila = 0 To dtPollo.Rows.Count - 1
                ' Per-production state: COSTOACTUAL restarts at 0, and TOTALENTRADAFECHA is seeded
                ' with the CANTIDAD that Descripcion_Tabla returns for CODPOLLITO purchase lines
                ' of this production. Later costs are spread over this bird count.
                If CODPRODUCCION <> Val(dtPollo.Rows(fila).Item("CODPRODUCCION")) Then
                    CODPRODUCCION = Val(dtPollo.Rows(fila).Item("CODPRODUCCION"))
                    LINEANUMERO = 0
                    CODPRODUCTO = 0
                    CANTIDAD = 0.0
                    COSTO = 0.0
                    TOTALENTRADAFECHA = 0.0
                    COSTOPROMEDIO = 0.0
                    ' The trailing dashes start a T-SQL line comment, so anything the helper adds
                    ' after the condition on that line is ignored.
                    TOTALENTRADAFECHA = Descripcion_Tabla("''), (CANTIDAD", "PRODUCCIONPOLLODETALLE", "CODCOMPRA IS NOT NULL AND CODPRODUCTO = " & CODPOLLITO & " AND CODPRODUCCION = " & CODPRODUCCION & " ---", "", 0)
                    sql = ""
                    sql = " UPDATE PRODUCCIONPOLLO SET COSTOACTUAL = 0 " &
                        "       WHERE CODPRODUCCION = " & CODPRODUCCION
                    ser.Abrir(cnn)
                    cmd.Connection = cnn
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    ser.Cerrar(cnn)
                End If

                LINEANUMERO = Val(dtPollo.Rows(fila).Item("LINEANUMERO"))
                CODPRODUCTO = Val(dtPollo.Rows(fila).Item("CODPRODUCTO"))
                Dim nuevoValor As String
                ' Purchase lines. A CODPOLLITO purchase adds its unit COSTO straight to the
                ' per-bird cost; any other purchased product is spread over the bird count.
                If Val(dtPollo.Rows(fila).Item("CODCOMPRA")) <> 0.0 Then
                    If CODPRODUCTO = CODPOLLITO Then
                        ' Adds the purchase's unit cost to COSTOACTUAL, then records the resulting
                        ' per-bird cost as CODPOLLITO's average for this line's date and branch.
                        COSTOPROMEDIO = dtPollo.Rows(fila).Item("COSTO")
                        valorCosto = COSTOPROMEDIO
                        valorCosto = CDec(valorCosto).ToString(formato)
                        valorCosto = valorCosto.Replace(",", ".")
                        sql = ""
                        sql = "UPDATE PRODUCCIONPOLLO SET COSTOACTUAL = COSTOACTUAL + " & valorCosto & "WHERE CODPRODUCCION = " & CODPRODUCCION
                        ser.Abrir(cnn)
                        cmd.Connection = cnn
                        cmd.CommandText = sql
                        cmd.ExecuteNonQuery()
                        ' COSTOACTUAL is read back inside the batch, so the stored average is the
                        ' accumulated value after the increment just executed, not this line's
                        ' cost alone.
                        sql = " DECLARE @COSTO AS NUMERIC(18, 5) 
       SET @COSTO = (SELECT COSTOACTUAL FROM PRODUCCIONPOLLO WHERE CODPRODUCCION = " & CODPRODUCCION & ")
 IF EXISTS (SELECT CODPRODUCTO FROM COSTOPROMEDIO 
 WHERE CODPRODUCTO = " & CODPOLLITO & " AND 
 FECHA = CAST('" & dtPollo.Rows(fila).Item("FECHA") & "' AS DATETIME) AND 
 CODSUCURSAL = " & dtPollo.Rows(fila).Item("CODSUCURSAL") & ") 
 BEGIN 
   UPDATE COSTOPROMEDIO SET COSTOPROMEDIO = @COSTO 
   WHERE CODPRODUCTO = " & CODPOLLITO & " 
   AND FECHA = CAST('" & dtPollo.Rows(fila).Item("FECHA") & "' AS DATETIME) 
   AND CODSUCURSAL = " & dtPollo.Rows(fila).Item("CODSUCURSAL") & "
 END 
 ELSE 
 BEGIN 
   INSERT COSTOPROMEDIO (CODPRODUCTO, FECHA, CODSUCURSAL, COSTOPROMEDIO, CODUSUARIO, CODEMPRESA, FECGRA) 
   VALUES(" & CODPOLLITO & ", '" & dtPollo.Rows(fila).Item("FECHA") & "', 
   " & dtPollo.Rows(fila).Item("CODSUCURSAL") & ", @COSTO, " & codUsuario & ", " & codEmpresa & ", GETDATE()) 
 END "
                        cmd.CommandText = sql
                        cmd.ExecuteNonQuery()
                        ser.Cerrar(cnn)

                    Else
                        CANTIDAD = dtPollo.Rows(fila).Item("CANTIDAD")
                        COSTO = dtPollo.Rows(fila).Item("COSTO")
                        ' Adds the input's cost per bird. For example, 500 units at 2 over 1000
                        ' birds adds 1000 / 1000 = 1 to COSTOACTUAL. With a zero bird count
                        ' nothing is added or written here, so no division takes place.
                        If TOTALENTRADAFECHA <> 0.0 Then
                            COSTOPROMEDIO = Math.Round((CANTIDAD * COSTO) / TOTALENTRADAFECHA, 5)
                            valorCosto = COSTOPROMEDIO
                            valorCosto = CDec(valorCosto).ToString(formato)
                            valorCosto = valorCosto.Replace(",", ".")

                            sql = ""
                            sql = "UPDATE PRODUCCIONPOLLO SET COSTOACTUAL = COSTOACTUAL + " & valorCosto & "WHERE CODPRODUCCION = " & CODPRODUCCION
                            ser.Abrir(cnn)
                            cmd.Connection = cnn
                            cmd.CommandText = sql
                            cmd.ExecuteNonQuery()
                            sql = " DECLARE @COSTO AS NUMERIC(18, 5) 
       SET @COSTO = (SELECT COSTOACTUAL FROM PRODUCCIONPOLLO WHERE CODPRODUCCION = " & CODPRODUCCION & ")
 IF EXISTS (SELECT CODPRODUCTO FROM COSTOPROMEDIO 
 WHERE CODPRODUCTO = " & CODPOLLITO & " AND 
 FECHA = CAST('" & dtPollo.Rows(fila).Item("FECHA") & "' AS DATETIME) AND 
 CODSUCURSAL = " & dtPollo.Rows(fila).Item("CODSUCURSAL") & ") 
 BEGIN 
   UPDATE COSTOPROMEDIO SET COSTOPROMEDIO = @COSTO 
   WHERE CODPRODUCTO = " & CODPOLLITO & " 
   AND FECHA = CAST('" & dtPollo.Rows(fila).Item("FECHA") & "' AS DATETIME) 
   AND CODSUCURSAL = " & dtPollo.Rows(fila).Item("CODSUCURSAL") & "
 END 
 ELSE 
 BEGIN 
   INSERT COSTOPROMEDIO (CODPRODUCTO, FECHA, CODSUCURSAL, COSTOPROMEDIO, CODUSUARIO, CODEMPRESA, FECGRA) 
   VALUES(" & CODPOLLITO & ", '" & dtPollo.Rows(fila).Item("FECHA") & "', 
   " & dtPollo.Rows(fila).Item("CODSUCURSAL") & ", @COSTO, " & codUsuario & ", " & codEmpresa & ", GETDATE()) 
 END "
                            cmd.CommandText = sql
                            cmd.ExecuteNonQuery()
                            ser.Cerrar(cnn)
                        Else

                        End If

                    End If
                    ' Executes sql once more. After either costed branch above, sql still holds
                    ' the COSTOPROMEDIO upsert, which writes the same COSTOACTUAL again.
                    ser.Abrir(cnn)
                    cmd.Connection = cnn
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()
                    ser.Cerrar(cnn)

                End If
                ' These four blocks are independent Ifs, so a line carrying several non-zero
                ' references passes through each matching block. Returns of CODPOLLITO lower the
                ' count used to spread later costs; the returned line itself is not re-costed.
                If Val(dtPollo.Rows(fila).Item("CODDEVOLUCIONCOMPRA")) <> 0.0 Then
                    If CODPRODUCTO = CODPOLLITO Then
                        TOTALENTRADAFECHA = TOTALENTRADAFECHA - CDec(dtPollo.Rows(fila).Item("CANTIDAD"))
                    End If
                End If
                ' Transfers of CODPOLLO take birds out of the count and are valued at the current
                ' per-bird cost. That cost also becomes CODPOLLO's average for the date and
                ' branch. Transfers of other products are costed like non-chick purchases and
                ' raise CODPOLLITO's average.
                If Val(dtPollo.Rows(fila).Item("CODTRANSFERENCIA")) <> 0.0 Then
                    If CODPRODUCTO = CODPOLLO Then
                        TOTALENTRADAFECHA = TOTALENTRADAFECHA - CDec(dtPollo.Rows(fila).Item("CANTIDAD"))

                        ser.Abrir(cnn)
                        cmd.Connection = cnn

                        sql = ""
                        sql = " UPDATE PRODUCCIONPOLLODETALLE SET COSTO = " &
                            "       (SELECT COSTOACTUAL FROM PRODUCCIONPOLLO WHERE CODPRODUCCION = " & CODPRODUCCION & ") " &
                            "       WHERE CODPRODUCCION = " & CODPRODUCCION &
                            " AND LINEANUMERO = " & LINEANUMERO

                        cmd.CommandText = sql
                        cmd.ExecuteNonQuery()

                        sql = " DECLARE @COSTO AS NUMERIC(18, 5) 
       SET @COSTO = (SELECT COSTOACTUAL FROM PRODUCCIONPOLLO WHERE CODPRODUCCION = " & CODPRODUCCION & ")
 IF EXISTS (SELECT CODPRODUCTO FROM COSTOPROMEDIO 
 WHERE CODPRODUCTO = " & CODPOLLO & " AND 
 FECHA = CAST('" & dtPollo.Rows(fila).Item("FECHA") & "' AS DATETIME) AND 
 CODSUCURSAL = " & dtPollo.Rows(fila).Item("CODSUCURSAL") & ") 
 BEGIN 
   UPDATE COSTOPROMEDIO SET COSTOPROMEDIO = @COSTO 
   WHERE CODPRODUCTO = " & CODPOLLO & " 
   AND FECHA = CAST('" & dtPollo.Rows(fila).Item("FECHA") & "' AS DATETIME) 
   AND CODSUCURSAL = " & dtPollo.Rows(fila).Item("CODSUCURSAL") & "
 END 
 ELSE 
 BEGIN 
   INSERT COSTOPROMEDIO (CODPRODUCTO, FECHA, CODSUCURSAL, COSTOPROMEDIO, CODUSUARIO, CODEMPRESA, FECGRA) 
   VALUES(" & CODPOLLO & ", '" & dtPollo.Rows(fila).Item("FECHA") & "', 
   " & dtPollo.Rows(fila).Item("CODSUCURSAL") & ", @COSTO, " & codUsuario & ", " & codEmpresa & ", GETDATE()) 
 END "
                        cmd.CommandText = sql
                        cmd.ExecuteNonQuery()
                        ser.Cerrar(cnn)
                    Else
                        ' Same spreading as for purchased inputs; for example, 200 units at 5 over
                        ' 800 birds adds 1000 / 800 = 1.25 to COSTOACTUAL.
                        CANTIDAD = dtPollo.Rows(fila).Item("CANTIDAD")
                        COSTO = dtPollo.Rows(fila).Item("COSTO")

                        If TOTALENTRADAFECHA <> 0.0 Then
                            COSTOPROMEDIO = Math.Round((CANTIDAD * COSTO) / TOTALENTRADAFECHA, 5)
                            valorCosto = COSTOPROMEDIO
                            valorCosto = CDec(valorCosto).ToString(formato)
                            valorCosto = valorCosto.Replace(",", ".")

                            sql = ""
                            sql = " UPDATE PRODUCCIONPOLLO SET COSTOACTUAL = COSTOACTUAL + " & valorCosto &
                                "       WHERE CODPRODUCCION = " & CODPRODUCCION
                            ser.Abrir(cnn)
                            cmd.Connection = cnn
                            cmd.CommandText = sql
                            cmd.ExecuteNonQuery()
                            sql = " DECLARE @COSTO AS NUMERIC(18, 5) 
       SET @COSTO = (SELECT COSTOACTUAL FROM PRODUCCIONPOLLO WHERE CODPRODUCCION = " & CODPRODUCCION & ")
 IF EXISTS (SELECT CODPRODUCTO FROM COSTOPROMEDIO 
 WHERE CODPRODUCTO = " & CODPOLLITO & " AND 
 FECHA = CAST('" & dtPollo.Rows(fila).Item("FECHA") & "' AS DATETIME) AND 
 CODSUCURSAL = " & dtPollo.Rows(fila).Item("CODSUCURSAL") & ") 
 BEGIN 
   UPDATE COSTOPROMEDIO SET COSTOPROMEDIO = @COSTO 
   WHERE CODPRODUCTO = " & CODPOLLITO & " 
   AND FECHA = CAST('" & dtPollo.Rows(fila).Item("FECHA") & "' AS DATETIME) 
   AND CODSUCURSAL = " & dtPollo.Rows(fila).Item("CODSUCURSAL") & "
 END 
 ELSE 
 BEGIN 
   INSERT COSTOPROMEDIO (CODPRODUCTO, FECHA, CODSUCURSAL, COSTOPROMEDIO, CODUSUARIO, CODEMPRESA, FECGRA) 
   VALUES(" & CODPOLLITO & ", '" & dtPollo.Rows(fila).Item("FECHA") & "', 
   " & dtPollo.Rows(fila).Item("CODSUCURSAL") & ", @COSTO, " & codUsuario & ", " & codEmpresa & ", GETDATE()) 
 END "
                            cmd.CommandText = sql
                            cmd.ExecuteNonQuery()
                            ser.Cerrar(cnn)
                        Else

                        End If
                    End If

                End If
                ' Adjustments of CODPOLLITO also reduce the bird count and stamp the line with the
                ' current COSTOACTUAL; no average is written for them.
                If Val(dtPollo.Rows(fila).Item("CODAJUSTE")) <> 0.0 Then
                    If CODPRODUCTO = CODPOLLITO Then
                        TOTALENTRADAFECHA = TOTALENTRADAFECHA - CDec(dtPollo.Rows(fila).Item("CANTIDAD"))

                        sql = ""
                        sql = " UPDATE PRODUCCIONPOLLODETALLE SET COSTO = " &
                            "       (SELECT COSTOACTUAL FROM PRODUCCIONPOLLO WHERE CODPRODUCCION = " & CODPRODUCCION & ") " &
                            "       WHERE CODPRODUCCION = " & CODPRODUCCION &
                            " AND LINEANUMERO = " & LINEANUMERO
                        ser.Abrir(cnn)
                        cmd.Connection = cnn
                        cmd.CommandText = sql
                        cmd.ExecuteNonQuery()

                        ser.Cerrar(cnn)
                    End If
                End If
                ' Every line, whatever its kind, records the bird count left after it was
                ' processed. Example: 1000 birds bought, then a return of 20 leaves 980, then a
                ' transfer of 300 CODPOLLO leaves 680.
                nuevoValor = TOTALENTRADAFECHA
                nuevoValor = CDec(nuevoValor).ToString(formato)
                nuevoValor = nuevoValor.Replace(",", ".")

                sql = ""
                sql = " UPDATE PRODUCCIONPOLLODETALLE SET CANTIDADFECHA = " & nuevoValor &
                    "       WHERE CODPRODUCCION = " & CODPRODUCCION &
                    "       AND LINEANUMERO = " & LINEANUMERO
                ser.Abrir(cnn)
                cmd.Connection = cnn
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
                ser.Cerrar(cnn)

            Next
            ' exito becomes 1 only once both passes finish; the Catch shows the message and sets
            ' it to 0.
            exito = 1

        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
            exito = 0
        Finally
            ' ser.Cerrar is called on every exit path, including after an exception between an
            ' open and its matching close.
            ser.Cerrar(cnn)
        End Try

        Return exito
    End Function

End Class
