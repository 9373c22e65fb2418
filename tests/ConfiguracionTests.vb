' The configuration file lives in the working folder, so no two tests may run at once.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ConfiguracionTests

    ''' <summary>
    ''' Read as each test's instance is built, before that test moves to a new folder, so its
    ''' Finally can return there.
    ''' </summary>
    Private ReadOnly carpetaOriginal As String = Environment.CurrentDirectory

    ' Made by the README's command:
    ' printf '%s' 'Server=[SERVIDOR];Database=[BASE];User Id=sa;Password=secreto' | openssl enc -aes-128-cbc -pbkdf2 -a -A -pass pass:clave
    Friend Const ConnectionStringCifrado As String = "U2FsdGVkX192y/CTxgLltwqKSRTsQKftQzcliwuL6mssRfvY1TnV3ZTxfLYDKzMQcT9HCJPT2vG4HEltTcxSGbHAGYl2DYyqKumukyRv3xU="

    ''' <summary>
    ''' A folder named by a GUID under the temp path, new on each call, so no configuration file
    ''' left by another test is found there.
    ''' </summary>
    Friend Shared Function CarpetaNueva() As String
        Dim carpeta As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(carpeta)
        Return carpeta
    End Function

    <Fact>
    Public Sub LeerDescifraElConnectionStringYSinArchivoDaUnaConfiguracionVacia()
        Try
            Environment.CurrentDirectory = CarpetaNueva()
            ' With no file in the folder, Leer gives a configuration with no bases instead of
            ' failing.
            Assert.Null(ConfiguracionSerializacion.Leer().Bases)

            File.WriteAllText("ServicioTareasProgramadas.Configuracion.xml",
                "<Configuracion><ConnectionString>" & ConnectionStringCifrado & "</ConnectionString>" &
                "<Servidor>127.0.0.1,1433</Servidor><Bases><string>Ventas</string></Bases><IntervaloEntreEjecuciones>5</IntervaloEntreEjecuciones></Configuracion>")

            Dim config As Configuracion = ConfiguracionSerializacion.Leer()

            ' The decrypted string holds [SERVIDOR] and [BASE]; ConnectionStringResuelto puts the
            ' Servidor value and the given base in their place.
            Assert.Equal("Server=127.0.0.1,1433;Database=Ventas;User Id=sa;Password=secreto", config.ConnectionStringResuelto(config.Bases.Single))
            Assert.Equal(5, config.IntervaloEntreEjecuciones)
        Finally
            Environment.CurrentDirectory = carpetaOriginal
        End Try
    End Sub

    <Fact>
    Public Sub GrabarRechazaUnArchivoExistenteSalvoConSobreEscribir()
        Try
            Environment.CurrentDirectory = CarpetaNueva()
            ConfiguracionSerializacion.Grabar(New Configuracion With {.Servidor = "uno largo"}, False)

            ' Grabar with False throws when the file exists, and the check after it shows the
            ' first file was left as it was.
            Assert.Throws(Of ConfiguracionSerializacion.ArchivoConfiguracionYaExiste)(Sub() ConfiguracionSerializacion.Grabar(New Configuracion With {.Servidor = "dos"}, False))
            Assert.Contains("uno largo", File.ReadAllText("ServicioTareasProgramadas.Configuracion.xml"))

            ConfiguracionSerializacion.Grabar(New Configuracion With {.Servidor = "dos"}, True)
            Assert.Equal("dos", ConfiguracionSerializacion.Leer().Servidor)
        Finally
            Environment.CurrentDirectory = carpetaOriginal
        End Try
    End Sub

End Class
