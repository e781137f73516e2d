' The service runs under mono-service as the README starts it, with servicio.config as its config.
Public Class ServicioAhora
    Implements IDisposable

    ''' <summary>
    ''' The path of the service assembly, found through the ProjectInstaller type it contains.
    ''' </summary>
    Public Shared ReadOnly Ejecutable As String = GetType(ProjectInstaller).Assembly.Location
    ''' <summary>
    ''' Each instance gets its own temporary folder, so the lock and log files of separate runs
    ''' never mix.
    ''' </summary>
    Public ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), "ahora-" & Guid.NewGuid().ToString("N"))

    Public Shared Sub Configurar()
        ' Copies servicio.config next to the executable as its own .config, overwriting any
        ' earlier copy, so both the service and ProjectInstaller read it.
        File.Copy(Path.Combine(Path.GetDirectoryName(Ejecutable), "servicio.config"), Ejecutable & ".config", True)
    End Sub

    Public Sub New()
        Configurar()
        Directory.CreateDirectory(Carpeta)
        ' --no-daemon keeps the service in the foreground. The -l lock file receives its process
        ' id, which the constructor and Dispose read back.
        Dim inicio As New ProcessStartInfo("mono-service", "--no-daemon -l:" & Carpeta & "/lock " & Ejecutable) With {.UseShellExecute = False}
        ' Sends the event log to files in the folder, which is where EnElRegistro searches.
        inicio.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Carpeta & "/log"
        Process.Start(inicio)
        Assert.True(Esperar(Function() EnElRegistro("Servicio iniciado")))
        ' mono-service catches SIGTERM, and so calls OnStop, only once OnStart has returned.
        Dim estado = "/proc/" & File.ReadAllText(Carpeta & "/lock").Trim() & "/status"
        ' SigCgt is a hex mask of caught signals, where bit n-1 stands for signal n. For SIGTERM
        ' (15) that is bit 14, or &H4000, so the wait lasts until the handler is in place.
        Assert.True(Esperar(Function() (Convert.ToInt64(File.ReadLines(estado).First(Function(l) l.StartsWith("SigCgt:")).Substring(7).Trim(), 16) And &H4000) <> 0))
    End Sub

    Public Function EnElRegistro(texto As String) As Boolean
        ' The folder may not exist yet, so this returns False until the first log file appears. It
        ' then searches every .log file below it.
        Return Directory.Exists(Carpeta & "/log") AndAlso Directory.GetFiles(Carpeta & "/log", "*.log", SearchOption.AllDirectories).Any(Function(f) File.ReadAllText(f).Contains(texto))
    End Function

    Public Shared Function Esperar(condicion As Func(Of Boolean)) As Boolean
        ' 300 tries of 100 ms give about 30 seconds. On timeout it returns False instead of
        ' throwing, leaving the caller to assert.
        For i = 1 To 300
            If condicion() Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' kill without a signal sends SIGTERM and only waits for kill itself. The wait for the
        ' stop entry follows, and its result is ignored here.
        Process.Start("kill", File.ReadAllText(Carpeta & "/lock").Trim()).WaitForExit()
        Esperar(Function() EnElRegistro("Servicio detenido"))
    End Sub
End Class

' Tasks in each state, then the service started once for the tests of its timers.
Public Class TareasDelServicio
    Implements IDisposable
    Public ReadOnly Datos As New DatosSQLServer
    Private ReadOnly Servicio As ServicioAhora

    ''' <summary>
    ''' The four tasks are inserted before the service starts, so it finds them at startup. The
    ''' other three arguments differ between them to give each task a different state.
    ''' </summary>
    Public Sub New()
        Datos.Ejecutar("spTareaNueva", 1, "spTareaFallida", 0, 2)
        Datos.Ejecutar("spTareaNueva", 2, "spTareaPlanificada", 1, 0)
        Datos.Ejecutar("spTareaNueva", 3, "spTareaFallida", 1, 0)
        Datos.Ejecutar("spTareaNueva", 4, "spTareaNoPlanificada", 0, 1)
        Servicio = New ServicioAhora()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Servicio.Dispose()
    End Sub
End Class

''' <summary>
''' As an IClassFixture, TareasDelServicio is built once for this class, so all four tests share one
''' running service and watch it through the fixture's Datos.
''' </summary>
Public Class TemporizadoresTests
    Implements IClassFixture(Of TareasDelServicio)
    Private ReadOnly Datos As DatosSQLServer

    Public Sub New(tareas As TareasDelServicio)
        Datos = tareas.Datos
    End Sub

    <Fact>
    Public Sub LaTareaQueQuedoEnEjecucionQuedaLibreAlArrancar()
        ' Polling is needed because the service acts on its own timers after startup.
        Assert.True(ServicioAhora.Esperar(Function() Datos.TraerValorAdHoc("SELECT Estado FROM Tareas WHERE IDTareas = 1") = 0))
    End Sub

    <Fact>
    Public Sub LaTareaPlanificadaSeEjecuta()
        Assert.True(ServicioAhora.Esperar(Function() Datos.TraerValorAdHoc("SELECT COUNT(*) FROM Ejecuciones WHERE IDTareas = 2") = 1))
        ' After the run, the task's next execution must have moved past the current time.
        Assert.True(Datos.TraerValorAdHoc("SELECT ProximaEjecucion FROM Tareas WHERE IDTareas = 2") > Date.Now)
    End Sub

    <Fact>
    Public Sub LaTareaPlanificadaQueFallaQuedaEnElLogYLibre()
        Assert.True(ServicioAhora.Esperar(Function() Datos.TraerValorAdHoc("SELECT COUNT(*) FROM TareasLog WHERE IDTareas = 3") = 1))
        Assert.Equal("Tarea fallida", Datos.TraerValorAdHoc("SELECT Error FROM TareasLog WHERE IDTareas = 3"))
        ' Estado returning to 0 shows the failed task was released rather than left marked.
        Assert.Equal(0, Datos.TraerValorAdHoc("SELECT Estado FROM Tareas WHERE IDTareas = 3"))
    End Sub

    <Fact>
    Public Sub LaTareaNoPlanificadaPendienteSeEjecuta()
        Assert.True(ServicioAhora.Esperar(Function() Datos.TraerValorAdHoc("SELECT COUNT(*) FROM Ejecuciones WHERE IDTareas = 4") = 1))
    End Sub
End Class

Public Class ServicioTests

    <Fact>
    Public Sub ArrancaYSeDetieneConSusEntradasEnElRegistro()
        Dim servicio As New ServicioAhora()
        servicio.Dispose()
        ' Dispose ignores whether the stop entry appeared, so the test checks it here.
        Assert.True(servicio.EnElRegistro("Servicio detenido"))
    End Sub

    <Fact>
    Public Sub ElInstaladorTomaElNombreDeLaConfiguracion()
        ServicioAhora.Configurar()
        ' Configurar runs first so the installer reads the service name from the copied config.
        Assert.Equal("Ahora Pruebas", New ProjectInstaller().Installers.OfType(Of ServiceProcess.ServiceInstaller)().Single().ServiceName)
    End Sub

    <Fact>
    Public Sub ImprimirAPIExportaImprimeOFalla()
        Dim informe = Path.GetTempFileName()
        Dim impresion As New Impresion("Data Source=127.0.0.1,14330;Initial Catalog=Ahora;User ID=sa;Password=sa")
        Dim exportado = impresion.ImprimirAPI(informe)
        Assert.True(exportado.OK)
        Assert.Contains("Logon sa@127.0.0.1,14330/Ahora", File.ReadAllText(exportado.FicheroExportado))
        ' A "|" suffix after the report path names a printer. The report is then printed, nothing
        ' is exported, and InformacionReport ends with the printer name.
        Dim impreso = impresion.ImprimirAPI(informe & "|Laser")
        Assert.True(impreso.OK)
        Assert.Null(impreso.FicheroExportado)
        Assert.EndsWith("Laser", impreso.InformacionReport)
        ' A path that does not exist fails with OK False and a message that contains the path.
        Dim fallido = impresion.ImprimirAPI(informe & ".no")
        Assert.False(fallido.OK)
        Assert.Contains(informe & ".no", fallido.MensajeError)
    End Sub

    <Fact>
    Public Sub StreamStringLeeLoQueEscribe()
        Dim tuberia As New MemoryStream
        Dim cadenas As New StreamString(tuberia)
        cadenas.WriteString("Ahora Servicio AHORA")
        ' The stream is rewound so that ReadString reads back what WriteString wrote.
        tuberia.Position = 0
        Assert.Equal("Ahora Servicio AHORA", cadenas.ReadString())
    End Sub

End Class
