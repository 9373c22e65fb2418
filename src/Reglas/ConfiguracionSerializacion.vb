' Reads and writes the Configuracion object as XML in a file whose name is resolved against the
' current working directory. Leer returns a default object when the file is absent. In both cases
' it passes ConnectionString through Ayudantes.Criptografia.DecryptString128Bit before returning.
' Grabar serializes the object exactly as it is given.
Imports Brivitia.ServicioTareasProgramadas.Proceso.Entidades
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO

Namespace Reglas
Public Class ConfiguracionSerializacion

    Const NombreArchivo As String = "ServicioTareasProgramadas.Configuracion.xml"

    Public Shared Function Leer() As Configuracion

        Dim config As Configuracion

        If File.Exists(NombreArchivo) Then

            config = New Configuracion
            Dim ser As New XmlSerializer(GetType(Configuracion))

            Dim fi As New FileInfo(NombreArchivo)

            If fi.Exists Then
                Using fs As FileStream = fi.OpenRead
                    ' DTD processing is prohibited and no resolver is set, so the reader loads no
                    ' external entities or documents.
                    Using lector As XmlReader = XmlReader.Create(fs, New XmlReaderSettings With {.DtdProcessing = DtdProcessing.Prohibit, .XmlResolver = Nothing})
                        config = DirectCast(ser.Deserialize(lector), Configuracion)
                    End Using
                End Using
            End If

        Else
            config = New Configuracion
        End If
        config.ConnectionString = (New Ayudantes.Criptografia).DecryptString128Bit(config.ConnectionString, "clave")
        Return config

    End Function

    Public Shared Sub Grabar(ByVal config As Configuracion, ByVal sobreEscribir As Boolean)

        ' Without sobreEscribir, an existing file raises ArchivoConfiguracionYaExiste; otherwise
        ' the file is replaced.
        If File.Exists(NombreArchivo) And sobreEscribir = False Then

            Throw New ArchivoConfiguracionYaExiste(NombreArchivo)

        Else

            Dim ser As New XmlSerializer(GetType(Configuracion))
            Dim fi As New FileInfo(NombreArchivo)
            ' OpenWrite does not truncate, so deleting first keeps the tail of a longer old file
            ' from following the new XML. FileInfo.Delete does nothing when the file is missing.
            fi.Delete()

            Using fs As FileStream = fi.OpenWrite
                ser.Serialize(fs, config)
            End Using

        End If

    End Sub

    Public Class ArchivoConfiguracionYaExiste : Inherits Exception

        Public Sub New(ByVal nombreArchivo As String)

            MyBase.New(String.Format("El archivo {0} ya existe.", nombreArchivo))

        End Sub

    End Class

End Class
End Namespace
