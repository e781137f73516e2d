Imports System.Configuration
Imports System.IO
Imports System.Threading
Imports IxdeRix
Imports Servicio
Imports System.Data.SqlClient
Imports System.IO.Pipes

Public Class AhoraServicio

#Region "Constantes"

    ''' <summary>
    ''' Event IDs passed as the eventID argument of every WriteEntry call, so log entries can be
    ''' told apart as errors, start, stop or informational messages.
    ''' </summary>
    Private Const LOG_ERROR As Integer = 1
    Private Const LOG_INICIO As Integer = 2
    Private Const LOG_FIN As Integer = 3
    Private Const LOG_INFO As Integer = 4

#End Region

    ' Propiedades
    Private _timerPlan As System.Threading.Timer
    ''' <summary>
    ''' Two independent timers: one drives scheduled tasks, the other unscheduled ones, and each
    ''' callback disposes and recreates its own timer.
    ''' </summary>
    Private _timerNoPlan As System.Threading.Timer
    ''' <summary>
    ''' Read once when the instance is built, so the "CadenaConexion" connection string must exist
    ''' in the config or construction fails. Every Servicio and Impresion object, and the pipe name,
    ''' are built from it.
    ''' </summary>
    Private _Conexion As String = System.Configuration.ConfigurationManager.ConnectionStrings("CadenaConexion").ConnectionString
    ''' <summary>
    ''' Number of pipe worker threads, also passed as the maximum number of server instances for the
    ''' pipe name.
    ''' </summary>
    Private _threads As Integer

#Region "Start & Stop"

    ''' <summary>
    ''' Order matters here. The event log source must be set before any WriteEntry, and leftover
    ''' data is cleared before either timer can start new work. The pipe listeners start last. Any
    ''' exception is logged rather than rethrown, so a partial start still leaves the service
    ''' running.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            CreaEventLog()
            LogServicio.WriteEntry("Servicio iniciado", EventLogEntryType.Information, LOG_INICIO)

            LimpiarDatos()
            InicializaNoPlanificadas()
            InicializaPlanificadas()
            InicializaNamedPipes()

        Catch ex As Exception
            LogServicio.WriteEntry("Error inciando servicio: " & ex.Message.ToString, EventLogEntryType.Error, LOG_ERROR)
        End Try
    End Sub

    ''' <summary>
    ''' Only the timers are stopped here, because the pipe workers are background threads and end
    ''' with the process.
    ''' </summary>
    Protected Overrides Sub OnStop()
        Try
            If Not Funciones.IsBlank(_timerPlan) Then _timerPlan.Dispose()
            If Not Funciones.IsBlank(_timerNoPlan) Then _timerNoPlan.Dispose()
            LogServicio.WriteEntry("Servicio detenido", EventLogEntryType.Information, LOG_FIN)
        Catch ex As Exception
            LogServicio.WriteEntry("Error deteniendo el servicio: " & ex.Message.ToString, EventLogEntryType.Error, LOG_ERROR)
        End Try
    End Sub

#End Region

#Region "Crear Log de Eventos"
    Private Sub CreaEventLog()
        Try
            Dim logName As String = ""
            Dim LogNameSource As String = System.Configuration.ConfigurationManager.AppSettings("ServiceName")
            ' The source name is the ServiceName hash in hexadecimal, a space, then the
            ' ServiceName itself.
            Dim StrBusca As String = String.Format("{0:X}", If(LogNameSource, "").GetHashCode())
            ' In VB a Nothing string compares equal to "", so a missing ServiceName also takes the
            ' fallback name.
            If LogNameSource = "" Then
                LogNameSource = "AHORA SRV"
            Else
                LogNameSource = StrBusca + " " + LogNameSource
            End If
            ' A new source gets a log of the same name. An existing source keeps whatever log it
            ' is already registered to on the local machine (".").
            If Not EventLog.SourceExists(LogNameSource) Then
                logName = LogNameSource
                EventLog.CreateEventSource(New EventSourceCreationData(LogNameSource, logName))
            Else
                logName = EventLog.LogNameFromSourceName(LogNameSource, ".")
            End If

            LogServicio.Source = LogNameSource
            LogServicio.Log = logName
        Catch ex As Exception
            ' The event log is not usable at this point, so the error is appended to Log.txt,
            ' resolved against the process's current directory.
            Dim filename As String = "Log.txt"
            Using writer As StreamWriter = New StreamWriter(File.Open(filename, FileMode.Append))
                writer.WriteLine(Date.Now & ex.Message)
            End Using
        End Try
    End Sub
#End Region

#Region "Named Pipes"

    Private Sub InicializaNamedPipes()
        Try
            _threads = Funciones.NuloToInteger(System.Configuration.ConfigurationManager.AppSettings("NumeroHilosNamedPipes"))
            ' A setting below 1 falls back to 5 workers.
            If _threads < 1 Then
                _threads = 5
            End If
            ' Each worker is a background thread running ServerThread without end; with
            ' NumeroHilosNamedPipes = 3 the loop starts workers 1 to 3.
            Dim workers(_threads) As Thread
            For i As Integer = 1 To _threads Step 1
                workers(i) = New Thread(AddressOf Me.ServerThread)
                workers(i).IsBackground = True
                workers(i).Start()
            Next
        Catch ex As Exception
            LogServicio.WriteEntry("Error inicializando servicio comunicación interproceso: " & ex.Message.ToString, EventLogEntryType.Error, LOG_ERROR)
        End Try
    End Sub

    ''' <summary>
    ''' Each pass creates one pipe instance, serves exactly one client, closes it and starts over,
    ''' so up to _threads clients are served at the same time.
    ''' </summary>
    Private Sub ServerThread()
        Do
            Dim Cadena As New SqlClient.SqlConnectionStringBuilder(_Conexion)
            Dim PipeName As String
            ' For Initial Catalog=Empresa the pipe is "Ahora Servicio EMPRESA", which gives each
            ' database its own pipe name.
            PipeName = "Ahora Servicio " & Cadena.InitialCatalog.ToUpper

            Dim ps As PipeSecurity = New PipeSecurity()
            ' WorldSid is the Everyone group. The rule grants it read/write access and the right
            ' to create new instances of the pipe.
            Dim sid As System.Security.Principal.SecurityIdentifier = New System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.WorldSid, Nothing)
            Dim psr As PipeAccessRule = New PipeAccessRule(sid, PipeAccessRights.ReadData Or PipeAccessRights.WriteData _
                        Or PipeAccessRights.ReadAttributes _
                        Or PipeAccessRights.WriteAttributes _
                        Or PipeAccessRights.ReadExtendedAttributes _
                        Or PipeAccessRights.WriteExtendedAttributes _
                        Or PipeAccessRights.CreateNewInstance _
                        Or PipeAccessRights.ReadPermissions _
                        Or PipeAccessRights.Synchronize, _
                    System.Security.AccessControl.AccessControlType.Allow)
            ps.AddAccessRule(psr)

            ' The instance limit is _threads, matching the number of workers. Message mode keeps
            ' each write as a separate message.
            Dim pipeServer As NamedPipeServerStream = New NamedPipeServerStream(PipeName, _
                PipeDirection.InOut, _threads, _
                PipeTransmissionMode.Message, _
                PipeOptions.None, 0, 0, ps)

            ' Wait for a client to connect
            LogServicio.WriteEntry("Esperando conexión en pipename " & PipeName & ", thread " & Thread.CurrentThread.ManagedThreadId, EventLogEntryType.Information, LOG_INFO)
            ' Blocks this worker until a client connects.
            pipeServer.WaitForConnection()
            Try
                ' The server sends the pipe name, reads the path the client sends back and runs
                ' the print through Impresion.ImprimirAPI. It then replies "OK" followed by either
                ' the exported file's bytes or the report information, or "KO" followed by the
                ' error message. When the result is OK with neither, only "OK" is sent.
                Dim ss As New StreamString(pipeServer)
                ss.WriteString(PipeName)
                Dim strPath As String = ss.ReadString()
                Dim oImpresion As New Impresion(_Conexion)
                Dim infoImpresion As CrystalResultadoImpresion = oImpresion.ImprimirAPI(strPath)
                If infoImpresion.OK Then
                    ss.WriteString("OK")
                    If Not String.IsNullOrEmpty(infoImpresion.FicheroExportado) Then
                        Dim sr As New StreamByteArray(pipeServer)
                        sr.WriteByteArray(File.ReadAllBytes(infoImpresion.FicheroExportado))
                        ' The exported file is deleted on a separate task after a 5-second wait,
                        ' so this worker can close the pipe and accept the next client without
                        ' waiting.
                        Task.Factory.StartNew(Sub()
                                                  Try
                                                      Thread.Sleep(5000)
                                                      File.Delete(infoImpresion.FicheroExportado)
                                                  Catch ex As Exception
                                                      LogServicio.WriteEntry("Error borrando fichero exportado: " & ex.Message.ToString, EventLogEntryType.Error, LOG_ERROR)
                                                  End Try
                                              End Sub)
                    ElseIf Not String.IsNullOrEmpty(infoImpresion.InformacionReport) Then
                        ss.WriteString(infoImpresion.InformacionReport)
                    End If
                Else
                    ss.WriteString("KO")
                    ss.WriteString(infoImpresion.MensajeError)
                End If
            Catch ex As Exception
                ' Failures after connecting are only logged; the pipe is still closed below and
                ' the loop goes on.
                LogServicio.WriteEntry("Error imprimiendo documento:" & ex.Message.ToString, EventLogEntryType.Error, LOG_ERROR)
            End Try

            pipeServer.Close()
        Loop
    End Sub

#End Region

#Region "Tareas planificadas"
    ''' <summary>
    ''' The timer is disposed at the start and rebuilt at the end, so the next run is scheduled only
    ''' after this run's calls return.
    ''' </summary>
    Private Sub EjecutaTareasPlanificadas(ByVal state As Object)
        Try
            If Not Funciones.IsBlank(_timerPlan) Then
                _timerPlan.Dispose()
                _timerPlan = Nothing
            End If


            ' Each step has its own Try, so a failure is logged and the following steps still run
            ' in order: review, plan, process, then handle errors.
            Dim oServicio As New Servicio.Servicio(_Conexion)

            Try
                oServicio.RevisarPlanificacion()
            Catch ex As Exception
                LogServicio.WriteEntry("Error al revisar planificaciones: " & ex.Message.ToString, EventLogEntryType.Error, LOG_ERROR)
            End Try

            Try
                oServicio.Planificar()
            Catch ex As Exception
                LogServicio.WriteEntry("Error al planificar: " & ex.Message.ToString, EventLogEntryType.Error, LOG_ERROR)
            End Try

            Try
                oServicio.ProcesarPlanificacionAsync()
            Catch ex As Exception
                LogServicio.WriteEntry("Error al procesar planificaciones: " & ex.Message.ToString, EventLogEntryType.Error, LOG_ERROR)
            End Try

            Try
                oServicio.ProcesarErrores()
            Catch ex As Exception
                LogServicio.WriteEntry("Error al procesar log: " & ex.Message.ToString, EventLogEntryType.Error, LOG_ERROR)
            End Try

            ' Reschedules with the frequency read again from configuration.
            InicializaPlanificadas()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' The frequency is in milliseconds and serves as both due time and period; for example
    ''' FrecuenciaPlanificadas = 60000 first fires after 60 seconds. A value below 1 sets the due
    ''' time to Timeout.Infinite, so scheduled tasks never run.
    ''' </summary>
    Private Sub InicializaPlanificadas()
        Try
            If Not Funciones.IsBlank(_timerPlan) Then
                _timerPlan.Dispose()
            End If

            My.Settings.Reload()

            Dim TimerCallBack As New System.Threading.TimerCallback(AddressOf EjecutaTareasPlanificadas)
            Dim intDueTime As Integer
            intDueTime = Funciones.NuloToInteger(System.Configuration.ConfigurationManager.AppSettings("FrecuenciaPlanificadas"))

            _timerPlan = Nothing

            _timerPlan = New System.Threading.Timer(TimerCallBack, Nothing, If(intDueTime < 1, Timeout.Infinite, intDueTime), intDueTime)

            System.GC.Collect()
        Catch ExceptionRuntime As Exception
            ' On failure the timer is stopped so no callback fires on a half-built schedule, and
            ' the error is logged instead of thrown.
            If Not Funciones.IsBlank(_timerPlan) Then
                _timerPlan.Change(Timeout.Infinite, Timeout.Infinite)
            End If
            LogServicio.WriteEntry("Error inicializando tareas planificadas: " & ExceptionRuntime.Message.ToString, EventLogEntryType.Error, LOG_ERROR)
        End Try

    End Sub
#End Region

#Region "Tareas no planificadas"
    ''' <summary>
    ''' Follows the same dispose, run, reschedule cycle as the scheduled tasks, but with a single
    ''' step.
    ''' </summary>
    Private Sub EjecutaTareasNoPlanificadas(ByVal state As Object)
        Try
            If Not Funciones.IsBlank(_timerNoPlan) Then
                _timerNoPlan.Dispose()
                _timerNoPlan = Nothing
            End If

            Dim oServicio As New Servicio.Servicio(_Conexion)

            Try
                oServicio.ProcesarNoPlanificadosAsync()
            Catch ex As Exception
                LogServicio.WriteEntry("Error al procesar tareas no planificadas: " & ex.Message.ToString, EventLogEntryType.Error, LOG_ERROR)
            End Try

            InicializaNoPlanificadas()
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Uses FrecuenciaNoPlanificadas the same way: the value is in milliseconds, and anything below
    ''' 1 means unscheduled tasks never run.
    ''' </summary>
    Private Sub InicializaNoPlanificadas()
        Try
            If Not Funciones.IsBlank(_timerNoPlan) Then
                _timerNoPlan.Dispose()
            End If

            My.Settings.Reload()

            Dim TimerCallBack As New System.Threading.TimerCallback(AddressOf EjecutaTareasNoPlanificadas)
            Dim intDueTime As Integer
            intDueTime = Funciones.NuloToInteger(System.Configuration.ConfigurationManager.AppSettings("FrecuenciaNoPlanificadas"))

            _timerNoPlan = Nothing

            _timerNoPlan = New System.Threading.Timer(TimerCallBack, Nothing, If(intDueTime < 1, Timeout.Infinite, intDueTime), intDueTime)

            System.GC.Collect()
        Catch ExceptionRuntime As Exception
            If Not Funciones.IsBlank(_timerNoPlan) Then
                _timerNoPlan.Change(Timeout.Infinite, Timeout.Infinite)
            End If
            LogServicio.WriteEntry("Error inicializando tareas no planificadas: " & ExceptionRuntime.Message.ToString, EventLogEntryType.Error, LOG_ERROR)
        End Try

    End Sub
#End Region

#Region "Limpiar datos de ejecución anterior"
    ''' <summary>
    ''' Runs once at start. A failure in the cleanup is logged so that startup goes on to the
    ''' timers.
    ''' </summary>
    Private Sub LimpiarDatos()
        Try
            Dim oServicio As New Servicio.Servicio(_Conexion)

            Try
                oServicio.LimpiarDatos()
            Catch ex As Exception
                LogServicio.WriteEntry("Error limpiando datos inconsistentes: " & ex.Message.ToString, EventLogEntryType.Error, LOG_ERROR)
            End Try
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
#End Region

End Class
