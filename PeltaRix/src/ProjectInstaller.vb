''' <summary>
''' Registers the program as an automatically started, delayed-start Windows service running under
''' NetworkService when the assembly is processed by an installer tool, which RunInstaller(True)
''' allows. Install events run in order: BeforeInstall creates the event-log source, the service is
''' registered, and Committed then runs sc to set failure recovery, which needs the service to exist
''' already.
''' </summary>
<System.ComponentModel.RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes sure the base Dispose runs even if disposing the components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller()
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller()
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.NetworkService
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.Description = "This service monitors changes on NorleTra system, and keeps the cloud-based Evac " &
    "service up-to-date"
        Me.ServiceInstaller1.DisplayName = "NorleTra Evac Feeder Service"
        Me.ServiceInstaller1.ServiceName = "NorletraAnywhereApp"
        Me.ServiceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        Me.ServiceInstaller1.DelayedAutoStart = True
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub

    ''' <summary>
    ''' WithEvents is needed for the Handles clauses below to bind to these installers.
    ''' </summary>
    Friend WithEvents ServiceProcessInstaller1 As ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As ServiceProcess.ServiceInstaller

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    Private Sub ServiceProcessInstaller1_AfterInstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles ServiceProcessInstaller1.AfterInstall

    End Sub

    Private Sub ServiceInstaller1_AfterInstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles ServiceInstaller1.AfterInstall

    End Sub
    ''' <summary>
    ''' Runs on Committed rather than BeforeInstall because sc can only configure a service that is
    ''' already registered.
    ''' </summary>
    Private Sub SetRecoveryOptions() Handles ServiceInstaller1.Committed
        Dim serviceName = ServiceInstaller1.ServiceName
        Using proc = New Process()

            With proc.StartInfo
                .FileName = "sc"
                .WindowStyle = ProcessWindowStyle.Hidden
                ' With the name above this becomes "Failure NorletraAnywhereApp reset= 0 actions=
                ' restart/300000": restart 300000 ms (5 minutes) after a failure, with a reset
                ' period of 0 seconds.
                .Arguments = String.Format("Failure {0} reset= 0 actions= restart/300000", serviceName)
            End With
            proc.Start()
            ' Blocks the commit step until sc finishes.
            proc.WaitForExit()
        End Using

    End Sub
    Private Sub ServiceInstaller1_BeforeInstall(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles ServiceInstaller1.BeforeInstall
        ' CreateEventSource throws if the source already exists, so it is only called when the
        ' source is missing, and the source is placed in the Application log.
        If Not EventLog.SourceExists("NorletraAnywhereApp") Then
            'Register the event source
            EventLog.CreateEventSource("NorletraAnywhereApp", "Application")
        End If
    End Sub

End Class
