Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection

Namespace Global.BD
    ''' <summary>
    ''' Abre y cierra las conexiones a la base de datos. Los datos de la conexion se leen de
    ''' ElriVo.xml, junto a la libreria, en configuration/Usuario (SERVIDOR, BASEDATOS, USUARIO, CLAVE).
    ''' </summary>
    Public Class ABD

        ''' <summary>
        ''' Returns an already open connection. The caller owns it and must close it, here through
        ''' Cerrar.
        ''' </summary>
        Public Function Abrir() As SqlConnection
            Dim cnn As New SqlConnection
            Abrir(cnn)
            Return cnn
        End Function

        ''' <summary>
        ''' ByRef lets a Nothing argument be replaced by a new connection that the caller sees. A
        ''' connection that is already open is returned untouched, because changing the connection
        ''' string on an open connection throws.
        ''' </summary>
        Public Sub Abrir(ByRef cnn As SqlConnection)
            If cnn Is Nothing Then cnn = New SqlConnection
            If cnn.State = ConnectionState.Open Then Exit Sub
            cnn.ConnectionString = CadenaConexion()
            cnn.Open()
        End Sub

        ''' <summary>
        ''' Accepts Nothing, and closing an already closed connection does nothing.
        ''' </summary>
        Public Sub Cerrar(ByVal cnn As SqlConnection)
            If cnn IsNot Nothing Then cnn.Close()
        End Sub

        ''' <summary>
        ''' Re-reads the XML file on every open. Keys outside the four known ones are ignored, and a
        ''' repeated key overwrites the earlier value.
        ''' </summary>
        Private Function CadenaConexion() As String
            Dim archivo As String = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location), "ElriVo.xml")
            Dim xdoc As New Xml.XmlDocument
            Dim cadena As New SqlConnectionStringBuilder
            xdoc.Load(archivo)
            ' If the configuration or Usuario element is missing, Item returns Nothing and the
            ' loop throws.
            For Each XN As Xml.XmlNode In xdoc.Item("configuration").Item("Usuario")
                If XN.Name = "add" Then
                    Dim valor As String = XN.Attributes.GetNamedItem("value").Value
                    Select Case XN.Attributes.GetNamedItem("key").Value
                        Case "SERVIDOR" : cadena.DataSource = valor
                        Case "BASEDATOS" : cadena.InitialCatalog = valor
                        Case "USUARIO" : cadena.UserID = valor
                        Case "CLAVE" : cadena.Password = valor
                    End Select
                End If
            Next
            Return cadena.ConnectionString
        End Function

    End Class
End Namespace
