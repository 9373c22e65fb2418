' Holds the service settings, and turns one connection-string template into a per-database string
' by filling its [SERVIDOR] placeholder with Servidor and its [BASE] placeholder with the given
' database name.
Imports System.Xml.Serialization

Namespace Entidades
Public Class Configuracion

    Public Property ConnectionString As String
    Public Property Servidor As String
    Public Property Bases As String()

    ''' <summary>
    ''' En minutos 
    ''' </summary>
    ''' <value>Integer</value>
    ''' <returns>Integer</returns>
    Public Property IntervaloEntreEjecuciones As Integer

    Public Function ConnectionStringResuelto(ByVal base As String) As String

        Return ConnectionString.Replace("[SERVIDOR]", Servidor).Replace("[BASE]", base)

    End Function

End Class

End Namespace
