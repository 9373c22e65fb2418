' Base for rule classes that work on one database. It keeps the shared configuration and the
' database name, and it maps a DataTable to entities through delegates supplied by the caller.
Imports Brivitia.ServicioTareasProgramadas.Proceso.Entidades

Namespace Reglas
Public Class BaseReglas

    Protected Property Configuracion As Configuracion

    Protected Property Base As String

    Public Sub New(ByVal config As Configuracion, ByVal base As String)

        Configuracion = config

        Me.Base = base

    End Sub

    Protected Function CargaLista(Of T As Entidad)(ByVal dt As DataTable, ByVal cargarUno As Action(Of T, DataRow), ByVal nuevaInstancia As Func(Of T)) As List(Of T)

        Dim instancia As T
        ' Capacity is set 10% above the row count, so 10 rows gives 11 and an empty table gives 0.
        Dim listaRet As New List(Of T)(Convert.ToInt32(dt.Rows.Count * 1.1))

        For Each dr As DataRow In dt.Rows

            ' A new instance is created for every row, so no entity is shared between rows.
            instancia = nuevaInstancia.Invoke

            cargarUno.Invoke(instancia, dr)

            listaRet.Add(instancia)

        Next

        Return listaRet

    End Function

End Class
End Namespace
