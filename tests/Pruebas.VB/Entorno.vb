Imports System.Data.SqlClient
Imports System.IO
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Lo que comparten las pruebas: la base de datos (por BD.ABD y el reemplazo de SQL Server), el
''' buzón del servidor SMTP, el archivo de documentos del reemplazo del servicio de facturación y
''' las ventanas, cuyos cuadros de mensaje se responden como lo haría el usuario.
''' </summary>
Public Module Entorno

    Public ReadOnly Trabajo As String = If(Environment.GetEnvironmentVariable("TRABAJO"), "/tmp/facturacion")

    ''' <summary>Ejecuta T-SQL por la conexión del proyecto; devuelve la primera columna de cada fila.</summary>
    Public Function Sql(ByVal texto As String) As List(Of Object)
        Dim bd As New BD.ABD
        Dim cnn As SqlConnection = bd.Abrir()
        Try
            Dim filas As New List(Of Object)
            Using dr = New SqlCommand(texto, cnn).ExecuteReader()
                While dr.Read()
                    filas.Add(If(dr.IsDBNull(0), Nothing, dr(0)))
                End While
            End Using
            Return filas
        Finally
            bd.Cerrar(cnn)
        End Try
    End Function

    Public Function Valor(ByVal texto As String) As Object
        Return Sql(texto).FirstOrDefault()
    End Function

    ''' <summary>Vacía las tablas nombradas.</summary>
    Public Sub Vaciar(ParamArray tablas As String())
        For Each t In tablas
            Sql("DELETE FROM " & t)
        Next
    End Sub

    Public Sub Documentos(ByVal json As String)
        File.WriteAllText(Path.Combine(Trabajo, "documentos.json"), json)
    End Sub

    Public Sub VaciarBuzon()
        For Each f In Directory.GetFiles(Path.Combine(Trabajo, "maildir", "new"))
            File.Delete(f)
        Next
    End Sub

    Public Function Buzon() As String()
        Return Directory.GetFiles(Path.Combine(Trabajo, "maildir", "new")).Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    ''' <summary>Procesa los mensajes de la ventana hasta que se cumple la condición o vence el plazo.</summary>
    Public Function Esperar(ByVal condicion As Func(Of Boolean), Optional ByVal segundos As Integer = 30) As Boolean
        Dim fin = Date.Now.AddSeconds(segundos)
        While Date.Now < fin
            Application.DoEvents()
            If condicion() Then Return True
            Thread.Sleep(20)
        End While
        Return condicion()
    End Function

    ''' <summary>Hace la acción y responde con la respuesta los cuadros de mensaje que abra.</summary>
    Public Sub Responder(ByVal respuesta As DialogResult, ByVal accion As Action)
        Using New Dialogos(respuesta)
            accion()
        End Using
    End Sub

    Public Function Control(Of T As Windows.Forms.Control)(ByVal ventana As Form, ByVal nombre As String) As T
        Return CType(ventana.Controls(nombre), T)
    End Function

End Module

''' <summary>
''' Mientras existe, responde cada cuadro de mensaje que se abra, como lo haría el usuario, y los
''' cuenta. Responde otro hilo, por BeginInvoke, para no esperar detrás de los mensajes de la ventana.
''' </summary>
Public Class Dialogos
    Implements IDisposable

    Public Cantidad As Integer
    Private hecho As Boolean

    Public Sub New(Optional ByVal respuesta As DialogResult = DialogResult.OK)
        Dim hilo As New Thread(Sub()
                                   Dim respondido As Form = Nothing
                                   While Not hecho
                                       For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                           If f.Modal AndAlso f IsNot respondido Then
                                               respondido = f
                                               Cantidad += 1
                                               f.BeginInvoke(Sub() f.DialogResult = respuesta)
                                           End If
                                       Next
                                       Thread.Sleep(50)
                                   End While
                               End Sub) With {.IsBackground = True}
        hilo.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        hecho = True
    End Sub

End Class
