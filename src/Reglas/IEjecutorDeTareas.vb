' Contract for running one scheduled task; implementers must also be disposable.
Imports Brivitia.ServicioTareasProgramadas.Proceso.Entidades

Namespace Reglas
    Public Interface IEjecutorDeTareas
        Inherits IDisposable

        Sub Ejecutar(tarea As TareaProgramada)
    End Interface
End Namespace
