Imports System
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Reflection
Imports System.Text.RegularExpressions

Imports System.Net.Mail
Partial Public Class Funcion
    ''' <summary>
    ''' Helper that opens and closes connections. Most methods replace it with a new instance before
    ''' calling Abrir and hand the connection back to that instance's Cerrar. Insertar and
    ''' recuperarPendientes reuse whatever instance is already here.
    ''' </summary>
    Private ser As New BD.ABD
    Private sql As String
    ''' <summary>
    ''' Every method shares these fields and overwrites them with its own command, reader, adapter
    ''' or connection. Whatever they hold belongs to the most recent call on this instance.
    ''' </summary>
    Private cmd As New SqlCommand
    Private ds As System.Data.DataSet
    Private dr As SqlDataReader
    Private da As SqlDataAdapter
    Private cnn As New SqlConnection
    Private a, b, c, strFecha As String
    Dim formato As New System.Globalization.CultureInfo("es-PY", True)
    Private fecha, bb As Date
    Private temp As Integer
    ''' <summary>
    ''' cual, cargando and A1 to A3 hold the parse state of ColorRed, ColorGreen and ColorBlue. Each
    ''' of those methods resets them first, so an earlier call never affects a result.
    ''' </summary>
    Private cual As Integer
    Private A1 As Integer
    Private A2 As Integer
    Private A3 As Integer
    Private cargando As String
    Private TextoCuenta1 As String
    Private TextoCuenta2 As String
    Dim dt As New DataTable("dtResultado")


    ''' <summary>
    ''' Runs any query text on its own connection, because the local con and cnn shadow the shared
    ''' fields. The rows come back in a table named "Table". A failing query shows a message box
    ''' instead of throwing. The table is still returned, empty or partly filled, so callers never
    ''' receive Nothing.
    ''' </summary>
    Public Function TraerDataTable(ByVal sql As String) As DataTable


        Dim con As New BD.ABD
        Dim cnn As SqlConnection = con.Abrir()
        Dim dt As New DataTable("Table")

        Try
            Dim da As New SqlDataAdapter(sql, cnn)
            da.Fill(dt)

        Catch ex As Exception
            MsgBox("Error al recuperar los datos. Detalles:" & vbCrLf & ex.Message)
        Finally
            con.Cerrar(cnn)
        End Try

        Return dt

    End Function


    Public Function IsValidEmail(ByVal email As String) As Boolean

        If (email = String.Empty) Then
            Return False
        Else
            Dim regx As Regex = New Regex("^[\w._%-]+@[\w.-]+\.[a-zA-Z]{2,4}$")
            Dim match As Match = regx.Match(email)
            Return (match.Captures.Count <> 0)
        End If

    End Function
    ''' <summary>
    ''' Rounds halves away from zero instead of to even. With two decimals, 2.345 gives 2.35, where
    ''' the default Math.Round would give 2.34. candecimales must be between 0 and 28.
    ''' </summary>
    Function Ajuste_Porque_El_De_Arria_No_Funciona_Para_Dolares(ByVal importe As Decimal, ByVal candecimales As Integer) As Decimal
        importe = Math.Round(importe, candecimales, MidpointRounding.AwayFromZero)
        Return importe
    End Function
    ''' <summary>
    ''' Truncates rather than rounds, formats with group separators in the current culture, then
    ''' drops trailing zeros. In a culture with a decimal comma and two decimals, 12.3456 becomes
    ''' 1234.56, is truncated to 1234 and divided back to "12,34". Likewise 1.50 gives "1,5" and 10
    ''' gives "10".
    ''' </summary>
    Function AjusteDecimalesString(ByVal Valor As Decimal, ByVal candecimales As Integer) As String
        Dim varformat As String = "{0:N" & candecimales & "}"
        Dim restxt As String = ""
        restxt = String.Format(varformat, Math.Truncate(Valor * CDec(Math.Pow(10, candecimales))) / CDec(Math.Pow(10, candecimales)))
        ' With zero decimals there is no separator, and TrimEnd("0") would turn "100" into "1".
        If candecimales > 0 Then
            Return restxt.TrimEnd("0"c).TrimEnd(","c)
        Else
            Return restxt
        End If
    End Function
    ''' <summary>
    ''' Runs any statement text inside a ReadCommitted transaction and returns True after the
    ''' commit. On failure it shows a message, rolls back to the transaction name "InsertarGlobal"
    ''' and returns False. A failing rollback is swallowed and still gives False.
    ''' </summary>
    Public Function Insertar(ByVal String_Global As String) As Boolean
        cnn = ser.Abrir
        Dim cmd4 As SqlCommand = cnn.CreateCommand()
        b = Now
        strFecha = b
        Dim tran As SqlTransaction
        tran = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarGlobal")
        cmd4.Connection = cnn
        ' A command on a connection with an open local transaction must carry that transaction, or
        ' ADO.NET refuses to execute it.
        cmd4.Transaction = tran
        Try
            sql = ""
            sql = String_Global
            'ejecuto codigo
            cmd4.CommandText = sql
            cmd4.ExecuteNonQuery()
            tran.Commit()
            Return True
        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
            Try
                tran.Rollback("InsertarGlobal")
            Catch ex2 As SqlException
                If Not tran.Connection Is Nothing Then
                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(cnn)
        End Try
    End Function
    ''' <summary>
    ''' Loads all of PENDIENTES_DE_RESPUESTA into a new table stored in the shared dt field. Unlike
    ''' most methods here, errors are written to the console and rethrown to the caller.
    ''' </summary>
    Public Function obtenercomprobantespendientesderespuesta() As DataTable
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT * FROM [PENDIENTES_DE_RESPUESTA]"

        Try

            dt = New DataTable

            Dim cmd As New SqlCommand(sql, cnn)
            Dim da As New SqlDataAdapter(cmd)
            da.Fill(dt)
            Return dt
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
            Throw
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function
    ''' <summary>
    ''' Reads INTERVALO from ElriVo.xml in the executing assembly's folder, not the current
    ''' directory. Each add element under configuration/Usuario is checked, so a later entry
    ''' overrides an earlier one. With no entry the result is 0. A missing file or a non-numeric
    ''' value throws to the caller. &lt;add key="INTERVALO" value="30"/&gt; gives 30.
    ''' </summary>
    Public Function obtenerIntervalo() As Integer
        Dim ObjAsm As Reflection.Assembly
        Dim Datos As String
        Dim _directorio As String
        Dim Result As Integer = 0
        ObjAsm = Assembly.GetExecutingAssembly
        Datos = ObjAsm.Location
        _directorio = Datos
        _directorio = IO.Path.GetDirectoryName(Datos)
        Dim archivo As New FileInfo(_directorio & "\ElriVo.xml")
        Dim xdoc As New Xml.XmlDocument
        xdoc.Load(archivo.FullName)
        For Each XN As Xml.XmlNode In xdoc.Item("configuration").Item("Usuario")
            If XN.Name = "add" Then
                Select Case XN.Attributes.GetNamedItem("key").Value
                    Case "INTERVALO"
                        Result = XN.Attributes.GetNamedItem("value").Value

                End Select
            End If
        Next
        Return Result
    End Function
    ''' <summary>
    ''' Returns the affected-row count from SqlCommand, which is -1 for a SELECT. On error it shows
    ''' a message and ends without a Return, so the result is 0. A caller cannot tell that 0 from a
    ''' statement that touched no rows.
    ''' </summary>
    Public Function ExecuteNonQuery(ByVal _consulta As String) As Integer
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = _consulta
        Try
            cmd = New SqlCommand(sql, cnn)
            Try
                Return cmd.ExecuteNonQuery
            Catch ex As Exception
                MsgBox(ex.ToString)
            Finally
                ser.Cerrar(cnn)
            End Try
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Appends a separator line and then the content, creating the file if needed. The default
    ''' relative path resolves against the process's current directory.
    ''' </summary>
    Public Sub escribirenarchivo(ByVal contenido As String, Optional ByVal ruta As String = "JsonLogsito.txt")
        Dim path As String = ruta
        Using writer As New StreamWriter(path, True)
            writer.WriteLine("__________________________________ ****** ________________________")
            writer.WriteLine(contenido)
        End Using
    End Sub
    ''' <summary>
    ''' Parses the text with CDate under the current culture and rebuilds it as month/day/year with
    ''' a literal slash. Text that CDate reads as day 5 of month 3 gives 03/05 followed by the year.
    ''' Text it cannot parse throws InvalidCastException.
    ''' </summary>
    Public Function MMddyyyy(ByVal fecha_como_string As String) As String
        Dim Fecha As String
        Fecha = Format(CDate(fecha_como_string), "MM")
        Fecha = Fecha + "/" + Format(CDate(fecha_como_string), "dd")
        Fecha = Fecha + "/" + Format(CDate(fecha_como_string), "yyyy")
        Return Fecha
    End Function
    ''' <summary>
    ''' Same parsing as MMddyyyy with day and month swapped.
    ''' </summary>
    Public Function ddMMyyyy(ByVal fecha_como_string As String) As String
        Dim Fecha As String
        Fecha = Format(CDate(fecha_como_string), "dd")
        Fecha = Fecha + "/" + Format(CDate(fecha_como_string), "MM")
        Fecha = Fecha + "/" + Format(CDate(fecha_como_string), "yyyy")
        Return Fecha
    End Function
    'DEVUELVE LA FECHA ACTUAL 
    Public Function fechahora() As String
        'Se establece la hora actual en la variable
        b = Now.Hour() & ":" & Now.Minute & ":" & Now.Second

        'Se establece la fecha actual en la variable
        a = Now.Day() & "/" & Now.Month & "/" & Now.Year

        'Se concatenan las dos variables para obtener 
        'la fechahora
        c = a & " " & b

        ' The parts are not zero-padded, so five past nine appears as 9:5:... Now is read once per
        ' part, so a call at a second boundary can mix two instants.
        Return c
    End Function
    'traer maximo
    Public Function Maximo(ByVal nombre_campo As String, ByVal nombre_tabla As String) As Long
        ' Returns the column's maximum as Long; the column and table names enter the SQL text as
        ' given. On an empty table MAX is NULL, CLng fails and the inner Catch returns 0. A
        ' failure before the reader opens shows a message and also gives 0.
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT MAX(" + nombre_campo + ") AS MAXIMO FROM " + nombre_tabla + "" & ""

        Try

            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader

            Try
                While dr.Read
                    Return CLng(dr("MAXIMO"))
                End While
            Catch
                Return 0
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try

        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
        Finally

        End Try
        Return 0

    End Function
    Public Function UltimoAsiento(ByVal nombre_campo_a_buscar_maximo As String, ByVal nombre_tabla As String, ByVal codigo_empresa As String, Optional ByVal nombre_campo_empresa As String = "CODEMPRESA") As String
        ' Like Maximo, but only rows whose company column (CODEMPRESA by default) equals @empresa
        ' count. The result is text. With no matching rows MAX is NULL, the conversion fails and
        ' "0" is returned.
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT MAX(" + nombre_campo_a_buscar_maximo + ") AS maximo FROM " + nombre_tabla + " WHERE " + " " + nombre_campo_empresa + " = @empresa" & ""

        Try

            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@empresa", If(codigo_empresa, ""))
            dr = cmd.ExecuteReader

            Try
                dr.Read()
                Return dr("maximo")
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
    ''' Checks the date against the company's period, both ends inclusive. Each bound is fetched on
    ''' its own connection. Times count: if the end has no time part, a time later on the last day
    ''' compares greater and gives False.
    ''' </summary>
    Public Function FechaEnPeriodo(ByVal Fecha_A_Analizar As String, ByVal Codgio_Empresa As Long) As Boolean
        Dim fecha As Date
        Dim fecha_f As Date
        Dim fecha_analisis As Date
        fecha = CDate(Periodo_Fecha_Inicio(Codgio_Empresa))
        fecha_f = CDate(Periodo_Fecha_Fin(Codgio_Empresa))
        fecha_analisis = CDate(Fecha_A_Analizar)
        If fecha_analisis >= fecha And fecha_analisis <= fecha_f Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Returns the maximum plus one: 41 gives 42, and an empty table gives 1 because the NULL
    ''' addition throws. The query runs on the caller's numcnn, and only the reader is closed here.
    ''' ExecuteReader errors reach the caller because the outer Try has no Catch.
    ''' </summary>
    Public Function MaximoMas1(ByVal nombre_campo As String, ByVal nombre_tabla As String, ByVal numcnn As SqlConnection) As Long
        Dim cant As Long
        cant = 1
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT MAX(" + nombre_campo + ") AS maximo FROM " + nombre_tabla + "" & ""

        Try

            cmd = New SqlCommand(sql, numcnn)
            dr = cmd.ExecuteReader

            Try
                dr.Read()
                cant = dr("maximo") + 1
                Return cant
            Catch
                Return cant
            Finally
                dr.Close()
            End Try

        Finally

        End Try
    End Function

    ''' <summary>
    ''' Loads the whole VISTA_PENDIENTES_DE_ENVIO view with no Try, so a query error reaches the
    ''' caller. A reader left in the shared dr by an earlier call is closed first.
    ''' </summary>
    Public Function PendientesEnvio() As DataTable
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = "SELECT * FROM VISTA_PENDIENTES_DE_ENVIO"
        Dim dt As New DataTable

        cmd = New SqlCommand(sql, cnn)
        Dim da As New SqlDataAdapter(cmd)

        da.Fill(dt)
        If dr IsNot Nothing Then dr.Close()
        ser.Cerrar(cnn)
        Return dt
    End Function

    ''' <summary>
    ''' The where text is appended verbatim after the view name. It must include its own WHERE
    ''' keyword, as in "WHERE NUMERO &gt; 100", or be empty to get every row. On error it shows a
    ''' message and returns an empty table.
    ''' </summary>
    Public Function recuperarPendientes(ByVal where As String) As DataTable
        cnn = ser.Abrir
        Dim cmd7 As SqlCommand = cnn.CreateCommand()
        Dim dt2 As New DataTable
        Try
            sql = "SELECT TIPOMOVIMIENTO, NUMERO, FECHA, CODIGO  FROM VISTA_PENDIENTES_DE_ENVIO " + where
            'ejecuto sql
            cmd7.CommandText = sql
            Dim da6 As New SqlDataAdapter(cmd7)
            da6.Fill(dt2)
        Catch ex As Exception
            MsgBox("Error al recuperar los datos. Detalles:" & vbCrLf & ex.Message)
        Finally
            ser.Cerrar(cnn)
        End Try
        Return dt2
    End Function
    ''' <summary>
    ''' Returns " Compras" when a CONCOMPRAS row for the company and entry has a nonzero link.
    ''' Otherwise it returns " Ventas" when a CONVENTAS row has one. If neither matches it gives
    ''' Nothing, and an outer error gives " ".
    ''' </summary>
    Public Function AsientoDeDonde(ByVal Codigo_De_Empresa As Long, ByVal Codigo_De_Asiento As Long) As String
        ser = New BD.ABD
        cnn = ser.Abrir

        Try
            sql = ""
            sql = "select isnull(COM.CODconCOMPRA, 0) AS Resultado from concompras com where " & " com.codempresa = " & Codigo_De_Empresa & " AND com.CODASIENTO = " & Codigo_De_Asiento & ""
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader
            Dim resultado As String
            Try
                dr.Read()
                resultado = dr("Resultado")
                ' ISNULL turns a missing link into 0, and the text "0" equals 0 numerically. When
                ' no row exists, reading the column throws and the sales check runs next.
                If resultado <> "" AndAlso resultado <> 0 Then
                    Return " Compras"
                End If
            Catch
                dr.Close()
            Finally
                ' The first reader must be closed before the second ExecuteReader on the same
                ' connection, since only one reader may be open without multiple active result
                ' sets.
                dr.Close()

            End Try

            sql = ""
            sql = "select isnull(CON.CODCONVENTA, 0) AS Resultado from CONVENTAS CON where  CON.CODEMPRESA = " + CStr(Codigo_De_Empresa) + " AND CON.CODASIENTO = " + CStr(Codigo_De_Asiento) + "" & ""
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader
            Try
                dr.Read()
                resultado = dr("Resultado")
                If resultado <> "" AndAlso resultado <> 0 Then
                    Return " Ventas"
                End If
            Catch
                dr.Close()
            Finally


            End Try

        Catch
            Return " "
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function
    'traer usuario
    Public Function usuario(ByVal nombre_usuario As String, ByVal password As String, ByVal codigo_empresa As Long) As SqlDataReader
        ' Returns an open reader that holds a row only when name, password and company all match.
        ' CommandBehavior.CloseConnection means closing the reader also closes the connection, so
        ' the caller owns it and must close it.
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT CODUSUARIO AS codigo, CODEMPRESA AS empresa, rtrim(DESUSUARIO) AS usuario, rtrim(PASSUSUARIO) as password, NIVELCUENTA as nivel FROM USUARIO WHERE DESUSUARIO = @usuario AND PASSUSUARIO = @password AND CODEMPRESA = @empresa"

        Try

            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@usuario", If(nombre_usuario, ""))
            cmd.Parameters.AddWithValue("@password", If(password, ""))
            cmd.Parameters.AddWithValue("@empresa", CStr(codigo_empresa))
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr
        Finally

        End Try


    End Function
    ''' <summary>
    ''' Returns the largest nombre_campo among rows whose campo_buscado equals the value given, or 0
    ''' when nothing matches.
    ''' </summary>
    Public Function Validar_Tabla_Sin_Empresa(ByVal nombre_campo As String, ByVal nombre_tabla As String, ByVal campo_buscado As String, ByVal variable_ingresada As String) As Long
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT MAX(" + nombre_campo + ") AS maximo FROM " + nombre_tabla + " where " + campo_buscado + " = @valor" & ""

        Try

            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@valor", If(variable_ingresada, ""))
            dr = cmd.ExecuteReader

            Try
                dr.Read()
                Return CLng(dr("maximo"))
            Catch
                Return CLng(0)
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try

        Finally

        End Try

    End Function

    ''' <summary>
    ''' Returns the company's INICIO as text formatted in the current culture, or "0" when the row
    ''' or value is missing. Periodo_Fecha_Fin does the same for Fin.
    ''' </summary>
    Public Function Periodo_Fecha_Inicio(ByVal Codigo_de_Empresa As Long) As String
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT INICIO AS valor FROM CONPARAMETRO WHERE CODEMPRESA = " + CStr(Codigo_de_Empresa) + "" & ""

        Try

            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader

            Try
                dr.Read()
                Return dr("valor")
            Catch
                Return CStr(0)
            Finally
                dr.Close()
                ser.Cerrar(cnn)
            End Try

        Finally

        End Try

    End Function

    Public Function Periodo_Fecha_Fin(ByVal Codigo_de_Empresa As Long) As String
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT Fin AS valor FROM CONPARAMETRO WHERE CODEMPRESA = " + CStr(Codigo_de_Empresa) + "" & ""

        Try

            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader

            Try
                dr.Read()
                Return dr("valor")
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
    ''' COUNT over a column counts its non-NULL values across all of SISTEMAS; passing "*" counts
    ''' every row.
    ''' </summary>
    Public Function Cantidad_De_Registros_Sin_Empresa(ByVal Campo_a_Buscar_Cantidad As String) As String
        ser = New BD.ABD
        cnn = ser.Abrir
        sql = ""
        sql = "SELECT COUNT(" + CStr(Campo_a_Buscar_Cantidad) + ") as CANTIDAD FROM SISTEMAS"

        Try

            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader

            Try
                dr.Read()
                Return dr("CANTIDAD")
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
    ''' Parses "R,G,B" text. Each digit is appended to cargando, and at a comma the buffer is stored
    ''' and temp moves past the comma. For "12,34,56", the first comma sets A1 = 12, the second sets
    ''' A2 = 34, and the last character sets A3 = 56. An empty string gives 0.
    ''' </summary>
    Public Function ColorRed(ByVal objeto As String) As Integer
        Try
            A1 = 0
            A2 = 0
            A3 = 0
            cual = 1
            cargando = ""
            For temp = 0 To Len(objeto) - 1
                If objeto.Substring(temp, 1) = "," Then
                    Select Case cual
                        Case 2
                            '##G
                            A2 = CInt(cargando)
                            cargando = ""
                            cual = 3
                            ' Advancing the For variable here is what skips the comma, so the line
                            ' below appends the first digit of the next part.
                            temp += 1
                            Exit Select
                        Case 1
                            'R
                            A1 = CInt(cargando)
                            cargando = ""
                            cual = 2
                            temp += 1
                            Exit Select
                    End Select
                End If
                cargando = cargando + objeto.Substring(temp, 1)
                If temp = Len(objeto) - 1 Then
                    '##B
                    A3 = CInt(cargando)
                    cargando = ""
                    cual = 0
                    temp += 1
                End If
            Next
        Catch
        Finally
        End Try
        ' A non-numeric part makes CInt throw, and the empty Catch keeps whatever was parsed so
        ' far. "x,1,2" fails at the first comma, so all three values stay 0.
        Return A1
    End Function
    Public Function ColorGreen(ByVal objeto As String) As Integer

        Try
            A1 = 0
            A2 = 0
            A3 = 0
            cual = 1
            cargando = ""
            For temp = 0 To Len(objeto) - 1
                If objeto.Substring(temp, 1) = "," Then
                    Select Case cual

                        Case 2
                            '##G
                            A2 = CInt(cargando)
                            cargando = ""
                            cual = 3
                            temp += 1
                            Exit Select
                        Case 1
                            'R
                            A1 = CInt(cargando)
                            cargando = ""
                            cual = 2
                            temp += 1
                            Exit Select
                    End Select
                End If
                cargando = cargando + objeto.Substring(temp, 1)
                If temp = Len(objeto) - 1 Then
                    '##B
                    A3 = CInt(cargando)
                    cargando = ""
                    cual = 0
                    temp += 1
                End If
            Next
        Catch
        Finally
        End Try
        ' ColorGreen parses exactly as ColorRed and returns the middle value: 34 for "12,34,56".
        Return A2
    End Function
    'DEVUELVE EL COLOR AZUL EN PROCESO
    Public Function ColorBlue(ByVal objeto As String) As Integer

        Try
            A1 = 0
            A2 = 0
            A3 = 0
            cual = 1
            cargando = ""
            For temp = 0 To Len(objeto) - 1
                If objeto.Substring(temp, 1) = "," Then
                    Select Case cual

                        Case 2
                            '##G
                            A2 = CInt(cargando)
                            cargando = ""
                            cual = 3
                            temp += 1
                            Exit Select
                        Case 1
                            'R
                            A1 = CInt(cargando)
                            cargando = ""
                            cual = 2
                            temp += 1
                            Exit Select
                    End Select
                End If
                cargando = cargando + objeto.Substring(temp, 1)
                If temp = Len(objeto) - 1 Then
                    '##B
                    A3 = CInt(cargando)
                    cargando = ""
                    cual = 0
                    temp += 1
                End If
            Next
        Catch
        Finally
        End Try
        ' Returns the part after the second comma: 56 for "12,34,56".
        Return A3
    End Function
End Class
