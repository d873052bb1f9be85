Imports System.ServiceModel
Imports FGGeneral

''' <summary>
''' The management server's service contract, as the agent calls it through wcfClient.nsClient
''' and wcfClient.mgr.
''' </summary>
<ServiceContract()> Public Interface IAgentService

    <OperationContract()> Function AgentGetServerTime() As DateTime
    <OperationContract()> Sub AgentImAlive(ByVal DeviceID As String, ByVal AgentIP As String)
    <OperationContract()> Sub AgentSendResponseTime(ByVal DeviceID As String, ByVal AgentIP As String, ByVal ResponseTime As Integer)
    <OperationContract()> Function Agent_getAllLoadedMonitors(ByVal DeviceID As String, ByVal AgentIP As String) As SnmpMonitorList
    <OperationContract()> Function Agent_getAllLoadedInterfaces(ByVal DeviceID As String, ByVal AgentIP As String) As List(Of SNMP_InterfaceTraffic)
    <OperationContract()> Sub Agent_UpdateMonitorStatus(ByVal DeviceID As String, ByVal AgentIP As String, ByVal Monitor As SNMPMonitorConfiguration)
    <OperationContract()> Sub Agent_AddMonitorData(ByVal DeviceID As String, ByVal Device As Long, ByVal UTCTime As Long, ByVal MonitorID As Integer, ByVal Value As Double, ByVal Text As String, ByVal Loss As Integer, ByVal ResponseTime As Integer)
    <OperationContract()> Sub Agent_AddMonitorData2(ByVal StatTime As Long, ByVal DeviceID As String, ByVal IP As Long, ByVal Monitor As SNMPMonitorConfiguration, ByVal Value As Double, ByVal Text As String, ByVal Loss As Integer, ByVal ResponseTime As Integer)
    <OperationContract()> Sub Agent_WriteDataDeviceStorageUsageStatisticsToDB2(ByVal StatTime As Long, ByVal DeviceID As String, ByVal IP As Long, ByVal Monitor As SNMPMonitorConfiguration, ByVal Total As Long, ByVal Used As Long, ByVal Free As Long, ByVal UsedPercent As Long, ByVal FreePercent As Long, ByVal Loss As Integer)
    <OperationContract()> Sub Agent_WriteDataDeviceCPUPercentStatisticsToDB2(ByVal StatTime As Long, ByVal DeviceID As String, ByVal IP As Long, ByVal Monitor As SNMPMonitorConfiguration, ByVal CPUPercent As Integer)
    <OperationContract()> Sub Agent_WriteDataDeviceMemUsageStatisticsToDB2(ByVal StatTime As Long, ByVal DeviceID As String, ByVal IP As Long, ByVal Monitor As SNMPMonitorConfiguration, ByVal Used As Long, ByVal Free As Long, ByVal Loss As Integer)
    <OperationContract()> Sub Agent_WriteDataDeviceVirtualMemUsageStatisticsToDB2(ByVal StatTime As Long, ByVal DeviceID As String, ByVal IP As Long, ByVal Monitor As SNMPMonitorConfiguration, ByVal Used As Long, ByVal Free As Long, ByVal Loss As Integer)
    <OperationContract()> Sub Agent_SendWindowsServiceInfo(ByVal DeviceID As String, ByVal AgentIP As String, ByVal Services As List(Of WindowsServiceInfo))
    <OperationContract()> Sub Agent_SendSystemUptime(ByVal DeviceID As String, ByVal AgentIP As String, ByVal Uptime As Long)
    <OperationContract(IsOneWay:=True)> Sub AgentSendEventDbQueueOneWay(ByVal DeviceID As String, ByVal AgentIP As String, ByVal EventLog As DbQueueData)
    <OperationContract()> Sub Agent_AddMonitorProcessData(ByVal DeviceID As String, ByVal AgentIP As String, ByVal Monitor As SNMPMonitorConfiguration)
    <OperationContract()> Sub Agent_SendInterfaceCounters(ByVal DeviceID As String, ByVal MonitorTime As DateTime, ByVal ipaddress As String, ByVal Ifinterface As Integer, ByVal Timestamp_Sys100NS As Double, ByVal Timestamp_PerfTime As Double,
                                                          ByVal Frequency_PerfTime As Double, ByVal Frequency_Sys100NS As Double, ByVal IfInOctets As Double, ByVal NodeIfOutOctets As Double, ByVal NodeIfInUcastPkts As Double, ByVal NodeIfInNUcastPkts As Double,
                                                          ByVal NodeIfInDiscards As Double, ByVal NodeIfInErrors As Double, ByVal NodeIfInUnknownProtos As Double, ByVal NodeIfOutUcastPkts As Double, ByVal NodeIfOutNUcastPkts As Double, ByVal NodeIfOutDiscards As Double, ByVal NodeIfOutErrors As Double, ByVal NodeIfOutQlen As Double,
                                                          ByVal Failed As Boolean, ByVal NodeAdminStatus As Integer, ByVal NodeOperStatus As Integer, ByVal NodeLastChange As Integer, ByVal StatusText As String, ByVal Speed As Double,
                                                          ByVal InterfaceType As Integer)
    <OperationContract()> Sub AgentPerfCPU(ByVal DeviceID As String, ByVal AgentIP As String, ByVal StatTime As Long, ByVal CPU As Integer)
    <OperationContract()> Sub AgentPerfMemory(ByVal DeviceID As String, ByVal AgentIP As String, ByVal StatTime As Long, ByVal Used As Long, ByVal Free As Long)

End Interface
