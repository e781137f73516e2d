''' <summary>
''' Runs the jobs of the Tareas table through DatosSQLServer. Estado: 0 free, 1 pending, 2 running, 3 error.
''' Frecuencia is the minutes between runs of a scheduled task; 0 means it runs when a user sets it pending.
''' </summary>
Public Class Servicio

    Private ReadOnly _Conexion As String
    Private ReadOnly _Datos As DatosSQLServer

    Public Sub New(ByVal Conexion As String)
        _Conexion = Conexion
        _Datos = New DatosSQLServer With {.CadenaConexion = Conexion}
    End Sub

    ''' <summary>
    ''' Las tareas que una parada dejó en ejecución vuelven a quedar libres
    ''' </summary>
    Public Sub LimpiarDatos()
        _Datos.EjecutarAdHoc("UPDATE Tareas SET Estado = 0 WHERE Estado = 2")
    End Sub

    ''' <summary>
    ''' Las tareas planificadas sin próxima ejecución se planifican para ahora
    ''' </summary>
    Public Sub RevisarPlanificacion()
        _Datos.EjecutarAdHoc("UPDATE Tareas SET ProximaEjecucion = CURRENT_TIMESTAMP WHERE Frecuencia > 0 AND ProximaEjecucion IS NULL")
    End Sub

    ''' <summary>
    ''' Las tareas libres cuya hora ha llegado quedan pendientes, y su próxima ejecución avanza Frecuencia
    ''' minutos hasta quedar por delante
    ''' </summary>
    Public Sub Planificar()
        For Each Tarea As DataRow In _Datos.TraerDataTableAdHoc("SELECT IDTareas, Frecuencia, ProximaEjecucion, CURRENT_TIMESTAMP AS Ahora FROM Tareas WHERE Estado = 0 AND Frecuencia > 0 AND ProximaEjecucion <= CURRENT_TIMESTAMP").Rows
            Dim Proxima As Date = Tarea("ProximaEjecucion")
            While Proxima <= Tarea("Ahora")
                Proxima = Proxima.AddMinutes(Tarea("Frecuencia"))
            End While
            _Datos.Ejecutar("spTareasPlanificar", Tarea("IDTareas"), Proxima)
        Next
    End Sub

    Public Sub ProcesarPlanificacionAsync()
        ProcesarPendientes("Frecuencia > 0")
    End Sub

    Public Sub ProcesarNoPlanificadosAsync()
        ProcesarPendientes("Frecuencia = 0")
    End Sub

    ''' <summary>
    ''' Cada tarea pendiente pasa a ejecución y su procedimiento corre en un Task propio; no se espera
    ''' </summary>
    Private Sub ProcesarPendientes(ByVal Filtro As String)
        For Each Tarea As DataRow In _Datos.TraerDataTableAdHoc("SELECT IDTareas, Procedimiento FROM Tareas WHERE Estado = 1 AND " & Filtro).Rows
            Dim IDTareas As Integer = Tarea("IDTareas")
            Dim Procedimiento As String = Tarea("Procedimiento")
            _Datos.Ejecutar("spTareasEstado", IDTareas, 2, DBNull.Value)
            Task.Factory.StartNew(Sub() EjecutarTarea(IDTareas, Procedimiento))
        Next
    End Sub

    ''' <summary>
    ''' Con su propio DatosSQLServer; la tarea acaba libre, o en error con el mensaje
    ''' </summary>
    Private Sub EjecutarTarea(ByVal IDTareas As Integer, ByVal Procedimiento As String)
        Using Datos As New DatosSQLServer With {.CadenaConexion = _Conexion}
            Try
                Datos.Ejecutar(Procedimiento)
                Datos.Ejecutar("spTareasEstado", IDTareas, 0, DBNull.Value)
            Catch ex As Exception
                Datos.Ejecutar("spTareasEstado", IDTareas, 3, ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' En una transacción, las tareas en error pasan a TareasLog y vuelven a quedar libres
    ''' </summary>
    Public Sub ProcesarErrores()
        _Datos.IniciarTransaccion()
        Try
            ' Only the tasks read here are freed: one that fails meanwhile waits for the next cycle.
            For Each Tarea As DataRow In _Datos.TraerDataTableAdHoc("SELECT IDTareas, Error FROM Tareas WHERE Estado = 3").Rows
                _Datos.Ejecutar("spTareasLog", Tarea("IDTareas"), Tarea("Error"))
            Next
            _Datos.TerminarTransaccion()
        Catch ex As Exception
            _Datos.AbortarTransaccion()
            Throw
        End Try
    End Sub

End Class
