' The WMI, monitor and service tests share the agent's modules (mdConfig, wcfClient, WMI), so
' they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' NSWinAgent as a service: FendeZa2.exe -i and -u, the start through the stand-in service
''' manager, and the link to the management server stand-in on this machine (port 3898).
''' </summary>
Public Class ServiceTests
    Implements IDisposable

    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "alvara-service-" + Guid.NewGuid().ToString("N"))
    Private ReadOnly Output As New IO.StringWriter()
    Private Server As ServiceModel.ServiceHost

    Public Sub New()
        IO.Directory.CreateDirectory(Folder)
        Environment.SetEnvironmentVariable("STANDIN_SERVICES", IO.Path.Combine(Folder, "services"))
        mdConfig.initDebugEventlog()
        mdConfig.AgentConfiguration = NewConfiguration("127.0.0.1", "")
        wcfClient.AgentConnected = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not IsNothing(WMI.reconnectTimer) Then WMI.reconnectTimer.Dispose()
        wcfClient.CloseAgentConnection()
        wcfClient.AgentConnected = False
        StopServer()
        IO.Directory.Delete(Folder, True)
    End Sub

    Private Shared Function NewConfiguration(ByVal Server As String, ByVal DeviceID As String) As agenconfigurationClass
        Return New agenconfigurationClass With {.ManagementServer = Server, .DeviceID = DeviceID, .AgentIP = "127.0.0.1",
            .ConnectionTimeout = 5, .ReconnectTime = 60, .CollectMonitors = True}
    End Function

    Private Sub StartServer()
        Server = ManagementServer.Program.Open(New ManagementServer.AgentService(Nothing, Nothing, Output), "127.0.0.1", "3898")
    End Sub

    Private Sub StopServer()
        If Not IsNothing(Server) Then Server.Close()
        Server = Nothing
    End Sub

    Private Function Lines() As String
        SyncLock Output
            Return Output.ToString()
        End SyncLock
    End Function

    Private Shared Function WaitFor(ByVal Condition As Func(Of Boolean), ByVal Seconds As Integer) As Boolean
        Dim Until As Date = Date.Now.AddSeconds(Seconds)
        Do Until Condition()
            If Date.Now > Until Then Return False
            Threading.Thread.Sleep(250)
        Loop
        Return True
    End Function

    ''' <summary>
    ''' FendeZa2.exe and the assemblies beside it in the test's folder (xunit runs shadow copies),
    ''' copied to a folder of their own as installed.
    ''' </summary>
    Private Function InstallFolder() As String
        Dim Source As String = AppDomain.CurrentDomain.BaseDirectory
        Dim Target As String = IO.Path.Combine(Folder, "agent")
        IO.Directory.CreateDirectory(Target)
        For Each File As String In IO.Directory.GetFiles(Source)
            If File.EndsWith(".dll") OrElse File.EndsWith("FendeZa2.exe") Then IO.File.Copy(File, IO.Path.Combine(Target, IO.Path.GetFileName(File)))
        Next
        Return IO.Path.Combine(Target, "FendeZa2.exe")
    End Function

    Private Shared Sub RunAgent(ByVal Program As String, ByVal Argument As String)
        Using p As Process = Process.Start(New ProcessStartInfo("mono", """" + Program + """ " + Argument) With {.UseShellExecute = False})
            Assert.True(p.WaitForExit(60000))
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    <Fact>
    Public Sub InstallRegistersAndUninstallRemovesNSWinAgent()
        Dim Program As String = InstallFolder()

        RunAgent(Program, "-i")
        Using sc As New ServiceProcess.ServiceController("NSWinAgent")
            Assert.Equal(ServiceProcess.ServiceControllerStatus.Stopped, sc.Status)
        End Using
        Assert.Contains("Path=" + Program, IO.File.ReadAllText(IO.Path.Combine(Folder, "services", "NSWinAgent.service")))

        RunAgent(Program, "-u")
        Assert.DoesNotContain(ServiceProcess.ServiceController.GetServices(), Function(s) s.ServiceName = "NSWinAgent")
    End Sub

    <Fact>
    Public Sub StartedByTheServiceManagerReportsToTheManagementServer()
        Dim Program As String = InstallFolder()
        Using Writer As New IO.FileStream(IO.Path.Combine(IO.Path.GetDirectoryName(Program), "agentconfiguration.xml"), IO.FileMode.Create)
            Call New Xml.Serialization.XmlSerializer(GetType(agenconfigurationClass)).Serialize(Writer, NewConfiguration("127.0.0.1", "DEV1"))
        End Using
        RunAgent(Program, "-i")
        StartServer()

        Using sc As New ServiceProcess.ServiceController("NSWinAgent")
            sc.Start()
            Try
                ' ImAlive and the CPU and memory figures come 30 seconds after the start.
                WaitFor(Function() Lines().Contains("AgentPerfMemory"), 60)
            Finally
                sc.Stop()
            End Try
            Assert.True(WaitFor(Function() sc.Status = ServiceProcess.ServiceControllerStatus.Stopped, 30))
        End Using

        Dim Log As String = IO.File.ReadAllText(IO.Path.Combine(Folder, "services", "NSWinAgent.log"))
        Assert.True(Lines().Contains("AgentImAlive DEV1, 127.0.0.1"), Lines() + Log)
        Assert.Matches("AgentSendResponseTime DEV1, 127.0.0.1, \d+", Lines())
        Assert.Matches("AgentPerfCPU DEV1, 127.0.0.1, \d+, \d+", Lines())
        Assert.Matches("AgentPerfMemory DEV1, 127.0.0.1, \d+, \d+, \d+", Lines())
    End Sub

    <Fact>
    Public Sub ReconnectsOnItsTimerAfterAFailureAndOnceTheDeviceIDIsSet()
        WMI.InitReconnectTimer()
        WMI.StartReconnect(Nothing)
        Assert.False(wcfClient.AgentConnected)

        ' The failed attempt re-armed the timer; its next tick, 10 seconds on, finds the server.
        StartServer()
        Assert.True(WaitFor(Function() wcfClient.AgentConnected, 20))
        Assert.True(wcfClient.WaitingForDeviceID)

        ' A DeviceID set meanwhile drops the link, and the next tick opens it again.
        mdConfig.AgentConfiguration.DeviceID = "DEV1"
        WMI.StartReconnect(Nothing)
        Assert.False(wcfClient.AgentConnected)
        WMI.StartReconnect(Nothing)
        Assert.True(wcfClient.AgentConnected)
        Assert.False(wcfClient.WaitingForDeviceID)
        WMI.SendImAlive(Nothing)
        Assert.Contains("AgentImAlive DEV1, 127.0.0.1", Lines())

        ' A server gone away is noticed on the next tick.
        StopServer()
        WMI.StartReconnect(Nothing)
        Assert.False(wcfClient.AgentConnected)
    End Sub

    <Fact>
    Public Sub AFailedDiscoveryStillRetriesOnTheTimer()
        ' A debug log with no source cannot be written, so discovery's first entry throws.
        mdConfig.AgentConfiguration.ManagementServer = ""
        mdConfig.DebugEventlog = New EventLog("Application")
        WMI.InitReconnectTimer()
        WMI.StartReconnect(Nothing)

        mdConfig.initDebugEventlog()
        mdConfig.AgentConfiguration.ManagementServer = "127.0.0.1"
        StartServer()
        Assert.True(WaitFor(Function() wcfClient.AgentConnected, 20))
    End Sub

    <Fact>
    Public Sub DiscoveryWithNoNameResolvingLeavesTheServerEmptyAndDoesNotConnect()
        ' Nothing here resolves EVTELIN-WINAGENT, with or without this machine's DNS suffix.
        mdConfig.AgentConfiguration.ManagementServer = ""
        StartServer()
        WMI.InitReconnectTimer()

        WMI.StartReconnect(Nothing)

        Assert.Equal("", mdConfig.AgentConfiguration.ManagementServer)
        Assert.False(wcfClient.AgentConnected)
        Assert.Equal("", Lines())
    End Sub

End Class
