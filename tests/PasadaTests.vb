Imports System.Data.SqlClient
Imports System.Reflection
Imports SqlServerSustituto

''' <summary>
''' The service against the SQL Server stand-in, started and stopped as the host does it.
''' </summary>
Public Class PasadaTests

    ''' <summary>
    ''' Read when xUnit builds the instance for each test, before any test changes folder, so each
    ''' Finally can put the folder back.
    ''' </summary>
    Private ReadOnly carpetaOriginal As String = Environment.CurrentDirectory

    Private Shared Function NuevoServidor(carpeta As String, ParamArray bases As String()) As Servidor
        ' Port 0 lets the listener take a free port, read back through Puerto; every base file
        ' goes under carpeta/datos.
        Dim servidor As New Servidor(0, Path.Combine(carpeta, "datos"))
        For Each base As String In bases
            ' Esquema.sql is read from the SqlServer folder next to the test assembly and run once
            ' into each base, which creates its file.
            servidor.Ejecutar(base, File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServer", "Esquema.sql")))
        Next
        Return servidor
    End Function

    ''' <summary>
    ''' Each base of conTablas gets task 1, due today at midnight, and task 2, due later today, whose
    ''' program is programa/base.sh; the configuration file names all the bases.
    ''' </summary>
    Private Shared Function Preparar(carpeta As String, conTablas As String(), ParamArray bases As String()) As Servidor
        Dim servidor As Servidor = NuevoServidor(carpeta, conTablas)
        For Each base As String In conTablas
            ' The weekday expression numbers Monday 1 through Sunday 7: Sunday has DayOfWeek 0,
            ' giving (0 + 6) Mod 7 + 1 = 7, and Monday gives (1 + 6) Mod 7 + 1 = 1. The Parametros
            ' row points each base at carpeta/programa/<base>.sh.
            servidor.Ejecutar(base, String.Format(
                "INSERT INTO dbo.Empresas VALUES (1); INSERT INTO dbo.Usuarios VALUES ('ana', 'clave');" &
                "INSERT INTO dbo.Parametros VALUES (1, 'EJECUTABLETAREAPROGRAMADA', '{0}/programa/{1}.sh');" &
                "INSERT INTO dbo.TareasProgramadas (IdTareaProgramada, IdFuncion, Usuario) VALUES (1, 'AHORA', 'ana'), (2, 'LUEGO', 'ana');" &
                "INSERT INTO dbo.TareasProgramadasHorarios VALUES (1, {2}, '00:00:00'), (2, {2}, '23:59:59')",
                carpeta, base, (Today.DayOfWeek + 6) Mod 7 + 1))
        Next
        Directory.CreateDirectory(Path.Combine(carpeta, "programa"))
        ' The configuration file is written to and later read from the working folder, and Grabar
        ' with False refuses an existing file, which a fresh folder never has.
        Environment.CurrentDirectory = carpeta
        ' Bases may name bases that have no tables, so the service meets one that fails.
        ConfiguracionSerializacion.Grabar(New Configuracion With {.ConnectionString = ConfiguracionTests.ConnectionStringCifrado,
                                                                  .Servidor = "127.0.0.1," & servidor.Puerto, .Bases = bases}, False)
        Return servidor
    End Function

    Private Shared Sub Programa(carpeta As String, base As String, cuerpo As String)
        Dim archivo As String = Path.Combine(carpeta, "programa", base & ".sh")
        File.WriteAllText(archivo, "#!/bin/sh" & vbLf & cuerpo & vbLf)
        ' The script only runs once it is executable; waiting for chmod keeps the service from
        ' finding it before then.
        Process.Start("chmod", "+x " & archivo).WaitForExit()
    End Sub

    Private Shared Sub Llamar(servicio As ServicioTareasProgramadas, metodo As String, ParamArray argumentos As Object())
        ' OnStart and OnStop are protected, so reflection calls them on the instance as the
        ' service manager would.
        GetType(ServicioTareasProgramadas).GetMethod(metodo, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(servicio, argumentos)
    End Sub

    <Fact>
    Public Sub ElServicioCorreUnaVezLasTareasDebidasLasSellaEnviaElLogYAlPararseTerminaElPrograma()
        ' Empresa2's program is not there, and Empresa3 has no tables.
        Dim carpeta As String = ConfiguracionTests.CarpetaNueva()
        Dim servicio As New ServicioTareasProgramadas
        Try
            Dim servidor As Servidor = Preparar(carpeta, {"Empresa1", "Empresa2"}, "Empresa1", "Empresa2", "Empresa3")
            Programa(carpeta, "Empresa1", "echo ""$(pwd) $*"" >> salida.txt")
            Using smtp As New ServidorSmtp
                ' Kept before OnStart, since OnStop calls DisposeInstance; this reference lets the
                ' test check IsBusy after the stop.
                Dim proceso As ProcesoServicioTareasProgramadas = ProcesoServicioTareasProgramadas.GetInstancia()
                ' The String array is wrapped in an Object array: passed bare to the ParamArray it
                ' would be taken, by array covariance, as the argument list itself, and OnStart
                ' would get no argument.
                Llamar(servicio, "OnStart", New Object() {New String() {}})

                ' The first pass's log mail: task AHORA ran, LUEGO was not yet due, and error
                ' lines report the failing bases, one of them with the query text against
                ' Empresa3.
                Dim correo As String = smtp.Siguiente()
                Assert.Contains("Ejecutando tarea: AHORA", correo)
                Assert.DoesNotContain("LUEGO", correo)
                Assert.Contains("ERROR - ", correo)
                Assert.Contains("FROM Empresa3.dbo.TareasProgramadas T", correo)

                ' IntervaloEntreEjecuciones is 0, so more passes run meanwhile.
                Threading.Thread.Sleep(2000)
                ' The script appends its working folder and arguments, so a single line shows that
                ' the program ran in its own folder, with user, password and function as /u, /c
                ' and /f, and just once although more passes ran.
                Assert.Equal({Path.Combine(carpeta, "programa") & " /u ana /c clave /f AHORA"}, File.ReadAllLines(Path.Combine(carpeta, "programa", "salida.txt")))
                ' Each base with tables stamps task 1 alone, Empresa2 too although its program is
                ' missing.
                Assert.Equal({1, 1}, {"Empresa1", "Empresa2"}.Select(Function(b) Sellada(servidor.Puerto, b)))

                ' Task 2 comes due with a program that runs on; stopping the service ends it.
                Programa(carpeta, "Empresa1", "touch corre" & vbLf & "exec sleep 60")
                ' Putting every schedule at midnight makes task 2 due on the next pass; exec lets
                ' sleep take over the script's process, so the started program is the one that
                ' keeps running.
                servidor.Ejecutar("Empresa1", "UPDATE dbo.TareasProgramadasHorarios SET HoraProgramada = '00:00:00'")
                Dim reloj As Stopwatch = Stopwatch.StartNew()
                ' Waits up to 10 seconds for the file that the script creates before sleeping, so
                ' the stop comes while the program runs.
                Do Until File.Exists(Path.Combine(carpeta, "programa", "corre")) OrElse reloj.Elapsed.TotalSeconds > 10
                    Threading.Thread.Sleep(50)
                Loop
                reloj.Restart()
                Llamar(servicio, "OnStop")
                ' The 10-second limit is well under the program's 60-second sleep, so the worker
                ' can only stop in time if the stop ends the program rather than waiting for it.
                Do While proceso.IsBusy AndAlso reloj.Elapsed.TotalSeconds < 10
                    Threading.Thread.Sleep(50)
                Loop
                Assert.False(proceso.IsBusy)
            End Using
        Finally
            Environment.CurrentDirectory = carpetaOriginal
        End Try
    End Sub

    ''' <summary>
    ''' The one task whose last run is stamped.
    ''' </summary>
    Private Shared Function Sellada(puerto As Integer, base As String) As Integer
        ' Reads the stub's base through the real SqlClient with the credentials that the decrypted
        ' connection string holds.
        Using conexion As New SqlConnection(String.Format("Server=127.0.0.1,{0};Database={1};User Id=sa;Password=secreto", puerto, base)),
              comando As New SqlCommand("SELECT IdTareaProgramada FROM dbo.TareasProgramadas WHERE UltimaFechaEjecucion IS NOT NULL", conexion)
            conexion.Open()
            Using tabla As New DataTable
                tabla.Load(comando.ExecuteReader())
                ' Single throws unless exactly one row is stamped, so the result is that row's id.
                Return CInt(tabla.Rows.Cast(Of DataRow).Single()(0))
            End Using
        End Using
    End Function

    <Fact>
    Public Sub UnaTareaSelladaNoQuedaDebidaConElRelojDelServidorAdelantado()
        ' The stand-in runs in a process of its own, its clock three hours ahead of this one's, and
        ' the task is due at the server's present second.
        Dim carpeta As String = ConfiguracionTests.CarpetaNueva()
        ' The schedule is written in the server's time: its weekday by the Monday-1 numbering and
        ' its time of day to the second.
        Dim ahoraServidor As Date = Now.AddHours(3)
        File.WriteAllText(Path.Combine(carpeta, "datos.sql"), String.Format(
            "INSERT INTO dbo.Usuarios VALUES ('ana', 'clave'); INSERT INTO dbo.TareasProgramadas (IdTareaProgramada, IdFuncion, Usuario) VALUES (1, 'AHORA', 'ana');" &
            "INSERT INTO dbo.TareasProgramadasHorarios VALUES (1, {0}, '{1:HH:mm:ss}')", (ahoraServidor.DayOfWeek + 6) Mod 7 + 1, ahoraServidor))
        ' The stub runs as its own process under mono from the test assembly's folder, where
        ' SqlServerSustituto.exe and SqlServer/Esquema.sql are found; carpeta/datos gets
        ' Empresa1.db, filled first by the schema, then by carpeta/datos.sql.
        Dim inicio As New ProcessStartInfo("mono", String.Format("SqlServerSustituto.exe 0 ""{0}"" Empresa1=SqlServer/Esquema.sql ""Empresa1={0}.sql""", Path.Combine(carpeta, "datos"))) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory}
        ' A POSIX TZ counts the hours west of UTC.
        Dim adelanto As TimeSpan = TimeZoneInfo.Local.GetUtcOffset(Now) + TimeSpan.FromHours(3)
        ' adelanto is the zone's offset east of UTC, three hours past the local one, and the sign
        ' is written the POSIX way: for a local zone of UTC-5 it is -2 hours, giving ADE+02:00;
        ' for UTC+1 it is 4 hours, giving ADE-04:00.
        inicio.EnvironmentVariables("TZ") = String.Format("ADE{0}{1:hh\:mm}", If(adelanto < TimeSpan.Zero, "+", "-"), adelanto)
        Using sustituto As Process = Process.Start(inicio)
            Try
                Dim config As New Configuracion With {.ConnectionString = "Server=[SERVIDOR];Database=[BASE];User Id=sa;Password=secreto",
                                                      .Servidor = "127.0.0.1," & sustituto.StandardOutput.ReadLine().Split(","c).Last}
                Dim regla As New TareasProgramadasRegla(config, "Empresa1")

                ' Stamps the one task that is due now by the server's clock.
                regla.ActualizarUltimaFechaEjecucion(regla.GetTareas().Single())

                ' With the stamp written, that task must no longer come back as due, even with the
                ' server three hours ahead.
                Assert.Empty(regla.GetTareas())
            Finally
                ' The stub never exits by itself, its Main sleeping forever, so it is killed.
                sustituto.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub GetHorariosDevuelveLasFilasDeId0()
        Dim servidor As Servidor = NuevoServidor(ConfiguracionTests.CarpetaNueva(), "Empresa1")
        ' Both rows fall on day 3; only the row of task 0 should come back.
        servidor.Ejecutar("Empresa1", "INSERT INTO dbo.TareasProgramadasHorarios VALUES (0, 3, '08:30:00'), (1, 3, '09:00:00')")
        ' No Bases are set: the rule is given the base by name.
        Dim config As New Configuracion With {.ConnectionString = "Server=[SERVIDOR];Database=[BASE];User Id=sa;Password=secreto", .Servidor = "127.0.0.1," & servidor.Puerto}

        Dim horario As TareaProgramadaHorario = New TareasProgramadasHorariosRegla(config, "Empresa1").GetHorarios().Single()

        Assert.Equal({0, 3}, {horario.IdTareaProgramada, horario.DiaSemana})
        ' HoraProgramada comes back as text in HH:mm:ss form.
        Assert.Equal("08:30:00", horario.HoraProgramada)
    End Sub

End Class
