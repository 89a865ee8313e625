Imports System.Configuration

Public Module Program

    Sub Main()
        Application.EnableVisualStyles()
        Application.Run(CrearVentana())
    End Sub

    ''' <summary>
    ''' La ventana del integrador con los intervalos del appSettings (App.config).
    ''' </summary>
    Public Function CrearVentana() As IntegradorFe
        Return New IntegradorFe(ConfigurationManager.AppSettings("INTERVALO"), ConfigurationManager.AppSettings("INTERVALOENTRESESIONES"))
    End Function

End Module
