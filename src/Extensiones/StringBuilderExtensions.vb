' Adds AppendFormatLine, which appends formatted text plus a line break and returns the same
' builder for chaining.
Imports System.Runtime.CompilerServices
Imports System.Text

Namespace Extensiones
Public Module StringBuilderExtensions

    <Extension()>
    Public Function AppendFormatLine(ByVal stb As StringBuilder, ByVal format As String, ByVal ParamArray args() As Object) As StringBuilder

        stb.AppendFormat(format, args).AppendLine()

        Return stb

    End Function

End Module

End Namespace
