Imports System.IO
Imports System.ServiceProcess
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports Xunit

''' <summary>
''' Form1 as the program opens it: shown in a folder of its own (its working folder), with the
''' stand-in service manager in a folder of its own. Run under Xvfb with MONO_IOMAP=all.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    ' The programs' shared folder, where FendeZa2.exe is built (test/bin/Debug/net48 is five levels down).
    Private Shared ReadOnly ProgramsFolder As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../bin"))

    Private Folder As String
    Private Opened As New List(Of Form)

    ' Each test: a working folder of its own, and a stand-in service manager of its own inside it.
    Public Sub New()
        Folder = Path.Combine(Path.GetTempPath(), "brividor-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(Folder, "services"))
        Environment.SetEnvironmentVariable("STANDIN_SERVICES", Path.Combine(Folder, "services"))
        Environment.CurrentDirectory = Folder
    End Sub

    Private Function Open() As BriviDor.Form1
        Dim F As New BriviDor.Form1
        Opened.Add(F)
        F.Show()
        Application.DoEvents()
        Return F
    End Function

    ' Closes what a test left open and stops the agent when a test left it running.
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each F As Form In Opened
            F.Dispose()
        Next
        Try
            Dim Service As New ServiceController("NSWinAgent")
            If Service.Status = ServiceControllerStatus.Running Then Service.Stop()
            WaitFor(Function() Service.Status = ServiceControllerStatus.Stopped, 30)
        Catch ex As InvalidOperationException
        End Try
        Directory.Delete(Folder, True)
    End Sub

    Private Function Field(Of T As Control)(F As Form, Name As String) As T
        Return CType(F.Controls.Find(Name, True)(0), T)
    End Function

    Private Sub WaitFor(Condition As Func(Of Boolean), Seconds As Integer)
        Dim Until As DateTime = DateTime.Now.AddSeconds(Seconds)
        While Not Condition() AndAlso DateTime.Now < Until
            Application.DoEvents()
            Threading.Thread.Sleep(100)
        End While
    End Sub

    Private Function ReadConfig() As BriviDor.agenconfigurationClass
        Using S As New FileStream(Path.Combine(Folder, "agentconfiguration.xml"), FileMode.Open)
            Return CType(New XmlSerializer(GetType(BriviDor.agenconfigurationClass)).Deserialize(S), BriviDor.agenconfigurationClass)
        End Using
    End Function

    Private Sub WriteConfig(Config As BriviDor.agenconfigurationClass)
        Using S As New FileStream(Path.Combine(Folder, "agentconfiguration.xml"), FileMode.Create)
            Call New XmlSerializer(GetType(BriviDor.agenconfigurationClass)).Serialize(S, Config)
        End Using
    End Sub

    Private Function Sample() As BriviDor.agenconfigurationClass
        Return New BriviDor.agenconfigurationClass With {.DeviceID = "agent-7", .AgentIP = "127.0.0.1", .ManagementServer = "localhost",
            .ConnectionTimeout = 20, .ReconnectTime = 60, .CollectEventlog = False, .CollectMonitors = True, .CollectServices = False,
            .AgentUpdateURL = "http://localhost:8080/update/"}
    End Function

    ' FendeZa2.exe as installed beside BriviDor: the program with the libraries of the programs' folder.
    Private Sub PlaceAgent()
        For Each Name As String In Directory.GetFiles(ProgramsFolder)
            If Name.EndsWith(".dll") OrElse Path.GetFileName(Name).StartsWith("FendeZa2.exe") Then
                File.Copy(Name, Path.Combine(Folder, Path.GetFileName(Name)))
            End If
        Next
    End Sub

    ' Registers NSWinAgent, stopped, as a service installer does.
    Private Sub RegisterAgent()
        Dim Context As New System.Configuration.Install.InstallContext()
        Context.Parameters("assemblypath") = Path.Combine(Folder, "FendeZa2.exe")
        Dim Installer As New ServiceInstaller With {.ServiceName = "NSWinAgent", .Context = Context}
        Installer.Install(New Collections.Hashtable())
    End Sub

    <Fact>
    Public Sub B1_FirstStartSavesDefaultsAndLaterStartsShowTheFile()
        Dim F As BriviDor.Form1 = Open()
        Dim Saved As BriviDor.agenconfigurationClass = ReadConfig()
        Assert.True(Saved.CollectEventlog AndAlso Saved.CollectMonitors AndAlso Saved.CollectServices)
        Assert.Equal(10, Saved.ConnectionTimeout)
        Assert.Equal(Saved.ManagementServer, Field(Of TextBox)(F, "txtManagementServer").Text)
        Assert.True(Field(Of CheckBox)(F, "chkEventlogMonitoring").Checked)
        Assert.Equal("Install Service", Field(Of Button)(F, "cmdSaveAndRestart").Text)

        WriteConfig(Sample())
        F = Open()
        Assert.Equal("agent-7", Field(Of TextBox)(F, "txtAgentID").Text)
        Assert.Equal("localhost", Field(Of TextBox)(F, "txtManagementServer").Text)
        Assert.Equal("http://localhost:8080/update/", Field(Of TextBox)(F, "txtAgentUpdateURL").Text)
        Assert.False(Field(Of CheckBox)(F, "chkEventlogMonitoring").Checked)
        Assert.True(Field(Of CheckBox)(F, "chkMonitors").Checked)
        Assert.Equal(20D, Field(Of NumericUpDown)(F, "NumericConnectoinTimeout").Value)
        Assert.Equal(60D, Field(Of NumericUpDown)(F, "NumericReconnectTimer").Value)
        Assert.False(F.ChangedSettings)

        ' An agent address that is not IPv4 leaves the octet boxes, and the rest is still shown.
        Dim IPv6 As BriviDor.agenconfigurationClass = Sample()
        IPv6.AgentIP = "fe80::1"
        WriteConfig(IPv6)
        F = Open()
        Assert.Equal("localhost", Field(Of TextBox)(F, "txtManagementServer").Text)
        Assert.Equal("http://localhost:8080/update/", Field(Of TextBox)(F, "txtAgentUpdateURL").Text)
        Assert.Equal("Install Service", Field(Of Button)(F, "cmdSaveAndRestart").Text)
    End Sub

    <Fact>
    Public Sub B2_InstallServiceRunsFendeZa2AndReportsTheServiceInstalled()
        PlaceAgent()
        Dim F As BriviDor.Form1 = Open()
        Dim Button As Button = Field(Of Button)(F, "cmdSaveAndRestart")
        Field(Of TextBox)(F, "txtAgentID").Text = "agent-b2"
        Button.PerformClick()
        WaitFor(Function() Button.Text = "Save And Restart", 30)
        Assert.Equal("Save And Restart", Button.Text)
        Assert.Equal("Succesfully installed Service", Field(Of Label)(F, "lblStatus").Text)
        Assert.True(F.ServiceInstalled)
        Assert.Equal("agent-b2", ReadConfig().DeviceID)
    End Sub

    <Fact>
    Public Sub B3_SaveAndRestartSavesTheFieldsAndRestartsTheService()
        PlaceAgent()
        WriteConfig(Sample())
        Process.Start("mono", "FendeZa2.exe -i").WaitForExit()
        Dim Service As New ServiceController("NSWinAgent")
        Service.Start()
        WaitFor(Function() Service.Status = ServiceControllerStatus.Running, 30)
        Dim F As BriviDor.Form1 = Open()
        Assert.Equal("Service Running", Field(Of Label)(F, "lblStatus").Text)
        Field(Of TextBox)(F, "txtAgentID").Text = "agent-b3"
        Field(Of Button)(F, "cmdSaveAndRestart").PerformClick()
        Assert.Equal("Service restarted succesfully (Service Running", Field(Of Label)(F, "lblStatus").Text)
        Assert.Equal("agent-b3", ReadConfig().DeviceID)
        Assert.Equal("localhost", ReadConfig().ManagementServer)
    End Sub

    ' Clicks Close and answers the box that opens with Reply; gives the box's caption, or Nothing when none opened.
    Private Function CloseAnswering(F As Form, Reply As String) As String
        Dim Caption As String = Nothing
        Dim Ticker As New Timer With {.Interval = 200}
        AddHandler Ticker.Tick, Sub()
                                    For Each Box As Form In Application.OpenForms
                                        If Box.Modal Then
                                            Ticker.Stop()
                                            Caption = Box.Text
                                            For Each Answer As Button In Box.Controls.OfType(Of Button)()
                                                If Answer.Text.Replace("&", "") = Reply Then Answer.PerformClick()
                                            Next
                                            Exit For
                                        End If
                                    Next
                                End Sub
        Ticker.Start()
        Field(Of Button)(F, "Button1").PerformClick()
        Ticker.Stop()
        Application.DoEvents()
        Return Caption
    End Function

    <Fact>
    Public Sub B4_CloseAsksFirstOnlyAfterACheckboxChanged()
        Dim F As BriviDor.Form1 = Open()
        Assert.Null(CloseAnswering(F, "Yes"))
        Assert.True(F.IsDisposed)

        F = Open()
        Field(Of CheckBox)(F, "chkMonitors").Checked = False
        Assert.Equal("Configuration Change", CloseAnswering(F, "No"))
        Assert.False(F.IsDisposed)
        Assert.Equal("Configuration Change", CloseAnswering(F, "Yes"))
        Assert.True(F.IsDisposed)
    End Sub

    <Fact>
    Public Sub B5_IPAddressControlShowsAndGivesTheAgentIP()
        WriteConfig(Sample())
        Dim F As BriviDor.Form1 = Open()
        Dim IP As EvteLinIPAddressControl.EvteLinIPAddressControl = Field(Of EvteLinIPAddressControl.EvteLinIPAddressControl)(F, "IPAgent")
        Dim Octets As TextBox() = IP.Controls.OfType(Of TextBox)().ToArray()
        Assert.Equal({"127", "0", "0", "1"}, Octets.Select(Function(O) O.Text).ToArray())
        Octets(3).Text = "2"
        Assert.Equal("127.0.0.2", IP.getIPAddress)
    End Sub

    <Fact>
    Public Sub UnreadableFileIsOverwrittenWithDefaultsAndTheFieldsAreLeft()
        File.WriteAllText(Path.Combine(Folder, "agentconfiguration.xml"), "not a configuration")
        Dim F As BriviDor.Form1 = Open()
        Assert.True(ReadConfig().CollectEventlog)
        Assert.Equal("", Field(Of TextBox)(F, "txtManagementServer").Text)
        Assert.False(Field(Of CheckBox)(F, "chkEventlogMonitoring").Checked)
        Assert.Equal("Install Service", Field(Of Button)(F, "cmdSaveAndRestart").Text)
    End Sub

    <Fact>
    Public Sub ServiceStateTexts()
        RegisterAgent()
        Dim F As BriviDor.Form1 = Open()
        Assert.True(F.ServiceInstalled)
        Assert.Equal("Service Stopped", Field(Of Label)(F, "lblStatus").Text)
        Assert.Equal("Save and restart", Field(Of Button)(F, "cmdSaveAndRestart").Text)
        Assert.Equal("Service not Installed", F.CheckService("NoSuchAgent"))
    End Sub

    <Fact>
    Public Sub StartServiceGivesUpOnAServiceThatNeverRuns()
        ' NSWinAgent registered where no program is, so its start never gets past Start Pending.
        RegisterAgent()
        Dim F As BriviDor.Form1 = Open()
        Dim Started As Boolean = True
        Dim Start As New Threading.Thread(Sub() Started = F.StartService("NSWinAgent")) With {.IsBackground = True}
        Start.Start()
        Assert.True(Start.Join(60000))
        Assert.False(Started)
        Call New ServiceInstaller With {.ServiceName = "NSWinAgent"}.Uninstall(Nothing)
    End Sub

    <Fact>
    Public Sub FailedSaveIsReportedAndCloseStillAsks()
        RegisterAgent()
        Directory.CreateDirectory(Path.Combine(Folder, "agentconfiguration.xml"))
        Dim F As BriviDor.Form1 = Open()
        Field(Of CheckBox)(F, "chkMonitors").Checked = False
        Field(Of Button)(F, "cmdSaveAndRestart").PerformClick()
        Assert.Equal("Failed to save configuration", Field(Of Label)(F, "lblStatus").Text)
        Assert.True(Field(Of Button)(F, "cmdSaveAndRestart").Enabled)
        Assert.True(F.ChangedSettings)
        Assert.Equal(ServiceControllerStatus.Stopped, New ServiceController("NSWinAgent").Status)
    End Sub

End Class
