Imports System.Data.SqlClient
Imports SqlServerSustituto

''' <summary>
''' Passes of the service against the SQL Server stand-in, whose bases hold the schema.
''' </summary>
Public Class PasadaTests

    Private ReadOnly carpetaOriginal As String = Environment.CurrentDirectory

    Private Shared Function NuevoServidor(carpeta As String, ParamArray bases As String()) As Servidor
        Dim servidor As New Servidor(0, Path.Combine(carpeta, "datos"))
        For Each base As String In bases
            servidor.Ejecutar(base, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServer", "Esquema.sql")))
        Next
        Return servidor
    End Function

    <Fact>
    Public Sub UnaPasadaCorreLasTareasDebidasUnaVezLasSellaYEnviaElLogConElError()
        Dim carpeta As String = ConfiguracionTests.CarpetaNueva()
        Dim programa As String = Path.Combine(carpeta, "programa")
        Directory.CreateDirectory(programa)
        File.WriteAllText(Path.Combine(programa, "tarea.sh"), "#!/bin/sh" & vbLf & "echo ""$(pwd) $*"" >> salida.txt" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(programa, "tarea.sh")).WaitForExit()

        ' Each base has task 1 due today at midnight and task 2 due later today; Empresa2's program
        ' is not there, and Empresa3 has no tables.
        Dim servidor As Servidor = NuevoServidor(carpeta, "Empresa1", "Empresa2")
        Dim hoy As Integer = (Today.DayOfWeek + 6) Mod 7 + 1
        For Each base As String In {"Empresa1", "Empresa2"}
            servidor.Ejecutar(base, String.Format(
                "INSERT INTO dbo.Empresas VALUES (1); INSERT INTO dbo.Usuarios VALUES ('ana', 'clave');" &
                "INSERT INTO dbo.Parametros VALUES (1, 'EJECUTABLETAREAPROGRAMADA', '{0}/{1}.sh');" &
                "INSERT INTO dbo.TareasProgramadas (IdTareaProgramada, IdFuncion, Usuario) VALUES (1, 'AHORA', 'ana'), (2, 'LUEGO', 'ana');" &
                "INSERT INTO dbo.TareasProgramadasHorarios VALUES (1, {2}, '00:00:00'), (2, {2}, '23:59:59')",
                programa, If(base = "Empresa1", "tarea", "falta"), hoy))
        Next

        Dim proceso As ProcesoServicioTareasProgramadas = Nothing
        Try
            Environment.CurrentDirectory = carpeta
            ConfiguracionSerializacion.Grabar(New Configuracion With {.ConnectionString = ConfiguracionTests.ConnectionStringCifrado,
                                                                      .Servidor = "127.0.0.1," & servidor.Puerto,
                                                                      .Bases = {"Empresa1", "Empresa2", "Empresa3"}}, False)
            Using smtp As New ServidorSmtp
                proceso = ProcesoServicioTareasProgramadas.GetInstancia()
                proceso.RunWorkerAsync()

                Dim correo As String = smtp.Siguiente()
                Assert.Contains("Ejecutando tarea: AHORA", correo)
                Assert.DoesNotContain("LUEGO", correo)
                Assert.Contains("ERROR - ", correo)
                Assert.Contains("FROM Empresa3.dbo.TareasProgramadas T", correo)

                ' IntervaloEntreEjecuciones is 0, so more passes run meanwhile.
                Threading.Thread.Sleep(2000)
                Assert.Equal({programa & " /u ana /c clave /f AHORA"}, File.ReadAllLines(Path.Combine(programa, "salida.txt")))
                Assert.Equal({1, 1}, {"Empresa1", "Empresa2"}.Select(Function(b) Sellada(servidor.Puerto, b)))
            End Using
        Finally
            If proceso IsNot Nothing Then
                proceso.CancelAsync()
                ProcesoServicioTareasProgramadas.DisposeInstance()
                Do While proceso.IsBusy
                    Threading.Thread.Sleep(50)
                Loop
            End If
            Environment.CurrentDirectory = carpetaOriginal
        End Try
    End Sub

    ''' <summary>
    ''' The one task whose last run is stamped.
    ''' </summary>
    Private Shared Function Sellada(puerto As Integer, base As String) As Integer
        Using conexion As New SqlConnection(String.Format("Server=127.0.0.1,{0};Database={1};User Id=sa;Password=secreto", puerto, base)),
              comando As New SqlCommand("SELECT IdTareaProgramada FROM dbo.TareasProgramadas WHERE UltimaFechaEjecucion IS NOT NULL", conexion)
            conexion.Open()
            Using tabla As New DataTable
                tabla.Load(comando.ExecuteReader())
                Return CInt(tabla.Rows.Cast(Of DataRow).Single()(0))
            End Using
        End Using
    End Function

    <Fact>
    Public Sub GetHorariosDevuelveLasFilasDeId0()
        Dim servidor As Servidor = NuevoServidor(ConfiguracionTests.CarpetaNueva(), "Empresa1")
        servidor.Ejecutar("Empresa1", "INSERT INTO dbo.TareasProgramadasHorarios VALUES (0, 3, '08:30:00'), (1, 3, '09:00:00')")
        Dim config As New Configuracion With {.ConnectionString = "Server=[SERVIDOR];Database=[BASE];User Id=sa;Password=secreto", .Servidor = "127.0.0.1," & servidor.Puerto}

        Dim horario As TareaProgramadaHorario = New TareasProgramadasHorariosRegla(config, "Empresa1").GetHorarios().Single()

        Assert.Equal({0, 3}, {horario.IdTareaProgramada, horario.DiaSemana})
        Assert.Equal("08:30:00", horario.HoraProgramada)
    End Sub

End Class
