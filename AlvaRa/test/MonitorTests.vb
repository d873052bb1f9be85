''' <summary>
''' Monitor pass for the network, command line and DHCP monitors: WMI.CheckMonitors runs the
''' monitors the recording server gives out, and the tests read what the server was sent.
''' </summary>
Public Class MonitorTests

    ' Servers that .ci/run starts on this machine (see the README): nginx with a self-signed
    ' certificate, vsftpd with anonymous login and slapd.
    Const HTTPSURL As String = "https://127.0.0.1:8443/"
    Const FTPURL As String = "ftp://127.0.0.1:2121/"
    Const LDAPTarget As String = "127.0.0.1:3389"

    ''' <summary>
    ''' Output collects every line the recording server writes and is kept for the whole test, so
    ''' later passes in one test add to it. Monitor IDs must therefore differ between passes,
    ''' because LossSent returns the first matching line it finds.
    ''' </summary>
    Private Output As New IO.StringWriter

    Public Sub New()
        ' The event log is set up only when no earlier test instance has done so. Under Mono,
        ' MONO_EVENTLOG_TYPE is set before the EventLog is created so that entries go to files
        ' under the temp folder.
        If IsNothing(mdConfig.DebugEventlog) Then
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & IO.Path.Combine(IO.Path.GetTempPath(), "alvara-test-eventlog"))
            mdConfig.initDebugEventlog()
        End If
        ' These settings live in the shared mdConfig module and apply to every test.
        ' SendMonitorResult passes the DeviceID to the server with each result.
        mdConfig.AgentConfiguration.CollectMonitors = True
        mdConfig.AgentConfiguration.DeviceID = "DEV1"
        mdConfig.AgentConfiguration.AgentIP = "127.0.0.1"
    End Sub

    Private Function NewMonitor(ByVal ID As Integer, ByVal MonType As FGGeneral.MonitorType, ByVal AgentType As FGGeneral.MonitorAgentType, ByVal OID As String) As FGGeneral.SNMPMonitorConfiguration
        Return New FGGeneral.SNMPMonitorConfiguration With {.MonitorID = ID, .MonType = MonType, .MonAgentType = AgentType, .OID = OID, .Active = True}
    End Function

    ''' <summary>
    ''' One monitor pass with these monitors, the server recording into Output.
    ''' </summary>
    Private Sub RunPass(ByVal ParamArray Monitors() As FGGeneral.SNMPMonitorConfiguration)
        Dim List As New FGGeneral.SnmpMonitorList
        List.AddRange(Monitors)
        ' The server object becomes nsClient directly, with no channel. AgentConnected is set on
        ' every pass because SendMonitorResult only sends while it is True, and a failed send
        ' clears it.
        wcfClient.nsClient = New ManagementServer.AgentService(List, Nothing, Output)
        wcfClient.AgentConnected = True
        WMI.CheckMonitors(Nothing)
    End Sub

    ''' <summary>
    ''' The Loss the server got with the monitor's Agent_AddMonitorData2 (the last field but one),
    ''' waiting up to 15 seconds for it to arrive.
    ''' </summary>
    Private Function LossSent(ByVal MonitorID As Integer) As String
        For Wait As Integer = 1 To 150
            SyncLock Output
                ' The Output text is read while holding a lock on the writer itself. Polling lets
                ' a result that arrives after CheckMonitors returns still be found.
                For Each Line As String In Output.ToString.Split(ControlChars.Lf)
                    Dim Fields As String() = Line.Trim.Split(","c)
                    ' StartsWith is tested first, so lines of other calls are skipped before
                    ' Fields(3) is indexed. Loss is 0 when SendMonitorResult got Success and 100
                    ' when it did not.
                    If Line.StartsWith("Agent_AddMonitorData2 ") AndAlso Fields(3).Trim = MonitorID.ToString Then Return Fields(Fields.Length - 2).Trim
                Next
            End SyncLock
            Threading.Thread.Sleep(100)
        Next
        Return "nothing sent"
    End Function

    Private Function FreePort() As Integer
        ' Binding port 0 lets the system pick a free port, which is released again before
        ' returning. The failure test relies on nothing listening there afterwards.
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        FreePort = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
    End Function

    <Fact>
    Public Sub NetworkMonitors_HTTP_TCP_ICMP_ReportTheirTargets()
        Dim HttpPort As Integer = FreePort()
        Dim Web As New Net.HttpListener
        Web.Prefixes.Add("http://127.0.0.1:" & HttpPort & "/")
        Web.Start()
        ' Only one request gets an answer, since the callback does not call BeginGetContext again.
        Web.BeginGetContext(Sub(Result)
                                Dim Context As Net.HttpListenerContext = Web.EndGetContext(Result)
                                Context.Response.StatusCode = 200
                                Context.Response.Close()
                            End Sub, Nothing)
        Dim Tcp As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        ' The listener never accepts, but the TCP connect still completes because the system
        ' queues the connection in the listener's backlog.
        Tcp.Start()
        Dim Http = NewMonitor(1, FGGeneral.MonitorType.FG_HTTP, FGGeneral.MonitorAgentType.NetworkAgent, "http://127.0.0.1:" & HttpPort & "/")
        Dim Connect = NewMonitor(2, FGGeneral.MonitorType.FG_TCP_Connect, FGGeneral.MonitorAgentType.NetworkAgent, "127.0.0.1:" & CType(Tcp.LocalEndpoint, Net.IPEndPoint).Port)
        Dim Ping = NewMonitor(3, FGGeneral.MonitorType.FG_PingICMP, FGGeneral.MonitorAgentType.NetworkAgent, "127.0.0.1")
        Try
            RunPass(Http, Connect, Ping)
        Finally
            ' The servers are closed before the results are checked, since LossSent only reads
            ' Output.
            Web.Close()
            Tcp.Stop()
        End Try

        Assert.Equal("0", LossSent(1))
        Assert.Equal(FGGeneral.MonitorStatus.OK, Http.Status)
        ' GetURL builds this text from the numeric status code and its description, here 200 and
        ' OK.
        Assert.Equal("200 OK", Http.LastTextValue)
        Assert.Equal("0", LossSent(2))
        Assert.Equal(FGGeneral.MonitorStatus.OK, Connect.Status)
        Assert.Equal("0", LossSent(3))
        Assert.StartsWith("Reply from 127.0.0.1", Ping.LastTextValue)
    End Sub

    <Fact>
    Public Sub NetworkMonitors_HTTPS_Certificate_FTP_LDAP_AgainstServersOfCIRun()
        Dim Https = NewMonitor(1, FGGeneral.MonitorType.FG_HTTPS, FGGeneral.MonitorAgentType.NetworkAgent, HTTPSURL)
        Dim Certificate = NewMonitor(2, FGGeneral.MonitorType.FG_HTTPS_Certificate, FGGeneral.MonitorAgentType.NetworkAgent, HTTPSURL)
        Dim Ftp = NewMonitor(3, FGGeneral.MonitorType.FG_FTP, FGGeneral.MonitorAgentType.NetworkAgent, FTPURL)
        Dim Ldap = NewMonitor(4, FGGeneral.MonitorType.FG_LDAP, FGGeneral.MonitorAgentType.NetworkAgent, LDAPTarget)
        RunPass(Https, Certificate, Ftp, Ldap)

        ' The HTTPS monitor accepts the self-signed certificate because GetURL is called with
        ' AnyCertificate True.
        Assert.Equal("200 OK", Https.LastTextValue)
        Assert.Equal("0", LossSent(2))
        Assert.Contains("CN=localhost expires", Certificate.LastTextValue)
        ' LastValue is DaysLeft, computed as the floor of NotAfter minus now in days. The
        ' assertion needs the certificate to have at least one whole day left.
        Assert.InRange(Certificate.LastValue, 1, 3650)
        Assert.Equal("0", LossSent(3))
        ' The listing is split on CRLF and LF with empty entries dropped. The expected text needs
        ' exactly one name in the FTP root.
        Assert.Equal("1 entries in " & FTPURL, Ftp.LastTextValue)
        Assert.Equal("0", LossSent(4))
        ' The target carries port 3389, so the default of 389 in MonitorLDAPConnect is not used.
        Assert.Equal("LDAP anonymous bind OK", Ldap.LastTextValue)
    End Sub

    <Fact>
    Public Sub CommandLineMonitor_ReportsSuccessOrFailedByExitCode()
        Dim Good = NewMonitor(1, FGGeneral.MonitorType.FG_CommandlineMonitor, FGGeneral.MonitorAgentType.WMIAgent, "echo hello")
        Dim Bad = NewMonitor(2, FGGeneral.MonitorType.FG_CommandlineMonitor, FGGeneral.MonitorAgentType.WMIAgent, "echo broken && exit 3")
        RunPass(Good, Bad)

        Assert.Equal("0", LossSent(1))
        Assert.StartsWith("Success", Good.StatusText)
        Assert.Equal("hello", Good.LastTextValue)
        Assert.Equal(1.0, Good.LastValue)
        ' The failing command still reports Loss 0; its failure shows in StatusText and in a
        ' LastValue of 0.
        Assert.Equal("0", LossSent(2))
        Assert.StartsWith("Failed", Bad.StatusText)
        Assert.Equal("broken", Bad.LastTextValue)
        Assert.Equal(0.0, Bad.LastValue)
    End Sub

    <Fact>
    Public Sub DHCPMonitors_ReportScopeUsageAndFailoverState()
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "alvara-test-powershell-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        IO.File.WriteAllText(IO.Path.Combine(Folder, "Get-DhcpServerv4ScopeStatistics.txt"),
            "ScopeId=10.0.0.0" & vbLf & "Free=5" & vbLf & "InUse=245" & vbLf & vbLf & "ScopeId=10.0.1.0" & vbLf & "Free=70" & vbLf & "InUse=180" & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(Folder, "Get-DhcpServerv4Failover.txt"), "Name=dhcp1-dhcp2" & vbLf & "State=Normal" & vbLf & "PartnerServer=dhcp2" & vbLf)
        Environment.SetEnvironmentVariable("STANDIN_POWERSHELL", Folder)
        Dim Usage = NewMonitor(1, FGGeneral.MonitorType.FG_DHCPUsage, FGGeneral.MonitorAgentType.PowerShellAgent, "10.0.1.0")
        Dim Failover = NewMonitor(2, FGGeneral.MonitorType.FG_DHCPFailoverStatus, FGGeneral.MonitorAgentType.PowerShellAgent, "10.0.1.0")
        RunPass(Usage, Failover)

        Assert.Equal("0", LossSent(1))
        Assert.Equal("Free Addresses 70 - of 250", Usage.LastTextValue)
        Assert.Equal(70.0, Usage.LastValue)
        Assert.Equal("0", LossSent(2))
        Assert.Equal("Normal", Failover.LastTextValue)
        Assert.Equal(1.0, Failover.LastValue)

        ' A scope the server does not have, and a server with no failover relationship.
        IO.File.WriteAllText(IO.Path.Combine(Folder, "Get-DhcpServerv4Failover.txt"), "")
        ' IDs 3 and 4 keep these results apart from the first pass's lines, which are still in
        ' Output.
        Dim NoScope = NewMonitor(3, FGGeneral.MonitorType.FG_DHCPUsage, FGGeneral.MonitorAgentType.PowerShellAgent, "10.0.9.0")
        Dim NoFailover = NewMonitor(4, FGGeneral.MonitorType.FG_DHCPFailoverStatus, FGGeneral.MonitorAgentType.PowerShellAgent, "")
        RunPass(NoScope, NoFailover)

        Assert.Equal("100", LossSent(3))
        Assert.Equal("No DHCP Data found for the monitor", NoScope.StatusText)
        Assert.Equal("100", LossSent(4))
        Assert.Equal("No DHCP Failover Status found for the monitor", NoFailover.StatusText)
    End Sub

    <Fact>
    Public Sub FailurePaths_TargetDownOrCmdletMissing_GoOfflineWithLoss100()
        ' The folder is never created, so neither cmdlet file exists.
        Environment.SetEnvironmentVariable("STANDIN_POWERSHELL", IO.Path.Combine(IO.Path.GetTempPath(), "alvara-test-powershell-none"))
        ' Nothing listens on the freed port, so Connect throws. SendMonitorResult then gets
        ' Success False and Value 0, which sets the monitor Offline with LastValue 0 and sends
        ' Loss 100.
        Dim Down = NewMonitor(1, FGGeneral.MonitorType.FG_TCP_Connect, FGGeneral.MonitorAgentType.NetworkAgent, "127.0.0.1:" & FreePort())
        Dim NoDHCP = NewMonitor(2, FGGeneral.MonitorType.FG_DHCPUsage, FGGeneral.MonitorAgentType.PowerShellAgent, "10.0.1.0")
        RunPass(Down, NoDHCP)

        Assert.Equal("100", LossSent(1))
        Assert.Equal(FGGeneral.MonitorStatus.Offline, Down.Status)
        Assert.Equal(0.0, Down.LastValue)
        Assert.Equal("100", LossSent(2))
        Assert.Equal(FGGeneral.MonitorStatus.Offline, NoDHCP.Status)
        Assert.Contains("'Get-DhcpServerv4ScopeStatistics' is not recognized", NoDHCP.StatusText)
    End Sub

End Class
