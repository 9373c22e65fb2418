Namespace Entidades
Public Class TareaProgramada
    Inherits Entidad

    Public Property IdTareaProgramada As Integer
    Public Property IdFuncion As String
    Public Property Usuario As String
    Public Property Observacion As String
    ''' <summary>
    ''' Nothing for a task that never ran.
    ''' </summary>
    Public Property UltimaFechaEjecucion As Date?
    Public Property Contrasena As String
    Public Property EjecutableTareaProgramada As String
    Public Property Horarios As IEnumerable(Of TareaProgramadaHorario)

    ''' <summary>
    ''' Zero-based ordinals, one per column that the task query returns.
    ''' </summary>
    Public Enum Columnas As Integer
        IdTareaProgramada = 0
        IdFuncion = 1
        Usuario = 2
        Observacion = 3
        UltimaFechaEjecucion = 4
        Contrasena = 5
        EjecutableTareaProgramada = 6
    End Enum

End Class
End Namespace
