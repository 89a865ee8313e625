Imports System.Data.SqlClient
Imports System.Windows.Forms.ListView
Imports BD
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.IO
Imports System.Drawing.Imaging
Partial Public Class Funcion

    ''' <summary>
    ''' Builds a lookup query over any table and exposes the chosen columns under the fixed aliases
    ''' CODIGO, NUMCODIGO, DESCRIPCION and, when given, CAMPO1 to CAMPO4, so a search grid reads the
    ''' same column names whatever the source. The rows go into the shared dt field, which is
    ''' returned. On an error a message box is shown and the function returns Nothing.
    ''' </summary>
    Public Function CargarBuscadorGrilla(ByVal nombre_tabla As String, ByVal nombre_codigo As String, ByVal nombre_numcodigo As String, ByVal nombre_descripcion As String, ByVal EmpCodigo As String, ByVal Orden As Integer, Optional ByVal sentencia_where As String = "", Optional ByVal groupby As String = "", Optional ByVal having As String = "", Optional ByVal ordenby As String = "", Optional ByVal Campo1 As String = "", Optional ByVal Campo2 As String = "", Optional ByVal Campo3 As String = "", Optional ByVal Campo4 As String = "") As DataTable
        Try
            ' Fill adds to the rows already in the table, so the previous result is cleared first;
            ' columns from earlier calls stay in place.
            dt.Rows.Clear()
            ser = New ABD
            cnn = ser.Abrir
            sql = ""
            ' DESCRIPCION is right-trimmed so fixed-width text columns do not carry trailing
            ' blanks into the grid.
            sql = "SELECT " & nombre_codigo & " AS CODIGO, " & nombre_numcodigo & " AS NUMCODIGO,  RTRIM(" & nombre_descripcion & ") AS DESCRIPCION"

            ' Each extra column is added only when given, under its own alias, and Orden values 2
            ' to 5 sort by those aliases. Asking for one of those orders without the matching
            ' CampoN gives a query that names an alias that does not exist.
            If Campo1.Trim <> "" Then
                sql = sql & ", " & Campo1.Trim & " AS CAMPO1 "
            End If
            If Campo2.Trim <> "" Then
                sql = sql & ", " & Campo2.Trim & " AS CAMPO2 "
            End If
            If Campo3.Trim <> "" Then
                sql = sql & ", " & Campo3.Trim & " AS CAMPO3 "
            End If
            If Campo4.Trim <> "" Then
                sql = sql & ", " & Campo4.Trim & " AS CAMPO4 "
            End If

            sql = sql & " FROM " & nombre_tabla & " "
            ' With no custom condition the rows are limited to CODEMPRESA = EmpCodigo. Otherwise
            ' EmpCodigo is placed right after the caller's text, so that text must end where a
            ' value is expected: "ESTADO = 0 AND CODEMPRESA =" with EmpCodigo "3" gives "WHERE
            ' ESTADO = 0 AND CODEMPRESA = 3".
            If sentencia_where.Trim = "" Then
                sql = sql & " WHERE CODEMPRESA =" & EmpCodigo & " "
            Else
                sql = sql & " WHERE " & sentencia_where & " " & EmpCodigo & " "
            End If
            If groupby.Trim <> "" Then
                sql = sql & " GROUP BY " & groupby
            End If
            If having.Trim <> "" Then
                sql = sql & " HAVING " & having
            End If
            ' Orden 0 sorts by NUMCODIGO, 1 by DESCRIPCION and 2 to 5 by CAMPO1 to CAMPO4. Any
            ' other value adds no ORDER BY and leaves the order to the server.
            Select Case Orden
                Case 0
                    sql = sql & " ORDER BY NUMCODIGO "
                Case 1
                    sql = sql & " ORDER BY DESCRIPCION "
                Case 2
                    sql = sql & " ORDER BY CAMPO1 "
                Case 3
                    sql = sql & " ORDER BY CAMPO2 "
                Case 4
                    sql = sql & " ORDER BY CAMPO3 "
                Case 5
                    sql = sql & " ORDER BY CAMPO4 "
            End Select

            da = New SqlDataAdapter(sql, cnn)
            da.Fill(dt)
            Dim cant As Integer = dt.Rows.Count - 1
            Return dt
        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
        Finally
            ' Runs on success and on error, so the connection opened above is closed whichever way
            ' the function ends.
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Spells the amount in uppercase Spanish words. The integer part is split into groups of three
    ''' digits from the right: Sem1 holds units, Sem2 thousands, Sem3 millions and Sem4 thousands of
    ''' millions. Each group is spelled as hundreds, tens and units, followed by its scale word, and
    ''' any fraction is added as "CON nn/100". For example 1250.75 gives "UN MIL DOSCIENTOS
    ''' CINCUENTA CON 75/100".
    ''' </summary>
    Public Shared Function NumeroaLetras(ByVal vnum As Decimal) As String
        Dim viRes As Decimal = vnum
        Dim Num2Text As String
        Dim sNum As String
        Dim Long1, J, K, Long2 As Long
        Dim Sem1, Sem2, Sem3, Sem4, Txt As String
        Dim SemAct As String
        Dim L1, L2 As Long

        ' Index 0 of each table is never read. Qnc only holds 11 to 15 because it is picked only
        ' for those values; the other teens are built from DIEZ plus Y plus a unit.
        Dim Unidad(9), Decena(9), Qnc(15), Cent(9), SemGrupo(4) As Object

        Unidad(1) = "UN "
        Unidad(2) = "DOS "
        Unidad(3) = "TRES "
        Unidad(4) = "CUATRO "
        Unidad(5) = "CINCO "
        Unidad(6) = "SEIS "
        Unidad(7) = "SIETE "
        Unidad(8) = "OCHO "
        Unidad(9) = "NUEVE "

        Decena(1) = "DIEZ "
        Decena(2) = "VEINTE "
        Decena(3) = "TREINTA "
        Decena(4) = "CUARENTA "
        Decena(5) = "CINCUENTA "
        Decena(6) = "SESENTA "
        Decena(7) = "SETENTA "
        Decena(8) = "OCHENTA "
        Decena(9) = "NOVENTA "

        Qnc(11) = "ONCE "
        Qnc(12) = "DOCE "
        Qnc(13) = "TRECE "
        Qnc(14) = "CATORCE "
        Qnc(15) = "QUINCE "

        Cent(1) = "CIENTO "
        Cent(2) = "DOSCIENTOS "
        Cent(3) = "TRESCIENTOS "
        Cent(4) = "CUATROCIENTOS "
        Cent(5) = "QUINIENTOS "
        Cent(6) = "SEISCIENTOS "
        Cent(7) = "SETECIENTOS "
        Cent(8) = "OCHOCIENTOS "
        Cent(9) = "NOVECIENTOS "

        SemGrupo(1) = ""
        SemGrupo(2) = "MIL "
        SemGrupo(3) = "MILLONES "
        ' The fourth group is thousands of millions, so it also ends in MIL; the MILLONES that
        ' must follow it comes from the third group's handling below.
        SemGrupo(4) = "MIL "

        ' The integer part is taken here, while viRes keeps the original amount for the cents. Str
        ' puts a leading space before a positive number, and LTrim removes it so Len counts only
        ' digits.
        vnum = Int(vnum)
        sNum = LTrim(Str(vnum))

        Long1 = Len(sNum)
        ' Unused groups default to three blanks, whose Val is 0.
        Long2 = 0 : Sem1 = "   " : Sem2 = "   " : Sem3 = "   " : Sem4 = "   " : Txt = ""


        ' The digit count sets how many groups exist. A number with more than 12 digits matches no
        ' case, leaves Long2 at 0 and gets no words for its integer part. Zero puts "0" in Sem1,
        ' which is skipped below, so it also gets no words.
        Select Case Long1

            Case 1 To 3
                Long2 = 1 : Sem1 = sNum

            Case 4 To 6
                ' For 12345 the length is 5, so Sem2 is "12" and Sem1 is "345".
                Long2 = 2 : Sem2 = sNum.Substring(0, Long1 - 3) : Sem1 = Microsoft.VisualBasic.Right(sNum, 3)

            Case 7 To 9
                Long2 = 3 : Sem3 = sNum.Substring(0, Long1 - 6) : Sem2 = sNum.Substring(Long1 - 6, 3) : Sem1 = Microsoft.VisualBasic.Right(sNum, 3)

            Case 10 To 12
                Long2 = 4 : Sem4 = sNum.Substring(0, Long1 - 9) : Sem3 = sNum.Substring(Long1 - 9, 3) : Sem2 = sNum.Substring(Long1 - 6, 3) : Sem1 = Microsoft.VisualBasic.Right(sNum, 3)

        End Select
        ' Groups are spelled from the highest down so the words come out in reading order.
        For K = Long2 To 1 Step -1

            Select Case K

                Case 4
                    SemAct = Sem4

                Case 3
                    SemAct = Sem3

                Case 2
                    SemAct = Sem2

                Case 1
                    SemAct = Sem1

            End Select

            L1 = Len(SemAct)
            L2 = 0

            ' A group whose value is zero adds nothing, not even its scale word, except in the
            ' millions case handled further down.
            If Val(SemAct) <> 0 Then
                ' J counts digit positions within the group. A leading group of one or two digits
                ' starts at case 1 or 2 and so skips the hundreds.
                For J = L1 To 1 Step -1

                    Select Case J

                        Case 3

                            Select Case Val(SemAct)

                                ' Exactly 100 is CIEN; every other hundreds digit uses the CIENTO
                                ' form, so 150 becomes "CIENTO CINCUENTA".
                                Case 100
                                    Txt = Txt + "CIEN "
                                Case Else
                                    Txt = Txt + Cent(Val(SemAct.Substring(0, 1)))
                            End Select

                            ' When tens and units are both zero the group is finished, so 300
                            ' stays "TRESCIENTOS".
                            If SemAct.Substring(1, 2) = "00" Then
                                Exit For
                            End If

                        Case 2

                            ' A zero tens digit sets L2 so no Y is written before the unit, and
                            ' 105 gives "CIENTO CINCO". Tens of 11 to 15 take a single word and
                            ' end the group. Other tens write the tens word and end the group when
                            ' the unit is zero.
                            If Val(SemAct.Substring(L1 - 2, 1)) <> 0 Then
                                If Val(SemAct.Substring(L1 - 2, 2)) > 10 And Val(SemAct.Substring(L1 - 2, 2)) < 16 Then
                                    Txt = Txt + Qnc(Val(SemAct.Substring(L1 - 2, 2)))
                                    Exit For
                                Else
                                    Txt = Txt + Decena(Val(SemAct.Substring(L1 - 2, 1)))
                                    If SemAct.Substring(L1 - 1, 1) = "0" Then
                                        Exit For
                                    End If
                                End If

                            Else
                                L2 = 1
                            End If

                        Case 1
                            ' Y joins tens and unit, so 16 becomes "DIEZ Y SEIS" and 42 becomes
                            ' "CUARENTA Y DOS".
                            If Val(SemAct) > 9 And L2 = 0 Then
                                Txt = Txt + "Y "
                            End If
                            ' A final unit of 1 in the lowest group reads UNO, as in "VEINTE Y
                            ' UNO". In higher groups it stays UN, so 21000 gives "VEINTE Y UN
                            ' MIL".
                            If Val(SemAct.Substring(L1 - 1, 1)) = 1 And K = 1 Then
                                Txt = Txt + "UNO "
                            Else
                                Txt = Txt + Unidad(Val(SemAct.Substring(L1 - 1, 1)))
                            End If

                    End Select
                Next J

                ' A group equal to 1 takes the singular, so 1000000 gives "UN MILLON" rather than
                ' "UN MILLONES".
                If K = 4 And Val(SemAct) = 1 Then
                    Txt = Txt + "MIL "
                Else
                    If K = 3 And Val(SemAct) = 1 Then
                        Txt = Txt + "MILLON "
                    Else
                        Txt = Txt + SemGrupo(K)
                    End If
                End If
            ElseIf K = 3 And Long2 = 4 Then
                ' When the millions group is zero but a higher group exists, MILLONES is still
                ' written, so 5000000000 gives "CINCO MIL MILLONES".
                Txt = Txt + SemGrupo(K)
            End If

        Next K

        ' Only a non-whole amount gets the suffix. The fraction times 100 is rounded to a whole
        ' number and written without padding, so 10.05 ends in "CON 5/100" and 10.5 ends in "CON
        ' 50/100".
        If viRes <> Int(viRes) Then
            viRes = (viRes - Int(viRes)) * 100
            viRes = Math.Round(viRes, 0)

            Txt = Txt + "CON " + AllTrim(Str(viRes)) + "/100"

        End If

        Return Txt
    End Function

    Public Shared Function AllTrim(ByVal MiCadena As String) As String
        Return MiCadena.Trim
    End Function
    ''' <summary>
    ''' A table that already has any columns is returned unchanged. When it has none or is Nothing,
    ''' the ByRef argument is replaced with a new table named IVA holding Codigo, NumIVA,
    ''' Descripcion, Importe and Impuesto, so the caller's variable points at the new table too.
    ''' </summary>
    Public Function MakeTableMIVA(ByRef mIva As DataTable) As DataTable
        Dim sinColumnas As Boolean
        Try
            ' Reading Columns on Nothing throws, and the catch treats that the same as a table
            ' with no columns.
            If mIva.Columns.Count > 0 Then
                sinColumnas = False
            Else
                sinColumnas = True
            End If
        Catch ex As Exception
            sinColumnas = True
        End Try

        If sinColumnas Then


            mIva = New DataTable("IVA")
            Dim Codigo As DataColumn = New DataColumn("Codigo", GetType(Int32))
            mIva.Columns.Add(Codigo)

            Dim NumIVA As DataColumn = New DataColumn("NumIVA", GetType(String))
            mIva.Columns.Add(NumIVA)

            Dim Descripcion As DataColumn = New DataColumn("Descripcion", GetType(String))
            mIva.Columns.Add(Descripcion)

            Dim Importe As DataColumn = New DataColumn("Importe", GetType(Decimal))
            mIva.Columns.Add(Importe)

            Dim Impuesto As DataColumn = New DataColumn("Impuesto", GetType(Decimal))
            mIva.Columns.Add(Impuesto)


        End If
        Return mIva
    End Function

    ''' <summary>
    ''' Runs the SQL in a SCRIPT.SQL file next to this assembly once the user confirms its text.
    ''' Returns True only when the script ran; a missing or empty file, a refusal or an error
    ''' returns False. The file is deleted only after the script succeeds, so a failed or declined
    ''' script stays in place for the next call.
    ''' </summary>
    Public Function EjecutarScript() As Boolean
        Dim RichText As New RichTextBox
        Dim x As String
        ser = New ABD
        cnn = ser.Abrir
        Try
            x = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location) + "\SCRIPT.SQL"
            sql = ""

            If System.IO.File.Exists(x) = False Then
                Return False
            End If

            ' The RichTextBox serves only to read the file as plain text into sql.
            RichText.LoadFile(x, RichTextBoxStreamType.PlainText)
            sql = RichText.Text

            If Not sql.Equals("") Then
                If MsgBox("¿Desea ejecutar este SCRIPT?" & ControlChars.CrLf & sql, MsgBoxStyle.Question + MsgBoxStyle.YesNo, "Función") = MsgBoxResult.Yes Then


                    ser.Abrir(cnn)
                    cmd = New SqlCommand
                    cmd.Connection = cnn
                    cmd.CommandText = sql
                    ' The whole file is sent as one command, so it must be a single batch that the
                    ' server accepts as a whole.
                    cmd.ExecuteNonQuery()
                    RichText.Dispose()
                    System.IO.File.Delete(x)
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function

    ''' <summary>
    ''' Returns the database server's current date as dd/mm/yyyy text (style 103), so the date comes
    ''' from the server clock rather than from this machine. If the read fails the result is "0".
    ''' </summary>
    Public Function FunFechaServidor() As String
        ser = New ABD
        cnn = ser.Abrir
        sql = ""
        sql = "select convert(varchar(10), getdate(), 103) as valor "
        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                Return CStr(dr.Item("valor"))
            Catch
                Return CStr(0)
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Returns the company's RUCCONTRIBUYENTE, with a null turned into an empty string by ISNULL.
    ''' When no company matches, Read finds no row, reading the column throws, and the result is
    ''' "0".
    ''' </summary>
    Public Function GetRucEmpresa(ByVal codempresa As String) As String
        ser = New ABD
        cnn = ser.Abrir
        sql = ""
        sql = "select isnull(RUCCONTRIBUYENTE, '') as RUC from EMPRESA where CODEMPRESA = @codempresa"
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@codempresa", codempresa)
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                Return CStr(dr.Item("RUC"))
            Catch
                Return CStr(0)
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Copies stored average costs onto sale and transfer lines. For each product and sale date in
    ''' the filtered sales, a cost is found in COSTOPROMEDIO and written to both cost columns of
    ''' that product's sale and transfer lines dated the same day. Returns True when every row is
    ''' processed and False after showing an error. Rows already written stay written, since no
    ''' transaction wraps them.
    ''' </summary>
    Public Function ActualizarCostoVenta(codUsuario As Long, codEmpresa As Long, ByVal condiciones As String, CODPOLLITO As Long, CODPOLLO As Long) As Boolean
        Dim Datatable As New DataTable("PRODUCTOS")
        Dim Contador As Integer
        Dim costoTexto As String
        Dim PRECIOVENTA, CostoAnterior, cantidad, actualizar As Decimal
        Try
            sql = ""
            ' condiciones is appended after the company filter, so it must start with AND, and
            ' every FECHA in it is renamed FECHAVENTA. Grouping by product and sale date gives one
            ' row per product per day, and the ordering handles each product's dates in ascending
            ' order.
            sql = " SELECT MAX(V.FECHAVENTA) AS FECHA, MAX(VD.CODPRODUCTO) AS PRODUCTO, " &
                " MAX(V.CODSUCURSAL) AS SUCURSAL, SUM(VD.CANTIDADVENTA) AS CANTIDAD " &
                " FROM VENTAS V " &
                "INNER JOIN SUCURSAL S ON S.CODSUCURSAL = V.CODSUCURSAL " &
                " INNER JOIN VENTASDETALLE VD ON VD.CODVENTA = V.CODVENTA " &
                " INNER JOIN PRODUCTOS P ON P.CODPRODUCTO = VD.CODPRODUCTO " &
                " INNER JOIN FAMILIA F ON F.CODFAMILIA = P.CODFAMILIA " &
                " INNER JOIN LINEA L ON L.CODLINEA = P.CODLINEA " &
                " INNER JOIN RUBRO R ON R.CODRUBRO = P.CODRUBRO " &
                " WHERE V.CODEMPRESA = " & codEmpresa & condiciones.Replace("FECHA", "FECHAVENTA") & " AND V.ESTADO = 0 " &
                " GROUP BY VD.CODPRODUCTO, V.FECHAVENTA " &
                " ORDER BY PRODUCTO, FECHA "
            ser.Abrir(cnn)

            cmd.Connection = cnn
            cmd.CommandText = sql
            ' A timeout of 0 lets the query run without a time limit. The connection is closed
            ' after the fill, and each row below opens it again for its updates.
            cmd.CommandTimeout = 0
            da = New SqlDataAdapter(cmd)
            da.Fill(Datatable)
            ser.Cerrar(cnn)


            For Contador = 0 To Datatable.Rows.Count - 1
                cantidad = 0
                CostoAnterior = 0
                actualizar = 0
                PRECIOVENTA = 0
                costoTexto = "0"

                ' When Validar_Tabla returns 0 for a stored cost of this product dated on or
                ' before the sale, the cost comes from CalcularCostoAnterior. Otherwise it is read
                ' in two steps: first the latest such date as dd/mm/yyyy text, then the cost
                ' stored at that date.
                If Validar_Tabla("CODPRODUCTO", "COSTOPROMEDIO", "CODPRODUCTO = " & Datatable.Rows(Contador).Item("PRODUCTO") & " AND FECHA <= CAST('" & Datatable.Rows(Contador).Item("FECHA") & "' AS DATETIME) ---", "", "") = 0 Then
                    CostoAnterior = CalcularCostoAnterior(Datatable.Rows(Contador).Item("PRODUCTO"), Datatable.Rows(Contador).Item("FECHA"), 1, 1)
                Else

                    Dim ultimaFecha As String = Descripcion_Tabla("CONVERT(VARCHAR(10), MAX(FECHA), 103)", "COSTOPROMEDIO", "CODPRODUCTO = " & Datatable.Rows(Contador).Item("PRODUCTO") & " AND FECHA <= CAST('" & Datatable.Rows(Contador).Item("FECHA") & "' AS DATETIME) ---", "", 0)
                    CostoAnterior = Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", "CODPRODUCTO = " & Datatable.Rows(Contador).Item("PRODUCTO") & " AND FECHA = CAST('" & ultimaFecha & "' AS DATETIME) ---", "", 0)
                End If

                ' A non-zero cost is written as found. A zero goes to the other branch, which
                ' takes the earliest cost stored on or after the sale date instead.
                If CostoAnterior <> 0 Then
                    'Expresamos el costo como cadena
                    costoTexto = CStr(CostoAnterior)
                    ' The cost is formatted with formato and commas are turned into dots, so the
                    ' number stays a valid SQL literal where the decimal separator is a comma;
                    ' 12,5 becomes 12.5.
                    costoTexto = CDec(costoTexto).ToString(formato)
                    costoTexto = costoTexto.Replace(",", ".")

                    ser.Abrir(cnn)
                    cmd.Connection = cnn

                    'ACTUALIZAMOS LAS VENTAS POSTERIORES
                    sql = " UPDATE VENTASDETALLE SET COSTOPROMEDIO = " & costoTexto & ", " &
                    " COSTOULTIMO = " & costoTexto & " " &
                    " WHERE CODPRODUCTO = " & Datatable.Rows(Contador).Item("PRODUCTO") &
                    " AND CODVENTA IN (SELECT CODVENTA FROM VENTAS WHERE FECHAVENTA = CAST('" & Datatable.Rows(Contador).Item("FECHA") & "' AS DATETIME)) "
                    ' Only lines of this product in sales dated exactly this row's FECHA are
                    ' changed, and COSTOPROMEDIO and COSTOULTIMO receive the same value.
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                    'ACTUALIZAMOS LAS TRANSFERENCIAS POSTERIORES
                    sql = " UPDATE TRANSFERENCIASDETALLE SET COSTOPROMEDIO = " & costoTexto & ", " &
                    " COSTOULTIMO = " & costoTexto & " " &
                    " WHERE CODPRODUCTO = " & Datatable.Rows(Contador).Item("PRODUCTO") &
                    " AND CODTRANSFERENCIA IN (SELECT CODTRANSFERENCIA FROM TRANFERENCIA WHERE FECHATRANSFERENCIA = CAST('" & Datatable.Rows(Contador).Item("FECHA") & "' AS DATETIME)) "
                    ' Transfers of the product on the same date get the same cost.
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                    ser.Cerrar(cnn)
                Else

                    ' Same two-step read as above, but it takes the first stored date on or after
                    ' the sale date. The updates that follow match the other branch.
                    Dim ultimaFecha As String = Descripcion_Tabla("CONVERT(VARCHAR(10), MIN(FECHA), 103)", "COSTOPROMEDIO", "CODPRODUCTO = " & Datatable.Rows(Contador).Item("PRODUCTO") & " AND FECHA >= CAST('" & Datatable.Rows(Contador).Item("FECHA") & "' AS DATETIME) ---", "", 0)
                    CostoAnterior = Descripcion_Tabla("''), (COSTOPROMEDIO", "COSTOPROMEDIO", "CODPRODUCTO = " & Datatable.Rows(Contador).Item("PRODUCTO") & " AND FECHA = CAST('" & ultimaFecha & "' AS DATETIME) ---", "", 0)
                    'Expresamos el costo como cadena
                    costoTexto = CStr(CostoAnterior)
                    costoTexto = CDec(costoTexto).ToString(formato)
                    costoTexto = costoTexto.Replace(",", ".")

                    ser.Abrir(cnn)
                    cmd.Connection = cnn

                    'ACTUALIZAMOS LAS VENTAS POSTERIORES
                    sql = " UPDATE VENTASDETALLE SET COSTOPROMEDIO = " & costoTexto & ", " &
                    " COSTOULTIMO = " & costoTexto & " " &
                    " WHERE CODPRODUCTO = " & Datatable.Rows(Contador).Item("PRODUCTO") &
                    " AND CODVENTA IN (SELECT CODVENTA FROM VENTAS WHERE FECHAVENTA = CAST('" & Datatable.Rows(Contador).Item("FECHA") & "' AS DATETIME)) "
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                    'ACTUALIZAMOS LAS TRANSFERENCIAS POSTERIORES
                    sql = " UPDATE TRANSFERENCIASDETALLE SET COSTOPROMEDIO = " & costoTexto & ", " &
                    " COSTOULTIMO = " & costoTexto & " " &
                    " WHERE CODPRODUCTO = " & Datatable.Rows(Contador).Item("PRODUCTO") &
                    " AND CODTRANSFERENCIA IN (SELECT CODTRANSFERENCIA FROM TRANFERENCIA WHERE FECHATRANSFERENCIA = CAST('" & Datatable.Rows(Contador).Item("FECHA") & "' AS DATETIME)) "
                    cmd.CommandText = sql
                    cmd.ExecuteNonQuery()

                    ser.Cerrar(cnn)
                End If
            Next

            Return True
        Catch ex As System.Exception
            MsgBox("Error" & vbCrLf & ex.Message)
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function

End Class
