<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AhoraServicio
    Inherits System.ServiceProcess.ServiceBase

    'Service reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' Punto de entrada principal del proceso
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' Dentro de una misma aplicación de servicio de Windows NT es posible ejecutar
        ' varios servicios de Windows NT.
        ' Para agregar un servicio a la aplicación, cambie la línea que sigue para
        ' crear un segundo objeto de servicio.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New AhoraServicio}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Requerido por el Diseñador de componentes
    Private components As System.ComponentModel.IContainer

    ' NOTA: el Diseñador de componentes necesita el siguiente procedimiento
    ' Se puede modificar usando el Diseñador de componentes.
    ' No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LogServicio = New System.Diagnostics.EventLog()
        CType(Me.LogServicio, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'AhoraServicio
        '
        Me.ServiceName = "Ahora Servicio"
        CType(Me.LogServicio, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    Friend WithEvents LogServicio As System.Diagnostics.EventLog

End Class
