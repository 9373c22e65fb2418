Imports System.ServiceProcess

''' <summary>
''' The Windows service; the service manager (mono-service here) starts it in the folder that
''' holds the configuration file.
''' </summary>
Public Class ServicioTareasProgramadas
    Inherits ServiceBase

    Public Shared Sub Main()
        ServiceBase.Run(New ServicioTareasProgramadas)
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        ProcesoServicioTareasProgramadas.GetInstancia.RunWorkerAsync()
    End Sub

    Protected Overrides Sub OnStop()
        ProcesoServicioTareasProgramadas.GetInstancia.CancelAsync()
        ProcesoServicioTareasProgramadas.DisposeInstance()
    End Sub

End Class
