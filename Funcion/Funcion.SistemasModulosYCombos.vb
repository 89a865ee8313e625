Imports Microsoft.VisualBasic
Imports System
Imports system.Data
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Drawing.Printing
Imports System.Math

Partial Public Class Funcion


#Region "   Metodos  "

#Region "   Busquedas  "

    ''' <summary>
    ''' Provides lookup, existence and list helpers over caller-named tables, inserts and updates
    ''' SISTEMAS and MODULOS rows inside transactions, converts a cost between currencies, and
    ''' returns readers that feed purchase and sale filter combos. Each method opens a connection
    ''' through the shared ser BD.ABD object and works in the shared cnn, sql, cmd and dr, so calls
    ''' on one instance must run one at a time. ModificarModulos and Conectar use ser without
    ''' creating it, so another method must set it first. Reader-returning methods use
    ''' CloseConnection and leave closing to the caller. Failed lookups return False, "0" or 0
    ''' rather than throwing.
    ''' </summary>
    Public Function Descripcion_TablaOtro(ByVal nombre_campo As String, ByVal nombre_tabla As String, ByVal campo_buscado As String, ByVal variable_ingresada As String, ByVal codigo_empresa As Long) As String

        ser = New BD.ABD
        cnn = ser.Abrir()
        sql = ""
        ' Only the value is a parameter. The column and table names come from the caller and are
        ' joined into the text as they are.
        sql = "SELECT RTRIM(" & nombre_campo & ") AS DESCRIPCION FROM " & nombre_tabla & " WHERE " & campo_buscado & " = @valor  "
        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@valor", If(variable_ingresada, ""))
            dr = cmd.ExecuteReader()
            Try
                ' Returns the first matching row's trimmed text. With no rows, control falls
                ' through to Return 0, which the String return type turns into "0". A read error
                ' also returns "0".
                While dr.Read
                    Return dr("DESCRIPCION")
                End While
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
        Return 0
    End Function

    ''' <summary>
    ''' sentencia_where must end with the comparison that the company code completes. For example,
    ''' "ACTIVO = 1 AND CODEMPRESA =" with company 3 gives "where ACTIVO = 1 AND CODEMPRESA = 3".
    ''' Orden 0 sorts by the number column and 1 by the description. Any other value leaves sql
    ''' empty, so the command fails.
    ''' </summary>
    Public Function Buscar_Tabla(ByVal nombre_campo_codigo As String, ByVal nombre_campo_numcodigo As String, ByVal nombre_campo_descripcion As String, ByVal nombre_tabla As String, ByVal sentencia_where As String, ByVal codigo_empresa As Long, Optional ByVal Orden As Integer = 0) As SqlClient.SqlDataReader

        ser = New BD.ABD
        cnn = ser.Abrir()
        sql = ""
        Select Case Orden
            Case 0
                sql = "SELECT " & nombre_campo_codigo & " as Codigo, rtrim(" & nombre_campo_numcodigo & ") as NumCodigo, " & nombre_campo_descripcion & " AS Descripcion FROM " & nombre_tabla & " where " & sentencia_where & " " & codigo_empresa & " ORDER BY " & nombre_campo_numcodigo & " "
            Case 1
                sql = "SELECT " & nombre_campo_codigo & " as Codigo, rtrim(" & nombre_campo_numcodigo & ") as NumCodigo, " & nombre_campo_descripcion & " AS Descripcion FROM " & nombre_tabla & " where " & sentencia_where & " " & codigo_empresa & " ORDER BY " & nombre_campo_descripcion & " "

        End Select

        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr

        Finally
        End Try
    End Function

#End Region

#Region "  FUNCIONES PARA SISTEMAS Y MODULOS  "

#Region "  SISTEMAS  "

    ''' <summary>
    ''' The name goes through LIKE, so wildcards the caller puts in it apply. Returns True when the
    ''' first row's code is positive. With no row, reading Codigo throws and is caught, and the
    ''' method ends with Boolean's default False.
    ''' </summary>
    Public Function SistemasExiste(ByVal Nombre_Del_Sistema_A_Buscar As String, ByVal Codigo_De_Empresa As Long) As Boolean

        ser = New BD.ABD
        cnn = ser.Abrir()
        sql = "SELECT CODSISTEMAS AS CODIGO FROM SISTEMAS WHERE Dessistemas Like(@nombre) AND CODEMPRESA = " & Codigo_De_Empresa & " "
        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@nombre", If(Nombre_Del_Sistema_A_Buscar, ""))
            dr = cmd.ExecuteReader
            Try
                dr.Read()              'Busca si hay resultados en la sql, y ubica el puntero en la primera fila                
                If dr("Codigo") > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception

            End Try
        Finally
            dr.Close()
            ser.Cerrar(cnn)
        End Try

    End Function

    ''' <summary>
    ''' The new code is MaximoMas1's result on this connection, with 0 replaced by 1. The insert
    ''' runs in a named ReadCommitted transaction and returns True after commit.
    ''' </summary>
    Public Function InsertarSistemas(ByVal Codigo_De_Usuario As Long, ByVal Codigo_De_Empresa As Long, ByVal Num_Sistemas As String, ByVal Descripcion_De_Sistemas As String) As Boolean

        ser = New BD.ABD
        cnn = ser.Abrir() '' Abre la conexion        
        Dim CodigoMaximo As Long = MaximoMas1("CODSISTEMAS", "SISTEMAS", cnn)
        If CodigoMaximo = 0 Then CodigoMaximo = 1  '' Genera el Maximo codigo de Sistemas + 1
        Dim cmd As New SqlCommand
        cmd.Connection = cnn
        '' Comienza la transacción
        Dim tx As SqlTransaction
        tx = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "Sistemas")
        cmd.Transaction = tx

        Try
            ''Inserta los sistemas
            sql = ""
            sql = "INSERT INTO SISTEMAS(CODSISTEMAS, CODUSUARIO, CODEMPRESA, NUMSISTEMAS, DESSISTEMAS, FECGRA) " & _
                  " VALUES (" & CodigoMaximo & ", " & _
                              Codigo_De_Usuario & ", " & _
                              Codigo_De_Empresa & ", @num,  @des, GETDATE())"


            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@num", If(Num_Sistemas, ""))
            cmd.Parameters.AddWithValue("@des", If(Descripcion_De_Sistemas, ""))
            cmd.ExecuteNonQuery()
            tx.Commit()
            Return True

        Catch ex As Exception
            Try
                ' Intenta reversar la transacción.                
                tx.Rollback("Sistemas")
            Catch exSql As SqlException
                ' tx.Connection is Nothing once the transaction is no longer usable, and then the
                ' method returns False without any message. Otherwise both the rollback error and
                ' the original error are shown.
                If tx.Connection Is Nothing Then
                    Return False
                Else
                    MsgBox("Error" & vbCrLf & exSql.Message)
                End If
            End Try
            MsgBox("Error" & vbCrLf & ex.Message)
            Return False
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn)
        End Try

    End Function

#End Region

#Region "  MODULOS  "

    ''' <summary>
    ''' Exact match on module, system and company. It uses the same read-first-row pattern as
    ''' SistemasExiste, so no row gives False.
    ''' </summary>
    Public Function ModulosExiste(ByVal Codigo_De_Modulo As Long, ByVal Codigo_De_Sistemas As Long, ByVal Codigo_De_Empresa As Long) As Boolean

        ser = New BD.ABD
        cnn = ser.Abrir()
        sql = "SELECT CODMODULO AS CODIGO FROM MODULOS WHERE CODMODULO = " & Codigo_De_Modulo & " AND CODSISTEMAS = " & Codigo_De_Sistemas & " AND CODEMPRESA = " & Codigo_De_Empresa & ""
        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader
            Try
                dr.Read()              'Busca si hay resultados en la sql, y ubica el puntero en la primera fila                
                If dr("Codigo") > 0 Then
                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception

            End Try
        Finally
            dr.Close()
            ser.Cerrar(cnn)
            ser.Cerrar(cnn)
        End Try

    End Function

    ''' <summary>
    ''' The module code comes from the caller instead of being generated. On failure the transaction
    ''' is rolled back and False is returned without any message box.
    ''' </summary>
    Public Function InsertarModulo(ByVal Codigo_De_Modulo As Long, ByVal Codigo_De_Sistemas As Long, ByVal Descripcion_De_Modulo As String, ByVal Codigo_De_Usuario As Long, ByVal Codigo_De_Empresa As Long) As Boolean

        ser = New BD.ABD
        cnn = ser.Abrir() '' Abre la conexion 
        Dim cmd As SqlCommand = cnn.CreateCommand
        '' Comienza la transacción
        Dim tx As SqlTransaction
        tx = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "InsertarModulos")
        cmd.Connection = cnn
        cmd.Transaction = tx

        Try
            sql = ""
            sql = "INSERT INTO MODULOS(CODMODULO, CODSISTEMAS, CODEMPRESA, DESMODULO, USUARIO, FECGRA) " & _
                    " VALUES (" & Codigo_De_Modulo & ", " & _
                                Codigo_De_Sistemas & ", " & _
                                Codigo_De_Empresa & ", @des, " & _
                                Codigo_De_Usuario & ", GETDATE())"

            cmd.CommandText = sql
            cmd.Parameters.AddWithValue("@des", If(Descripcion_De_Modulo, ""))
            cmd.ExecuteNonQuery()
            tx.Commit()
            Return True

        Catch ex As Exception
            Try
                ' Intenta reversar la transacción.                
                tx.Rollback("InsertarModulos")
            Catch exSql As SqlException
                If tx.Connection Is Nothing Then

                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn)
        End Try

    End Function

    ''' <summary>
    ''' Updates one user's permission flags on a module inside a named transaction. It returns True
    ''' after commit even if no row matched, because the ExecuteNonQuery count is not checked.
    ''' </summary>
    Public Function ModificarModulos(ByVal Codigo_De_Modulo As Long, ByVal Codigo_De_Sistemas As Long, ByVal Codigo_De_Usuario As Long, ByVal ModSelect As Integer, _
                                     ByVal ModInsert As Integer, ByVal ModUpdate As Integer, ByVal ModDelete As Integer, ByVal ModPrint As Integer, ByVal ModVencidas As Integer, ByVal ModLimiteCredito As Integer, ByVal ModDesc As Integer, ByVal ModAnular As Integer, _
                                     ByVal Codigo_De_Empresa As Long) As Boolean

        cnn = ser.Abrir() '' Abre la conexion 
        Dim cmd As SqlCommand = cnn.CreateCommand
        ' FECGRA is written as text taken from Now through b and strFecha, so its format follows
        ' the current culture and must be one the server can read as a date.
        b = Now
        strFecha = b
        '' Comienza la transacción
        Dim tx As SqlTransaction
        tx = cnn.BeginTransaction(IsolationLevel.ReadCommitted, "UpdateModulo")
        cmd.Connection = cnn
        cmd.Transaction = tx

        Try
            ' The names SELECT, INSERT, UPDATE, DELETE, PRINT and DESC are bracketed because they
            ' are reserved words in T-SQL.
            sql = "UPDATE MODULOS SET [SELECT] = " & ModSelect & ", [INSERT] = " & ModInsert & ", [UPDATE] = " & ModUpdate & ", [DELETE] = " & ModDelete & ", [PRINT] = " & ModPrint & ", " & _
                  "VENCIDAS = " & ModVencidas & ", LIMITECREDITO = " & ModLimiteCredito & ", [DESC] = " & ModDesc & ", ANULAR = " & ModAnular & ", FECGRA = '" & strFecha & "' WHERE CODMODULO = " & Codigo_De_Modulo & " AND CODSISTEMAS = " & Codigo_De_Sistemas & " AND USUARIO = " & Codigo_De_Usuario & " AND CODEMPRESA = " & Codigo_De_Empresa

            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
            tx.Commit()
            Return True

        Catch ex As Exception
            Try
                ' Intenta reversar la transacción.                
                tx.Rollback("UpdateModulo")
            Catch exSql As SqlException
                If tx.Connection Is Nothing Then

                    Return False
                End If
            End Try
            Return False
        Finally
            ser.Cerrar(cnn)
            ser.Cerrar(cnn)
        End Try

    End Function

#End Region

#End Region

#Region "Rutina que retorna si existe o No un codigo determinado en una tabla "

    ''' <summary>
    ''' The CASE always yields one row holding the text 'True' or 'False' from a count on value and
    ''' company, so the comparison below decides the result.
    ''' </summary>
    Public Function Validar_Tabla_cod_string(ByVal nombre_campo As String, ByVal nombre_tabla As String, ByVal campo_buscado As String, ByVal variable_ingresada As String, ByVal codigo_empresa As String) As Boolean
        ser = New BD.ABD
        cnn = ser.Abrir()
        sql = ""
        sql = "select case when " & _
              "(select count(*) from " & nombre_tabla & " " & _
              "where " & campo_buscado & " = @valor AND codempresa = @empresa ) <= 0  then 'False' " & _
              "when " & _
              "(select count(*) from " & nombre_tabla & " " & _
              "where " & campo_buscado & " = @valor AND codempresa = @empresa ) > 0  then 'True' " & _
              "end as Existe"
        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@valor", If(variable_ingresada, ""))
            cmd.Parameters.AddWithValue("@empresa", If(codigo_empresa, ""))
            dr = cmd.ExecuteReader

            Try
                dr.Read()              'Busca si hay resultados en la sql, y ubica el puntero en la primera fila                

                If dr("Existe") = "True" Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception

            End Try

        Finally
            dr.Close()
            ser.Cerrar(cnn)
        End Try

    End Function
#End Region

#Region "  Valida el rango del informe.."
    ''' <summary>
    ''' Both numeric: compares with Val, so "10" vs "9" is caught as 10 &gt; 9. As plain text, "10"
    ''' would sort before "9" and pass. Otherwise it falls back to string comparison. On failure it
    ''' clears and focuses hasta and returns the message, and on success it returns "0".
    ''' </summary>
    Public Function validacion_rango_informe(ByRef textbox_rango_desde As TextBox, ByRef textbox_rango_hasta As TextBox) As String



        Dim c_mensaje As String = "0"

        ' Controlamos que Desde no sea mayor que hasta 
        If textbox_rango_desde.Text.Trim.Length <> 0 And textbox_rango_hasta.Text.Trim.Length <> 0 Then
            If (IsNumeric(textbox_rango_desde.Text) And IsNumeric(textbox_rango_hasta.Text)) Then
                If Val(textbox_rango_desde.Text) > Val(textbox_rango_hasta.Text) Then
                    c_mensaje = "El Hasta no puede ser menor al desde. Favor Verifique...."
                    textbox_rango_hasta.Text = ""
                    textbox_rango_hasta.Focus()
                End If
            Else
                If textbox_rango_desde.Text > textbox_rango_hasta.Text Then
                    c_mensaje = "El Hasta no puede ser menor al desde. Favor Verifique...."
                    textbox_rango_hasta.Text = ""
                    textbox_rango_hasta.Focus()
                End If
            End If
        End If

        Return c_mensaje

    End Function
#End Region

#Region "  CALCULA PRECIO SEGUN COTIZACION "
    ''' <summary>
    ''' Converts a cost from the article's currency to the report currency using each currency's
    ''' latest FACTORVENTA: cost × article factor ÷ target factor. For example, 10 × 7000 ÷ 1 =
    ''' 70000. The cost goes as a text parameter for the server to convert.
    ''' </summary>
    Public Function calcular_precio(ByVal ultimo_costo_articulo As String, ByVal codigo_de_moneda_del_articulo As Long, ByVal moneda_seleccionada_para_informe As Long, ByVal codigo_empresa As String) As Decimal


        ser = New BD.ABD
        cnn = ser.Abrir()
        sql = "SELECT (SELECT isnull(FACTORVENTA,0)*@costo FROM COTIZACION WHERE CODMONEDA = " & codigo_de_moneda_del_articulo & " AND CODEMPRESA = @empresa AND FECHAMOVIMIENTO = (SELECT MAX(FECHAMOVIMIENTO) FROM COTIZACION WHERE CODEMPRESA = @empresa AND CODMONEDA = " & codigo_de_moneda_del_articulo & " ))/isnull(FACTORVENTA,0) AS PRECIO FROM COTIZACION WHERE CODMONEDA = " & moneda_seleccionada_para_informe & " AND CODEMPRESA = @empresa AND FECHAMOVIMIENTO = (SELECT MAX(FECHAMOVIMIENTO) FROM COTIZACION WHERE CODEMPRESA = @empresa AND CODMONEDA = " & moneda_seleccionada_para_informe & ")"

        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@costo", If(ultimo_costo_articulo, ""))
            cmd.Parameters.AddWithValue("@empresa", If(codigo_empresa, ""))
            dr = cmd.ExecuteReader

            Try
                dr.Read()              'Busca si hay resultados en la sql, y ubica el puntero en la primera fila                
                Dim c_descripcion As String = dr("Precio")
                ' A missing quote gives no row, and a null target factor becomes 0 and causes
                ' division by zero. Either way a message is shown and the function ends returning
                ' 0.
                Return dr("Precio")
            Catch ex As Exception
                MsgBox("Error" & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "ERROR VISUAL")
            End Try

        Catch ex As Exception
            MsgBox("Error" & vbCrLf & ex.Message)
        Finally
            dr.Close()
            ser.Cerrar(cnn)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Opens a connection through the existing ser and closes it at once. Any failure inside Abrir
    ''' reaches the caller.
    ''' </summary>
    Public Sub Conectar()

        cnn = ser.Abrir
        ser.Cerrar(cnn)

    End Sub

#Region " Combos que se utilizan en los Movimiento de Compra "

    ''' <summary>
    ''' Orden 1 lists suppliers with CONCOMPRAS documents in the active period, Orden 2 lists a
    ''' caller-described table, and Orden 3 lists the distinct document dates. Period bounds come
    ''' from Periodo_Fecha_Inicio and Periodo_Fecha_Fin and are quoted as text. Any other Orden
    ''' leaves sql empty.
    ''' </summary>
    Public Function BuscarMovimientoCompra(ByVal Codigo_De_Empresa As Long, ByVal Orden As Integer, Optional ByVal Nombre_Campo_Codigo As String = "", Optional ByVal Nombre_Campo_NumCodigo As String = "", Optional ByVal Nombre_Campo_Descripcion As String = "", _
                                           Optional ByVal Nombre_Campo_Order As String = "", Optional ByVal Nombre_Tabla As String = "", Optional ByVal Nombre_Campo_Empresa As String = "") As SqlClient.SqlDataReader
        'Orden=1 Proveedores con comprobantes de compra en el periodo activo
        'Orden=2 Sucursales con comprobantes de compra en el periodo activo
        'Orden=3 Fechas de comprobantes de compra en el periodo activo

        ser = New BD.ABD
        ' This local cnn hides the shared one. The returned reader owns this connection, and it
        ' closes when the reader closes.
        Dim cnn As New SqlConnection

        cnn = ser.Abrir()
        sql = ""
        Dim fecha_inicio_periodo As String = Periodo_Fecha_Inicio(Codigo_De_Empresa)
        Dim fecha_fin_periodo As String = Periodo_Fecha_Fin(Codigo_De_Empresa)

        Select Case Orden
            Case 1
                sql = "SELECT CODPROVEEDOR AS Codigo, RTRIM(APELLIDO)+', '+ RTRIM(NOMBRE) AS Descripcion" & _
                      " FROM PROVEEDOR WHERE EXISTS(SELECT * FROM CONCOMPRAS WHERE CONCOMPRAS.CODPROVEEDOR = PROVEEDOR.CODPROVEEDOR" & _
                      " AND CONCOMPRAS.CODEMPRESA = " & Codigo_De_Empresa & " AND CONCOMPRAS.FECCOMPROBANTE BETWEEN '" & fecha_inicio_periodo & "' AND '" & fecha_fin_periodo & "') AND CODEMPRESA = " & Codigo_De_Empresa & "" & _
                      "  GROUP BY CODPROVEEDOR, APELLIDO, NOMBRE ORDER BY APELLIDO, NOMBRE"
            Case 2
                ' Nombre_Tabla must be a FROM source that defines the alias LC with a
                ' FECCOMPROBANTE column, because the period filter names LC directly.
                ' Nombre_Campo_Empresa is compared to the company code.
                sql = "SELECT " & Nombre_Campo_Codigo & " AS Codigo, " & Nombre_Campo_NumCodigo & " AS NumCodigo," & Nombre_Campo_Descripcion & " as Descripcion, " & Nombre_Campo_Order & " AS Orden " & _
                      " FROM " & Nombre_Tabla & " WHERE " & Nombre_Campo_Empresa & "= " & Codigo_De_Empresa & " AND LC.FECCOMPROBANTE BETWEEN '" & fecha_inicio_periodo & "' AND '" & fecha_fin_periodo & "' ORDER BY " & Nombre_Campo_NumCodigo & ""

            Case 3
                sql = "SELECT FECCOMPROBANTE " & _
                      " FROM CONCOMPRAS WHERE CODEMPRESA = " & Codigo_De_Empresa & " AND CONCOMPRAS.FECCOMPROBANTE BETWEEN '" & fecha_inicio_periodo & "' AND '" & fecha_fin_periodo & "' GROUP BY FECCOMPROBANTE ORDER BY FECCOMPROBANTE"
        End Select

        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr

        Finally

        End Try

    End Function

#End Region

#Region " Combos que se utilizan en los Movimiento de Venta "

    ''' <summary>
    ''' Mirrors BuscarMovimientoVenta's purchase counterpart over CONVENTAS and CLIENTES. Orden 2
    ''' has the same LC alias requirement, and any Orden other than 1–3 leaves sql empty.
    ''' </summary>
    Public Function BuscarMovimientoVenta(ByVal Codigo_De_Empresa As Long, ByVal Orden As Integer, Optional ByVal Nombre_Campo_Codigo As String = "", Optional ByVal Nombre_Campo_NumCodigo As String = "", Optional ByVal Nombre_Campo_Descripcion As String = "", _
                                           Optional ByVal Nombre_Campo_Order As String = "", Optional ByVal Nombre_Tabla As String = "", Optional ByVal Nombre_Campo_Empresa As String = "") As SqlClient.SqlDataReader
        'Orden=1 Clientes con comprobantes de Venta en el periodo activo
        'Orden=2 Sucursales con comprobantes de Venta en el periodo activo
        'Orden=3 Fechas de comprobantes de Venta en el periodo activo

        ser = New BD.ABD
        Dim cnn As New SqlConnection

        cnn = ser.Abrir()
        sql = ""
        Dim fecha_inicio_periodo As String = Periodo_Fecha_Inicio(Codigo_De_Empresa)
        Dim fecha_fin_periodo As String = Periodo_Fecha_Fin(Codigo_De_Empresa)

        Select Case Orden
            Case 1
                sql = "SELECT CODCLIENTE AS Codigo, RTRIM(APELLIDO)+', '+ RTRIM(NOMBRE) AS Descripcion" & _
                      " FROM CLIENTES WHERE EXISTS(SELECT * FROM CONVENTAS WHERE CONVENTAS.CODCLIENTE = CLIENTES.CODCLIENTE" & _
                      " AND CONVENTAS.CODEMPRESA = " & Codigo_De_Empresa & " AND CONVENTAS.FECCOMPROBANTE BETWEEN '" & fecha_inicio_periodo & "' AND '" & fecha_fin_periodo & "') AND CODEMPRESA = " & Codigo_De_Empresa & "" & _
                      "  GROUP BY CODCLIENTE, APELLIDO, NOMBRE ORDER BY APELLIDO, NOMBRE"
            Case 2
                sql = "SELECT " & Nombre_Campo_Codigo & " AS Codigo, " & Nombre_Campo_NumCodigo & " AS NumCodigo," & Nombre_Campo_Descripcion & " as Descripcion, " & Nombre_Campo_Order & " AS Orden " & _
                      " FROM " & Nombre_Tabla & " WHERE " & Nombre_Campo_Empresa & " = " & Codigo_De_Empresa & " " & _
                      " AND LC.FECCOMPROBANTE BETWEEN '" & fecha_inicio_periodo & "' AND '" & fecha_fin_periodo & "' " & _
                      " ORDER BY " & Nombre_Campo_NumCodigo & ""

            Case 3
                sql = "SELECT FECCOMPROBANTE " & _
                      " FROM CONVENTAS WHERE CODEMPRESA = " & Codigo_De_Empresa & " AND CONVENTAS.FECCOMPROBANTE BETWEEN '" & fecha_inicio_periodo & "' AND '" & fecha_fin_periodo & "' " & _
                      " GROUP BY FECCOMPROBANTE ORDER BY FECCOMPROBANTE"
        End Select

        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr

        Finally

        End Try

    End Function

#End Region

#Region " Combos que se utilizan en los Movimiento de Venta "

    ''' <summary>
    ''' Same three lists over VENTAS with no period limit, so Orden 2 needs no LC alias. In Orden 3,
    ''' the join with CLIENTES keeps only dates of sales whose client exists.
    ''' </summary>
    Public Function BuscarComprobanteVenta(ByVal Codigo_De_Empresa As Long, ByVal Orden As Integer, Optional ByVal Nombre_Campo_Codigo As String = "", Optional ByVal Nombre_Campo_NumCodigo As String = "", Optional ByVal Nombre_Campo_Descripcion As String = "", _
                                           Optional ByVal Nombre_Campo_Order As String = "", Optional ByVal Nombre_Tabla As String = "", Optional ByVal Nombre_Campo_Empresa As String = "") As SqlClient.SqlDataReader
        'Orden=1 Clientes con comprobantes de Venta 
        'Orden=2 Sucursales con comprobantes de Venta 
        'Orden=3 Fechas de comprobantes de Venta 

        ser = New BD.ABD
        Dim cnn As New SqlConnection

        cnn = ser.Abrir()
        sql = ""

        Select Case Orden
            Case 1
                sql = "SELECT CODCLIENTE AS Codigo, RTRIM(APELLIDO)+', '+ RTRIM(NOMBRE) AS Descripcion" & _
                      " FROM CLIENTES WHERE EXISTS(SELECT * FROM VENTAS WHERE VENTAS.CODCLIENTE = CLIENTES.CODCLIENTE" & _
                      " AND VENTAS.CODEMPRESA = " & Codigo_De_Empresa & ") AND CODEMPRESA = " & Codigo_De_Empresa & "" & _
                      "  GROUP BY CODCLIENTE, APELLIDO, NOMBRE ORDER BY APELLIDO, NOMBRE"
            Case 2
                sql = "SELECT " & Nombre_Campo_Codigo & " AS Codigo, " & Nombre_Campo_NumCodigo & " AS NumCodigo," & Nombre_Campo_Descripcion & " as Descripcion, " & Nombre_Campo_Order & " AS Orden " & _
                      " FROM " & Nombre_Tabla & " WHERE " & Nombre_Campo_Empresa & " = " & Codigo_De_Empresa & " " & _
                      " ORDER BY " & Nombre_Campo_NumCodigo & ""

            Case 3
                sql = "SELECT V.FECHAVENTA AS FECCOMPROBANTE" & _
                      " FROM VENTAS V, CLIENTES C WHERE V.CODCLIENTE = C.CODCLIENTE" & _
                      " AND V.CODEMPRESA = " & Codigo_De_Empresa & " " & _
                      " GROUP BY V.FECHAVENTA ORDER BY V.FECHAVENTA"
        End Select

        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr

        Finally

        End Try

    End Function

    ''' <summary>
    ''' Purchase-side twin of BuscarComprobanteVenta over COMPRAS and PROVEEDOR, with no period
    ''' limit. Orden 3 returns each purchase date once, in ascending order.
    ''' </summary>
    Public Function BuscarComprobanteCompra(ByVal Codigo_De_Empresa As Long, ByVal Orden As Integer, Optional ByVal Nombre_Campo_Codigo As String = "", Optional ByVal Nombre_Campo_NumCodigo As String = "", Optional ByVal Nombre_Campo_Descripcion As String = "", _
                                       Optional ByVal Nombre_Campo_Order As String = "", Optional ByVal Nombre_Tabla As String = "", Optional ByVal Nombre_Campo_Empresa As String = "") As SqlClient.SqlDataReader
        'Orden=1 Proveedor con comprobantes de Compra 
        'Orden=2 Sucursales con comprobantes de Compra 
        'Orden=3 Fechas de comprobantes de Compra 

        ser = New BD.ABD
        Dim cnn As New SqlConnection

        cnn = ser.Abrir()
        sql = ""

        Select Case Orden
            Case 1
                sql = "SELECT CODPROVEEDOR AS Codigo, RTRIM(APELLIDO)+', '+ RTRIM(NOMBRE) AS Descripcion" & _
                      " FROM PROVEEDOR WHERE EXISTS(SELECT * FROM COMPRAS WHERE COMPRAS.CODPROVEEDOR = PROVEEDOR.CODPROVEEDOR" & _
                      " AND COMPRAS.CODEMPRESA = " & Codigo_De_Empresa & ") AND CODEMPRESA = " & Codigo_De_Empresa & "" & _
                      "  GROUP BY CODPROVEEDOR, APELLIDO, NOMBRE ORDER BY APELLIDO, NOMBRE"
            Case 2
                sql = "SELECT " & Nombre_Campo_Codigo & " AS Codigo, " & Nombre_Campo_NumCodigo & " AS NumCodigo," & Nombre_Campo_Descripcion & " as Descripcion, " & Nombre_Campo_Order & " AS Orden " & _
                      " FROM " & Nombre_Tabla & " WHERE " & Nombre_Campo_Empresa & "= " & Codigo_De_Empresa & " ORDER BY " & Nombre_Campo_NumCodigo & ""
            Case 3
                sql = "SELECT FECHACOMPRA AS FECCOMPROBANTE" & _
                      " FROM COMPRAS WHERE CODEMPRESA = " & Codigo_De_Empresa & " GROUP BY FECHACOMPRA ORDER BY FECHACOMPRA"
        End Select

        Try
            cmd = New SqlClient.SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Return dr

        Finally

        End Try

    End Function

#End Region

#End Region

End Class
