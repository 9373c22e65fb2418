' Runs the slot query for one task id and returns the rows as a DataTable. The database name is
' formatted straight into the SQL text, while the id travels as an int parameter.
Imports System.Data.SqlClient
Imports System.Text
Imports Brivitia.ServicioTareasProgramadas.Proceso.Extensiones

Namespace SqlServer
    Public Class TareasProgramadasHorariosSQL
        Public Function GetTareasHorarios(connection As SqlConnection, base As String, idTareaProgramada As Integer) As DataTable
            Using command As New SqlCommand(GetQuery(base, idTareaProgramada), connection)
                CargaParametros(command.Parameters, idTareaProgramada)
                Using dr As SqlDataReader = command.ExecuteReader
                    Dim dt As New DataTable

                    ' Load reads the reader to its end, so the table stays usable after the reader
                    ' and command are disposed.
                    dt.Load(dr)

                    Return dt
                End Using
            End Using
        End Function

        Private Function GetQuery(base As String, idTareaProgramada As Integer) As String
            Dim builder As New StringBuilder

            With builder
                ' base becomes part of the statement text, so it must be a valid database name.
                .AppendFormatLine("SELECT * FROM {0}.dbo.TareasProgramadasHorarios", base)
                .AppendFormatLine(" WHERE IdTareaProgramada = @idTareaProgramada")
            End With

            Return builder.ToString
        End Function

        Private Sub CargaParametros(params As SqlParameterCollection, idTareaProgramada As Integer)
            params.Add(New SqlParameter("@idTareaProgramada", SqlDbType.Int))
            params("@idTareaProgramada").Value = idTareaProgramada
        End Sub
    End Class
End Namespace
