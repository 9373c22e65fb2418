' Loads the weekday and time slots of scheduled tasks, turning each table row into a
' TareaProgramadaHorario. GetHorarios opens its own connection, while the _GetHorarios overloads
' work on a connection the caller has already opened. TareasProgramadasRegla uses that second
' route to load slots for many tasks over one connection.
Imports Brivitia.ServicioTareasProgramadas.Proceso.Entidades
Imports Brivitia.ServicioTareasProgramadas.Proceso.SqlServer
Imports System.Data.SqlClient

Namespace Reglas
    Public Class TareasProgramadasHorariosRegla
        Inherits BaseReglas

        Sub New(config As Configuracion, base As String)
            MyBase.New(config, base)
        End Sub

        Public Function GetHorarios() As IEnumerable(Of TareaProgramadaHorario)
            Using connection As New SqlConnection(Configuracion.ConnectionStringResuelto(Base))
                connection.Open()
                Return _GetHorarios(connection)
            End Using
        End Function

        ''' <summary>
        ''' Passes 0 as the task id. The query always filters on that id, so only slots stored with
        ''' IdTareaProgramada 0 are returned.
        ''' </summary>
        Public Function _GetHorarios(connection As SqlConnection) As IEnumerable(Of TareaProgramadaHorario)
            Return CargaLista(Of TareaProgramadaHorario)(New TareasProgramadasHorariosSQL().GetTareasHorarios(connection, Base, 0), AddressOf CargaUno, Function() New TareaProgramadaHorario())
        End Function

        Public Function _GetHorarios(connection As SqlConnection, idTareaProgramada As Integer) As IEnumerable(Of TareaProgramadaHorario)
            Return CargaLista(Of TareaProgramadaHorario)(New TareasProgramadasHorariosSQL().GetTareasHorarios(connection, Base, idTareaProgramada), AddressOf CargaUno, Function() New TareaProgramadaHorario())
        End Function

        ''' <summary>
        ''' Integer.Parse throws on a null cell, whose text is empty. HoraProgramada stays text
        ''' because the task query appends it to today's date.
        ''' </summary>
        Protected Sub CargaUno(o As TareaProgramadaHorario, dr As DataRow)
            With o
                .IdTareaProgramada = Integer.Parse(dr(TareaProgramadaHorario.Columnas.IdTareaProgramada.ToString()).ToString)
                .DiaSemana = Integer.Parse(dr(TareaProgramadaHorario.Columnas.DiaSemana.ToString()).ToString)
                .HoraProgramada = dr(TareaProgramadaHorario.Columnas.HoraProgramada.ToString()).ToString
            End With
        End Sub
    End Class
End Namespace
