' Holds one schedule row of a task; Columnas numbers the three properties from zero in declaration
' order.
Namespace Entidades
Public Class TareaProgramadaHorario
    Inherits Entidad

    Public Property IdTareaProgramada As Integer
    Public Property DiaSemana As Integer
    Public Property HoraProgramada As String

    Public Enum Columnas As Integer
        IdTareaProgramada = 0
        DiaSemana = 1
        HoraProgramada = 2
    End Enum

End Class
End Namespace
