Imports System.Configuration

Module Program

    ''' <summary>
    ''' Abre la ventana del integrador con los intervalos del appSettings (App.config).
    ''' </summary>
    Sub Main()
        Application.EnableVisualStyles()
        Application.Run(New IntegradorFe(ConfigurationManager.AppSettings("INTERVALO"), ConfigurationManager.AppSettings("INTERVALOENTRESESIONES")))
    End Sub

End Module
