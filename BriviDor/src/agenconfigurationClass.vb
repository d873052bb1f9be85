''' <summary>
''' Bare holder of agent settings in public fields; nothing sets defaults, so unassigned fields stay
''' Nothing, 0 or False.
''' </summary>
Public Class agenconfigurationClass

    Public DeviceID As String
    Public ManagementServer As String
    Public AgentIP As String
    Public ConnectionTimeout As Integer
    Public ReconnectTime As Integer
    Public CollectEventlog As Boolean
    Public CollectServices As Boolean
    Public CollectMonitors As Boolean
    Public AgentUpdateURL As String

End Class
