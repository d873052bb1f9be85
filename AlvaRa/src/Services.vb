' Starts the agent's background work. StartAgentServices first initialises the local WMI instance,
' then the monitor timer, then the service timer, in that order.
Imports System
Imports System.Xml.Serialization
Imports System.Xml.XPath
Imports System.Data.SqlClient
Imports System.Net.Sockets
Imports System.ServiceModel
Imports System.ServiceModel.Description

Imports FGGeneral
Imports FGGeneral.MODB
Imports FGGeneral.mdGeneralFunctions
Imports FGGeneral.mdSNMP
Public Class ServicesClass

End Class

Public Class StartThreadClass
    Public isRunning As Boolean

    Public Sub StartAgentServices()
        WMI.InitLocalWMIInstance()
        WMI.InitMonitorTimer()
        WMI.InitServiceTimer()
    End Sub
End Class
