''' <summary>
''' Runs a command line monitor's command on its own thread and raises CommandLineOutput when it
''' ends: Value "Success" for exit code 0, else "Failed", with the command's output and its
''' response time. Status is False when the command could not run or did not end in time.
''' </summary>
Public Class CommandLineMonitorClass

    Public Event CommandLineOutput(ByVal MonitorData As FGGeneral.SNMP_Data, ByVal ProcessOutput As String, ByVal SnmpConf As FGGeneral.SNMPMonitorConfiguration, ByVal Stattime As Long)

    Private CommandLine As String
    Private Timeout As Integer
    Private Monitor As FGGeneral.SNMPMonitorConfiguration
    Private StatTime As Long

    ''' <summary>
    ''' Timeout is in milliseconds.
    ''' </summary>
    Public Sub New(ByVal CommandLine As String, ByVal Timeout As Integer, ByVal monitor As FGGeneral.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Me.CommandLine = CommandLine
        Me.Timeout = Timeout
        Me.Monitor = monitor
        Me.StatTime = StatTime
    End Sub

    Public Sub StartProcess()
        Dim Worker As New Threading.Thread(AddressOf RunProcess)
        Worker.IsBackground = True
        Worker.Start()
    End Sub

    Private Sub RunProcess()
        Dim MonitorData As New FGGeneral.SNMP_Data
        Dim ProcessOutput As String
        Dim aTimer As Stopwatch = Stopwatch.StartNew
        MonitorData.OID = CommandLine
        Try
            ' The command line goes through the system's shell: cmd.exe on Windows, /bin/sh elsewhere.
            Dim Info As ProcessStartInfo = If(Environment.OSVersion.Platform = PlatformID.Unix, New ProcessStartInfo("/bin/sh", "-c '" & CommandLine.Replace("'", "'\''") & "'"), New ProcessStartInfo("cmd.exe", "/c " & CommandLine))
            Info.UseShellExecute = False
            Info.CreateNoWindow = True
            Info.RedirectStandardOutput = True
            Info.RedirectStandardError = True
            Using Proc As Process = Process.Start(Info)
                Dim Output As Threading.Tasks.Task(Of String) = Proc.StandardOutput.ReadToEndAsync
                Dim Errors As Threading.Tasks.Task(Of String) = Proc.StandardError.ReadToEndAsync
                If Proc.WaitForExit(Timeout) Then
                    Proc.WaitForExit()
                    MonitorData.Status = True
                    MonitorData.Value = If(Proc.ExitCode = 0, "Success", "Failed")
                    ProcessOutput = (Output.Result & Errors.Result).TrimEnd
                Else
                    Proc.Kill()
                    MonitorData.Status = False
                    ProcessOutput = "Command did not end within " & FGGeneral.mdSyslogFunctions.getPrettyTimeFromMilliSeconds(Timeout)
                End If
            End Using
        Catch ex As Exception
            MonitorData.Status = False
            ProcessOutput = ex.Message
        End Try
        MonitorData.ResponseTime = aTimer.ElapsedMilliseconds
        MonitorData.StatusText = ProcessOutput
        RaiseEvent CommandLineOutput(MonitorData, ProcessOutput, Monitor, StatTime)
    End Sub

End Class
