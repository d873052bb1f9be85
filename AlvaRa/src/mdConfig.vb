''' <summary>
''' The agent's settings and its debug event log. The settings are the agenconfigurationClass that
''' BriviDor writes to agentconfiguration.xml in the folder the programs are installed in.
''' </summary>
Public Module mdConfig

    Public AgentConfiguration As New agenconfigurationClass
    ''' <summary>
    ''' The Application log, written under the source NSWinAgent. Set by initDebugEventlog.
    ''' </summary>
    Public DebugEventlog As EventLog

    ''' <summary>
    ''' Reads agentconfiguration.xml from the folder of FendeZa2.exe. A missing or unreadable file
    ''' leaves AgentConfiguration as it was and returns False.
    ''' </summary>
    Public Function LoadAgentConfiguration() As Boolean
        Try
            Dim ConfigFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(mdConfig).Assembly.Location), "agentconfiguration.xml")
            Using TextReader As New IO.FileStream(ConfigFile, IO.FileMode.Open, IO.FileAccess.Read)
                Dim AgentXMLSerialize As New Xml.Serialization.XmlSerializer(GetType(agenconfigurationClass))
                AgentConfiguration = CType(AgentXMLSerialize.Deserialize(TextReader), agenconfigurationClass)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The source is registered with the Application log on its first entry when it does not exist.
    ''' </summary>
    Public Sub initDebugEventlog()
        DebugEventlog = New EventLog("Application", ".", "NSWinAgent")
    End Sub

    ''' <summary>
    ''' A local time as seconds since 1 January 1970 UTC.
    ''' </summary>
    Public Function DateTimeToUtc(ByVal LocalTime As Date) As Long
        Return CLng(Math.Floor((LocalTime.ToUniversalTime() - New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds))
    End Function

    ''' <summary>
    ''' The same number from a date's parts and its time as Date.ToLongTimeString gives it.
    ''' </summary>
    Public Function DateToUtc(ByVal Month As Integer, ByVal Day As Integer, ByVal LongTimeString As String, ByVal Year As Integer) As Long
        Return DateTimeToUtc(New Date(Year, Month, Day).Add(Date.Parse(LongTimeString).TimeOfDay))
    End Function

End Module

''' <summary>
''' Event IDs of the debug event log entries.
''' </summary>
Public Enum EventLogID
    Information = 1000
    Agent_Register_In = 1001
    WMI_Core_init = 1002
    WMI_Service_Init = 1003
    WMI_Monitor_Init = 1004
    WMI_Monitor_Fault = 1005
    WMI_MonitorWMI_Fault = 1006
    WMI_LocalCPUMem_Fault = 1007
End Enum
