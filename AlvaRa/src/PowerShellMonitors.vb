' Builds and runs Windows DHCP server checks through PowerShell. Discovery lists the DHCPv4 scopes
' and makes one monitor configuration for each active scope, storing the scope ID in the OID
' field. The usage and failover getters later read that OID and return their results as an
' SNMP_Data record. The discovery and getter functions use the local query helper. QueryPowerShell
' and QueryPowerShellOutString open a remote WSMan runspace with credentials and return either the
' raw objects or formatted text.
Imports System.Collections.ObjectModel
Imports System.DirectoryServices
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports FGGeneral
Imports FGGeneral.MODB
Imports FGGeneral.mdGeneralFunctions
Imports FGGeneral.mdSNMP
Imports FGGeneral.mdSyslogFunctions

Imports AlvaRa.WMI

Module PowerShellMonitors
    ''' <summary>
    ''' Returns one monitor per scope whose State reads "Active". It returns an empty list when the
    ''' query throws or yields Nothing.
    ''' </summary>
    Function DiscoverHostResoucesPowerShellWindowsDHCP() As List(Of SNMPMonitorConfiguration)
        Dim List As New List(Of SNMPMonitorConfiguration)
        Dim SNMPMon As SNMPMonitorConfiguration
        Dim PowerShellResult As Collection(Of PSObject)

        Try

            Try
                ' A failure here leaves PowerShellResult as Nothing, so the function falls through
                ' to returning the empty list instead of failing.
                PowerShellResult = QueryPowerShellLocal("Get-DhcpServerv4Scope | select State, ScopeID, Name, Description", Nothing, "Default")
            Catch ex As Exception
                'Do Nothing - Error
            End Try

            If IsNothing(PowerShellResult) = False Then

                For Each item As PSObject In PowerShellResult

                    ' A property with no value throws here. The outer Catch then returns the
                    ' monitors collected from the earlier items.
                    Dim P_State As String = item.Properties("State").Value.ToString

                    If P_State = "Active" Then
                        ' We should add a Monitor entry :
                        SNMPMon = New SNMPMonitorConfiguration
                        SNMPMon.MonAgentType = MonitorAgentType.PowerShellRemote
                        SNMPMon.MonType = MonitorType.PowerShell_Windows_DHCP_Active_Scope

                        ' The scope ID goes into OID because getDHCPUsage_PowerShell reads it back
                        ' from there as the -scopeid argument.
                        SNMPMon.OID = item.Properties("ScopeID").Value.ToString
                        SNMPMon.Description = "DHCP Scope - " & item.Properties("ScopeID").Value.ToString & " - " & item.Properties("Name").Value.ToString
                        SNMPMon.Active = True

                        List.Add(SNMPMon)
                    Else
                        'skip it not active
                    End If

                Next

                Return List
            Else
                ' Skip : nothing found
                Return List
            End If


        Catch ex As Exception
            Return List
        Finally
            ' The return value has already been evaluated when Finally runs, so clearing these
            ' locals does not affect what the caller receives.
            List = Nothing
            SNMPMon = Nothing
            PowerShellResult = Nothing

        End Try
    End Function
    ''' <summary>
    ''' Fetches in-use and free address counts for the scope held in SNMPMon.OID. On failure it
    ''' returns Status False with the error text.
    ''' </summary>
    Function getDHCPUsage_PowerShell(ByVal SNMPMon As SNMPMonitorConfiguration) As SNMP_Data
        Dim result As New SNMP_Data
        Dim PowerShellResult As Collection(Of PSObject)
        Dim Data As New ArrayList
        Dim errormsg As String

        Try
            Try
                ' Quote the scope id so it is passed as a literal value :
                Dim ScopeID As String = SNMPMon.OID
                ' PowerShell treats the straight and curly single quotes as quote characters and
                ' reads a doubled one as a literal. Each one is therefore doubled, so O'Brien
                ' becomes O''Brien and stays inside the quoted argument.
                If IsNothing(ScopeID) = False Then ScopeID = Regex.Replace(ScopeID, "['‘’‚‛]", "$0$0")
                PowerShellResult = QueryPowerShellLocal("Get-DhcpServerv4ScopeStatistics -scopeid '" & ScopeID & "' | select free, inuse", Nothing, "Default")
            Catch ex As Exception
                errormsg = ex.Message.ToString
                result.OID = SNMPMon.OID
                result.Status = False
                result.StatusText = errormsg
                Return result
            End Try

            ' An empty collection is handled the same as Nothing and reported as "No DHCP Data
            ' found".
            If IsNothing(PowerShellResult) = False AndAlso PowerShellResult.Count > 0 Then

                ' Only the first returned object is read, because the loop returns on its first
                ' pass.
                For Each item As PSObject In PowerShellResult

                    Dim inuse As String = item.Properties("inuse").Value.ToString
                    Dim free As String = item.Properties("free").Value.ToString

                    ' The order is fixed for consumers: Value(0) is the in-use count and Value(1)
                    ' is the free count, both as strings.
                    Data.Add(inuse)
                    Data.Add(free)

                    result.OID = SNMPMon.OID
                    result.Value = Data
                    result.StatusText = "OK"
                    result.Status = True

                    Return result
                Next
            Else
                result.OID = SNMPMon.OID
                result.Status = False
                result.StatusText = "No DHCP Data found for the monitor"
                Return result
            End If

        Catch ex As Exception
            result.OID = SNMPMon.OID
            result.StatusText = ex.Message.ToString
            result.Status = False
            Return result
        End Try

    End Function

    ''' <summary>
    ''' Reads the server's DHCPv4 failover state and partner server. It does not use the monitor's
    ''' OID to select a relationship, so with several failover relationships only the first is
    ''' reported.
    ''' </summary>
    Function getDHCPUServerFailoverStatus_PowerShell(ByVal SNMPMon As SNMPMonitorConfiguration) As SNMP_Data
        Dim result As New SNMP_Data
        Dim PowerShellResult As Collection(Of PSObject)
        Dim Data As New ArrayList
        Dim errormsg As String

        Try
            Try
                PowerShellResult = QueryPowerShellLocal("Get-DhcpServerv4Failover | select state, partnerserver", Nothing, "Default")
            Catch ex As Exception
                errormsg = ex.Message.ToString
                result.OID = SNMPMon.OID
                result.Status = False
                result.StatusText = errormsg
                Return result
            End Try

            If IsNothing(PowerShellResult) = False AndAlso PowerShellResult.Count > 0 Then

                For Each item As PSObject In PowerShellResult

                    Dim state As String = item.Properties("state").Value.ToString
                    Dim partnerserver As String = item.Properties("partnerserver").Value.ToString

                    ' Value(0) is the failover state and Value(1) is the partner server name.
                    Data.Add(state)
                    Data.Add(partnerserver)

                    result.OID = SNMPMon.OID
                    result.Value = Data
                    result.StatusText = "OK"
                    result.Status = True

                    Return result
                Next
            Else
                result.OID = SNMPMon.OID
                result.Status = False
                result.StatusText = "No DHCP Failover Status found for the monitor"
                Return result
            End If

        Catch ex As Exception
            result.OID = SNMPMon.OID
            result.StatusText = ex.Message.ToString
            result.Status = False
            Return result
        End Try

    End Function


#Region "WinRM - WSMan - New"
    ''' <summary>
    ''' Runs Script on Host over WinRM's HTTP port 5985 and returns the pipeline's output objects.
    ''' Errors are rethrown as a plain Exception with the original message.
    ''' </summary>
    Function QueryPowerShell(ByVal Host As String, ByVal Username As String, ByVal Password As String, ByVal Script As String, ByVal SnapIns As ArrayList, ByVal Authentication As String) As Collection(Of PSObject)
        Dim mycollectionResults As New Collection(Of PSObject)
        Try
            ' (1) : set Connect Info :
            Dim serverUri As New Uri("http://" & Host & ":5985/wsman")
            Dim credential As PSCredential = New PSCredential(Username, ConvertPasswordToSecureString(Password))
            Dim connInfo As WSManConnectionInfo = New WSManConnectionInfo(serverUri, "http://schemas.microsoft.com/powershell/Microsoft.PowerShell", credential)

            ' Auth Method
            Select Case Authentication
                Case "Basic"
                    connInfo.AuthenticationMechanism = AuthenticationMechanism.Basic
                Case "Kerberos"
                    connInfo.AuthenticationMechanism = AuthenticationMechanism.Kerberos
                Case "Default"
                    connInfo.AuthenticationMechanism = AuthenticationMechanism.Default
            End Select

            ' (2) : create Runspace + Pipeline :
            Using myRunSpace As Runspace = RunspaceFactory.CreateRunspace(connInfo)

                ' The runspace must be opened before CreatePipeline. The Using blocks dispose the
                ' pipeline and the runspace on every exit path, including the early Return.
                myRunSpace.Open()
                Using myPipeLine As Pipeline = myRunSpace.CreatePipeline

                    ' (3) Add PSSnapIn - required :
                    If IsNothing(SnapIns) = False Then
                        ' Each snap-in is added as its own script ahead of the main script, so it
                        ' is loaded before the script's commands run in the same pipeline.
                        For Each item As String In SnapIns
                            myPipeLine.Commands.AddScript("Add-PSSnapin " & item)
                        Next
                    End If

                    ' (4) add script : to execute
                    myPipeLine.Commands.AddScript(Script)

                    ' Return Results
                    mycollectionResults = myPipeLine.Invoke

                    If IsNothing(mycollectionResults) = False Then
                        Return mycollectionResults
                    End If
                End Using
            End Using
            ' This line is reached only when Invoke returns Nothing, so callers must handle a
            ' Nothing result as well as an exception.
            Return Nothing
        Catch ex As Exception
            ' The new exception's InnerException is the caught exception's inner exception, not
            ' the caught exception itself.
            Throw New Exception(ex.Message.ToString, ex.InnerException)
        End Try
    End Function
    ''' <summary>
    ''' Works the same as QueryPowerShell, but returns the output as one text block instead of
    ''' objects.
    ''' </summary>
    Function QueryPowerShellOutString(ByVal Host As String, ByVal Username As String, ByVal Password As String, ByVal Script As String, ByVal SnapIns As ArrayList, ByVal Authentication As String) As String
        Dim mycollectionResults As New Collection(Of PSObject)
        Dim Output As New StringBuilder
        Try
            ' (1) : set Connect Info :
            Dim serverUri As New Uri("http://" & Host & ":5985/wsman")
            Dim credential As PSCredential = New PSCredential(Username, ConvertPasswordToSecureString(Password))
            Dim connInfo As WSManConnectionInfo = New WSManConnectionInfo(serverUri, "http://schemas.microsoft.com/powershell/Microsoft.PowerShell", credential)

            ' Auth Method
            Select Case Authentication
                Case "Basic"
                    connInfo.AuthenticationMechanism = AuthenticationMechanism.Basic
                Case "Kerberos"
                    connInfo.AuthenticationMechanism = AuthenticationMechanism.Kerberos
                Case "Default"
                    connInfo.AuthenticationMechanism = AuthenticationMechanism.Default
            End Select

            ' (2) : create Runspace + Pipeline :
            Using myRunSpace As Runspace = RunspaceFactory.CreateRunspace(connInfo)

                myRunSpace.Open()
                Using myPipeLine As Pipeline = myRunSpace.CreatePipeline

                    ' (3) Add PSSnapIn - required :
                    If IsNothing(SnapIns) = False Then
                        For Each item As String In SnapIns
                            myPipeLine.Commands.AddScript("Add-PSSnapin " & item)
                        Next
                    End If

                    ' (4) add script : to execute
                    myPipeLine.Commands.AddScript(Script)

                    'Add the out string: 
                    myPipeLine.Commands.Add("Out-string")

                    ' Return Results
                    mycollectionResults = myPipeLine.Invoke

                    If IsNothing(mycollectionResults) = False Then
                        For Each item As PSObject In mycollectionResults
                            ' Each text chunk is followed by a line break. For two output strings
                            ' "a" and "b", the result is "a" + newline + "b" + newline.
                            Output.AppendLine(item.ToString)
                        Next
                        Return Output.ToString
                    End If
                End Using
            End Using
            Return Nothing
        Catch ex As Exception
            Throw New Exception(ex.Message.ToString, ex.InnerException)
        End Try
    End Function
#End Region

End Module
