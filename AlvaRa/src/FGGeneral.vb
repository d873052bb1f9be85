''' <summary>
''' The monitor, data and helper types that the agent shares with the management server. They
''' travel over WCF as plain public fields.
''' </summary>
Namespace Global.FGGeneral

    Public Enum MonitorStatus
        ' A new configuration's status, e.g. the null process sample of SaveMonitorNullDataFromAgent;
        ' WCF refuses to send an enum value that has no member.
        Unknown = 0
        OK = 1
        Offline = 2
    End Enum

    Public Enum MonitorType
        FG_Custom
        FG_DriveSpaceMax
        FG_ProcessMemory
        FG_ProcessCount
        FG_CPUStatus
        FG_VirtualMemory
        FG_VirtualServer
        FG_VirtualServices
        FG_HTTP
        FG_FTP
        FG_LDAP
        FG_TCP_Connect
        FG_PingICMP
        FG_FileCount
        FG_LastModified
        FG_HTTPS
        FG_HTTPS_Certificate
        FG_CommandlineMonitor
        FG_DHCPUsage
        FG_DHCPFailoverStatus
        PowerShell_Windows_DHCP_Active_Scope
    End Enum

    Public Enum MonitorAgentType
        WMIAgent
        NetworkAgent
        PowerShellAgent
        PowerShellRemote
    End Enum

    Public Enum SNMP_InterfaceType
        NodeControlled
    End Enum

    Public Class SNMPMonitorConfiguration
        Public MonitorID As Integer
        ' The monitored device's IPv4 address as a number, as INET_ATON gives it.
        Public Device As Long
        Public Description As String
        Public OID As String
        Public WQL As String
        Public Active As Boolean
        Public RunFirstTime As Boolean
        Public MonType As MonitorType
        Public MonAgentType As MonitorAgentType
        Public Status As MonitorStatus
        Public StatusText As String
        Public MonitorUTCTime As Long
        Public LastValue As Double
        Public LastTextValue As String
        Public OldCounterStrValue As String
        Public ResponseTime As Integer
        Public DataBuckets As New List(Of DataBucket)
        Public ProcessMonitorData As WMI_ProcessData
    End Class

    Public Class SnmpMonitorList
        Inherits List(Of SNMPMonitorConfiguration)
    End Class

    ''' <summary>
    ''' One reading of a monitor. Value holds an ArrayList of figures or a result text.
    ''' </summary>
    Public Class SNMP_Data
        Public OID As String
        Public Status As Boolean
        Public StatusText As String
        Public Value As Object
        Public ResponseTime As Integer
    End Class

    Public Class SNMP_InterfaceTraffic
        Public InterfaceID As Integer
        Public InterfaceName As String
        Public InterfaceType As SNMP_InterfaceType
        Public CollectStats As Boolean
    End Class

    Public Class WMI_ProcessData
        Public ProcessMonitorID As Integer
        Public ProcessID As Integer
        Public ProcessRunning As Boolean
        Public RunFirstTime As Boolean
        Public CPUPercent As Double
        Public CPUTime As Double
        Public Timestamp_Sys100NS As Double
        Public Loss As Integer
        Public MemUsage As Long
        Public MemUsagePercent As Double
        Public PageFileUsage As Long
        Public PageFileUsagePercent As Double
        Public TotalMemory As Long
        Public VirtualMemUsage As Long
        Public VirtualMemUsagePercent As Double
        Public ResponseTime As Integer
    End Class

    Public Class DataBucket
        Public Key As String
        Public Description As String
        Public Legend As String
        Public TextVal As String
        Public MonType As MonitorType
        Public Val As Double
        Public DateTimeUTC As Long
    End Class

    Public Class ActionResult
        Public Status As Boolean
        Public DataString As New List(Of String)
    End Class

    Public Class WindowsServiceInfo
        Public Name As String
        Public DisplayName As String
        Public State As String
        Public StartMode As String
        Public ResponseTime As Long
    End Class

    Public Class DeviceCredential
        Public Domain As String
        Public Username As String
        Public Password As String
    End Class

    Public Class DataSetData
        Public Data As DataSet
        Public Status As Boolean
        Public StatusText As String
        Public QueryTimeElapsed As Long
    End Class

    ''' <summary>
    ''' One event-log record, as read from Win32_NTLogEvent.
    ''' </summary>
    Public Class DbQueueData
        Public LogFile As String
        Public RecordNumber As Long
        Public EventCode As Integer
        Public EventType As String
        Public SourceName As String
        Public Message As String
        Public ComputerName As String
        Public TimeGenerated As Long
    End Class

    Public Module mdSyslogFunctions

        Public Function ConvertPasswordToSecureString(ByVal Password As String) As System.Security.SecureString
            Dim SecurePassword As New System.Security.SecureString
            If Not IsNothing(Password) Then
                For Each C As Char In Password
                    SecurePassword.AppendChar(C)
                Next
            End If
            Return SecurePassword
        End Function

        ''' <summary>
        ''' "10.0.0.1" gives 167772161. Anything that is not a dotted IPv4 address gives 0.
        ''' </summary>
        Public Function INET_ATON(ByVal IPAddress As String) As Long
            Try
                Dim Parts As String() = Split(IPAddress, ".")
                If Parts.Length <> 4 Then Return 0
                Return CLng(Byte.Parse(Parts(0))) * 16777216 + CLng(Byte.Parse(Parts(1))) * 65536 + CLng(Byte.Parse(Parts(2))) * 256 + CLng(Byte.Parse(Parts(3)))
            Catch ex As Exception
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' A byte count in the largest unit that keeps it at 1 or more, e.g. 107374182400 gives
        ''' "100.00 GB".
        ''' </summary>
        Public Function CalcBytesShortSizeDescr(ByVal Bytes As Long) As String
            Dim Units As String() = {"Bytes", "KB", "MB", "GB", "TB", "PB"}
            Dim Size As Double = Bytes
            Dim UnitIndex As Integer = 0
            While Math.Abs(Size) >= 1024 And UnitIndex < Units.Length - 1
                Size = Size / 1024
                UnitIndex += 1
            End While
            Return Size.ToString("0.00") & " " & Units(UnitIndex)
        End Function

        ''' <summary>
        ''' The bucket with this key, or Nothing when the list holds none.
        ''' </summary>
        Public Function DataBucketKeyExist(ByVal Buckets As List(Of DataBucket), ByVal Key As String) As DataBucket
            For Each Bucket As DataBucket In Buckets
                If Bucket.Key = Key Then Return Bucket
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' 850 gives "850 ms", 1500 gives "1.50 sec", 125000 gives "2 min 5 sec".
        ''' </summary>
        Public Function getPrettyTimeFromMilliSeconds(ByVal MilliSeconds As Integer) As String
            If MilliSeconds < 1000 Then
                Return MilliSeconds & " ms"
            ElseIf MilliSeconds < 60000 Then
                Return (MilliSeconds / 1000).ToString("0.00") & " sec"
            Else
                Return (MilliSeconds \ 60000) & " min " & ((MilliSeconds Mod 60000) \ 1000) & " sec"
            End If
        End Function

    End Module

End Namespace
