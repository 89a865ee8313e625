Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.IO
Imports System.Globalization
Imports System.Drawing.Imaging
Imports Utilidades
Imports System.ServiceProcess
Imports System.Net.Mail
Imports System.Web
Imports System.Text.RegularExpressions
Imports System.Text.Encoding
Imports System.Security.Cryptography
Imports System.Security
Imports System.Drawing.Bitmap
Imports System.Drawing.Color

Partial Public Class Funcion

#Region "Variable Y Objetos"


#End Region

#Region "Tablas Principales"

#Region "Funciones para Consulta"

    Public Function BuscarMovimiento(ByVal codigo_empresa As Long, ByVal orden As Integer, Optional ByVal nombre_campo_Codigo As String = "", Optional ByVal nombre_campo_NumCodigo As String = "", Optional ByVal nombre_campo_Descripcion As String = "", Optional ByVal nombre_campo_Order As String = "", Optional ByVal nombre_tabla As String = "", Optional ByVal nombre_campo_empresa As String = "") As SqlDataReader
        ser = New BD.ABD
        cnn = ser.Abrir()

        sql = ""
        Select Case orden
            Case 1
                sql = "SELECT CODPROVEEDOR AS Codigo, RTRIM(APELLIDO)+', '+ RTRIM(NOMBRE) AS Descripcion FROM PROVEEDOR WHERE EXISTS(SELECT * FROM CONCOMPRAS WHERE CONCOMPRAS.CODPROVEEDOR = PROVEEDOR.CODPROVEEDOR AND CONCOMPRAS.CODEMPRESA = '" & codigo_empresa & "') AND CODEMPRESA = '" & codigo_empresa & "' GROUP BY CODPROVEEDOR, APELLIDO, NOMBRE ORDER BY APELLIDO, NOMBRE"
            Case 2
                sql = "SELECT " & nombre_campo_Codigo & " AS Codigo, " & nombre_campo_NumCodigo & " AS NumCodigo," & nombre_campo_Descripcion & " as Descripcion, " & nombre_campo_Order & " AS Orden  FROM " & nombre_tabla & " WHERE " & nombre_campo_empresa & "= '" & codigo_empresa & "' ORDER BY " & nombre_campo_NumCodigo & ""
            Case 3
                sql = "SELECT FECCOMPROBANTE  FROM CONCOMPRAS WHERE codempresa = '" & codigo_empresa & "' GROUP BY FECCOMPROBANTE ORDER BY FECCOMPROBANTE"
        End Select

        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            BuscarMovimiento = dr
        Catch
            ser.Cerrar(cnn)
            Throw
        Finally

        End Try


    End Function

    Public Function ConBuscar(ByVal nombre_campo_codigo As String, ByVal nombre_campo_descripcion As String, ByVal nombre_tabla As String, Optional ByVal Orden As Integer = 0) As SqlDataReader
        ser = New BD.ABD
        cnn = ser.Abrir()

        sql = ""
        Select Case Orden
            Case 0
                sql = "SELECT " & nombre_campo_codigo & " as Codigo, " & nombre_campo_descripcion & " AS Descripcion FROM " & nombre_tabla & "   ORDER BY  " & nombre_campo_codigo & ""
            Case 1
                sql = "SELECT " & nombre_campo_codigo & " as Codigo, " & nombre_campo_descripcion & " AS Descripcion FROM " & nombre_tabla & " ORDER BY " & nombre_campo_descripcion & ""
        End Select

        Try
            cmd = New SqlCommand(sql, cnn)

            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            ConBuscar = dr
        Catch
            ser.Cerrar(cnn)
            Throw
        Finally

        End Try
    End Function

    'Buscar tablas principales, empresa, vendedor, sucursal, cliente, proveedor
    Public Function Buscar(ByVal nombre_campo_codigo As String, ByVal nombre_campo_numcodigo As String, ByVal nombre_campo_descripcion As String, ByVal nombre_tabla As String, ByVal cod_empresa As String, Optional ByVal Orden As Integer = 0) As SqlDataReader
        ser = New BD.ABD
        cnn = ser.Abrir()

        sql = ""
        Select Case Orden
            Case 0
                sql = "SELECT " & nombre_campo_codigo & " as Codigo, " & nombre_campo_numcodigo & " as NumCodigo, " & nombre_campo_descripcion & " AS Descripcion" _
                & " FROM " & nombre_tabla & " WHERE CODEMPRESA = @codempresa ORDER BY " & nombre_campo_codigo & ""
            Case 1
                sql = "SELECT " & nombre_campo_codigo & " as Codigo, " & nombre_campo_numcodigo & " as NumCodigo, " & nombre_campo_descripcion & " AS Descripcion" _
                & " FROM " & nombre_tabla & " WHERE CODEMPRESA = @codempresa ORDER BY " & nombre_campo_descripcion & ""
            Case 2
                sql = "SELECT " & nombre_campo_codigo & " as Codigo, " & nombre_campo_numcodigo & " as NumCodigo, " & nombre_campo_descripcion & " AS Descripcion" _
                & " FROM " & nombre_tabla & " WHERE CODEMPRESA = @codempresa ORDER BY " & nombre_campo_numcodigo & ""
        End Select

        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@codempresa", If(cod_empresa, ""))

            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Buscar = dr
        Catch
            ser.Cerrar(cnn)
            Throw
        Finally

        End Try
    End Function

    Public Function BuscarCuenta(ByVal codigo_empresa As String, ByVal orden As Integer, Optional ByVal nombre_campo_CodCuenta As String = "CODPLANCUENTA", Optional ByVal nombre_campo_NumCuenta As String = "NUMPLANCUENTA", Optional ByVal nombre_campo_DesCuenta As String = "DESPLANCUENTA", Optional ByVal nombre_campo_SubCuenta As String = "SUBCUENTA", Optional ByVal nombre_tabla As String = "PLANCUENTAS", Optional ByVal nombre_campo_empresa As String = "CODEMPRESA") As SqlDataReader
        ser = New BD.ABD
        cnn = ser.Abrir()

        sql = ""

        Select Case orden
            Case 1
                sql = "SELECT " & nombre_campo_CodCuenta & " as CodCuenta, " & nombre_campo_NumCuenta & " AS NumCuenta," & nombre_campo_DesCuenta & " as DesCuenta, " & nombre_campo_SubCuenta & " AS SubCuenta  FROM " & nombre_tabla & " WHERE " & nombre_campo_empresa & "= @codempresa ORDER BY " & nombre_campo_DesCuenta & ""
            Case 2
                sql = "SELECT " & nombre_campo_CodCuenta & " as CodCuenta, " & nombre_campo_NumCuenta & " AS NumCuenta," & nombre_campo_DesCuenta & " as DesCuenta, " & nombre_campo_SubCuenta & " AS SubCuenta  FROM " & nombre_tabla & " WHERE " & nombre_campo_empresa & "= @codempresa ORDER BY " & nombre_campo_NumCuenta & ""
            Case 3
                sql = "SELECT " & nombre_campo_CodCuenta & " as CodCuenta, " & nombre_campo_NumCuenta & " AS NumCuenta," & nombre_campo_DesCuenta & " as DesCuenta, " & nombre_campo_SubCuenta & " AS SubCuenta  FROM " & nombre_tabla & " WHERE " & nombre_campo_empresa & "= @codempresa ORDER BY " & nombre_campo_SubCuenta & ""
        End Select

        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@codempresa", If(codigo_empresa, ""))

            dr = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            BuscarCuenta = dr
        Catch
            ser.Cerrar(cnn)
            Throw
        Finally

        End Try


    End Function

#End Region

    Public Function Empresa() As DataSet
        ser = New BD.ABD
        cnn = New SqlConnection
        Try
            cnn = ser.Abrir()

            sql = ""

            sql = "SELECT CODEMPRESA AS CODIGO, RTRIM(NOMFANTASIA) AS NOMBRE FROM EMPRESA ORDER BY NOMFANTASIA"

            da = New SqlDataAdapter(sql, cnn)
            ds = New DataSet
            da.Fill(ds)
        Catch ex As Exception
            MsgBox("No se pudo realizar la Conexión." & vbNewLine & "Verifique el Servidor.", MsgBoxStyle.SystemModal + MsgBoxStyle.Critical, "Acceso")
            ds = New DataSet
        Finally
            ser.Cerrar(cnn)
        End Try
        Empresa = ds
    End Function

    Public Function Sucursal(ByVal empresa As Long) As DataSet
        cnn = ser.Abrir()

        sql = ""
        sql = "select rtrim(numsucursal) + ' ' + rtrim(dessucursal) as Nombre, codsucursal as Codigo from sucursal where codempresa = '" & empresa & "' ORDER BY NUMSUCURSAL"

        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)
        Return ds

    End Function

    Public Function Predeterminado(ByVal campo_Cod As String, ByVal campo_Num As String, ByVal campo_Des As String, ByVal nombre_tabla As String, ByVal valor_empresa As Long, Optional ByVal Nombre_Campo_Prioridad As String = "PRIORIDAD") As DataSet
        cnn = ser.Abrir()

        da = New SqlDataAdapter
        sql = ""

        sql = "SELECT  " & campo_Cod & " , rtrim(" & campo_Num & ") as " & campo_Num & " , rtrim(" & campo_Des & ") as  " _
        & campo_Des & "  FROM " & nombre_tabla & "  WHERE CODEMPRESA = " & valor_empresa & "  AND " & Nombre_Campo_Prioridad & " = 1"

        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)

        cnn.Close()

        Return ds

    End Function

    'Para ver si existe prioridad
    Public Function ExistePrioridad(ByVal nombre_tabla As String, ByVal nombre_campo As String, ByVal codigo_empresa As Integer, Optional ByVal nombre_campo_empresa As String = "codempresa", Optional ByVal campo_prioridad As String = "prioridad") As Boolean

        ser = New BD.ABD
        cnn = ser.Abrir()

        sql = ""

        sql = "select case when (select count(*) from " & nombre_tabla & " where " & nombre_campo_empresa & " = " & codigo_empresa & " and " & campo_prioridad & " = 1) <= 0 " _
        & " then 'False' when (select count(*) from " & nombre_tabla & " where " & nombre_campo_empresa & " = " & codigo_empresa & " and " & campo_prioridad & " = 1) > 0 " _
        & " then 'True' end as Existe "

        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader()
            Try
                dr.Read()

                If dr.Item("Existe") = "True" Then   'Existe
                    ExistePrioridad = True
                Else
                    ExistePrioridad = False
                End If
            Catch
            Finally
                dr.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Finally
            ser.Cerrar(cnn)
        End Try

    End Function

    'Pone la prioridad indicada en todos los registros de la empresa en la tabla
    Public Function EstablerPrioridad(ByVal nombre_tabla As String, ByVal codigo_usuario As Integer, ByVal codigo_empresa As String, Optional ByVal nombre_campo_usuario As String = "CODUSUARIO", Optional ByVal nombre_campo_fecha_de_grabacion As String = "FECGRA", Optional ByVal nombre_campo_empresa As String = "codempresa", Optional ByVal nombre_campo_prioridad As String = "prioridad", Optional ByVal Valor_de_prioridad As Integer = 0) As Boolean


        ser = New BD.ABD
        cnn = ser.Abrir()

        b = Now
        strFecha = b

        Try
            sql = ""
            sql = "UPDATE " & nombre_tabla & " SET" _
            & " " & nombre_campo_usuario & " = " & codigo_usuario & "," _
            & " " & nombre_campo_fecha_de_grabacion & " = @fecgra," _
            & " " & nombre_campo_prioridad & " = " & Valor_de_prioridad & " WHERE " & nombre_campo_empresa & " = @codempresa "

            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@fecgra", If(strFecha, ""))
            cmd.Parameters.AddWithValue("@codempresa", If(codigo_empresa, ""))
            cmd.ExecuteNonQuery()
        Catch
            Return False
        Finally
            cnn.Close()
            ser.Cerrar(cnn)

        End Try
        Return True

    End Function

    'Este recorre una de las tablas principales segun la busqueda que se le pida ademas de la empresa, puedo devolver cualquier campo, para la empresa no existe,
    Public Function DsRecorrerTabla(ByVal nombre_campo_devuelto As String, ByVal nombre_tabla As String, ByVal campo_buscado As String, ByVal variable_buscada As String, ByVal codigo_empresa As Long) As DataSet

        cnn = ser.Abrir()
        da = New SqlDataAdapter

        sql = ""

        sql = "SELECT rtrim(" & nombre_campo_devuelto & ") AS NUMCODIGO FROM " & nombre_tabla & " where " & campo_buscado & " = @valor and codempresa = '" & codigo_empresa & "' "

        da = New SqlDataAdapter(sql, cnn)
        da.SelectCommand.Parameters.AddWithValue("@valor", If(variable_buscada, ""))
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)
        ser.Cerrar(cnn)
        Return ds

    End Function

    Public Function ExecuteScalar(ByVal _consulta As String) As String

        ser = New BD.ABD
        cnn = ser.Abrir()

        sql = ""
        sql = _consulta

        Debug.WriteLine(sql)

        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.CommandTimeout = 200

            Try
                ExecuteScalar = cmd.ExecuteScalar
            Catch ex As Exception
                Call escribirenarchivo("(exex)error en execute scalar: " & ex.ToString, "JsonLogsito.txt")
                ExecuteScalar = ""

            Finally
                ser.Cerrar(cnn)
            End Try

        Finally

        End Try
    End Function

    'Esta funcion busca en una de las tablas principales el codigo de empresa para poder grabar
    Public Function ExisteResgistroParaMiEmpresa(ByVal nombre_tabla As String, ByVal codigo_empresa As Long, Optional ByVal campo_de_empresa As String = "CODEMPRESA") As Boolean

        Dim Existe As Long = -1

        ser = New BD.ABD
        cnn = ser.Abrir()

        sql = ""
        sql = "SELECT MAX(" & campo_de_empresa & ") AS maximo FROM " & nombre_tabla & " where " & campo_de_empresa & " = " & codigo_empresa & " "


        Try
            cmd = New SqlCommand(sql, cnn)
            dr = cmd.ExecuteReader()

            Try
                dr.Read()

                Existe = dr.Item("maximo")
                ExisteResgistroParaMiEmpresa = True

            Catch
                ExisteResgistroParaMiEmpresa = False
            Finally
                dr.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try

        Finally

        End Try

    End Function

    Public Function Validar_Tabla(ByVal nombre_campo As String, ByVal nombre_tabla As String, ByVal campo_buscado As String, ByVal variable_ingresada As String, ByVal codigo_empresa As String) As Long
        ser = New BD.ABD
        cnn = ser.Abrir()

        sql = ""
        sql = "SELECT MAX(" & nombre_campo & ") AS maximo FROM " & nombre_tabla & " where " & campo_buscado & " = @valor and codempresa = @codempresa "
        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@valor", If(variable_ingresada, ""))
            cmd.Parameters.AddWithValue("@codempresa", If(codigo_empresa, ""))
            dr = cmd.ExecuteReader()
            Try
                dr.Read()
                Validar_Tabla = dr.Item("maximo")
            Catch ex As Exception
                Validar_Tabla = 0
            Finally
                dr.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Finally

        End Try
    End Function

#End Region

#Region "Tablas Dependientes"

    Public Function Moneda_Predeterminada(ByVal codigo_empresa As Long) As DataSet
        cnn = ser.Abrir()

        sql = ""

        sql = "SELECT  CODMONEDA, CODUSUARIO, CODEMPRESA, rtrim(NUMMONEDA) as NUMMONEDA, rtrim(DESMONEDA) as DESMONEDA, FECGRA, PRIORIDAD, rtrim(SIMBOLO) as SIMBOLO FROM MONEDA " & _
        "WHERE codempresa = " & codigo_empresa & " AND " & _
        "prioridad = 1"
        'no cambiar ningun campo

        da = New SqlDataAdapter(sql, cnn)
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)
        ser.Cerrar(cnn)

        Return ds

    End Function

    Public Function Moneda_Cotizacion(ByVal codigo_empresa As Long, ByVal codigo_moneda As Long, Optional ByVal fecha As String = "no hay") As DataSet
        cnn = ser.Abrir()
        If fecha = "no hay" Then

            b = Now
            strFecha = b

            fecha = strFecha
        End If


        sql = ""


        sql = "DECLARE @mone numeric(9), @mone2 numeric(9), @empre numeric(9), @fecha char(30) " _
        & "set @empre = " & codigo_empresa & " set @mone =  " & codigo_moneda & " /*(select codmoneda from moneda WHERE CODEMPRESA = @empre AND PRIORIDAD = 1)*/ set @mone2 = (SELECT moneda2 FROM CONFIGURACION WHERE CODEMPRESA = @empre) set @fecha = @pfecha " _
        & "select C.Moneda1, (SELECT rtrim(M.DESMONEDA) FROM MONEDA M WHERE C.Moneda1 = M.CODMONEDA) AS DesMoneda1,  (SELECT rtrim(M.NUMMONEDA) FROM MONEDA M WHERE C.Moneda1 = M.CODMONEDA) AS NumMoneda1, (SELECT rtrim(M.SIMBOLO) FROM MONEDA M WHERE C.Moneda1 = M.CODMONEDA) AS SimMoneda1, " _
        & "C.Moneda2, (SELECT rtrim(M.DESMONEDA) FROM MONEDA M WHERE C.Moneda2 = M.CODMONEDA) as Desmoneda2, (SELECT rtrim(M.NUMMONEDA) FROM MONEDA M WHERE C.Moneda2 = M.CODMONEDA) AS NumMoneda2, (SELECT rtrim(M.SIMBOLO) FROM MONEDA M WHERE C.Moneda2 = M.CODMONEDA) AS SimMoneda2, " _
        & "ISNULL((select factorventa from cotizacion where fechamovimiento = (select max(fechamovimiento) as Maximo from cotizacion where codempresa = @empre and codmoneda = @mone and fechamovimiento <= @fecha)AND CODEMPRESA = @empre and codmoneda = @mone), 0) as Cotizacion1Venta, " _
        & "ISNULL((select factorCobro from cotizacion where fechamovimiento = (select max(fechamovimiento) as Maximo from cotizacion where codempresa = @empre and codmoneda = @mone and fechamovimiento <= @fecha)AND CODEMPRESA = @empre and codmoneda = @mone), 0) as Cotizacion1Compra, " _
        & "ISNULL((select factorventa from cotizacion where fechamovimiento = (select max(fechamovimiento) as Maximo from cotizacion where codempresa = @empre and codmoneda = @mone2 and fechamovimiento <= @fecha)AND CODEMPRESA = @empre and codmoneda = @mone2), 0) as Cotizacion2Venta, " _
        & "ISNULL((select factorCobro from cotizacion where fechamovimiento = (select max(fechamovimiento) as Maximo from cotizacion where codempresa = @empre and codmoneda = @mone2 and fechamovimiento <= @fecha) AND CODEMPRESA = @empre and codmoneda = @mone2), 0) as Cotizacion2Compra " _
        & "FROM Configuracion C " _
        & "WHERE C.CODEMPRESA = @empre "


        da = New SqlDataAdapter(sql, cnn)
        da.SelectCommand.Parameters.AddWithValue("@pfecha", If(fecha, ""))
        ds = New DataSet
        da.Fill(ds)
        ser.Cerrar(cnn)
        ser.Cerrar(cnn)

        Return ds

    End Function

#End Region

    ''' <summary>
    ''' Recibe un string y enlace y lo convierte en Qr, 
    ''' garantizar el tamaño del codigo bidimensional, 
    ''' 200 es recomendado por si se desea aumentar a imagenes mas grandes evitar problemas de lectura,
    ''' </summary>
    ''' <param name="enlace"></param>
    ''' <param name="newSize"></param>
    ''' <returns name="byte"></returns>
    ''' <remarks></remarks>
    Public Function generar(ByVal enlace As String, ByVal newSize As Size) As Byte()
        Dim barcode = New ZXing.BarcodeWriter()
        'instanciamos el objeto barcode de la clase BarcodeWriter de la libreria ZXIng

        'creamos un nuevo objeto option de la clase EncodingOptions para garantizar el tamaño del codigo bidimensional 
        Dim Options As New ZXing.Common.EncodingOptions() With {.Width = 200, .Height = 200}
        'Agregamos el nivel de corrección de errores
        Options.Hints.Add(ZXing.EncodeHintType.ERROR_CORRECTION, ZXing.QrCode.Internal.ErrorCorrectionLevel.forBits(1))
        barcode.Renderer = New ZXing.Rendering.BitmapRenderer()
        barcode.Options = Options
        barcode.Format = ZXing.BarcodeFormat.QR_CODE

        'creamos en un objeto system.io.memoryStream caja vacia en memoria
        Dim ms As New IO.MemoryStream()
        ' guardamos en des enlace los datos del bitmap, renderizamos para poder trabajar con el codigo bidimensional (Qr) recibido en enlace, y lo pasamos al memory stream en formato Png
        barcode.Write(enlace).Save(ms, System.Drawing.Imaging.ImageFormat.Png)
        'creamos un arreglo de Byte correspondiente a los datos que se llenaron en el memorystream previamente
        Dim byteImage As Byte() = ms.ToArray()
        Return byteImage
    End Function


    Public Function cdcpartir(ByVal str As String) As String
        If str.Length = 44 Then
            Dim texto As String
            Dim cadena As String
            Dim loop1, conta As Integer
            texto = str

            'instanciamos el arraylist
            Dim lista As New ArrayList

            cadena = ""
            conta = texto.Length
            For loop1 = 4 To conta Step 4
                lista.Add(texto.Substring(loop1 - 4, 4) + " ")
            Next loop1

            'colocamos en un enumerador para poder leer cada valor de la lista
            For Each item As String In lista
                cadena = cadena & item
            Next
            Return cadena
        End If
        Return ""

    End Function



    ''' <summary>
    ''' Recibe un string cualquiera, un espacio disponible maximo, y devuelve el este mismo String en participaciones parejas para el ancho dado.
    ''' </summary>
    ''' <param name="cadena">Cadena de texto a procesar</param>
    ''' <param name="espaciodisponible">Espacio total por fila</param>
    ''' <returns>Cadena de texto formateada</returns>
    ''' <remarks></remarks>
    Public Function ordenarTextoTicket(ByVal cadena As String, ByVal espaciodisponible As Integer) As String
        Try

            'Separe el texto en palabras
            Dim palabras As String = ""

            'Crear un array con las palabras del texto
            Dim listaDePalabras As String() = cadena.Split(" "c)

            Dim espacioRestante As Integer = 0

            'Agregar las palabras al string palabras
            For Each palabra As String In listaDePalabras
                'obtener el valor del espacio utilizado para escribir la palabra
                Dim espacioUsado As Integer = palabra.Length + 1 ' +1 para contar el espacio que se agregará

                ' Si espacioRestante + espacioUsado <= espaciodisponible, añadimos la palabra a palabras.
                ' De lo contrario, añadimos un salto de línea.

                If espacioRestante + espacioUsado <= espaciodisponible Then
                    ' Agregamos la palabra con un solo espacio si no es la primera en la línea actual

                    If espacioRestante > 0 Then
                        palabras += " "
                    End If
                    palabras += palabra
                    espacioRestante += espacioUsado

                Else
                    ' Añadimos un salto de línea antes de la nueva palabra que no cabe.
                    palabras = palabras & "*" & palabra
                    espacioRestante = espacioUsado
                End If
            Next

            'Cortar el string en cada enter
            Dim cortes As String() = palabras.Split("*")

            'Crear un string con el texto estirado
            Dim TextoListo As String = ""

            For Each corte As String In cortes

                'Crear una matriz por cada renglon
                Dim matrix As String() = corte.Split(" "c)

                ' Contar las palabras en texto
                Dim cuantas As Integer = matrix.Length

                'Contar las letras en el corte (renglon)
                Dim cadaRenglon As Integer = matrix.Sum(Function(s) s.Count())

                'Calcular el espacio disponible para extras
                Dim espaciosExtras As Integer = espaciodisponible - cadaRenglon

                'Inicializar Espacios extras y variable para los espacios a agregar 
                Dim espEx As Integer = 0
                'Calcular cuantos espacios se necesitan agregar
                If cuantas > 1 Then espEx = Math.Floor(espaciosExtras / (cuantas - 1))

                'Agregar cada palabra al texto listo, entre cada palabra un espacio 
                For j As Integer = 0 To cuantas - 1
                    TextoListo &= matrix(j)
                    If j < cuantas - 1 Then
                        TextoListo &= New String(" "c, espEx)
                    End If
                Next

                'Agregar un enter al final del render
                TextoListo &= vbNewLine
            Next

            ' Regresar la funcion quitando el ultimo renglon vacio
            Return TextoListo.TrimEnd()

        Catch ex As Exception
            MsgBox(ex.Message)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Recibe un string cualquiera, un espacio disponible maximo, 
    ''' un campo donde agregara la cantidad de espacios y devuelve el este mismo String en participaciones parejas para el ancho dado.
    ''' </summary>
    ''' <param name="cadena">Cadena de texto a procesar</param>
    ''' <param name="espaciodisponible">Espacio total por fila</param>
    ''' <returns>Cadena de texto formateada</returns>
    ''' <remarks></remarks>
    Public Function ordenarTextoTicket2(ByVal cadena As String, ByVal espaciodisponible As Integer, ByVal cantidadEspacios As Integer) As String
        Try

            'Separe el texto en palabras
            Dim palabras As String = ""

            'Crear un array con las palabras del texto
            Dim listaDePalabras As String() = cadena.Split(" "c)

            Dim espacioRestante As Integer = 0

            'Agregar las palabras al string palabras
            For Each palabra As String In listaDePalabras
                'obtener el valor del espacio utilizado para escribir la palabra
                Dim espacioUsado As Integer = palabra.Length + cantidadEspacios ' + cantidadEspacios para contar los espacios que se agregarán

                ' Si espacioRestante + espacioUsado <= espaciodisponible, añadimos la palabra a palabras.
                ' De lo contrario, añadimos un salto de línea.

                If espacioRestante + espacioUsado <= espaciodisponible Then
                    ' Agregamos la palabra con un solo espacio si no es la primera en la línea actual

                    If espacioRestante > 0 Then
                        palabras += " "
                    End If
                    palabras += palabra.PadRight((palabra.Length + cantidadEspacios), " "c)
                    espacioRestante += espacioUsado

                Else
                    ' Añadimos un salto de línea antes de la nueva palabra que no cabe.
                    palabras = palabras + "*" + palabra
                    espacioRestante = espacioUsado
                End If
            Next

            'Cortar el string en cada enter
            Dim cortes As String() = palabras.Split("*")

            'Crear un string con el texto estirado
            Dim TextoListo As String = ""

            For Each corte As String In cortes

                'Agregar un enter al final del render
                TextoListo = TextoListo + corte + vbNewLine
            Next

            ' Regresar la funcion quitando el ultimo renglon vacio
            Return TextoListo.TrimEnd()

        Catch ex As Exception
            MsgBox(ex.Message)
            Return ""
        End Try

    End Function


    Public Function Descripcion_Tabla(ByVal nombre_campo As String, ByVal nombre_tabla As String, ByVal campo_buscado As String, ByVal variable_ingresada As String, ByVal codigo_empresa As Long) As String
        ser = New BD.ABD
        cnn = ser.Abrir()

        sql = ""

        sql = "SELECT RTRIM(" & nombre_campo & ") AS DESCRIPCION FROM " & nombre_tabla & " WHERE " & campo_buscado & " = @valor AND CODEMPRESA = " & codigo_empresa & " "

        Try
            cmd = New SqlCommand(sql, cnn)
            cmd.Parameters.AddWithValue("@valor", If(variable_ingresada, ""))
            dr = cmd.ExecuteReader()
            Try

                While dr.Read

                    Descripcion_Tabla = dr.Item("DESCRIPCION")
                    Exit Function
                End While
            Catch
                Descripcion_Tabla = 0
            Finally
                dr.Close()
                ser.Cerrar(cnn)
                ser.Cerrar(cnn)
            End Try
        Catch ex As Exception
            MsgBox("Error" & vbNewLine & ex.Message)
        Finally
            ser.Cerrar(cnn)
        End Try
        Descripcion_Tabla = 0
    End Function

End Class
