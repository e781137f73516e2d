Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Reflection
Imports System.Configuration
Imports System.ServiceProcess

<RunInstaller(True)> Public Class ProjectInstaller
    Inherits Installer

    Public Sub New()
        MyBase.New()

        'El Diseñador de componentes requiere esta llamada.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Reads a key from this assembly's own .config file. A missing key or an empty value ends in
    ''' the Catch and returns "Ahora Servicio".
    ''' </summary>
    Friend Function GetConfigurationValue(ByVal key As String) As String
        Try
            Dim config As Configuration
            config = ConfigurationManager.OpenExeConfiguration(Assembly.GetAssembly(GetType(ProjectInstaller)).Location)

            Dim setting As String
            setting = config.AppSettings.Settings(key).Value
            If String.IsNullOrEmpty(setting) Then
                ' Throwing here sends an empty value to the same Catch, so it gets the same
                ' default as a missing key.
                Throw New System.IndexOutOfRangeException( _
                    String.Format("Settings collection does not contain the requested key:[{0}]", key))
            End If

            Return setting
        Catch
            Return "Ahora Servicio"
        End Try
    End Function

    'Requerido por el Diseñador de componentes
    Private components As System.ComponentModel.IContainer

    'Descartar reemplazos al Dispose para limpiar la lista de componentes.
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

    ' NOTA: el Diseñador de componentes requiere el siguiente procedimiento
    ' Se puede modificar usando el Diseñador de componentes. 
    ' No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller()
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller()
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.Description = "Ahora Servicio"
        Me.ServiceInstaller1.DisplayName = GetConfigurationValue("ServiceName")
        Me.ServiceInstaller1.ServiceName = GetConfigurationValue("ServiceName")
        Me.ServiceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub

    ''' <summary>
    ''' The service runs as LocalSystem and starts automatically. Its name and display name both
    ''' come from the ServiceName setting, which CreaEventLog also uses to build the event source
    ''' name.
    ''' </summary>
    Friend WithEvents ServiceProcessInstaller1 As ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As ServiceProcess.ServiceInstaller
End Class
