' A Windows Forms window edits an agent's settings, keeps them in agentconfiguration.xml under the
' working directory, and installs or restarts the NSWinAgent Windows service. On load, the form
' either deserializes the XML file or builds defaults and writes them, then copies the settings
' into the controls. Checking the service state sets ServiceInstalled, which decides what the main
' button does. A click either saves and starts FendeZa2.exe with -i on a background thread and
' polls for the service, or saves and then stops and restarts the existing service. Status text
' and button changes go through Invoke-aware helpers so that the install thread can update the UI.
Imports System.IO
Imports System.Threading
Imports System.Xml.Serialization
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.ServiceProcess
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Public Class Form1
    ''' <summary>
    ''' Chooses what cmdSaveAndRestart does: False means a click installs the service, and True
    ''' means it saves and restarts it. It is set by CheckServiceInstallationState and by the
    ''' install thread once the service appears.
    ''' </summary>
    Public ServiceInstalled As Boolean
    ''' <summary>
    ''' Holds the working directory captured at load. Both the XML file and FendeZa2.exe are
    ''' resolved against it, so starting the form from another directory looks for both there.
    ''' </summary>
    Public Apppath As String
    ''' <summary>
    ''' Holds the single in-memory copy of the settings. Before each save the controls are copied
    ''' into it, and ShowAgentConfiguration copies it back out.
    ''' </summary>
    Public AgentConfiguration As agenconfigurationClass
    ''' <summary>
    ''' The checkbox handlers set this to True, and it is cleared after a successful save or after
    ''' the form is filled. Button1_Click asks before closing only while it is True.
    ''' </summary>
    Public ChangedSettings As Boolean

    ''' <summary>
    ''' These delegates let the UI helpers re-invoke themselves on the control's thread when they
    ''' are called from the install thread.
    ''' </summary>
    Public Delegate Sub UpdateLabelStatusDelegate(ByVal Message As String)
    Public Delegate Sub UpdateButtonLabelStatusDelegate(Message As String, Enabled As Boolean)
    Public Delegate Sub UpdateButtonStateDelegate(Enabled As Boolean)

    Private Sub cmdSaveAndRestart_Click(sender As Object, e As EventArgs) Handles cmdSaveAndRestart.Click
        Try
            ' With no service present, the click saves and installs; otherwise it saves and
            ' restarts.
            If ServiceInstalled = False Then
                ' The configuration file is written before the installer is launched, which a failed save stops.
                If UpdateAgentConfiguration() = False Then
                    UpdateLabelStatus("Failed to save configuration")
                    Exit Sub
                End If
                ' The install runs on its own thread because InstallWindowsAgentService sleeps a
                ' second between checks, which would stall the form on the UI thread.
                Dim InstallService As New Threading.Thread(AddressOf InstallWindowsAgentService)
                InstallService.Start()
            Else

                UpdateLabelStatus("Saving configuration")
                ' The button is disabled here, and every path below re-enables it, whether the
                ' save fails, the restart finishes or an exception is caught.
                Me.cmdSaveAndRestart.Enabled = False
                'Write to config

                AgentConfiguration.DeviceID = txtAgentID.Text
                AgentConfiguration.AgentIP = Me.IPAgent.getIPAddress
                AgentConfiguration.ManagementServer = Me.txtManagementServer.Text
                AgentConfiguration.CollectEventlog = Me.chkEventlogMonitoring.Checked
                AgentConfiguration.CollectMonitors = Me.chkMonitors.Checked
                AgentConfiguration.CollectServices = Me.chkWindowsServiceMonitoring.Checked
                AgentConfiguration.ConnectionTimeout = Me.NumericConnectoinTimeout.Value
                AgentConfiguration.ReconnectTime = Me.NumericReconnectTimer.Value
                AgentConfiguration.AgentUpdateURL = txtAgentUpdateURL.Text


                'Save Configuration
                If SaveConfiguration() Then
                    UpdateLabelStatus("Configuration Saved")
                Else
                    UpdateLabelStatus("Failed to save configuration")
                    UpdateButtonState(True)
                    Exit Sub
                End If

                ' This is cleared only after the file is written, so a failed save still prompts
                ' on close.
                ChangedSettings = False

                'Check Service status and restart service
                Dim sc() As ServiceController
                ' Existence is checked by scanning all installed services for a matching name, so
                ' a missing service gives Nothing rather than an exception.
                sc = System.ServiceProcess.ServiceController.GetServices()

                Dim D As ServiceController = getServiceByName(sc, "NSWinAgent")

                If IsNothing(D) = False Then
                    UpdateLabelStatus("Stopping Service")
                    ' StopService returns only once the service reports Stopped, so a start is
                    ' attempted only after a clean stop. If the start fails, the label is left
                    ' showing "Starting Service".
                    If StopService("NSWinAgent") Then
                        UpdateLabelStatus("Starting Service")
                        If StartService("NSWinAgent") Then
                            UpdateLabelStatus("Service restarted succesfully (Service Running")
                        End If
                    Else
                        UpdateLabelStatus("Failed to stop service")
                    End If
                Else
                    UpdateLabelStatus("Service not installed")
                End If
                UpdateButtonState(True)
            End If
        Catch ex As Exception
            ' Any exception only re-enables the button; the status label keeps whatever message
            ' was last shown.
            UpdateButtonState(True)
        End Try
    End Sub

    Private Function InstallWindowsAgentService() As Boolean
        ' Sets the number of one-second polls, giving the installer about ten seconds to register
        ' the service.
        Dim WaitCheck As Integer = 10
        Try
            ' InstallService only launches the installer process and does not wait for it, so the
            ' loop below polls until the service name resolves.
            If InstallService() Then
                For I As Integer = 0 To WaitCheck - 1
                    If CheckServiceExist("NSWinAgent") Then
                        ServiceInstalled = True
                        ' Whether or not the service is running, ServiceInstalled is now True and
                        ' the button reads "Save And Restart", so the next click takes the
                        ' save-and-restart path.
                        If CheckService("NSWinAgent") = "Service Running" Then
                            UpdateLabelStatus("Succesfully installed Service (Running)")
                        Else
                            UpdateLabelStatus("Succesfully installed Service")
                        End If
                        UpdateButtonStatusText("Save And Restart", True)
                        Exit For
                    Else
                        ' Each miss leaves the button enabled and waits a second before polling
                        ' again; after ten misses the loop ends without a further message.
                        UpdateButtonState(True)
                        Thread.Sleep(1000)
                    End If

                Next
                Return True
            Else
                UpdateButtonStatusText("Failed to install Service", True)
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Searches linearly for an entry whose ServiceName equals the given name and returns Nothing
    ''' when none matches.
    ''' </summary>
    Private Function getServiceByName(ByVal Services() As System.ServiceProcess.ServiceController, ByVal ServiceName As String) As System.ServiceProcess.ServiceController
        Try
            For Each D As System.ServiceProcess.ServiceController In Services
                If D.ServiceName = ServiceName Then
                    Return D
                End If
            Next
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try

            ' The directory is read once here, so later changes to the process directory don't
            ' move where the file is saved.
            Apppath = My.Computer.FileSystem.CurrentDirectory

            ' A file that loads is shown as it is, and a missing file gets defaults. A file that
            ' fails to deserialize is overwritten with defaults, because
            ' InitDefaultAgentConfiguration saves them.
            If File.Exists(Apppath + "/agentconfiguration.xml") Then
                If Me.LoadConfiguration() Then
                    Me.ShowAgentConfiguration()
                Else
                    Me.InitDefaultAgentConfiguration()
                    Me.CheckServiceInstallationState()
                End If
            Else
                Me.InitDefaultAgentConfiguration()
                Me.ShowAgentConfiguration()
                Me.CheckServiceInstallationState()
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Copies AgentConfiguration into the controls and then refreshes the service state. It runs
    ''' after a successful load or after defaults are built.
    ''' </summary>
    Public Sub ShowAgentConfiguration()
        Try

            Me.txtAgentID.Text = AgentConfiguration.DeviceID

            ' Only an IPv4 address fills the four octet boxes; an empty or IPv6 address leaves them.
            Dim IP As String() = Split(Me.AgentConfiguration.AgentIP, ".")
            If IP.Length = 4 Then Me.IPAgent.setIPaddress(IP(0), IP(1), IP(2), IP(3))
            Me.txtManagementServer.Text = AgentConfiguration.ManagementServer
            Me.chkEventlogMonitoring.Checked = AgentConfiguration.CollectEventlog
            Me.chkMonitors.Checked = AgentConfiguration.CollectMonitors
            Me.chkWindowsServiceMonitoring.Checked = AgentConfiguration.CollectServices

            ' A missing URL is normalised to an empty string, so the next save writes an empty
            ' value instead of leaving the member null.
            If String.IsNullOrEmpty(AgentConfiguration.AgentUpdateURL) = False Then
                Me.txtAgentUpdateURL.Text = AgentConfiguration.AgentUpdateURL
            Else
                AgentConfiguration.AgentUpdateURL = ""
            End If

            ' ChangedSettings is cleared after the checkboxes because setting them above raises their
            ' CheckedChanged handlers, which set it to True.
            Me.CheckServiceInstallationState()
            ChangedSettings = False
            ' The timeouts come last: a stored value outside the controls' 1 to 300 seconds throws
            ' and leaves them at their designer values.
            Me.NumericConnectoinTimeout.Value = AgentConfiguration.ConnectionTimeout
            Me.NumericReconnectTimer.Value = AgentConfiguration.ReconnectTime
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Copies every control into AgentConfiguration and writes the file. It returns False if the
    ''' save fails or if any of the copies throws.
    ''' </summary>
    Private Function UpdateAgentConfiguration() As Boolean
        Try

            AgentConfiguration.DeviceID = txtAgentID.Text
            AgentConfiguration.AgentIP = Me.IPAgent.getIPAddress
            AgentConfiguration.ManagementServer = Me.txtManagementServer.Text
            AgentConfiguration.CollectEventlog = Me.chkEventlogMonitoring.Checked
            AgentConfiguration.CollectMonitors = Me.chkMonitors.Checked
            AgentConfiguration.CollectServices = Me.chkWindowsServiceMonitoring.Checked
            AgentConfiguration.ConnectionTimeout = Me.NumericConnectoinTimeout.Value
            AgentConfiguration.ReconnectTime = Me.NumericReconnectTimer.Value
            AgentConfiguration.AgentUpdateURL = txtAgentUpdateURL.Text

            ' The Then branch is empty: only a failed save changes the result, and success falls
            ' through to Return True.
            If SaveConfiguration() Then
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public Sub CheckServiceInstallationState()
        Try
            ' When the service is installed, the label shows its state text. When it is not, the
            ' main button becomes "Install Service" so that the next click takes the install path.
            If Me.CheckServiceExist("NSWinAgent") = True Then
                ServiceInstalled = True
                UpdateLabelStatus(Me.CheckService("NSWinAgent"))

            Else
                ServiceInstalled = False
                UpdateButtonStatusText("Install Service", True)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub InitDefaultAgentConfiguration()
        ' This call sits before the Try, so unlike the rest of the method a failure here
        ' propagates to the caller.
        Dim ipProperties As System.Net.NetworkInformation.IPGlobalProperties = System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties()

        Try
            AgentConfiguration = New agenconfigurationClass
            If IsNothing(AgentConfiguration) = False Then
                With AgentConfiguration

                    .CollectEventlog = True
                    .CollectMonitors = True
                    .CollectServices = True
                    ' The default connection timeout is 10 and the default reconnect time is 30,
                    ' both inside the range the numeric controls accept.
                    .ConnectionTimeout = 10
                    .ReconnectTime = 30
                    .AgentIP = GetLocalIPAddress()
                    ' With domain "example.local" this gives "EVTELIN-WINAGENT.example.local".
                    ' Without a domain, a single space is stored instead.
                    If String.IsNullOrEmpty(ipProperties.DomainName) = False Then
                        .ManagementServer = "EVTELIN-WINAGENT." & ipProperties.DomainName
                    Else
                        .ManagementServer = " "
                    End If
                End With
                ' Defaults are written immediately, so a first run leaves agentconfiguration.xml
                ' on disk even if the user never saves.
                SaveConfiguration()
            End If
        Catch ex As Exception

        End Try
    End Sub


    Public Function SaveConfiguration() As Boolean
        Try

            ' With no configuration object, nothing is written but True is still returned.
            If IsNothing(AgentConfiguration) = False Then
                ' XmlSerializer leaves out null string members, so an empty string keeps the
                ' ManagementServer element in the file.
                If IsNothing(AgentConfiguration.ManagementServer) = True Then
                    AgentConfiguration.ManagementServer = ""
                End If
                Dim AgentXMLSerialize As New XmlSerializer(GetType(agenconfigurationClass))
                ' FileMode.Create truncates an existing file, so the new XML fully replaces the
                ' previous contents.
                Dim TextWriter As New FileStream(Apppath + "/agentconfiguration.xml", FileMode.Create)
                AgentXMLSerialize.Serialize(TextWriter, AgentConfiguration)
                TextWriter.Close()
                TextWriter = Nothing
                AgentXMLSerialize = Nothing
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces AgentConfiguration with the file's contents. It returns False when the file is
    ''' missing or cannot be parsed.
    ''' </summary>
    Public Function LoadConfiguration() As Boolean
        Try
            If File.Exists(Apppath + "/agentconfiguration.xml") Then
                Dim AgentXMLSerialize As New XmlSerializer(GetType(agenconfigurationClass))
                ' The whole file is read into memory first, so the file handle is released before
                ' parsing. Invalid XML makes Deserialize throw, and the method then returns False.
                Dim TextReader As New MemoryStream(File.ReadAllBytes(Apppath + "/agentconfiguration.xml"))
                ' Deserialize returns Object, so this assignment relies on an implicit conversion
                ' to agenconfigurationClass.
                AgentConfiguration = AgentXMLSerialize.Deserialize(TextReader)
                TextReader.Close()
                TextReader = Nothing
                AgentXMLSerialize = Nothing
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' With nothing unsaved the form closes at once; otherwise the user must confirm discarding
        ' the changes.
        If ChangedSettings = False Then
            Me.Close()
            Exit Sub
        End If

        Dim Answer As MsgBoxResult = MsgBox("Are you sure to exit without saving changes", MsgBoxStyle.YesNo, "Configuration Change")
        If Answer = MsgBoxResult.Yes Then
            Me.Close()
        End If
    End Sub

    Public Function GetLocalIPAddress() As String
        Try

            Dim AddressList As IPAddress() = System.Net.Dns.GetHostAddresses(My.Computer.Name)

            For Each address As IPAddress In AddressList
                If address.IsIPv6LinkLocal = False Then
                    Return address.ToString()
                End If
            Next

            Return ""

        Catch ex As Exception
            Return ""
        End Try
    End Function

    Private Sub txtAgentID_TextChanged(sender As Object, e As EventArgs)
        ChangedSettings = True
    End Sub

    Private Sub chkEventlogMonitoring_CheckedChanged(sender As Object, e As EventArgs) Handles chkEventlogMonitoring.CheckedChanged
        ChangedSettings = True
    End Sub

    Private Sub chkMonitors_CheckedChanged(sender As Object, e As EventArgs) Handles chkMonitors.CheckedChanged
        ChangedSettings = True
    End Sub

    Private Sub chkWindowsServiceMonitoring_CheckedChanged(sender As Object, e As EventArgs) Handles chkWindowsServiceMonitoring.CheckedChanged
        ChangedSettings = True
    End Sub

    ''' <summary>
    ''' Maps the service's state to the text shown in the status label. InstallWindowsAgentService
    ''' compares the result against the exact string "Service Running".
    ''' </summary>
    Public Function CheckService(Servicename As String) As String
        ' A missing service, where reading Status throws, and any state not matched below, such as
        ' Paused, both return this default text.
        Dim returnstatus As String = "Service not Installed"
        Try
            Dim sc As New ServiceController(Servicename)
            Select Case sc.Status
                Case ServiceProcess.ServiceControllerStatus.Running
                    returnstatus = "Service Running"
                Case ServiceProcess.ServiceControllerStatus.Stopped
                    returnstatus = "Service Stopped"
                Case ServiceProcess.ServiceControllerStatus.StopPending
                    returnstatus = "Service Stop Pending"
                Case ServiceProcess.ServiceControllerStatus.StartPending
                    returnstatus = "Service Start Pending"
            End Select
            Return returnstatus
        Catch ex As Exception
            Return returnstatus
        End Try
    End Function

    Public Function CheckServiceExist(Servicename As String) As Boolean
        Try
            Dim sc As New ServiceController(Servicename)

            ' Constructing a controller does not check the name. Reading ServiceName does and
            ' throws for an unknown service, which the Catch reports as False.
            If String.IsNullOrEmpty(sc.ServiceName) = False Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function


    Public Function StopService(Servicename As String) As Boolean
        Try
            Dim ServiceCtl As New ServiceController(Servicename)
            ' Only a running service that can stop is told to stop, and the wait has no timeout,
            ' so the call returns only once Stopped is reached.
            If ServiceCtl.CanStop = True Then
                If ServiceCtl.Status = ServiceControllerStatus.Running Then

                    ServiceCtl.Stop()
                    ServiceCtl.WaitForStatus(ServiceProcess.ServiceControllerStatus.Stopped)
                End If

            End If

            ' The final status check decides the result, so a service that was already stopped
            ' returns True, and one left in any other state returns False.
            If ServiceCtl.Status = ServiceControllerStatus.Stopped Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function StartService(ByVal ServiceName As String) As Boolean
        Try
            Dim ServiceCtl As New ServiceController(ServiceName)
            If ServiceCtl.Status = ServiceControllerStatus.Stopped Then
                ServiceCtl.Start()
                ' WaitForStatus throws if 30 seconds pass without reaching Running, and the Catch
                ' turns that into False.
                ServiceCtl.WaitForStatus(ServiceProcess.ServiceControllerStatus.Running, TimeSpan.FromSeconds(30))
            End If

            ' Any state other than Stopped before the call, such as StartPending, skips the start
            ' and succeeds only if the service is already Running.
            If ServiceCtl.Status = ServiceControllerStatus.Running Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function InstallService() As Boolean
        Try
            ' Process.Start returns without waiting for the installer to finish, so True means
            ' only that the process was launched with -i.
            Dim Process = System.Diagnostics.Process.Start(Apppath + "/FendeZa2.exe", "-i")
            If IsNothing(Process) = False Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function UnInstallService() As Boolean
        Try
            ' Launches the same executable with -u; as in InstallService, True means only that the
            ' process started.
            Dim Process = System.Diagnostics.Process.Start(Apppath + "\FendeZa2.exe", "-u")
            If IsNothing(Process) = False Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function checkDotNetVersion(ByVal Version As String) As String
        Dim KeyStrings As String()
        Try
            Dim netKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\NET Framework Setup\\NDP")
            KeyStrings = netKey.GetSubKeyNames()
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Collects .NET Framework versions from the registry. Each "v"-prefixed subkey under NDP
    ''' supplies its own Version value or, when that is empty, the Version of its Full subkey. For
    ''' example, v4 with no Version but a v4\Full that holds one adds the Full value.
    ''' </summary>
    Public Function getDotNetFrameWorkVersions() As List(Of String)
        Dim ReturnList As New List(Of String)
        Try
            Dim KeyStrings As String()
            Dim netKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\NET Framework Setup\\NDP")
            KeyStrings = netKey.GetSubKeyNames()

            If IsNothing(KeyStrings) = False Then
                For I As Integer = 0 To KeyStrings.Length - 1
                    If KeyStrings(I).StartsWith("v") Then
                        Dim SubKeyName As String = KeyStrings(I)
                        Dim Childkey As RegistryKey = netKey.OpenSubKey(SubKeyName)
                        Dim VersionNumber As String
                        VersionNumber = TryCast(Childkey.GetValue("Version", Nothing), String)

                        If String.IsNullOrEmpty(VersionNumber) = True Then
                            Dim ChildKeyNames As String() = Childkey.GetSubKeyNames
                            If IsNothing(ChildKeyNames) = False Then
                                For X As Integer = 0 To ChildKeyNames.Length - 1
                                    If ChildKeyNames(X) = "Full" Then
                                        Dim FullKey As RegistryKey = Childkey.OpenSubKey(ChildKeyNames(X))
                                        If IsNothing(FullKey) = False Then
                                            ReturnList.Add(CStr(FullKey.GetValue("Version")))
                                        End If
                                    End If

                                Next
                            End If
                        Else
                            ReturnList.Add(VersionNumber)
                        End If

                    End If
                Next
            End If
            Return ReturnList
        Catch ex As Exception

        End Try
    End Function


    Private Sub UpdateLabelStatus(ByVal Message As String)
        Try

            ' Called from the install thread, the helper re-invokes itself through the delegate on
            ' the label's thread, where InvokeRequired is False and the text is set directly.
            If Me.lblStatus.InvokeRequired Then
                Dim D As New UpdateLabelStatusDelegate(AddressOf UpdateLabelStatus)
                Me.lblStatus.Invoke(D, New Object() {Message})
            Else
                Me.lblStatus.Text = Message
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub UpdateButtonStatusText(Message As String, Enabled As Boolean)
        Try

            ' Uses the same marshalling as UpdateLabelStatus to set the caption and the enabled
            ' state in one call on the UI thread.
            If Me.cmdSaveAndRestart.InvokeRequired Then
                Dim D As New UpdateButtonLabelStatusDelegate(AddressOf UpdateButtonStatusText)
                Me.cmdSaveAndRestart.Invoke(D, New Object() {Message, Enabled})
            Else
                Me.cmdSaveAndRestart.Text = Message
                Me.cmdSaveAndRestart.Enabled = Enabled
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub UpdateButtonState(Enabled As Boolean)
        Try

            ' Uses the same marshalling for the enabled state alone, for callers that must leave
            ' the caption unchanged.
            If Me.cmdSaveAndRestart.InvokeRequired Then
                Dim D As New UpdateButtonStateDelegate(AddressOf UpdateButtonState)
                Me.cmdSaveAndRestart.Invoke(D, New Object() {Enabled})
            Else
                Me.cmdSaveAndRestart.Enabled = Enabled
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub Form1_BackgroundImageChanged(sender As Object, e As EventArgs) Handles Me.BackgroundImageChanged

    End Sub

End Class
