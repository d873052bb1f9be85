''' <summary>
''' The Windows service NSWinAgent. OnStart loads the settings and sets the agent going; OnStop
''' stops its monitor and service timers. Sub Main installs (-i) or removes (-u) the service
''' through ProjectInstaller, or else runs it for the service manager.
''' </summary>
Partial Public Class ServicesClass
    Inherits ServiceProcess.ServiceBase

    Public Sub New()
        Me.ServiceName = "NSWinAgent"
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        If mdConfig.LoadAgentConfiguration() = False Then
            Console.Error.WriteLine("agentconfiguration.xml could not be read")
        End If
        WMI.InitReconnectTimer()
        WMI.InitImAlive()
        WMI.InitCPU_MemMon()
        WMI.StartAgentServices()
    End Sub

    Protected Overrides Sub OnStop()
        WMI.StopAgentServices()
    End Sub

    Public Shared Sub Main(ByVal args() As String)
        If args.Length > 0 AndAlso (args(0) = "-i" OrElse args(0) = "-u") Then
            ' Mono's Installer.Install and TransactedInstaller.Install do not run the child
            ' installers, so ProjectInstaller's installers are run here one by one, with the
            ' program's path as InstallUtil would pass it.
            Dim installer As New ProjectInstaller()
            Dim context As New Configuration.Install.InstallContext(Nothing, New String() {"/assemblypath=" + GetType(ServicesClass).Assembly.Location})
            For Each child As Configuration.Install.Installer In installer.Installers
                child.Context = context
                If args(0) = "-i" Then
                    child.Install(New Hashtable())
                Else
                    child.Uninstall(Nothing)
                End If
            Next
        Else
            ServiceProcess.ServiceBase.Run(New ServicesClass())
        End If
    End Sub

End Class
