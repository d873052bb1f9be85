''' <summary>
''' Network monitors of the monitor pass. Each checks the target held in the monitor's OID (a URL,
''' host:port or host), times the check and reports it through wcfClient.nsClient like the WMI
''' monitors: value 1 with 0 when the target answered, value 0 with 100 when it did not.
''' </summary>
Public Module networkMonitors

    ''' <summary>
    ''' Milliseconds a target gets to answer, the same as the command line monitor's.
    ''' </summary>
    Const MonitorTimeout As Integer = 30000

    Public Sub MonitorHTTPGET_URL(ByVal monitor As FGGeneral.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Dim aTimer As Stopwatch = Stopwatch.StartNew
        Try
            SendMonitorResult(monitor, StatTime, True, 1, GetURL(monitor.OID, False), aTimer)
        Catch ex As Exception
            SendMonitorResult(monitor, StatTime, False, 0, ex.Message, aTimer)
        End Try
    End Sub

    ''' <summary>
    ''' The site only has to answer; its certificate is the HTTPS certificate monitor's matter.
    ''' </summary>
    Public Sub MonitorHTTPSGET_URL(ByVal monitor As FGGeneral.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Dim aTimer As Stopwatch = Stopwatch.StartNew
        Try
            SendMonitorResult(monitor, StatTime, True, 1, GetURL(monitor.OID, True), aTimer)
        Catch ex As Exception
            SendMonitorResult(monitor, StatTime, False, 0, ex.Message, aTimer)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the certificate of the HTTPS URL in OID. The value is the number of days left until it
    ''' expires; an expired certificate, or one not yet valid, marks the monitor Offline.
    ''' </summary>
    Public Sub MonitorHTTPSCertificate_URL(ByVal monitor As FGGeneral.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Dim aTimer As Stopwatch = Stopwatch.StartNew
        Try
            Dim URL As New Uri(monitor.OID)
            Dim Info As New TLSInfo
            ' The certificate is read before the stream closes, as closing it may release the certificate.
            Using Client As Net.Sockets.TcpClient = Connect(URL.Host, URL.Port)
                Using Stream As New Net.Security.SslStream(Client.GetStream, False, Function(sender, cert, chain, errors) True)
                    Stream.AuthenticateAsClient(URL.Host)
                    Info.TlsInfo(Stream)
                    If IsNothing(Info.RemoteCertificate) Then Throw New Exception("No certificate from " & URL.Host)
                    Dim Certificate As Security.Cryptography.X509Certificates.X509Certificate2 = Info.RemoteCertificate
                    Dim DaysLeft As Integer = Math.Floor((Certificate.NotAfter - Date.Now).TotalDays)
                    If Date.Now < Certificate.NotBefore Or Date.Now > Certificate.NotAfter Then
                        SendMonitorResult(monitor, StatTime, False, DaysLeft, "Certificate " & Certificate.Subject & " not valid, valid from " & Certificate.NotBefore.ToString("yyyy-MM-dd HH:mm") & " to " & Certificate.NotAfter.ToString("yyyy-MM-dd HH:mm"), aTimer)
                    Else
                        SendMonitorResult(monitor, StatTime, True, DaysLeft, "Certificate " & Certificate.Subject & " expires " & Certificate.NotAfter.ToString("yyyy-MM-dd HH:mm") & " (" & DaysLeft & " days)", aTimer)
                    End If
                End Using
            End Using
        Catch ex As Exception
            SendMonitorResult(monitor, StatTime, False, 0, ex.Message, aTimer)
        End Try
    End Sub

    ''' <summary>
    ''' Lists the directory of the ftp:// URL in OID, anonymously unless the URL names a user.
    ''' </summary>
    Public Sub MonitorFTP(ByVal monitor As FGGeneral.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Dim aTimer As Stopwatch = Stopwatch.StartNew
        Try
            Dim request As Net.FtpWebRequest = Net.WebRequest.Create(monitor.OID)
            request.Method = Net.WebRequestMethods.Ftp.ListDirectory
            request.Timeout = MonitorTimeout
            Using response As Net.FtpWebResponse = request.GetResponse()
                Dim Listing As String = New IO.StreamReader(response.GetResponseStream).ReadToEnd
                SendMonitorResult(monitor, StatTime, True, 1, Listing.Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Length & " entries in " & monitor.OID, aTimer)
            End Using
        Catch ex As Exception
            SendMonitorResult(monitor, StatTime, False, 0, ex.Message, aTimer)
        End Try
    End Sub

    ''' <summary>
    ''' Connects to host[:port] in OID (port 389 when none) and makes an anonymous LDAPv3 bind.
    ''' </summary>
    Public Sub MonitorLDAPConnect(ByVal monitor As FGGeneral.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Dim aTimer As Stopwatch = Stopwatch.StartNew
        Try
            Dim Parts As String() = monitor.OID.Split(":"c)
            Using Client As Net.Sockets.TcpClient = Connect(Parts(0), If(Parts.Length > 1, CInt(Parts(1)), 389))
                Dim Stream As Net.Sockets.NetworkStream = Client.GetStream
                Stream.ReadTimeout = MonitorTimeout
                ' LDAPMessage { messageID 1, BindRequest [APPLICATION 0] { version 3, name "", simple [0] "" } }
                Dim Bind As Byte() = {&H30, &HC, &H2, &H1, &H1, &H60, &H7, &H2, &H1, &H3, &H4, &H0, &H80, &H0}
                Stream.Write(Bind, 0, Bind.Length)
                Dim Reply(511) As Byte
                Dim Count As Integer = Stream.Read(Reply, 0, Reply.Length)
                ' LDAPMessage { messageID, BindResponse [APPLICATION 1] { resultCode ENUMERATED, ... } }
                Dim Pos As Integer = SkipBERLength(Reply, 1)
                Pos = Pos + 2 + Reply(Pos + 1)
                If Count < Pos + 5 OrElse Reply(0) <> &H30 OrElse Reply(Pos) <> &H61 Then Throw New Exception("No LDAP bind response from " & monitor.OID)
                Pos = SkipBERLength(Reply, Pos + 1)
                If Reply(Pos + 2) <> 0 Then Throw New Exception("LDAP bind refused by " & monitor.OID & ", result code " & Reply(Pos + 2))
            End Using
            SendMonitorResult(monitor, StatTime, True, 1, "LDAP anonymous bind OK", aTimer)
        Catch ex As Exception
            SendMonitorResult(monitor, StatTime, False, 0, ex.Message, aTimer)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a TCP connection to host:port in OID.
    ''' </summary>
    Public Sub MonitorTCPConnect(ByVal monitor As FGGeneral.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Dim aTimer As Stopwatch = Stopwatch.StartNew
        Try
            Dim Parts As String() = monitor.OID.Split(":"c)
            Using Client As Net.Sockets.TcpClient = Connect(Parts(0), CInt(Parts(1)))
            End Using
            SendMonitorResult(monitor, StatTime, True, 1, "Connected to " & monitor.OID, aTimer)
        Catch ex As Exception
            SendMonitorResult(monitor, StatTime, False, 0, ex.Message, aTimer)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one ICMP echo to the host in OID.
    ''' </summary>
    Public Sub MonitorICMPConnect(ByVal monitor As FGGeneral.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Dim aTimer As Stopwatch = Stopwatch.StartNew
        Try
            Using Pinger As New Net.NetworkInformation.Ping
                Dim Reply As Net.NetworkInformation.PingReply = Pinger.Send(monitor.OID, MonitorTimeout)
                If Reply.Status <> Net.NetworkInformation.IPStatus.Success Then Throw New Exception("Ping " & monitor.OID & " : " & Reply.Status.ToString)
                SendMonitorResult(monitor, StatTime, True, 1, "Reply from " & Reply.Address.ToString & " time=" & Reply.RoundtripTime & " ms", aTimer)
            End Using
        Catch ex As Exception
            SendMonitorResult(monitor, StatTime, False, 0, ex.Message, aTimer)
        End Try
    End Sub

    ''' <summary>
    ''' GETs the URL and gives its status line, e.g. "200 OK". An error status throws.
    ''' </summary>
    Private Function GetURL(ByVal URL As String, ByVal AnyCertificate As Boolean) As String
        Dim request As Net.HttpWebRequest = Net.WebRequest.Create(URL)
        request.Timeout = MonitorTimeout
        If AnyCertificate Then request.ServerCertificateValidationCallback = Function(sender, cert, chain, errors) True
        Using response As Net.HttpWebResponse = request.GetResponse()
            Return CInt(response.StatusCode) & " " & response.StatusDescription
        End Using
    End Function

    Private Function Connect(ByVal Host As String, ByVal Port As Integer) As Net.Sockets.TcpClient
        Dim Client As New Net.Sockets.TcpClient
        Dim Result As IAsyncResult = Client.BeginConnect(Host, Port, Nothing, Nothing)
        If Result.AsyncWaitHandle.WaitOne(MonitorTimeout) = False Then
            Client.Close()
            Throw New TimeoutException("No answer from " & Host & ":" & Port & " within " & FGGeneral.mdSyslogFunctions.getPrettyTimeFromMilliSeconds(MonitorTimeout))
        End If
        Client.EndConnect(Result)
        Return Client
    End Function

    ''' <summary>
    ''' Position after the BER length that starts at Pos (short or long form).
    ''' </summary>
    Private Function SkipBERLength(ByVal Data As Byte(), ByVal Pos As Integer) As Integer
        If (Data(Pos) And &H80) = 0 Then Return Pos + 1
        Return Pos + 1 + (Data(Pos) And &H7F)
    End Function

    ''' <summary>
    ''' Sets the monitor from one check and sends it with 0 when it succeeded, 100 when not.
    ''' </summary>
    Private Sub SendMonitorResult(ByVal monitor As FGGeneral.SNMPMonitorConfiguration, ByVal StatTime As Long, ByVal Success As Boolean, ByVal Value As Double, ByVal Text As String, ByVal aTimer As Stopwatch)
        Try
            aTimer.Stop()
            monitor.MonitorUTCTime = StatTime
            monitor.ResponseTime = aTimer.ElapsedMilliseconds
            monitor.LastValue = Value
            monitor.LastTextValue = Text
            If Success = True Then
                monitor.Status = FGGeneral.MonitorStatus.OK
                monitor.StatusText = "OK - Response Time : " & FGGeneral.mdSyslogFunctions.getPrettyTimeFromMilliSeconds(monitor.ResponseTime)
            Else
                monitor.Status = FGGeneral.MonitorStatus.Offline
                monitor.StatusText = Text
            End If
            If wcfClient.AgentConnected = True Then
                wcfClient.nsClient.Agent_AddMonitorData2(StatTime, mdConfig.AgentConfiguration.DeviceID, monitor.Device, monitor, Value, Text, If(Success, 0, 100), monitor.ResponseTime)
            End If
        Catch ex As ServiceModel.EndpointNotFoundException
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.FaultException
            mdConfig.DebugEventlog.WriteEntry("Error in networkMonitors : Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.CommunicationException
            wcfClient.AgentConnected = False
        Catch ex As Exception
            mdConfig.DebugEventlog.WriteEntry("Error in networkMonitors : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
        End Try
    End Sub

End Module
