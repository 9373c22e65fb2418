' Exception for failed database reads that keeps the SQL text being run. ToString appends it as a
' Query line after the standard message, inner exception and stack trace.
Imports System.Text
Imports Brivitia.ServicioTareasProgramadas.Proceso.Extensiones

Public Class SqlServerException
    Inherits ApplicationException

    Public ReadOnly Property Query As String

    Public Sub New(mensaje As String, ex As Exception, query As String)
        MyBase.New(mensaje, ex)
        _Query = query
    End Sub

    Public Overrides Function ToString() As String
        Dim builder As New StringBuilder(MyBase.ToString())
        With builder
            .AppendLine().AppendFormatLine("Query: {0}", Query)
        End With
        Return builder.ToString
    End Function
End Class
