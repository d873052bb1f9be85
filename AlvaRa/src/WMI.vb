''' <summary>
''' Drives local collection through WMIInstance and reports to the management server through
''' wcfClient.nsClient. A WCF failure in most methods here clears wcfClient.AgentConnected, and
''' StartReconnect connects again on its next tick. Most send paths check AgentConnected first.
''' </summary>
Public Module WMI

    Public WmiInstances As New ArrayList
    ''' <summary>
    ''' The single local WMI client that the timer callbacks share. InitLocalWMIInstance creates it
    ''' with every handler wired. Several monitor methods and LocalCPU_MemMon create it on demand
    ''' when it is Nothing, and StopAgentServices sets it back to Nothing. The callbacks read it on
    ''' thread-pool threads, so one tick can see it created or cleared by another.
    ''' </summary>
    Public WMIInstance As NSWMI.WMIClass
    Public WMIMonitorInstance As NSWMI.WMIClass
    ''' <summary>
    ''' Per-process-monitor baselines for SaveWMIProcessData, keyed by ProcessMonitorID.
    ''' </summary>
    Public ProcessList As New Hashtable()
    ''' <summary>
    ''' System.Threading.Timer callbacks run on thread-pool threads, and a callback still running
    ''' when the next period is due runs again in parallel. Holding the timers in these fields keeps
    ''' them from being collected.
    ''' </summary>
    Public reconnectTimer As System.Threading.Timer
    ''' <summary>
    ''' Drives CheckServicesNotRunning every five minutes. InitServiceTimer creates it, and
    ''' StopAgentServices disposes it before any other timer.
    ''' </summary>
    Public ServiceCheckTimer As System.Threading.Timer
    ''' <summary>
    ''' Drives CheckMonitors, the main monitor pass. InitMonitorTimer creates it, and
    ''' StopAgentServices disposes it right after the service timer.
    ''' </summary>
    Public Monitorchecktimer As System.Threading.Timer
    ''' <summary>
    ''' Drives SendImAlive every two minutes. InitImAlive creates it from OnStart, outside
    ''' StartAgentServices.
    ''' </summary>
    Public ImAliveTimer As System.Threading.Timer
    ''' <summary>
    ''' Drives LocalCPU_MemMon every five minutes. InitCPU_MemMon creates it from OnStart, so it
    ''' runs whether or not StartAgentServices has created the WMI instance yet.
    ''' </summary>
    Public LocalCPU_MemMonTimer As System.Threading.Timer
    Dim LocalProcessData As FGGeneral.WMI_ProcessData
    ''' <summary>
    ''' These are the last figures from the memory monitors; physical and virtual memory write the
    ''' same two fields.
    ''' </summary>
    Public LastmemFreeVal As Long
    Public LastmemUsedVal As Long
    ''' <summary>
    ''' Set only by MonitorWMI_CPU from its Long reading. LocalCPU_MemMon samples CPU separately and
    ''' leaves this field alone, as it also leaves the two memory fields above.
    ''' </summary>
    Public LastCPUUsedVal As Integer
    ''' <summary>
    ''' Period of reconnectTimer in milliseconds, derived from ReconnectTime in seconds.
    ''' </summary>
    Public reconnectTimerInterval As Integer
    ''' <summary>
    ''' Set once StartAgentServices has run; StopAgentServices does not clear it.
    ''' </summary>
    Public isRunning As Boolean


    ''' <summary>
    ''' Only the service and monitor timers are disposed. The reconnect, keep-alive and CPU/memory
    ''' timers keep running, and isRunning keeps its value. Any exception, such as a timer that was
    ''' never created, ends the method silently at that point.
    ''' </summary>
    Public Sub StopAgentServices()
        ' ServiceCheckTimer is disposed first. If it is Nothing, the NullReferenceException skips
        ' the rest of the block, so Monitorchecktimer keeps firing and WMIInstance keeps its
        ' value.
        Try
            ServiceCheckTimer.Dispose()
            Monitorchecktimer.Dispose()

            ' LocalCPU_MemMon keeps running after this. On its next tick it finds WMIInstance
            ' Nothing and builds a fresh instance with only WMIError wired. A CheckMonitors pass
            ' still in flight can also recreate the instance through the monitor methods that do
            ' so when it is Nothing.
            WMIInstance = Nothing
        Catch ex As Exception

        End Try
    End Sub

    Public Sub StartAgentServices()
        ' isRunning makes repeated calls a no-op. The WMI instance is created before the timers
        ' whose callbacks use it, and both timers first fire 30 seconds later.
        If isRunning = False Then
            ' Comes before the Init steps because both their success and error paths write to
            ' mdConfig.DebugEventlog.
            mdConfig.initDebugEventlog()
            ' The WMI instance exists before InitMonitorTimer, so the first monitor pass 30
            ' seconds later finds it. Monitor methods that find it Nothing create their own, with
            ' the handlers but without WMIConnect.
            InitLocalWMIInstance()
            InitMonitorTimer()
            ' Start Monitoring Windows Services
            InitServiceTimer()
            ' Each Init method catches its own exceptions, so the flag is set even when one of
            ' them failed. A later call then does not retry the failed step.
            isRunning = True
        End If
    End Sub

    Public Sub InitReconnectTimer()
        ' A negative ReconnectTime gives a period below -1, which the Timer constructor rejects.
        ' That exception is swallowed too, and no reconnect timer is created.
        Try
            ' ReconnectTime is in seconds, so 60 gives 60,000 ms. CInt overflows above 2,147,483
            ' seconds; that exception is swallowed and no timer is created. The first tick comes
            ' after 10 seconds.
            reconnectTimerInterval = CInt(New TimeSpan(0, 0, mdConfig.AgentConfiguration.ReconnectTime).TotalMilliseconds)
            ' StartReconnect receives Nothing as its state. A ReconnectTime of 0 gives a period of
            ' 0, which System.Threading.Timer treats as one-shot. Later ticks then come only from
            ' the Change calls in StartReconnect, and a tick that takes the connected branch
            ' schedules no further tick.
            reconnectTimer = New System.Threading.Timer(AddressOf StartReconnect, Nothing, 10000, reconnectTimerInterval)
        Catch ex As Exception

        End Try
    End Sub

    Public Sub InitLocalWMIInstance()
        Try
            ' The third argument is "." here, while the on-demand instances in the monitor methods
            ' pass "" there. The fifth argument takes CollectEventlog, whereas LocalCPU_MemMon
            ' passes True.
            WMIInstance = New NSWMI.WMIClass("", "", ".", ".", mdConfig.AgentConfiguration.CollectEventlog)
            ' Handlers are attached before WMIConnect, so anything the instance raises from the
            ' connect onward is routed to this module. If WMIConnect throws, the error is logged
            ' and WMIInstance stays assigned.
            AddHandler WMIInstance.UpdateMonitor, AddressOf UpdateMonitor
            ' WriteMonitorData samples go to SaveMonitorDataFromAgent, which forwards only active
            ' FG_ProcessMemory and FG_Custom WMI monitors and uses the MonitorUTCTime already set
            ' on the monitor.
            AddHandler WMIInstance.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
            ' WMIProcess events go to WMIProcessHandler, which changes only the monitor object in
            ' memory and sends nothing to the server.
            AddHandler WMIInstance.WMIProcess, AddressOf WMIProcessHandler
            AddHandler WMIInstance.WMIError, AddressOf WMIErrorHandler
            ' Event log records go to SendEventLogToServer, which drops them while CollectEventlog
            ' is off. The same flag is passed to the constructor above, so it gates both
            ' collection and sending.
            AddHandler WMIInstance.WMIEventLog, AddressOf SendEventLogToServer
            ' Per-interface counters that MonitorWMI_Interfaces requests through
            ' WMIgetIfInterfaceCounter come back through this event.
            AddHandler WMIInstance.ReturnWMIInOutAllCounters, AddressOf WMISendAllInterfaceCounters
            ' The Boolean result of WMIConnect is not used here. Every later user tests
            ' WMIInstance.IsConnected instead, and several of them try WMIConnect again when it is
            ' False.
            WMIInstance.WMIConnect()
            ' This entry is written whenever WMIConnect did not throw, including when it returned
            ' False.
            mdConfig.DebugEventlog.WriteEntry("InitLocalWMIInstance Success", EventLogEntryType.Information, EventLogID.Information)
        Catch ex As Exception
            mdConfig.DebugEventlog.WriteEntry("Error in InitLocalWMIInstance " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Core_init)
        End Try
    End Sub

    Public Sub InitServiceTimer()
        Try

            ' The service check runs every 5 minutes (300,000 ms), first after 30 seconds.
            ServiceCheckTimer = New System.Threading.Timer(AddressOf CheckServicesNotRunning, Nothing, 30000, CLng(New TimeSpan(0, 5, 0).TotalMilliseconds))
            ' This entry is written only once the timer exists. If the constructor throws,
            ' ServiceCheckTimer stays Nothing and StopAgentServices later stops at its first
            ' Dispose.
            mdConfig.DebugEventlog.WriteEntry("InitServiceTimer Success", EventLogEntryType.Information, EventLogID.Information)
        Catch ex As Exception
            mdConfig.DebugEventlog.WriteEntry("Error in InitLocalWMIInstance " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Service_Init)
        End Try
    End Sub

    Public Sub InitMonitorTimer()
        Try

            ' The monitor pass runs every 5 minutes (300,000 ms), first after 30 seconds.
            Monitorchecktimer = New System.Threading.Timer(AddressOf CheckMonitors, Nothing, 30000, CLng(New TimeSpan(0, 5, 0).TotalMilliseconds))
            ' As with the service timer, a failed constructor leaves Monitorchecktimer Nothing.
            ' Both timers share the 30-second first due time, so the first service check and the
            ' first monitor pass start together on separate pool threads.
            mdConfig.DebugEventlog.WriteEntry("InitMonitorTimer Success", EventLogEntryType.Information, EventLogID.Information)
        Catch ex As Exception
            mdConfig.DebugEventlog.WriteEntry("Error in InitMonitorTimer " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Init)
        End Try
    End Sub

    ''' <summary>
    ''' Timer callback. While disconnected it finds the server name if none is configured and
    ''' connects. While connected it makes one call on the channel, or drops the channel so it is
    ''' rebuilt on the next tick.
    ''' </summary>
    Public Sub StartReconnect(ByVal State As Object)

        Try
            ' ADomain ends up holding the chosen DNS suffix and DomainName the machine domain.
            ' Both are locals that start empty on every tick, so a failed discovery leaves nothing
            ' behind for the next one.
            Dim ADomain As String = ""
            Dim DomainName As String = ""
            ' The timer is not paused in the connected branch, so a call slower than
            ' reconnectTimerInterval can overlap the next tick.
            If wcfClient.AgentConnected = False Then
                ' Stops the timer, Timeout.Infinite for both due time and period, so the next
                ' tick cannot re-enter a slow discovery or connect. The connect outcomes
                ' below, and a failure caught at the end, re-arm it with Change(10000, reconnectTimerInterval).
                reconnectTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                ' Discovery runs only while ManagementServer is empty. Once a name resolves it is
                ' stored in the configuration and reused on later ticks. If nothing resolves it is
                ' set back to "", and discovery repeats on the next tick.
                If String.IsNullOrEmpty(mdConfig.AgentConfiguration.ManagementServer) = True Then
                    ' Only DomainName is read from these machine-wide IP settings. An empty value
                    ' leaves DomainName as "".
                    Dim adapterProperties As System.Net.NetworkInformation.IPGlobalProperties = System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties()
                    If String.IsNullOrEmpty(adapterProperties.DomainName) = False Then
                        DomainName = adapterProperties.DomainName
                    End If
                    ' Every discovery log entry uses EventLogID.Agent_Register_In, so one filter
                    ' shows the whole lookup sequence.
                    mdConfig.DebugEventlog.WriteEntry("Checking Network Adapters", EventLogEntryType.Information, EventLogID.Agent_Register_In)
                    ' Only the first adapter returned by GetAllNetworkInterfaces is consulted. Its
                    ' DNS suffix wins over the machine domain name from IPGlobalProperties, which
                    ' is used only when that suffix is empty.
                    If (System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces().Count() > 0) Then
                        ' The adapter list is fetched a second time here. Index 0 is whichever
                        ' adapter the system lists first, taken with no test of its type or
                        ' status.
                        Dim adapter As System.Net.NetworkInformation.NetworkInterface = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()(0)
                        mdConfig.DebugEventlog.WriteEntry("Adapter " + adapter.Description, EventLogEntryType.Information, EventLogID.Agent_Register_In)
                        Dim ipProperties As System.Net.NetworkInformation.IPInterfaceProperties = adapter.GetIPProperties()
                        ' This suffix may be empty. The machine domain read above then takes its
                        ' place, and if both are empty the bare host name is tried below.
                        ADomain = ipProperties.DnsSuffix
                        If String.IsNullOrEmpty(ADomain) = False Then
                            mdConfig.DebugEventlog.WriteEntry("DNS Suffix " + ADomain, EventLogEntryType.Information, EventLogID.Agent_Register_In)
                        Else
                            If String.IsNullOrEmpty(ADomain) = True And String.IsNullOrEmpty(DomainName) = False Then
                                ADomain = DomainName
                            End If
                        End If
                    End If
                    ' From here on ADomain alone decides between the qualified lookup and the
                    ' bare-name lookup.
                    mdConfig.DebugEventlog.WriteEntry("Checking DNS Suffix", EventLogEntryType.Information, EventLogID.Agent_Register_In)
                    If String.IsNullOrEmpty(ADomain) = False Then
                        ' Lookup order is the fixed host name qualified with the suffix, then the
                        ' bare host name. A name counts as found only if it resolves to an IPv4
                        ' address.
                        If String.IsNullOrEmpty(GetIPaddressFromDNS("EVTELIN-WINAGENT." + ADomain)) = True Then
                            If String.IsNullOrEmpty(GetIPaddressFromDNS("EVTELIN-WINAGENT")) = True Then
                                ' Clearing the server name keeps discovery running on the next
                                ' tick. On this tick connectToServer below is still called, with
                                ' the empty name.
                                mdConfig.AgentConfiguration.ManagementServer = ""
                            Else
                                ' The bare name is stored only after the qualified name failed to
                                ' give an IPv4 address.
                                mdConfig.AgentConfiguration.ManagementServer = "EVTELIN-WINAGENT"
                            End If
                        Else
                            ' Storing the qualified name means later ticks skip discovery and
                            ' connect to it directly, even if it later stops resolving.
                            mdConfig.AgentConfiguration.ManagementServer = "EVTELIN-WINAGENT." + ADomain
                        End If
                    Else
                        ' Reached when neither the first adapter's suffix nor the machine domain
                        ' gave a value, or when no adapter was listed.
                        mdConfig.DebugEventlog.WriteEntry("No Suffix found, trying to get ip by DNS", EventLogEntryType.Information, EventLogID.Agent_Register_In)
                        If String.IsNullOrEmpty(GetIPaddressFromDNS("EVTELIN-WINAGENT")) = True Then
                            mdConfig.AgentConfiguration.ManagementServer = ""
                        Else
                            mdConfig.AgentConfiguration.ManagementServer = "EVTELIN-WINAGENT"
                        End If
                    End If

                End If


                ' The server name and the port, passed as the string "3898", go to
                ' connectToServer. A False result clears the flag and re-arms the timer to fire in
                ' 10 seconds, with the reconnect interval as the period after that.
                If wcfClient.connectToServer(mdConfig.AgentConfiguration.ManagementServer, "3898") = False Then
                    wcfClient.AgentConnected = False
                    reconnectTimer.Change(10000, reconnectTimerInterval)
                Else
                    ' A True result from connectToServer is not enough. With nsClient still
                    ' Nothing every later call would throw, so the agent stays disconnected and
                    ' retries in 10 seconds.
                    If IsNothing(wcfClient.nsClient) = True Then
                        wcfClient.AgentConnected = False
                        reconnectTimer.Change(10000, reconnectTimerInterval)
                        Exit Sub
                    End If
                    ' Set only after nsClient is known to exist, because most send paths test
                    ' AgentConnected and then use nsClient without a Nothing check.
                    wcfClient.AgentConnected = True
                    ' Re-arming restores the periodic tick stopped at the start of this branch.
                    ' From the next tick on, the connected branch runs each period.
                    reconnectTimer.Change(10000, reconnectTimerInterval)
                End If
            Else
                ' With no DeviceID yet, AgentGetServerTime is the only call made on the open
                ' channel each tick.
                If String.IsNullOrEmpty(mdConfig.AgentConfiguration.DeviceID) Then
                    ' The returned server time is discarded. The call serves as a liveness probe:
                    ' a WCF exception from it reaches the Catch clauses below and clears
                    ' AgentConnected, so the following tick reconnects.
                    wcfClient.nsClient.AgentGetServerTime()

                Else
                    ' If a DeviceID is set while WaitingForDeviceID is still True, the channel is
                    ' closed and AgentConnected is cleared. The next tick then takes the connect
                    ' path again with the DeviceID now in place.
                    If wcfClient.WaitingForDeviceID = True Then
                        ' The channel is closed before the flags change, so the next tick's
                        ' connect starts from a closed channel.
                        wcfClient.CloseAgentConnection()
                        wcfClient.WaitingForDeviceID = False
                        wcfClient.AgentConnected = False
                    Else
                        wcfClient.nsClient.AgentGetServerTime()
                    End If
                End If
            End If
        Catch ex As ServiceModel.EndpointNotFoundException
            ' EndpointNotFoundException and FaultException both derive from
            ' CommunicationException. Their Catch clauses must stay ahead of the
            ' CommunicationException one, or they would never be reached.
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.FaultException
            ' Only the fault case is logged here. Endpoint and other communication failures clear
            ' the flag without a log entry.
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.StartReconnect  : Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.CommunicationException
            wcfClient.AgentConnected = False

        Catch ex As Exception
            ' Only this Catch re-arms the timer. Non-WCF exceptions land here, such as a
            ' NullReferenceException from a Nothing nsClient in the connected branch, and
            ' AgentConnected keeps its value.
            reconnectTimer.Change(10000, reconnectTimerInterval)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the first IPv4 address of DNSName as text, or Nothing.
    ''' </summary>
    Public Function GetIPaddressFromDNS(ByVal DNSName As String) As String

        Try
            ' GetHostEntry throws for a name that does not resolve. That case and an address list
            ' with no IPv4 entry both return Nothing, which the callers test with IsNullOrEmpty.
            Dim addressList() As System.Net.IPAddress = System.Net.Dns.GetHostEntry(DNSName).AddressList

            For Each Address As System.Net.IPAddress In addressList
                If Address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                    Return Address.ToString()
                End If
            Next
            ' A name that resolves only to IPv6 addresses ends here and counts as not found.
            Return Nothing

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Sub InitCPU_MemMon()
        ' If creating the timer throws, the exception is swallowed and no CPU/memory sampling runs
        ' for the life of the service.
        Try
            ' The first sample comes after 30 seconds, then one every 300,000 ms (5 minutes).
            LocalCPU_MemMonTimer = New System.Threading.Timer(AddressOf LocalCPU_MemMon, Nothing, 30000, 300000)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The first keep-alive comes after 30 seconds, then one every 120,000 ms (2 minutes).
    ''' </summary>
    Public Sub InitImAlive()
        ' As in InitCPU_MemMon, a failure to create the timer is swallowed, and then no keep-alive
        ' is ever sent.
        Try
            'Start Im Alive
            ImAliveTimer = New System.Threading.Timer(AddressOf SendImAlive, Nothing, 30000, 120000)

        Catch ex As Exception

        End Try
    End Sub

    Public Sub SendImAlive(ByVal State As Object)
        Try
            ' A new Stopwatch on each tick, so no timing carries over between keep-alives.
            Dim s As New Stopwatch
            s.Start()
            ' The stopwatch times only the AgentImAlive round trip; a 42 ms call sends 42. A
            ' Nothing nsClient throws here and is logged by the general Catch.
            wcfClient.nsClient.AgentImAlive(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP)
            ' The watch stops as soon as the keep-alive returns, so the response-time send below
            ' is not part of its own measurement.
            s.Stop()
            ' The response time goes out only while AgentConnected is still True after the
            ' keep-alive.
            If wcfClient.AgentConnected = True Then
                ' CInt would overflow only for a call longer than about 24.8 days. Such an
                ' overflow would be logged by the general Catch.
                wcfClient.nsClient.AgentSendResponseTime(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, CInt(s.ElapsedMilliseconds))
            End If
            s = Nothing
        Catch ex As ServiceModel.FaultException
            ' Neither Catch clears AgentConnected. Keep-alive failures are only logged, and the
            ' connection state is left to StartReconnect's probe and the other send paths. The
            ' keep-alive itself goes out without a test of AgentConnected.
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.SendImAlive : Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
        Catch ex As Exception
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.SendImAlive : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
        End Try


    End Sub


    ''' <summary>
    ''' Timer callback that samples physical memory and CPU. It sends through mgr, not through
    ''' wcfClient.nsClient, and does not check AgentConnected.
    ''' </summary>
    Public Sub LocalCPU_MemMon(ByVal State As Object)
        Try

            ' mdConfig.DateToUtc builds the sample time from the local month, day, long time text
            ' and year. One value stamps both the CPU and the memory send of this tick.
            Dim statTimeUTC As Long = mdConfig.DateToUtc(Date.Now.Month, Date.Now.Day, Date.Now.ToLongTimeString, Date.Now.Year)

            ' All four start at 0, so any branch that skips the WMI reads sends zeros.
            Dim lcl_memFree As Long
            Dim lcl_memTotal As Long
            Dim lcl_memUsed As Long
            Dim lcl_cpuUsed As Long
            If Not IsNothing(WMIInstance) Then
                If WMIInstance.IsConnected = True Then
                    ' Free memory is read before total, and the used amount is derived from the
                    ' two rather than read.
                    lcl_memFree = WMIInstance.WMIgetFreePhysicalMemory()
                    lcl_memTotal = WMIInstance.WMIgetTotalMemory()
                    lcl_memUsed = lcl_memTotal - lcl_memFree
                    lcl_cpuUsed = WMIInstance.WMIgetCPUUsage()
                Else

                    lcl_memFree = 0
                    lcl_memTotal = 0
                    lcl_memUsed = 0
                    lcl_cpuUsed = 0
                End If
            Else
                ' This instance is created without WMIConnect and with only WMIError wired. The
                ' monitor methods create an instance only when WMIInstance is Nothing, so they
                ' will not add the other handlers to this one.
                WMIInstance = New NSWMI.WMIClass("", "", "", ".", True)
                AddHandler WMIInstance.WMIError, AddressOf WMIErrorHandler
                If WMIInstance.IsConnected = True Then
                    lcl_memFree = WMIInstance.WMIgetFreePhysicalMemory()
                    lcl_memTotal = WMIInstance.WMIgetTotalMemory()
                    lcl_memUsed = lcl_memTotal - lcl_memFree
                    lcl_cpuUsed = WMIInstance.WMIgetCPUUsage()
                Else
                    lcl_memFree = 0
                    lcl_memTotal = 0
                    lcl_memUsed = 0
                    lcl_cpuUsed = 0
                End If
            End If

            ' Sent through mgr whatever the link state, with the Long CPU value narrowed by CInt.
            ' DeviceID and AgentIP are passed from the configuration as they stand, an empty
            ' DeviceID included.
            mgr.AgentPerfCPU(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, statTimeUTC, CInt(lcl_cpuUsed))
            ' The last argument is free memory, computed as total minus used. Example: 8,000,000
            ' total and 2,000,000 free send 6,000,000 used and 2,000,000 free. While WMI is
            ' unavailable, memory and CPU are all sent as 0.
            mgr.AgentPerfMemory(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, statTimeUTC, lcl_memUsed, lcl_memTotal - lcl_memUsed)

        Catch ex As Exception
            ' Failures from WMI or from mgr are logged under WMI_LocalCPUMem_Fault. AgentConnected
            ' is not touched here.
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.LocalCPU_MemMon " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_LocalCPUMem_Fault)
        End Try
    End Sub

    ''' <summary>
    ''' Monitor may be Nothing for errors not tied to a monitor, and only then is its description
    ''' left out of the log line.
    ''' </summary>
    Public Sub WMIErrorHandler(ByVal Device As String, ByVal EventType As String, ByVal Monitor As FGGeneral.SNMPMonitorConfiguration, ByVal Message As String)
        Try
            ' Device, EventType and Message are joined as given. In this String concatenation a
            ' Nothing string adds no text.
            If IsNothing(Monitor) = True Then
                mdConfig.DebugEventlog.WriteEntry("WMIError : Device : " + Device + " EventType : " + EventType + " Message " + Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            Else
                mdConfig.DebugEventlog.WriteEntry("WMIError : Device : " + Device + " EventType : " + EventType + " Monitor : " + Monitor.Description + " Message " + Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            End If
        Catch ex As Exception
            ' If the log write in the Try fails, this Catch writes to the same log again. A second
            ' failure leaves the handler and reaches the code that raised the WMIError event.
            mdConfig.DebugEventlog.WriteEntry("WMIErrorHandler " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
        End Try
    End Sub

    'Checks the WMI monitors 
    Public Sub CheckMonitors(ByVal State As Object)
        Dim aTimer As New Stopwatch
        Dim Monitordata As New FGGeneral.SnmpMonitorList
        Try
            ' With CollectMonitors off, the whole pass is skipped, uptime and interfaces included.
            If mdConfig.AgentConfiguration.CollectMonitors = False Then Exit Sub
            Dim MonitorCollectionPerformance As Stopwatch
            aTimer.Start()
            If wcfClient.AgentConnected = True Then
                ' Monitordata is a local fetched anew from the server on every pass, so this
                ' method keeps no monitor objects between passes. Changes made to them last only
                ' through what the monitor methods send.
                Monitordata = wcfClient.nsClient.Agent_getAllLoadedMonitors(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP)
            End If

            ' Uptime and interface collection run after the fetch and before the loop, and each
            ' catches its own exceptions, so neither can stop the loop. If either clears
            ' AgentConnected, the fetched monitors still run, and their send paths that test the
            ' flag skip sending.
            MonitorWMI_SystemUptime()
            MonitorWMI_Interfaces()
            ' Monitordata starts as an empty list, so while disconnected the loop is skipped, yet
            ' uptime and interfaces above still run every cycle. A Nothing list from the server
            ' throws here and is logged by the general Catch.
            If Monitordata.Count > 0 Then
                ' One timestamp is used for the whole pass, so every sample from one cycle carries
                ' the same time.
                Dim statTimeUTC As Long = mdConfig.DateTimeToUtc(Date.Now)
                MonitorCollectionPerformance = New Stopwatch
                MonitorCollectionPerformance.Start()


                ' Monitors run one after another on the timer thread, so a slow one delays the
                ' rest. With the 5-minute period, a pass longer than that overlaps the next one.
                For Each snmpconf As FGGeneral.SNMPMonitorConfiguration In Monitordata
                    ' An inactive monitor is skipped without any status update.
                    If snmpconf.Active = True Then
                        ' Each type is dispatched only when MonAgentType matches the agent kind
                        ' tested. A mismatch or an unlisted type is skipped silently.
                        ' FG_VirtualServer goes to MonitorWMI_VirtualMemory and FG_VirtualServices
                        ' to MonitorWMI_WindowsService.
                        Select Case snmpconf.MonType
                            Case FGGeneral.MonitorType.FG_Custom
                                If snmpconf.MonAgentType = FGGeneral.MonitorAgentType.WMIAgent Then
                                    ' On its connected path MonitorWMI_Custom reports only through
                                    ' the handlers wired to WMIInstance.
                                    MonitorWMI_Custom(snmpconf, statTimeUTC)
                                End If
                            Case FGGeneral.MonitorType.FG_DriveSpaceMax
                                If snmpconf.MonAgentType = FGGeneral.MonitorAgentType.WMIAgent Then
                                    MonitorWMI_Storage(snmpconf, statTimeUTC)
                                End If
                            Case FGGeneral.MonitorType.FG_ProcessMemory
                                If snmpconf.MonAgentType = FGGeneral.MonitorAgentType.WMIAgent Then
                                    ' MonitorWMI_Process repeats this agent type test itself, so
                                    ' both tests have to agree for it to run.
                                    MonitorWMI_Process(snmpconf, statTimeUTC)
                                End If
                            Case FGGeneral.MonitorType.FG_ProcessCount
                                If snmpconf.MonAgentType = FGGeneral.MonitorAgentType.WMIAgent Then
                                    MonitorWMI_ProcessCount(snmpconf, statTimeUTC)
                                End If
                            Case FGGeneral.MonitorType.FG_CPUStatus

                                If snmpconf.MonAgentType = FGGeneral.MonitorAgentType.WMIAgent Then
                                    MonitorWMI_CPU(snmpconf, statTimeUTC)
                                End If
                            Case FGGeneral.MonitorType.FG_VirtualMemory
                                If snmpconf.MonAgentType = FGGeneral.MonitorAgentType.WMIAgent Then
                                    MonitorWMI_Memory(snmpconf, statTimeUTC)
                                End If
                            Case FGGeneral.MonitorType.FG_VirtualServer
                                If snmpconf.MonAgentType = FGGeneral.MonitorAgentType.WMIAgent Then
                                    MonitorWMI_VirtualMemory(snmpconf, statTimeUTC)
                                End If
                            Case FGGeneral.MonitorType.FG_VirtualServices
                                If snmpconf.MonAgentType = FGGeneral.MonitorAgentType.WMIAgent Then
                                    MonitorWMI_WindowsService(snmpconf, statTimeUTC)
                                End If
                            Case FGGeneral.MonitorType.FG_HTTP
                                If snmpconf.MonAgentType = FGGeneral.MonitorAgentType.NetworkAgent Then
                                    ' The network monitors live in networkMonitors and take the
                                    ' same monitor and pass timestamp as the WMI ones.
                                    networkMonitors.MonitorHTTPGET_URL(snmpconf, statTimeUTC)
                                End If
                            Case FGGeneral.MonitorType.FG_FTP
                                If snmpconf.MonAgentType = FGGeneral.MonitorAgentType.NetworkAgent Then
                                    networkMonitors.MonitorFTP(snmpconf, statTimeUTC)
                                End If
                            Case FGGeneral.MonitorType.FG_LDAP
                                If snmpconf.MonAgentType = FGGeneral.MonitorAgentType.NetworkAgent Then
                                    networkMonitors.MonitorLDAPConnect(snmpconf, statTimeUTC)
                                End If
                            Case FGGeneral.MonitorType.FG_TCP_Connect
                                If snmpconf.MonAgentType = FGGeneral.MonitorAgentType.NetworkAgent Then
                                    networkMonitors.MonitorTCPConnect(snmpconf, statTimeUTC)
                                End If
                            Case FGGeneral.MonitorType.FG_PingICMP
                                If snmpconf.MonAgentType = FGGeneral.MonitorAgentType.NetworkAgent Then
                                    networkMonitors.MonitorICMPConnect(snmpconf, statTimeUTC)
                                End If
                            Case FGGeneral.MonitorType.FG_FileCount
                                If snmpconf.MonAgentType = FGGeneral.MonitorAgentType.WMIAgent Then
                                    MonitorWMI_FileCount(snmpconf, statTimeUTC)
                                End If
                            Case FGGeneral.MonitorType.FG_LastModified
                                If snmpconf.MonAgentType = FGGeneral.MonitorAgentType.WMIAgent Then
                                    MonitorWMI_FileLastModified(snmpconf, statTimeUTC)
                                End If
                            Case FGGeneral.MonitorType.FG_HTTPS
                                If snmpconf.MonAgentType = FGGeneral.MonitorAgentType.NetworkAgent Then
                                    networkMonitors.MonitorHTTPSGET_URL(snmpconf, statTimeUTC)
                                End If
                            Case FGGeneral.MonitorType.FG_HTTPS_Certificate
                                If snmpconf.MonAgentType = FGGeneral.MonitorAgentType.NetworkAgent Then
                                    networkMonitors.MonitorHTTPSCertificate_URL(snmpconf, statTimeUTC)
                                End If
                            Case FGGeneral.MonitorType.FG_CommandlineMonitor
                                If snmpconf.MonAgentType = FGGeneral.MonitorAgentType.WMIAgent Then
                                    ' This only starts the command. Its outcome arrives later in
                                    ' CommandLineMonitorOutputHandler, which carries this pass's
                                    ' StatTime along.
                                    MonitorWMI_Commandline(snmpconf, statTimeUTC)
                                End If
                            Case FGGeneral.MonitorType.FG_DHCPUsage
                                If snmpconf.MonAgentType = FGGeneral.MonitorAgentType.PowerShellAgent Then
                                    ' Both DHCP types run only for PowerShellAgent monitors and
                                    ' read their figures through PowerShellMonitors.
                                    MonitorPowershell_WindowsDHCP(snmpconf, statTimeUTC)
                                End If
                            Case FGGeneral.MonitorType.FG_DHCPFailoverStatus
                                If snmpconf.MonAgentType = FGGeneral.MonitorAgentType.PowerShellAgent Then
                                    MonitorPowershell_WindowsDHCPFailoverStatus(snmpconf, statTimeUTC)
                                End If
                            Case Else

                        End Select


                    End If

                Next
                MonitorCollectionPerformance.Stop()

            End If
            aTimer.Stop()
        Catch ex As ServiceModel.EndpointNotFoundException
            ' Each monitor method has its own Catch. Exceptions that reach these clauses come from
            ' the fetch, the Count test or the loop itself, or from a called method that lets one
            ' escape, such as a monitor method whose own Catch block throws.
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.FaultException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.CheckMonitors Monitor Fault" + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.CommunicationException
            wcfClient.AgentConnected = False
        Catch ex As Exception
            ' A Nothing list from the server, or a Nothing entry in it, ends the pass here.
            ' Monitors later in the list do not run this cycle.
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.CheckMonitors Monitor " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
        Finally
            aTimer = Nothing
            Monitordata = Nothing
        End Try
    End Sub

    Public Sub MonitorWMI_Interfaces()
        Dim lstInterfaces As List(Of FGGeneral.SNMP_InterfaceTraffic)
        ' StatCollecttime is a local DateTime, not a Long UTC value like the monitor stamps, and
        ' the same value goes with every interface requested in this pass.
        Dim StatCollecttime As DateTime = DateTime.Now
        Dim aTimer As New Stopwatch
        Try
            aTimer.Reset()
            aTimer.Start()
            Dim wmiconnected As Boolean = False
            ' A Nothing WMIInstance throws here, and the general Catch below drops it without
            ' logging.
            wmiconnected = WMIInstance.IsConnected
            If wcfClient.AgentConnected = True Then
                ' The interface list is fetched from the server on every pass. A Nothing list
                ' throws in the For Each, and the general Catch drops it without logging.
                lstInterfaces = wcfClient.nsClient.Agent_getAllLoadedInterfaces(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP)
                ' Only NodeControlled interfaces with CollectStats set are read. Their counters
                ' come back through the ReturnWMIInOutAllCounters event, which
                ' WMISendAllInterfaceCounters forwards. All interfaces in one pass share
                ' StatCollecttime.
                For Each InterfaceConfig As FGGeneral.SNMP_InterfaceTraffic In lstInterfaces
                    If InterfaceConfig.InterfaceType = FGGeneral.SNMP_InterfaceType.NodeControlled Then
                        If InterfaceConfig.CollectStats = True Then
                            ' The agent IP, interface name and ID, and the pass time go to
                            ' WMIgetIfInterfaceCounter. Nothing is sent to the server from this
                            ' method directly.
                            WMIInstance.WMIgetIfInterfaceCounter(mdConfig.AgentConfiguration.AgentIP, InterfaceConfig.InterfaceName, InterfaceConfig.InterfaceID, StatCollecttime)
                        End If
                    End If
                Next
            End If

            aTimer.Stop()

        Catch ex As ServiceModel.FaultException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.CMonitorWMI_Interfaces Monitor Fault" + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            ' A fault is logged and clears the flag. Other communication failures clear it without
            ' a log entry.
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.CommunicationException
            wcfClient.AgentConnected = False
        Catch ex As Exception
        Finally
            aTimer = Nothing
            lstInterfaces = Nothing
        End Try
    End Sub

    Public Sub MonitorWMI_Custom(ByVal snmpconf As FGGeneral.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Try
            ' The inner general Catch swallows everything, so the outer handler runs only if one
            ' of the inner Catch blocks throws.
            Try

                ' On the connected path this method sends nothing itself. Only the event handlers
                ' wired here can report the result, so all six are attached whenever the instance
                ' is created.
                If IsNothing(WMIInstance) Then
                    ' The third constructor argument is "" here, not "." as in
                    ' InitLocalWMIInstance, and WMIConnect is not called. IsConnected below
                    ' therefore reports whatever state a fresh instance starts in.
                    WMIInstance = New NSWMI.WMIClass("", "", "", ".", mdConfig.AgentConfiguration.CollectEventlog)

                    AddHandler WMIInstance.UpdateMonitor, AddressOf UpdateMonitor
                    AddHandler WMIInstance.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                    AddHandler WMIInstance.WMIProcess, AddressOf WMIProcessHandler
                    AddHandler WMIInstance.WMIError, AddressOf WMIErrorHandler
                    AddHandler WMIInstance.WMIEventLog, AddressOf SendEventLogToServer
                    AddHandler WMIInstance.ReturnWMIInOutAllCounters, AddressOf WMISendAllInterfaceCounters
                End If
                If WMIInstance.IsConnected = True Then
                    ' MonitorUTCTime is set before the WMI call because SaveMonitorDataFromAgent
                    ' sends the monitor's MonitorUTCTime as the sample time when WriteMonitorData
                    ' is raised.
                    snmpconf.MonitorUTCTime = StatTime
                    WMIInstance.WMIgetDataFromClassAndInstance(snmpconf)

                Else
                    snmpconf.MonitorUTCTime = StatTime

                    ' On the offline path RunFirstTime is reset, a null sample goes out through
                    ' SaveMonitorNullDataFromAgent, and then the status is sent.
                    snmpconf.RunFirstTime = False
                    snmpconf.Status = FGGeneral.MonitorStatus.Offline
                    ' The instance's LoginStatus text becomes the monitor's status text, so the
                    ' server sees the WMI side's own reason.
                    snmpconf.StatusText = WMIInstance.LoginStatus
                    snmpconf.LastTextValue = ""
                    ' For an FG_Custom monitor the null sample goes out as Agent_AddMonitorData
                    ' with 0.0 and empty text. A monitor of another type reaching here falls to
                    ' that method's Case Else and sends nothing.
                    SaveMonitorNullDataFromAgent(snmpconf)
                    If wcfClient.AgentConnected = True Then
                        wcfClient.nsClient.Agent_UpdateMonitorStatus(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, snmpconf)
                    End If


                End If
            Catch ex As ServiceModel.EndpointNotFoundException
                ' Endpoint and general communication failures clear the flag without logging. Only
                ' faults are logged.
                wcfClient.AgentConnected = False
            Catch ex As ServiceModel.FaultException
                mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_Custom Monitor Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
                wcfClient.AgentConnected = False
            Catch ex As ServiceModel.CommunicationException
                wcfClient.AgentConnected = False
            Catch ex As Exception
            End Try
        Catch ex As Exception
            ' Reached only if a Catch above throws. If Agent_UpdateMonitorStatus here throws as
            ' well, the exception leaves the method and CheckMonitors' Catch handles it.
            snmpconf.Status = FGGeneral.MonitorStatus.Offline
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            If wcfClient.AgentConnected = True Then
                wcfClient.nsClient.Agent_UpdateMonitorStatus(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, snmpconf)
            End If
        End Try

    End Sub

    Public Sub MonitorWMI_Storage(ByVal snmpconf As FGGeneral.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Try
            ' This method never creates WMIInstance. A Nothing instance is reported Offline as
            ' "WMI Not running".
            If Not IsNothing(WMIInstance) Then
                Dim arr As ArrayList

                If WMIInstance.IsConnected = True Then
                    ' The monitor's OID field is what WMIgetStorageSpace receives.
                    arr = WMIInstance.WMIgetStorageSpace(snmpconf.OID)
                Else
                    ' The storage sends in this method do not test AgentConnected first. A failure
                    ' goes to the WCF Catch clauses below, which log it and clear the flag.
                    snmpconf.Status = FGGeneral.MonitorStatus.Offline
                    snmpconf.StatusText = WMIInstance.LoginStatus
                    ' Every failed storage sample here carries 100 in the last argument, and a
                    ' good one carries 0.
                    wcfClient.nsClient.Agent_WriteDataDeviceStorageUsageStatisticsToDB2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, 0, 0, 0, 0, 0, 100)
                    Exit Sub
                End If

                ' A Nothing arr sends nothing and leaves the monitor status as it was.
                If Not IsNothing(arr) Then
                    If arr.Count > 0 Then
                        Dim Freespace As Long
                        Dim Totalspace As Long
                        Dim UsedSpace As Long
                        Dim FreePercent As Long
                        Dim Usedpercent As Long
                        ' Item 0 is the free space and item 1 the total. Both are scaled by powers
                        ' of 1024 below to give MB and GB.
                        Freespace = CType(arr.Item(0), Long)
                        ' A value that does not convert to Long throws, and the general Catch
                        ' reports the monitor Offline with the exception text.
                        Totalspace = CType(arr.Item(1), Long)
                        ' Example: 500 total and 120 free give 380 used.
                        UsedSpace = Totalspace - Freespace
                        ' Assigning to Long rounds to the nearest whole percent, with halves going
                        ' to even. Example: 100 GB total with 25 GB free gives UsedSpace 75 GB,
                        ' FreePercent 75 and Usedpercent 25, and the text below shows "Used 75%".
                        ' A Totalspace of 0 makes the division NaN or infinite. The conversion to
                        ' Long then throws, and the general Catch marks the monitor Offline.
                        FreePercent = (UsedSpace / Totalspace) * 100
                        Usedpercent = (Freespace / Totalspace) * 100
                        snmpconf.Status = FGGeneral.MonitorStatus.OK
                        snmpconf.StatusText = "OK"
                        ' LastValue is set here and again with the same number in both formatting
                        ' branches, so it keeps its value even if the formatting throws.
                        snmpconf.LastValue = FreePercent
                        Try

                            ' More than 999 MB free switches the text to GB. Example:
                            ' 5,368,709,120 free gives 5,120 MB, shown as "5.00 GB".
                            If Freespace / 1024 / 1024 > 999 Then
                                Dim FreeGB As Double = Freespace / 1024 / 1024 / 1024
                                ' CalcBytesShortSizeDescr formats the total, while the free figure
                                ' is computed here in GB with two decimals.
                                snmpconf.LastTextValue = "Used " & FreePercent & "% - Free " & FreeGB.ToString("0.00") & " GB of " & FGGeneral.mdSyslogFunctions.CalcBytesShortSizeDescr(Totalspace)
                                snmpconf.LastValue = FreePercent
                            Else
                                Dim FreeMB As Double = Freespace / 1024 / 1024
                                ' Below the threshold the free amount is shown in MB with two
                                ' decimals. Example: 524,288,000 bytes free gives "500.00 MB".
                                snmpconf.LastTextValue = "Used " & FreePercent & "% - Free " & FreeMB.ToString("0.00") & " MB of " & FGGeneral.mdSyslogFunctions.CalcBytesShortSizeDescr(Totalspace)
                                snmpconf.LastValue = FreePercent
                            End If
                        Catch ex As Exception
                        End Try
                        ' The figures go in the order total, used, free, then the two percentages
                        ' as computed above, then 0.
                        wcfClient.nsClient.Agent_WriteDataDeviceStorageUsageStatisticsToDB2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, Totalspace, UsedSpace, Freespace, Usedpercent, FreePercent, 0)
                    Else

                        snmpconf.Status = FGGeneral.MonitorStatus.Offline
                        ' An empty list is sent as a failed sample, with zeros and 100.
                        snmpconf.StatusText = "No data retrieved"
                        wcfClient.nsClient.Agent_WriteDataDeviceStorageUsageStatisticsToDB2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, 0, 0, 0, 0, 0, 100)
                    End If
                End If
            Else

                snmpconf.Status = FGGeneral.MonitorStatus.Offline
                ' This text tells a missing instance apart from the LoginStatus text of a
                ' disconnected one.
                snmpconf.StatusText = "WMI Not running"
                wcfClient.nsClient.Agent_WriteDataDeviceStorageUsageStatisticsToDB2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, 0, 0, 0, 0, 0, 100)
            End If
        Catch ex As ServiceModel.EndpointNotFoundException
            ' The WCF Catches log the failure and clear the flag but send no status update for
            ' this monitor.
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_Storage : EndpointNotFound " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.FaultException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_Storage : Fault Exception " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.CommunicationException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_Storage : Comm. Exception " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False
        Catch ex As Exception
            ' Non-WCF failures mark the monitor Offline with the exception text and try one status
            ' update while the flag is still set. If that update throws, the exception leaves the
            ' method.
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_Storage :  " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            snmpconf.Status = FGGeneral.MonitorStatus.Offline
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            If wcfClient.AgentConnected = True Then
                wcfClient.nsClient.Agent_UpdateMonitorStatus(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, snmpconf)
            End If


        End Try
    End Sub

    Public Sub MonitorWMI_Process(ByVal snmpconf As FGGeneral.SNMPMonitorConfiguration, ByVal StatTime As Long)

        Try
            ' A direct caller passing another agent type gets no processing and no status update.
            If snmpconf.MonAgentType = FGGeneral.MonitorAgentType.WMIAgent Then
                ' Exceptions here do not reach the outer Catch clauses. EndpointNotFoundException
                ' and CommunicationException land in the inner general Catch, which marks the
                ' monitor Offline without clearing AgentConnected.
                Try

                    If IsNothing(WMIInstance) = True Then
                        ' Built like the other on-demand instances, with all six handlers but
                        ' without WMIConnect.
                        WMIInstance = New NSWMI.WMIClass("", "", "", ".", mdConfig.AgentConfiguration.CollectEventlog)
                        AddHandler WMIInstance.UpdateMonitor, AddressOf UpdateMonitor
                        AddHandler WMIInstance.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                        AddHandler WMIInstance.WMIProcess, AddressOf WMIProcessHandler
                        AddHandler WMIInstance.WMIError, AddressOf WMIErrorHandler
                        AddHandler WMIInstance.WMIEventLog, AddressOf SendEventLogToServer
                        AddHandler WMIInstance.ReturnWMIInOutAllCounters, AddressOf WMISendAllInterfaceCounters

                    End If
                    If WMIInstance.IsConnected = True Then
                        snmpconf.MonitorUTCTime = StatTime
                        ' Nothing is sent from this method on this path. Process results come back
                        ' through the handlers wired to WMIInstance.
                        WMIInstance.WMIgetProcessData(snmpconf)

                    Else
                        snmpconf.MonitorUTCTime = StatTime

                        snmpconf.RunFirstTime = False
                        snmpconf.Status = FGGeneral.MonitorStatus.Offline
                        snmpconf.StatusText = WMIInstance.LoginStatus
                        snmpconf.LastTextValue = ""
                        ' For an FG_ProcessMemory monitor the null sample carries zeroed process
                        ' figures with Loss 100.
                        SaveMonitorNullDataFromAgent(snmpconf)
                        If wcfClient.AgentConnected = True Then
                            wcfClient.nsClient.Agent_UpdateMonitorStatus(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, snmpconf)
                        End If


                    End If
                Catch ex As ServiceModel.FaultException
                    mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_Process : Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
                    ' A fault here is logged and clears the flag. Every other exception, WCF or
                    ' not, goes to the next Catch.
                    wcfClient.AgentConnected = False
                Catch ex As Exception
                    ' Logged as a communication fault whatever the exception type. If
                    ' Agent_UpdateMonitorStatus here throws, that exception reaches the outer
                    ' Catch clauses.
                    mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_Process : Comm. Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
                    snmpconf.Status = FGGeneral.MonitorStatus.Offline
                    snmpconf.StatusText = ex.Message
                    snmpconf.LastTextValue = ""
                    If wcfClient.AgentConnected = True Then
                        wcfClient.nsClient.Agent_UpdateMonitorStatus(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, snmpconf)
                    End If


                End Try

            End If
        Catch ex As ServiceModel.EndpointNotFoundException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_Process : EndPointNotFound " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.FaultException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_Process : Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.CommunicationException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_Process : Comm. Exception " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False
        Catch ex As Exception
            ' Reached when an inner Catch throws a non-WCF exception. It marks the monitor Offline
            ' again and makes one more status update.
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_Process : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            snmpconf.Status = FGGeneral.MonitorStatus.Offline
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            If wcfClient.AgentConnected = True Then
                wcfClient.nsClient.Agent_UpdateMonitorStatus(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, snmpconf)
            End If

        End Try
    End Sub

    Public Sub MonitorWMI_ProcessCount(ByVal snmpconf As FGGeneral.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Dim ProcessCount As Integer = 0
        Try

            If IsNothing(WMIInstance) = True Then
                WMIInstance = New NSWMI.WMIClass("", "", "", ".", mdConfig.AgentConfiguration.CollectEventlog)
                AddHandler WMIInstance.UpdateMonitor, AddressOf UpdateMonitor
                AddHandler WMIInstance.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                AddHandler WMIInstance.WMIProcess, AddressOf WMIProcessHandler
                AddHandler WMIInstance.WMIError, AddressOf WMIErrorHandler
                AddHandler WMIInstance.WMIEventLog, AddressOf SendEventLogToServer

                AddHandler WMIInstance.ReturnWMIInOutAllCounters, AddressOf WMISendAllInterfaceCounters

            End If

            If WMIInstance.IsConnected = True Then
                ' The monitor's OID is passed as the process to count.
                ProcessCount = WMIInstance.WMIgetProcessCount(snmpconf.OID)
                ' A count of 0 is valid and reported OK. A value of -1 means no data and is sent
                ' with 100. Any other negative value sends nothing and leaves the status as it
                ' was.
                If ProcessCount >= 0 Then
                    snmpconf.Status = FGGeneral.MonitorStatus.OK
                    snmpconf.StatusText = "OK"
                    ' Value and text both hold the count as a string, e.g. "4" for four running
                    ' instances.
                    snmpconf.LastValue = ProcessCount.ToString
                    snmpconf.LastTextValue = ProcessCount.ToString
                    If wcfClient.AgentConnected = True Then
                        ' The data sample goes before the status update, so if the first send
                        ' throws, the second is not attempted.
                        wcfClient.nsClient.Agent_AddMonitorData(mdConfig.AgentConfiguration.DeviceID, snmpconf.Device, StatTime, snmpconf.MonitorID, ProcessCount, "", 0, 0)
                        wcfClient.nsClient.Agent_UpdateMonitorStatus(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, snmpconf)
                    End If

                ElseIf ProcessCount = -1 Then
                    snmpconf.Status = FGGeneral.MonitorStatus.Offline
                    snmpconf.StatusText = "No data retrieved"
                    If wcfClient.AgentConnected = True Then
                        ' The -1 itself is sent as the value, with 100.
                        wcfClient.nsClient.Agent_AddMonitorData(mdConfig.AgentConfiguration.DeviceID, snmpconf.Device, StatTime, snmpconf.MonitorID, ProcessCount, "", 100, 0)
                        wcfClient.nsClient.Agent_UpdateMonitorStatus(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, snmpconf)
                    End If

                End If

            Else
                snmpconf.Status = FGGeneral.MonitorStatus.Offline
                snmpconf.StatusText = WMIInstance.LoginStatus
                If wcfClient.AgentConnected = True Then
                    ' The offline sample carries a count of 0 with 100.
                    wcfClient.nsClient.Agent_AddMonitorData(mdConfig.AgentConfiguration.DeviceID, snmpconf.Device, StatTime, snmpconf.MonitorID, ProcessCount, "", 100, 0)
                    wcfClient.nsClient.Agent_UpdateMonitorStatus(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, snmpconf)
                End If

            End If
        Catch ex As ServiceModel.EndpointNotFoundException
            ' Endpoint and communication failures clear the flag without logging.
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.FaultException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_ProcessCount : Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.CommunicationException
            wcfClient.AgentConnected = False
        Catch ex As Exception
            ' Non-WCF failures mark the monitor Offline with the exception text. If the status
            ' update throws, the exception leaves the method.
            snmpconf.Status = FGGeneral.MonitorStatus.Offline
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            If wcfClient.AgentConnected = True Then
                wcfClient.nsClient.Agent_UpdateMonitorStatus(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, snmpconf)
            End If


        End Try
    End Sub

    Public Sub MonitorWMI_FileCount(ByVal snmpconf As FGGeneral.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Dim FileCount As Integer = 0
        ' Defaults to False, which is also what an empty WQL leaves it as.
        Dim IncludeSubfolders As Boolean
        Try
            ' Set first, so every path, the error path included, carries this pass's time.
            snmpconf.MonitorUTCTime = StatTime
            If IsNothing(WMIInstance) = True Then
                WMIInstance = New NSWMI.WMIClass("", "", "", ".", mdConfig.AgentConfiguration.CollectEventlog)
                AddHandler WMIInstance.UpdateMonitor, AddressOf UpdateMonitor
                AddHandler WMIInstance.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                AddHandler WMIInstance.WMIProcess, AddressOf WMIProcessHandler
                AddHandler WMIInstance.WMIError, AddressOf WMIErrorHandler
                AddHandler WMIInstance.WMIEventLog, AddressOf SendEventLogToServer
                AddHandler WMIInstance.ReturnWMIInOutAllCounters, AddressOf WMISendAllInterfaceCounters

            End If
            If WMIInstance.IsConnected = True Then
                If String.IsNullOrEmpty(snmpconf.WQL) = False Then
                    ' Only the first comma-separated field of WQL is read, and only the exact
                    ' uppercase "TRUE" sets the flag. "TRUE,x" gives True; "true,x" or an empty
                    ' WQL gives False.
                    If Split(snmpconf.WQL, ",")(0) = "TRUE" Then
                        IncludeSubfolders = True
                    Else
                        IncludeSubfolders = False
                    End If
                End If
                ' The monitor's OID is passed as the location to count, together with the
                ' subfolder flag.
                FileCount = WMIInstance.WMIgetFileCount(snmpconf.OID, IncludeSubfolders)
                ' A value of -1 means no data and is reported with 100. Any other negative count
                ' sends nothing and leaves the status as it was.
                If FileCount >= 0 Then
                    Try
                        ' The FILECOUNT bucket is created once per monitor and updated in place on
                        ' later runs, so the key must stay the same. A failure here is ignored and
                        ' the sample is still sent.
                        Dim dbu As FGGeneral.DataBucket = FGGeneral.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FILECOUNT")
                        If IsNothing(dbu) = False Then
                            dbu.Val = FileCount
                            dbu.DateTimeUTC = StatTime
                        Else
                            Dim newbu As New FGGeneral.DataBucket
                            newbu.Key = "FILECOUNT"
                            newbu.Description = "Total File Count - " & snmpconf.OID
                            newbu.MonType = FGGeneral.MonitorType.FG_ProcessCount
                            newbu.Val = FileCount
                            newbu.DateTimeUTC = StatTime
                            newbu.Legend = "Nr"
                            ' The bucket is added to the monitor's own list. If that list is
                            ' Nothing, the Add throws, the exception is swallowed, and the sample
                            ' goes out without a bucket.
                            snmpconf.DataBuckets.Add(newbu)
                        End If
                    Catch ex As Exception

                    End Try

                    snmpconf.Status = FGGeneral.MonitorStatus.OK
                    snmpconf.StatusText = "OK"
                    ' ResponseTime is not set in this method, so the send below carries whatever
                    ' value the monitor arrived with.
                    snmpconf.LastValue = FileCount.ToString
                    snmpconf.LastTextValue = FileCount.ToString
                    If wcfClient.AgentConnected = True Then
                        wcfClient.nsClient.Agent_AddMonitorData2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, snmpconf.LastValue, snmpconf.LastTextValue, 0, snmpconf.ResponseTime)
                    End If
                Else
                    If FileCount = -1 Then
                        snmpconf.Status = FGGeneral.MonitorStatus.Offline
                        snmpconf.StatusText = "No data retrieved"
                        If wcfClient.AgentConnected = True Then
                            ' The -1 goes out as both the value and the text, with 100.
                            wcfClient.nsClient.Agent_AddMonitorData2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, FileCount, FileCount.ToString, 100, 0)
                        End If
                    End If
                End If
            Else
                snmpconf.Status = FGGeneral.MonitorStatus.Offline
                snmpconf.StatusText = WMIInstance.LoginStatus
                If wcfClient.AgentConnected = True Then
                    ' While WMI is down the count is still 0, sent as 0 and "0" with 100.
                    wcfClient.nsClient.Agent_AddMonitorData2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, FileCount, FileCount.ToString, 100, 0)
                End If
            End If
        Catch ex As ServiceModel.FaultException
            ' Only faults are caught by type here. Endpoint and other communication failures go to
            ' the general Catch, which leaves AgentConnected set and tries a status update; if
            ' that fails too, the exception leaves the method.
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_ProcessCount : Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
            wcfClient.AgentConnected = False
        Catch ex As Exception
            snmpconf.Status = FGGeneral.MonitorStatus.Offline
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            If wcfClient.AgentConnected = True Then
                wcfClient.nsClient.Agent_UpdateMonitorStatus(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, snmpconf)
            End If
        End Try
    End Sub

    Public Sub MonitorWMI_FileLastModified(ByVal snmpconf As FGGeneral.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Dim LastModified As DateTime
        Try

            If IsNothing(WMIInstance) = True Then
                WMIInstance = New NSWMI.WMIClass("", "", "", ".", mdConfig.AgentConfiguration.CollectEventlog)
                AddHandler WMIInstance.UpdateMonitor, AddressOf UpdateMonitor
                AddHandler WMIInstance.WriteMonitorData, AddressOf SaveMonitorDataFromAgent
                AddHandler WMIInstance.WMIProcess, AddressOf WMIProcessHandler
                AddHandler WMIInstance.WMIError, AddressOf WMIErrorHandler
                AddHandler WMIInstance.WMIEventLog, AddressOf SendEventLogToServer
                AddHandler WMIInstance.ReturnWMIInOutAllCounters, AddressOf WMISendAllInterfaceCounters

            End If
            If WMIInstance.IsConnected = True Then

                ' An empty WQL is passed on as "".
                If String.IsNullOrEmpty(snmpconf.WQL) = False Then
                    ' The WQL text goes in as the second argument. A Status True result with an
                    ' empty DataString throws on Item(0), so the general Catch, not the no-date
                    ' branch below, reports that case.
                    Dim r As FGGeneral.ActionResult = WMIInstance.WMIgetFileLastModified(snmpconf.OID, snmpconf.WQL)
                    If r.Status = True Then
                        LastModified = WMIInstance.WMIDateStringToDateTime(r.DataString.Item(0))
                    End If
                Else
                    Dim r As FGGeneral.ActionResult = WMIInstance.WMIgetFileLastModified(snmpconf.OID, "")
                    If r.Status = True Then
                        LastModified = WMIInstance.WMIDateStringToDateTime(r.DataString.Item(0))
                    End If
                End If
                ' A LastModified still at its default value, DateTime.MinValue, means no date was
                ' obtained: either the call returned Status False or it threw.
                If DateTime.Compare(LastModified, Nothing) <> 0 Then
                    Dim tsp As TimeSpan
                    ' The age is Now minus LastModified. Example: a file changed 2 hours earlier
                    ' gives 7,200 seconds.
                    tsp = Now.Subtract(LastModified)
                    Try
                        Dim dbu As FGGeneral.DataBucket = FGGeneral.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FILELASTMODIFIED")
                        If IsNothing(dbu) = False Then
                            ' The bucket holds the age in seconds as its value and the date as
                            ' text.
                            dbu.Val = tsp.TotalSeconds
                            dbu.TextVal = "Last Modified" & " " & LastModified.ToShortDateString & " " & LastModified.ToLongTimeString
                            dbu.DateTimeUTC = StatTime
                        Else
                            Dim newbu As New FGGeneral.DataBucket
                            newbu.Key = "FILELASTMODIFIED"
                            newbu.Description = "File last modified - " & snmpconf.OID
                            newbu.MonType = FGGeneral.MonitorType.FG_LastModified
                            newbu.Val = tsp.TotalSeconds
                            newbu.TextVal = "Last Modified" & " " & LastModified.ToShortDateString & " " & LastModified.ToLongTimeString
                            newbu.DateTimeUTC = StatTime
                            newbu.Legend = "Timespan"
                            snmpconf.DataBuckets.Add(newbu)
                        End If
                    Catch ex As Exception

                    End Try

                    snmpconf.Status = FGGeneral.MonitorStatus.OK
                    snmpconf.StatusText = "OK"
                    ' LastValue takes the same age in seconds as the bucket.
                    snmpconf.LastValue = tsp.TotalSeconds
                    snmpconf.LastTextValue = "Last Modified" & " " & LastModified.ToShortDateString & " " & LastModified.ToLongTimeString
                    ' MonitorUTCTime is set on this path, the disconnected path and the error
                    ' path, but not on the no-date path below. Each send still gets StatTime as
                    ' its first argument.
                    snmpconf.MonitorUTCTime = StatTime
                    If wcfClient.AgentConnected = True Then
                        wcfClient.nsClient.Agent_AddMonitorData2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, snmpconf.LastValue, snmpconf.LastTextValue, 0, snmpconf.ResponseTime)
                    End If
                Else
                    Try
                        Dim dbu As FGGeneral.DataBucket = FGGeneral.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FILELASTMODIFIED")
                        If IsNothing(dbu) = False Then
                            ' An existing bucket is reset to 0 and "No Datetime". A new bucket
                            ' gets a longer text but the same 0.
                            dbu.Val = 0
                            dbu.TextVal = "No Datetime"
                            dbu.DateTimeUTC = StatTime
                        Else
                            Dim newbu As New FGGeneral.DataBucket
                            newbu.Key = "FILELASTMODIFIED"
                            newbu.Description = "File Last Modified - " & snmpconf.OID
                            newbu.MonType = FGGeneral.MonitorType.FG_LastModified
                            newbu.Val = 0
                            newbu.TextVal = "No Last Modified Datetime received"
                            newbu.DateTimeUTC = StatTime
                            newbu.Legend = "Timespan"
                            snmpconf.DataBuckets.Add(newbu)
                        End If
                    Catch ex As Exception

                    End Try
                    snmpconf.Status = FGGeneral.MonitorStatus.Offline
                    snmpconf.StatusText = "Monitor failed to get Last modifed date"
                    ' The failed read is sent with 0 in the seventh argument, while the
                    ' disconnected path below sends 100.
                    snmpconf.LastValue = 0
                    snmpconf.LastTextValue = "No Datetime"

                    If wcfClient.AgentConnected = True Then
                        wcfClient.nsClient.Agent_AddMonitorData2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, snmpconf.LastValue, snmpconf.LastTextValue, 0, snmpconf.ResponseTime)
                    End If
                End If

            Else
                snmpconf.Status = FGGeneral.MonitorStatus.Offline
                snmpconf.StatusText = WMIInstance.LoginStatus
                snmpconf.MonitorUTCTime = StatTime
                If wcfClient.AgentConnected = True Then
                    ' Sends 0, with the LoginStatus text as the text value, and 100.
                    wcfClient.nsClient.Agent_AddMonitorData2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, 0, snmpconf.StatusText, 100, 0)
                End If
            End If
        Catch ex As Exception
            ' Covers all failures alike, WCF ones included. AgentConnected is not cleared here,
            ' and a failing status update leaves the method.
            snmpconf.Status = FGGeneral.MonitorStatus.Offline
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            snmpconf.MonitorUTCTime = StatTime
            If wcfClient.AgentConnected = True Then
                wcfClient.nsClient.Agent_UpdateMonitorStatus(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, snmpconf)
            End If
        End Try
    End Sub

    Public Sub MonitorWMI_Commandline(ByVal snmpconf As FGGeneral.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Try
            ' A Nothing or inactive monitor starts no process.
            If IsNothing(snmpconf) = False Then
                If snmpconf.Active = True Then

                    ' The process runs outside this pass, and its result arrives in
                    ' CommandLineMonitorOutputHandler rather than here. The class receives 30000,
                    ' the monitor and this pass's StatTime.
                    Dim CommandLineMonitor As New CommandLineMonitorClass(snmpconf.OID, 30000, snmpconf, StatTime)
                    ' The handler is attached before StartProcess, so no result can be raised
                    ' before a handler is in place.
                    AddHandler CommandLineMonitor.CommandLineOutput, AddressOf CommandLineMonitorOutputHandler
                    ' A failure to create or start the process is swallowed, and the monitor gets
                    ' no status for this pass.
                    CommandLineMonitor.StartProcess()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub CommandLineMonitorOutputHandler(ByVal MonitorData As FGGeneral.SNMP_Data, ByVal ProcessOutput As String, ByVal SnmpConf As FGGeneral.SNMPMonitorConfiguration, ByVal Stattime As Long)
        Try
            ' Result of the process started in MonitorWMI_Commandline, delivered through the
            ' CommandLineOutput event. Status True with a Value other than "Success" or "Failed"
            ' marks the monitor OK but sends nothing. LastValue is set only while connected.
            If MonitorData.Status = True Then
                SnmpConf.Status = FGGeneral.MonitorStatus.OK
                SnmpConf.LastTextValue = ProcessOutput
                ' A Nothing Value throws here, and the general Catch swallows it, so no status
                ' goes out.
                Select Case MonitorData.Value.ToString
                    Case "Success"
                        ' The response time is shown through getPrettyTimeFromMilliSeconds.
                        SnmpConf.StatusText = "Success - Response Time : " & FGGeneral.mdSyslogFunctions.getPrettyTimeFromMilliSeconds(MonitorData.ResponseTime)
                        If wcfClient.AgentConnected = True Then
                            SnmpConf.LastValue = 1
                            ' This send passes SnmpConf.Device as the third argument, where most
                            ' other Agent_AddMonitorData2 calls here pass the agent IP through
                            ' INET_ATON.
                            wcfClient.nsClient.Agent_AddMonitorData2(Stattime, mdConfig.AgentConfiguration.DeviceID, SnmpConf.Device, SnmpConf, 1, ProcessOutput, 0, MonitorData.ResponseTime)

                        End If

                    Case "Failed"
                        SnmpConf.StatusText = "Failed - Response Time : " & FGGeneral.mdSyslogFunctions.getPrettyTimeFromMilliSeconds(MonitorData.ResponseTime)
                        If wcfClient.AgentConnected = True Then
                            SnmpConf.LastValue = 0
                            wcfClient.nsClient.Agent_AddMonitorData2(Stattime, mdConfig.AgentConfiguration.DeviceID, SnmpConf.Device, SnmpConf, 0, ProcessOutput, 0, MonitorData.ResponseTime)
                        End If
                End Select
            Else
                SnmpConf.Status = FGGeneral.MonitorStatus.Offline
                SnmpConf.StatusText = "Monitor Error " + ProcessOutput
                SnmpConf.LastTextValue = ProcessOutput + " - Response Time : " & FGGeneral.mdSyslogFunctions.getPrettyTimeFromMilliSeconds(MonitorData.ResponseTime)
                If wcfClient.AgentConnected = True Then
                    SnmpConf.LastValue = 0
                    ' A failed run sends 0 with the process output and 100.
                    wcfClient.nsClient.Agent_AddMonitorData2(Stattime, mdConfig.AgentConfiguration.DeviceID, SnmpConf.Device, SnmpConf, 0, ProcessOutput, 100, MonitorData.ResponseTime)
                End If
            End If
        Catch ex As ServiceModel.FaultException
            ' Other exceptions are swallowed without logging and leave AgentConnected as it was.
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.CommandLineMonitorOutputHandler : Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
            wcfClient.AgentConnected = False
        Catch ex As Exception
        End Try
    End Sub

    Public Sub MonitorPowershell_WindowsDHCP(ByVal snmpconf As FGGeneral.SNMPMonitorConfiguration, ByVal StatTime As Long)

        Dim DHCPStatus As FGGeneral.SNMP_Data

        Dim UsedAddress As Long
        Dim FreeAddress As Long
        Dim TotalAddress As Long

        Try
            ' Set before the PowerShell query, so every path carries this pass's time.
            snmpconf.MonitorUTCTime = StatTime
            ' The query runs on the timer thread and holds up the rest of the monitor pass until
            ' it returns.
            DHCPStatus = PowerShellMonitors.getDHCPUsage_PowerShell(snmpconf)
            If IsNothing(DHCPStatus) = False Then
                If DHCPStatus.Status = True Then

                    ' Value(0) is the used address count and Value(1) the free one; the total is
                    ' their sum. Example: 180 used and 70 free give 250 and the text "Free
                    ' Addresses 70 - of 250".
                    UsedAddress = DHCPStatus.Value(0)
                    FreeAddress = DHCPStatus.Value(1)
                    TotalAddress = FreeAddress + UsedAddress
                    Try
                        ' Each of the three buckets is created on first use and updated in place
                        ' afterwards, keyed by its fixed name. A failure on one bucket stops
                        ' neither the others nor the send.
                        Dim dbu As FGGeneral.DataBucket = FGGeneral.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "TOTALDHCPADDR")
                        If IsNothing(dbu) = False Then
                            dbu.Val = TotalAddress
                            dbu.DateTimeUTC = StatTime

                        Else
                            Dim newbu As New FGGeneral.DataBucket
                            newbu.Key = "TOTALDHCPADDR"
                            newbu.Description = "Total Addreses in DHCP Scope"
                            newbu.MonType = FGGeneral.MonitorType.FG_DHCPUsage
                            newbu.Val = TotalAddress
                            newbu.DateTimeUTC = StatTime
                            newbu.Legend = "Addresses"
                            snmpconf.DataBuckets.Add(newbu)
                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        Dim dbu As FGGeneral.DataBucket = FGGeneral.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "FREEDHCPADDR")
                        If IsNothing(dbu) = False Then
                            dbu.Val = FreeAddress
                            dbu.DateTimeUTC = StatTime

                        Else
                            Dim newbu As New FGGeneral.DataBucket
                            newbu.Key = "FREEDHCPADDR"
                            newbu.Description = "Free Addresses in Scope"
                            newbu.MonType = FGGeneral.MonitorType.FG_DHCPUsage
                            newbu.Val = FreeAddress
                            newbu.DateTimeUTC = StatTime
                            newbu.Legend = "Addresses"
                            snmpconf.DataBuckets.Add(newbu)
                        End If
                    Catch ex As Exception

                    End Try
                    Try
                        Dim dbu As FGGeneral.DataBucket = FGGeneral.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "USEDDHCPADDR")
                        If IsNothing(dbu) = False Then
                            dbu.Val = UsedAddress
                            dbu.DateTimeUTC = StatTime

                        Else
                            Dim newbu As New FGGeneral.DataBucket
                            newbu.Key = "USEDDHCPADDR"
                            newbu.Description = "Used Addresses in Scope"
                            newbu.MonType = FGGeneral.MonitorType.FG_DHCPUsage
                            newbu.Val = UsedAddress
                            newbu.DateTimeUTC = StatTime
                            newbu.Legend = "Addresses"
                            snmpconf.DataBuckets.Add(newbu)
                        End If
                    Catch ex As Exception

                    End Try

                    snmpconf.Status = FGGeneral.MonitorStatus.OK
                    ' The status text comes from the PowerShell result rather than a fixed "OK".
                    snmpconf.StatusText = DHCPStatus.StatusText
                    snmpconf.LastValue = FreeAddress
                    snmpconf.LastTextValue = "Free Addresses " & FreeAddress & " - of " & TotalAddress
                    snmpconf.LastValue = FreeAddress
                    ' The query's own response time is stored on the monitor and sent with the
                    ' sample.
                    snmpconf.ResponseTime = DHCPStatus.ResponseTime
                    If wcfClient.AgentConnected = True Then
                        wcfClient.nsClient.Agent_AddMonitorData2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, snmpconf.LastValue, snmpconf.LastTextValue, 0, snmpconf.ResponseTime)
                    End If
                Else
                    ' A non-Nothing result with Status False sends 0 with 100.
                    If DHCPStatus.Status = False Then
                        snmpconf.Status = FGGeneral.MonitorStatus.Offline
                        snmpconf.StatusText = DHCPStatus.StatusText
                        If wcfClient.AgentConnected = True Then
                            ' A failed query is sent as 0 and "0" with 100.
                            wcfClient.nsClient.Agent_AddMonitorData2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, 0, "0", 100, 0)
                        End If
                    End If
                End If

            Else

                ' A Nothing result only updates the status; no data sample is sent.
                snmpconf.Status = FGGeneral.MonitorStatus.Offline
                snmpconf.StatusText = "No data retrieved"
                If wcfClient.AgentConnected = True Then
                    wcfClient.nsClient.Agent_UpdateMonitorStatus(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, snmpconf)
                End If
            End If
        Catch ex As ServiceModel.FaultException
            ' Only faults clear the flag. Endpoint and communication failures go to the general
            ' Catch with the rest.
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorPowershell_WindowsDHCP : Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
            wcfClient.AgentConnected = False
        Catch ex As Exception
            snmpconf.Status = FGGeneral.MonitorStatus.Offline
            snmpconf.StatusText = ex.Message.ToString
            snmpconf.LastTextValue = ""
            If wcfClient.AgentConnected = True Then
                wcfClient.nsClient.Agent_UpdateMonitorStatus(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, snmpconf)
            End If
        End Try
    End Sub

    Public Sub MonitorPowershell_WindowsDHCPFailoverStatus(ByVal snmpconf As FGGeneral.SNMPMonitorConfiguration, ByVal StatTime As Long)

        Dim DHCPStatus As FGGeneral.SNMP_Data

        Dim ServerStatus As String
        Dim ClientStatus As String
        Dim StatusValue As Integer


        Try
            snmpconf.MonitorUTCTime = StatTime
            DHCPStatus = PowerShellMonitors.getDHCPUServerFailoverStatus_PowerShell(snmpconf)
            If IsNothing(DHCPStatus) = False Then
                If DHCPStatus.Status = True Then

                    ' Value(0) is the server state text and Value(1) a second state. Only the
                    ' first decides the result.
                    ServerStatus = DHCPStatus.Value(0).ToString
                    ClientStatus = DHCPStatus.Value(1).ToString
                    ' Only an exact "Normal" gives 1 and is sent with 0. Any other state gives 0
                    ' and is sent with 100.
                    If ServerStatus = "Normal" Then
                        StatusValue = 1 'TRUE RESULT
                    Else
                        StatusValue = 0 'FALSE RESULT
                    End If

                    Try
                        ' The DHCPFAILOVERSTATUS bucket keeps both the state text and its value of
                        ' 1 or 0.
                        Dim dbu As FGGeneral.DataBucket = FGGeneral.mdSyslogFunctions.DataBucketKeyExist(snmpconf.DataBuckets, "DHCPFAILOVERSTATUS")
                        If IsNothing(dbu) = False Then
                            dbu.TextVal = ServerStatus
                            dbu.DateTimeUTC = StatTime
                            dbu.Val = StatusValue
                        Else
                            Dim newbu As New FGGeneral.DataBucket
                            newbu.Key = "DHCPFAILOVERSTATUS"
                            newbu.Description = "DHCP Failover Status"
                            newbu.MonType = FGGeneral.MonitorType.FG_DHCPFailoverStatus
                            newbu.TextVal = ServerStatus
                            newbu.Val = StatusValue
                            newbu.DateTimeUTC = StatTime
                            newbu.Legend = "Status"
                            snmpconf.DataBuckets.Add(newbu)
                        End If
                    Catch ex As Exception

                    End Try

                    ' Status is OK whenever the query itself succeeded, whatever the failover
                    ' state. A state other than "Normal" shows only in the value 0 and the 100
                    ' sent.
                    snmpconf.Status = FGGeneral.MonitorStatus.OK
                    snmpconf.StatusText = DHCPStatus.StatusText
                    snmpconf.LastTextValue = ServerStatus
                    snmpconf.LastValue = StatusValue

                    snmpconf.ResponseTime = DHCPStatus.ResponseTime
                    If wcfClient.AgentConnected = True Then
                        If ServerStatus = "Normal" Then
                            wcfClient.nsClient.Agent_AddMonitorData2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, snmpconf.LastValue, snmpconf.LastTextValue, 0, DHCPStatus.ResponseTime)
                        Else
                            wcfClient.nsClient.Agent_AddMonitorData2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, snmpconf.LastValue, snmpconf.LastTextValue, 100, DHCPStatus.ResponseTime)
                        End If


                    End If
                Else
                    If DHCPStatus.Status = False Then
                        snmpconf.Status = FGGeneral.MonitorStatus.Offline
                        snmpconf.StatusText = DHCPStatus.StatusText
                        If wcfClient.AgentConnected = True Then
                            wcfClient.nsClient.Agent_AddMonitorData2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, 0, "0", 100, 0)
                        End If
                    End If
                End If

            Else

                snmpconf.Status = FGGeneral.MonitorStatus.Offline
                ' A Nothing result sends only the status update.
                snmpconf.StatusText = "No DHCP Failover Status retrieved"
                If wcfClient.AgentConnected = True Then
                    wcfClient.nsClient.Agent_UpdateMonitorStatus(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, snmpconf)
                End If
            End If
        Catch ex As ServiceModel.FaultException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorPowershell_WindowsDHCPFailoverStatus : Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
            wcfClient.AgentConnected = False
        Catch ex As Exception
            snmpconf.Status = FGGeneral.MonitorStatus.Offline
            snmpconf.StatusText = ex.Message.ToString
            snmpconf.LastTextValue = ""
            If wcfClient.AgentConnected = True Then
                wcfClient.nsClient.Agent_UpdateMonitorStatus(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, snmpconf)
            End If
        End Try
    End Sub

    Public Sub MonitorWMI_CPU(ByVal snmpconf As FGGeneral.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Try
            If Not IsNothing(WMIInstance) Then
                If WMIInstance.IsConnected = True Then
                    ' Read once, then used for the field, the monitor value and the text. Example:
                    ' 37 gives "Used 37%".
                    Dim CPUPercent As Long = WMIInstance.WMIgetCPUUsage()
                    ' LastCPUUsedVal changes only on a successful read.
                    LastCPUUsedVal = CPUPercent
                    snmpconf.Status = FGGeneral.MonitorStatus.OK
                    snmpconf.StatusText = "OK"
                    snmpconf.LastValue = CPUPercent
                    snmpconf.LastTextValue = "Used " & CPUPercent & "%"
                    If wcfClient.AgentConnected = True Then
                        ' The Long reading is narrowed with CInt for the send.
                        wcfClient.nsClient.Agent_WriteDataDeviceCPUPercentStatisticsToDB2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, CInt(CPUPercent))
                    End If
                Else
                    snmpconf.Status = FGGeneral.MonitorStatus.Offline
                    snmpconf.StatusText = WMIInstance.LoginStatus
                    If wcfClient.AgentConnected = True Then
                        ' While WMI is disconnected, a CPU value of 0 is sent.
                        wcfClient.nsClient.Agent_WriteDataDeviceCPUPercentStatisticsToDB2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, 0)
                    End If
                    Exit Sub
                End If
            Else
                ' This method does not create WMIInstance. A Nothing instance is reported as "No
                ' WMI Agent" and sent as 0.
                snmpconf.Status = FGGeneral.MonitorStatus.Offline
                snmpconf.StatusText = "No WMI Agent"
                snmpconf.LastTextValue = ""
                If wcfClient.AgentConnected = True Then
                    wcfClient.nsClient.Agent_WriteDataDeviceCPUPercentStatisticsToDB2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, 0)
                End If

            End If
        Catch ex As ServiceModel.EndpointNotFoundException
            ' The WCF Catches log and clear the flag without a status update. The general Catch
            ' below marks the monitor Offline and tries one update while connected.
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_CPU : Endpoint Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.FaultException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_CPU : Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.CommunicationException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_CPU : Comm. Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False
        Catch ex As Exception
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_CPU : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            snmpconf.Status = FGGeneral.MonitorStatus.Offline
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            If wcfClient.AgentConnected = True Then
                wcfClient.nsClient.Agent_UpdateMonitorStatus(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, snmpconf)
            End If
        End Try


    End Sub

    Public Sub MonitorWMI_Memory(ByVal snmpconf As FGGeneral.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Try
            Dim Memoryused As Long = 0
            Dim TotalMemory As Long = 0
            Dim FreeMemory As Long = 0
            Dim MemUsagePercent As Long = 0
            If Not IsNothing(WMIInstance) Then
                If WMIInstance.IsConnected = True Then
                    ' Free memory is read before total, the same order LocalCPU_MemMon uses.
                    FreeMemory = WMIInstance.WMIgetFreePhysicalMemory()
                    TotalMemory = WMIInstance.WMIgetTotalMemory()
                    Memoryused = TotalMemory - FreeMemory
                    ' A TotalMemory of 0 makes this NaN, and its conversion to Long throws, so the
                    ' general Catch reports the monitor Offline. Example: 16,000,000 total and
                    ' 4,000,000 free give 12,000,000 used and 75.
                    MemUsagePercent = Memoryused / TotalMemory * 100
                Else
                    snmpconf.Status = FGGeneral.MonitorStatus.Offline
                    snmpconf.StatusText = WMIInstance.LoginStatus
                    If wcfClient.AgentConnected = True Then
                        ' Disconnected WMI sends zeros for used and free.
                        wcfClient.nsClient.Agent_WriteDataDeviceMemUsageStatisticsToDB2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, 0, 0, 0)
                    End If
                    Exit Sub
                End If
            Else
                snmpconf.Status = FGGeneral.MonitorStatus.Offline
                snmpconf.StatusText = "No WMI Agent"
                ' This send and the final one in the method do not test AgentConnected. A failure
                ' goes to the WCF Catches, which clear the flag.
                wcfClient.nsClient.Agent_WriteDataDeviceMemUsageStatisticsToDB2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, 0, 0, 0)
                Exit Sub
            End If
            If TotalMemory = 0 And Memoryused = 0 Then
                LastmemFreeVal = 0
            Else

                ' LastmemFreeVal never goes negative; when used exceeds total it stores 0.
                If TotalMemory < Memoryused Then
                    LastmemFreeVal = 0
                Else
                    ' Total minus used equals the free figure read from WMI.
                    LastmemFreeVal = TotalMemory - Memoryused
                End If
            End If
            LastmemUsedVal = Memoryused
            Try

                ' The GB or MB choice is made on Memoryused, while the number printed is
                ' FreeMemory divided by the chosen unit.
                If Memoryused / 1024 / 1024 > 999 Then
                    ' Example: 4,294,967,296 bytes free gives "4.00 GB".
                    Dim FreeGB As Double = FreeMemory / 1024 / 1024 / 1024
                    snmpconf.LastTextValue = "Used " & MemUsagePercent & "% - Free " & FreeGB.ToString("0.00") & " GB of " & FGGeneral.mdSyslogFunctions.CalcBytesShortSizeDescr(TotalMemory)
                    snmpconf.LastValue = MemUsagePercent
                Else
                    Dim FreeMB As Double = FreeMemory / 1024 / 1024
                    snmpconf.LastTextValue = "Used " & MemUsagePercent & "% - Free " & FreeMB.ToString("0.00") & " MB of " & FGGeneral.mdSyslogFunctions.CalcBytesShortSizeDescr(TotalMemory)
                    snmpconf.LastValue = MemUsagePercent
                End If
            Catch ex As Exception
                ' Formatting errors are logged with the agent IP and do not stop the send below.
                mdConfig.DebugEventlog.WriteEntry("WMI.MonitorWMI_Memory - calculate percentused and MB/GB " + mdConfig.AgentConfiguration.AgentIP + " " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            End Try
            ' OK is set even when the formatting block above threw. In that case LastTextValue and
            ' LastValue keep their previous contents.
            snmpconf.Status = FGGeneral.MonitorStatus.OK
            snmpconf.StatusText = "OK"
            ' The used amount and total minus used go out, with 0 as the last argument.
            wcfClient.nsClient.Agent_WriteDataDeviceMemUsageStatisticsToDB2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, Memoryused, TotalMemory - Memoryused, 0)
        Catch ex As ServiceModel.EndpointNotFoundException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_Memory : Endpoint Fault : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.FaultException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_Memory : Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.CommunicationException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_Memory : Comm. Fault : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False
        Catch ex As Exception
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_Memory : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            snmpconf.Status = FGGeneral.MonitorStatus.Offline
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""
            If wcfClient.AgentConnected = True Then
                wcfClient.nsClient.Agent_UpdateMonitorStatus(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, snmpconf)
            End If
        End Try
    End Sub

    Public Sub MonitorWMI_VirtualMemory(ByVal snmpconf As FGGeneral.SNMPMonitorConfiguration, ByVal StatTime As Long)
        Try
            Dim Memoryused As Long = 0
            Dim TotalMemory As Long = 0
            Dim FreeMemory As Long = 0
            Dim MemUsagePercent As Long = 0
            If Not IsNothing(WMIInstance) Then
                If WMIInstance.IsConnected = True Then
                    ' The figures come from the virtual-memory getters. The rest of the method
                    ' follows MonitorWMI_Memory.
                    FreeMemory = WMIInstance.WMIgetFreeVirtualMemory()
                    TotalMemory = WMIInstance.WMIgetTotalVirtualMemory()
                    Memoryused = TotalMemory - FreeMemory
                    ' As with physical memory, a total of 0 throws on the Long conversion and the
                    ' general Catch reports Offline.
                    MemUsagePercent = Memoryused / TotalMemory * 100
                    ' Unlike MonitorWMI_Memory, this method sets OK before the formatting block.
                    snmpconf.Status = FGGeneral.MonitorStatus.OK
                    snmpconf.StatusText = "OK"
                    ' LastValue holds the used amount only until the formatting block below
                    ' replaces it with the percent. If that block throws, the used amount is the
                    ' value that remains.
                    snmpconf.LastValue = Memoryused
                Else
                    snmpconf.Status = FGGeneral.MonitorStatus.Offline
                    snmpconf.StatusText = WMIInstance.LoginStatus
                    ' The sends in this method do not test AgentConnected.
                    wcfClient.nsClient.Agent_WriteDataDeviceVirtualMemUsageStatisticsToDB2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, 0, 0, 0)
                    Exit Sub
                End If
            Else
                snmpconf.Status = FGGeneral.MonitorStatus.Offline
                snmpconf.StatusText = "No WMI Agent"
                wcfClient.nsClient.Agent_WriteDataDeviceVirtualMemUsageStatisticsToDB2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, 0, 0, 0)
                Exit Sub
            End If
            ' LastmemFreeVal and LastmemUsedVal are shared with MonitorWMI_Memory. Whichever of
            ' the two runs later in a pass leaves its figures here.
            If TotalMemory = 0 And Memoryused = 0 Then
                LastmemFreeVal = 0
            Else

                If TotalMemory < Memoryused Then
                    LastmemFreeVal = 0
                Else
                    LastmemFreeVal = TotalMemory - Memoryused
                End If
            End If
            LastmemUsedVal = Memoryused
            Try

                If Memoryused / 1024 / 1024 > 999 Then
                    Dim FreeGB As Double = FreeMemory / 1024 / 1024 / 1024
                    snmpconf.LastTextValue = "Used " & MemUsagePercent & "% - Free " & FreeGB.ToString("0.00") & " GB of " & FGGeneral.mdSyslogFunctions.CalcBytesShortSizeDescr(TotalMemory)
                    snmpconf.LastValue = MemUsagePercent
                Else
                    Dim FreeMB As Double = FreeMemory / 1024 / 1024
                    snmpconf.LastTextValue = "Used " & MemUsagePercent & "% - Free " & FreeMB.ToString("0.00") & " MB of " & FGGeneral.mdSyslogFunctions.CalcBytesShortSizeDescr(TotalMemory)
                    snmpconf.LastValue = MemUsagePercent
                End If
            Catch ex As Exception

            End Try
            ' Formatting failures are swallowed silently here, without the log entry that
            ' MonitorWMI_Memory writes.
            wcfClient.nsClient.Agent_WriteDataDeviceVirtualMemUsageStatisticsToDB2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, Memoryused, TotalMemory - Memoryused, 0)
        Catch ex As ServiceModel.EndpointNotFoundException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_VirtualMemory : Endpoint Fault : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.FaultException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_VirtualMemory : Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.CommunicationException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_VirtualMemory : Comm. Fault : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False
        Catch ex As Exception
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_VirtualMemory : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            snmpconf.Status = FGGeneral.MonitorStatus.Offline
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""

            If wcfClient.AgentConnected = True Then
                wcfClient.nsClient.Agent_UpdateMonitorStatus(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, snmpconf)
            End If

        End Try
    End Sub

    Public Sub MonitorWMI_WindowsService(ByVal snmpconf As FGGeneral.SNMPMonitorConfiguration, ByVal StatTime As Long)
        ' The service name comes from the monitor's OID field.
        Dim servicename As String = snmpconf.OID
        Try
            Dim serviceStatus As FGGeneral.WindowsServiceInfo
            servicename = snmpconf.OID
            If Not IsNothing(WMIInstance) Then
                If WMIInstance.IsConnected = True Then
                    ' The monitor's OID is used as the service name.
                    serviceStatus = WMIInstance.WMIgetWindowsServiceStatus(servicename)
                    ' Status and text are set to OK before the state is known. A stopped or
                    ' missing service is told apart only by the value sent below.
                    snmpconf.Status = FGGeneral.MonitorStatus.OK
                    snmpconf.StatusText = "OK"
                    snmpconf.LastValue = 1
                    snmpconf.LastTextValue = serviceStatus.State
                Else
                    snmpconf.Status = FGGeneral.MonitorStatus.Offline
                    snmpconf.StatusText = WMIInstance.LoginStatus
                    snmpconf.LastValue = 0
                    snmpconf.LastTextValue = ""
                    ' Disconnected WMI sends only a status update, with value 0, and does not test
                    ' AgentConnected.
                    wcfClient.nsClient.Agent_UpdateMonitorStatus(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, snmpconf)

                    Exit Sub
                End If
            Else
                snmpconf.Status = FGGeneral.MonitorStatus.Offline
                snmpconf.StatusText = "No WMI Agent"
                ' A Nothing instance sends a data sample of 0 and "Unknown" with 100, without
                ' testing AgentConnected.
                wcfClient.nsClient.Agent_AddMonitorData2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, 0, "Unknown", 100, 0)

                Exit Sub
            End If
            If Not IsNothing(serviceStatus) Then
                snmpconf.Status = FGGeneral.MonitorStatus.OK
                ' OldCounterStrValue keeps this pass's state text on the monitor.
                snmpconf.OldCounterStrValue = serviceStatus.State
                ' The state text must match exactly, case included. Running sends 1 with 0,
                ' Stopped sends 0 with 100, Not Installed sends 3 with 100, and any other state
                ' sends 0 with 100.
                Select Case serviceStatus.State
                    Case "Running"
                        ' The service query's response time is narrowed with CInt for each send.
                        wcfClient.nsClient.Agent_AddMonitorData2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, 1, "Running", 0, CInt(serviceStatus.ResponseTime))
                    Case "Stopped"
                        wcfClient.nsClient.Agent_AddMonitorData2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, 0, "Stopped", 100, CInt(serviceStatus.ResponseTime))
                    Case "Not Installed"
                        wcfClient.nsClient.Agent_AddMonitorData2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, 3, "Not Installed", 100, CInt(serviceStatus.ResponseTime))
                    Case Else
                        ' Any other state text, e.g. "Paused", is sent as 0 with its own text and
                        ' 100.
                        wcfClient.nsClient.Agent_AddMonitorData2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, 0, serviceStatus.State, 100, CInt(serviceStatus.ResponseTime))
                End Select
            Else


                snmpconf.Status = FGGeneral.MonitorStatus.Offline
                snmpconf.StatusText = "WMI_WindowsService Error"
                If wcfClient.AgentConnected = True Then
                    wcfClient.nsClient.Agent_AddMonitorData2(StatTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), snmpconf, 0, "Unknown", 100, 0)
                End If
            End If
        Catch ex As ServiceModel.EndpointNotFoundException
            ' None of the sends above test AgentConnected. Their WCF failures are logged and clear
            ' the flag here.
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_WindowsService : Endpoint Fault : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False

        Catch ex As ServiceModel.FaultException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_WindowsServices : Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.CommunicationException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_WindowsService : Comm. Fault : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False
        Catch ex As Exception
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_WindowsService : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            snmpconf.Status = FGGeneral.MonitorStatus.Offline
            snmpconf.StatusText = ex.Message
            snmpconf.LastTextValue = ""

            If wcfClient.AgentConnected = True Then
                wcfClient.nsClient.Agent_UpdateMonitorStatus(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, snmpconf)
            End If
        End Try


    End Sub

    Public Sub MonitorWMI_WindowsServices()
        Dim lstServices As List(Of FGGeneral.WindowsServiceInfo)

        Try

            ' A Nothing WMIInstance throws here and is logged by the general Catch.
            If WMIInstance.IsConnected = False Then
                ' One WMIConnect attempt is made. If it returns False, nothing is queried or sent.
                If WMIInstance.WMIConnect() = True Then
                    ' CType converts the query result. A result of another type throws, and the
                    ' general Catch logs it.
                    lstServices = CType(WMIInstance.WMIQueryServices(), List(Of FGGeneral.WindowsServiceInfo))
                    If Not IsNothing(lstServices) Then
                        If wcfClient.AgentConnected = True Then
                            wcfClient.nsClient.Agent_SendWindowsServiceInfo(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, lstServices)
                        End If
                    End If
                End If
            Else
                lstServices = CType(WMIInstance.WMIQueryServices(), List(Of FGGeneral.WindowsServiceInfo))
                If Not IsNothing(lstServices) Then
                    If wcfClient.AgentConnected = True Then
                        wcfClient.nsClient.Agent_SendWindowsServiceInfo(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, lstServices)
                    End If

                End If
            End If
        Catch ex As ServiceModel.EndpointNotFoundException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_WindowsServices : Endpoint. Fault : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False

        Catch ex As ServiceModel.FaultException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_WindowsServices : Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.CommunicationException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_WindowsServices : Comm. Fault : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False
        Catch ex As Exception
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_WindowsServices :  " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)

        Finally
            lstServices = Nothing
        End Try

    End Sub

    Public Sub MonitorWMI_SystemUptime()
        Dim lUptime As Long
        Try
            If Not IsNothing(WMIInstance) Then
                ' Reconnects WMI once when needed, and sends an uptime of 0 if that fails. A
                ' Nothing WMIInstance sends nothing. Any exception clears AgentConnected,
                ' including non-WCF ones.
                If WMIInstance.IsConnected = False Then
                    If WMIInstance.WMIConnect() = True Then
                        ' Uptime comes from WMI as a Long and is sent as read.
                        lUptime = WMIInstance.WMIgetSystemUpTime()
                        If wcfClient.AgentConnected = True Then
                            wcfClient.nsClient.Agent_SendSystemUptime(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, lUptime)
                        End If

                    Else
                        If wcfClient.AgentConnected = True Then
                            wcfClient.nsClient.Agent_SendSystemUptime(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, 0)
                        End If
                    End If
                Else
                    lUptime = WMIInstance.WMIgetSystemUpTime()
                    If wcfClient.AgentConnected = True Then
                        wcfClient.nsClient.Agent_SendSystemUptime(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, lUptime)
                    End If
                End If
            End If
        Catch ex As ServiceModel.EndpointNotFoundException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_WindowsServices : Endpoint. Fault : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False

        Catch ex As ServiceModel.FaultException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_SystemUptime : Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.CommunicationException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_SystemUptime : Comm. Fault : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False
        Catch ex As Exception
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.MonitorWMI_SystemUptime :  " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False
        End Try
    End Sub

    Private Sub WMIProcessHandler(ByVal Device As String, ByVal EventType As String, ByVal Monitor As FGGeneral.SNMPMonitorConfiguration, ByVal Message As String)

        Try
            ' An EventType of Nothing skips all state handling.
            If IsNothing(EventType) = False Then
                ' Monitor is read without a Nothing check. A Nothing monitor throws and is logged
                ' by the general Catch.
                Dim tmpProcessStatus As String = Monitor.OldCounterStrValue

                ' State machine on the last state text kept in OldCounterStrValue: "Stopped",
                ' "Running", "Restarted" or unset. Status OK goes with the "Avail = 100%" paths
                ' and Offline with the "Loss = 100%" paths. Any other stored text matches no Case
                ' and is left alone. Only the Monitor object changes; nothing is sent to the server
                ' from this handler.
                Select Case tmpProcessStatus
                    Case "Stopped"
                        ' From "Stopped", only RUNNING, RESTARTED and STARTED count as up, and
                        ' RESTARTED stores "Running" here rather than "Restarted". Every other
                        ' event keeps the process down.
                        Select Case EventType
                            ' Example: with "Stopped" stored, PROCESS_STARTED sets Status OK and
                            ' stores "Running".
                            Case "PROCESS_RUNNING", "PROCESS_RESTARTED", "PROCESS_STARTED"
                                Console.WriteLine("Process Started - Avail = 100 %/" + "Loss = 0%" + " -> Raiseevent")
                                Monitor.Status = FGGeneral.MonitorStatus.OK
                                Monitor.OldCounterStrValue = "Running"

                            Case Else
                                ' Console output is the only trace of these transitions. Nothing
                                ' about them goes to DebugEventlog.
                                Console.WriteLine("Process Still Stopped - Avail = 0%/" + "Loss = 100%")
                                Monitor.Status = FGGeneral.MonitorStatus.Offline
                                Monitor.OldCounterStrValue = "Stopped"

                        End Select
                    Case "Running"
                        ' From "Running", any event other than PROCESS_STOPPED, including
                        ' PROCESS_NOTRUNNING, keeps the process up.
                        Select Case EventType

                            Case "PROCESS_STOPPED"
                                Console.WriteLine("Process Stopped '" + " Avail = 0%" + "/Loss = 100% -> Raiseevent ")
                                Monitor.Status = FGGeneral.MonitorStatus.Offline
                                Monitor.OldCounterStrValue = "Stopped"

                            Case "PROCESS_RESTARTED"
                                Console.WriteLine("Process Running - Avail = 100%/Loss = 0%")
                                Monitor.Status = FGGeneral.MonitorStatus.OK
                                ' Example: with "Running" stored, PROCESS_RESTARTED sets OK and
                                ' stores "Restarted". A later PROCESS_RUNNING stores "Running"
                                ' again.
                                Monitor.OldCounterStrValue = "Restarted"
                            Case Else
                                Console.WriteLine("Process Running - Avail = 100%/Loss = 0%")
                                Monitor.Status = FGGeneral.MonitorStatus.OK
                                Monitor.OldCounterStrValue = "Running"

                        End Select
                    Case "Restarted"
                        ' "Restarted" behaves like "Running": a stop goes down, a restart stays
                        ' "Restarted", and any other event returns to "Running".
                        Select Case EventType
                            Case "PROCESS_STOPPED"
                                Console.WriteLine("Process Stopped '" + " Avail = 0%" + "/Loss = 100% -> Raiseevent ")
                                Monitor.Status = FGGeneral.MonitorStatus.Offline
                                Monitor.OldCounterStrValue = "Stopped"

                            Case "PROCESS_RESTARTED"
                                Console.WriteLine("Process Running - Avail = 100%/Loss = 0%")
                                Monitor.Status = FGGeneral.MonitorStatus.OK
                                Monitor.OldCounterStrValue = "Restarted"

                            Case Else
                                Console.WriteLine("Process Running - Avail = 100%/Loss = 0%")
                                Monitor.Status = FGGeneral.MonitorStatus.OK
                                Monitor.OldCounterStrValue = "Running"

                        End Select
                    ' In Visual Basic, Nothing compares equal to "", so a monitor whose
                    ' OldCounterStrValue was never set is handled here as a first sample. The
                    ' first Select records the state text, and the If chain below sets Status and
                    ' repeats the text. Event types not listed leave both unchanged.
                    Case ""

                        Select Case EventType
                            Case "PROCESS_STOPPED"
                                Monitor.OldCounterStrValue = "Stopped"
                            Case "PROCESS_STARTED"
                                Monitor.OldCounterStrValue = "Running"
                            Case "PROCESS_RUNNING"
                                Monitor.OldCounterStrValue = "Running"
                            Case "PROCESS_RESTARTED"
                                Monitor.OldCounterStrValue = "Restarted"
                            Case "PROCESS_NOTRUNNING"
                                Monitor.OldCounterStrValue = "Stopped"
                        End Select
                        ' The If chain repeats the state the Select above stored. An EventType
                        ' matching neither leaves OldCounterStrValue empty, so the next event is
                        ' again handled as a first sample.
                        If EventType = "PROCESS_STOPPED" Then
                            Console.WriteLine("First Time Process Stopped '" + " Avail = 0%" + "/" + "Loss = 100%")
                            Monitor.Status = FGGeneral.MonitorStatus.Offline
                            Monitor.OldCounterStrValue = "Stopped"
                        ElseIf EventType = "PROCESS_RUNNING" Then
                            Console.WriteLine("First Time Process Running - Avail = 100%/Loss = 0%")
                            Monitor.Status = FGGeneral.MonitorStatus.OK
                            Monitor.OldCounterStrValue = "Running"
                        ElseIf EventType = "PROCESS_STARTED" Then
                            Console.WriteLine("First Time Process Running - Avail = 100%/Loss = 0%")
                            Monitor.Status = FGGeneral.MonitorStatus.OK
                            Monitor.OldCounterStrValue = "Running"
                        ElseIf EventType = "PROCESS_RESTARTED" Then
                            Console.WriteLine("First Time Process Running - Avail = 100%/Loss = 0%")
                            Monitor.Status = FGGeneral.MonitorStatus.OK
                            Monitor.OldCounterStrValue = "Restarted"
                        ElseIf EventType = "PROCESS_NOTRUNNING" Then
                            Console.WriteLine("First Time Process Stopped '" + " Avail = 0%" + "/" + "Loss = 100%")
                            Monitor.Status = FGGeneral.MonitorStatus.Offline
                            Monitor.OldCounterStrValue = "Stopped"
                        End If
                End Select

            End If

        Catch ex As ServiceModel.EndpointNotFoundException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.WMIProcessHandler : Endpoint. Fault : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.FaultException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.WMIProcessHandler : Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.CommunicationException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.WMIProcessHandler : Comm. Fault : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False
        Catch ex As Exception
            ' Other failures, a Nothing monitor included, are logged without touching
            ' AgentConnected.
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.WMIProcessHandler :  " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
        End Try

    End Sub

    Public Sub UpdateMonitor(ByVal Monitor As FGGeneral.SNMPMonitorConfiguration)
        Try

            ' This is the UpdateMonitor handler for WMIInstance. The status is forwarded only
            ' while connected and is otherwise dropped, with nothing queued.
            If wcfClient.AgentConnected = True Then
                wcfClient.nsClient.Agent_UpdateMonitorStatus(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, Monitor)
            End If
        Catch ex As ServiceModel.EndpointNotFoundException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.UpdateMonitor : Endpoint. Fault : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.FaultException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.UpdateMonitor : Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.CommunicationException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.UpdateMonitor : Comm. Fault : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            wcfClient.AgentConnected = False
        Catch ex As Exception
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.UpdateMonitor : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)

        End Try
    End Sub

    Public Sub SendEventLogToServer(ByVal EventLog As FGGeneral.DbQueueData)
        Try
            ' The gates run in this order: collection switch, link state, client object. An event
            ' that fails any of them is dropped; nothing here keeps it for later.
            If mdConfig.AgentConfiguration.CollectEventlog = False Then
                Exit Sub
            End If
            If wcfClient.AgentConnected = False Then
                Exit Sub
            End If
            ' With nsClient Nothing, the record is dropped silently.
            If IsNothing(wcfClient.nsClient) = False Then
                Try
                    ' Any failure of this one-way send, not only a WCF one, clears AgentConnected.
                    wcfClient.nsClient.AgentSendEventDbQueueOneWay(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, EventLog)
                Catch ex As ServiceModel.EndpointNotFoundException
                    mdConfig.DebugEventlog.WriteEntry("Error in WMI.SendEventLogToServer : Endpoint. Fault : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
                    wcfClient.AgentConnected = False
                Catch ex As ServiceModel.FaultException
                    mdConfig.DebugEventlog.WriteEntry("Error in WMI.SendEventLogToServer : Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
                    wcfClient.AgentConnected = False
                Catch ex As ServiceModel.CommunicationException
                    mdConfig.DebugEventlog.WriteEntry("Error in WMI.SendEventLogToServer : Comm. Fault : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
                    wcfClient.AgentConnected = False
                Catch ex As Exception
                    mdConfig.DebugEventlog.WriteEntry("Error in WMI.SendEventLogToServer : Core. Fault : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
                    wcfClient.AgentConnected = False
                End Try

            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub SaveMonitorDataFromAgent(ByVal Monitor As FGGeneral.SNMPMonitorConfiguration)

        Try
            ' Only active WMI monitors of type FG_ProcessMemory or FG_Custom are forwarded, using
            ' the MonitorUTCTime already set on the monitor. Any exception clears AgentConnected.
            If Monitor.Active = True Then
                Select Case Monitor.MonType
                    Case FGGeneral.MonitorType.FG_ProcessMemory
                        If Monitor.MonAgentType = FGGeneral.MonitorAgentType.WMIAgent Then
                            If wcfClient.AgentConnected = True Then
                                ' Sent with 0 as the seventh argument and the monitor's own
                                ' ResponseTime.
                                wcfClient.nsClient.Agent_AddMonitorData2(Monitor.MonitorUTCTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), Monitor, Monitor.LastValue, Monitor.LastTextValue, 0, Monitor.ResponseTime)
                            End If
                        End If

                    Case FGGeneral.MonitorType.FG_Custom
                        If Monitor.MonAgentType = FGGeneral.MonitorAgentType.WMIAgent Then
                            If wcfClient.AgentConnected = True Then
                                wcfClient.nsClient.Agent_AddMonitorData2(Monitor.MonitorUTCTime, mdConfig.AgentConfiguration.DeviceID, FGGeneral.mdSyslogFunctions.INET_ATON(mdConfig.AgentConfiguration.AgentIP), Monitor, Monitor.LastValue, Monitor.LastTextValue, 0, Monitor.ResponseTime)
                            End If
                        End If
                End Select
            End If
        Catch ex As ServiceModel.FaultException
            ' FaultException and EndpointNotFoundException both derive from
            ' CommunicationException, so both must stay above its Catch. Their order relative to
            ' each other does not matter.
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.SaveMonitorDataFromAgent : Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.EndpointNotFoundException
            mdConfig.DebugEventlog.WriteEntry("Error in SaveMonitorDataFromAgent : Endoint Error " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.CommunicationException
            mdConfig.DebugEventlog.WriteEntry("Error in SaveMonitorDataFromAgent : Comm Error " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
            wcfClient.AgentConnected = False
        Catch ex As Exception
            mdConfig.DebugEventlog.WriteEntry("Error in SaveMonitorDataFromAgent : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
            wcfClient.AgentConnected = False
        End Try


    End Sub

    Public Sub SaveMonitorNullDataFromAgent(ByVal Monitor As FGGeneral.SNMPMonitorConfiguration)
        Try
            ' An inactive monitor sends nothing.
            If Monitor.Active = True Then
                Select Case Monitor.MonType
                    Case FGGeneral.MonitorType.FG_ProcessMemory
                        If Monitor.MonAgentType = FGGeneral.MonitorAgentType.WMIAgent Then
                            ' A new configuration carries only Device, time and ID. All process
                            ' figures are 0 and Loss is 100, so none of the monitor's other fields
                            ' go out with the null sample.
                            Dim SnmpC As New FGGeneral.SNMPMonitorConfiguration
                            SnmpC.Device = Monitor.Device
                            SnmpC.MonitorUTCTime = Monitor.MonitorUTCTime
                            SnmpC.MonitorID = Monitor.MonitorID
                            Dim Processdata As New FGGeneral.WMI_ProcessData
                            Processdata.CPUPercent = 0
                            Processdata.Loss = 100
                            Processdata.MemUsage = 0
                            Processdata.MemUsagePercent = 0
                            Processdata.PageFileUsage = 0
                            Processdata.PageFileUsagePercent = 0
                            Processdata.ProcessID = 0
                            ' ProcessMonitorID takes the monitor ID, the same key that
                            ' SaveWMIProcessData uses in ProcessList.
                            Processdata.ProcessMonitorID = Monitor.MonitorID
                            Processdata.ResponseTime = 0
                            Processdata.TotalMemory = 0
                            Processdata.VirtualMemUsage = 0
                            Processdata.VirtualMemUsagePercent = 0
                            SnmpC.ProcessMonitorData = Processdata
                            If wcfClient.AgentConnected = True Then
                                ' Sent only while connected. The new configuration object is not
                                ' kept after the call.
                                wcfClient.nsClient.Agent_AddMonitorProcessData(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, SnmpC)
                            End If
                        End If

                    Case FGGeneral.MonitorType.FG_Custom
                        If Monitor.MonAgentType = FGGeneral.MonitorAgentType.WMIAgent Then
                            If wcfClient.AgentConnected = True Then
                                ' A null custom sample is value 0.0 with empty text and 0 in both
                                ' trailing arguments.
                                wcfClient.nsClient.Agent_AddMonitorData(mdConfig.AgentConfiguration.DeviceID, Monitor.Device, Monitor.MonitorUTCTime, Monitor.MonitorID, 0.0, "", 0, 0)
                            End If
                        End If
                    Case Else

                End Select
            End If
        Catch ex As ServiceModel.FaultException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.SaveMonitorNullDataFromAgent : Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
            wcfClient.AgentConnected = False
        Catch ex As Exception
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.SaveMonitorNullDataFromAgent :  " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_MonitorWMI_Fault)
            ' Any failure, WCF or not, clears the flag.
            wcfClient.AgentConnected = False
        End Try
    End Sub

    ''' <summary>
    ''' This is the ReturnWMIInOutAllCounters handler, which receives the counters that
    ''' MonitorWMI_Interfaces requests.
    ''' </summary>
    Public Sub WMISendAllInterfaceCounters(ByVal MonitorTime As DateTime, ByVal ipaddress As String, ByVal Ifinterface As Integer, ByVal Timestamp_Sys100NS As Double, ByVal Timestamp_PerfTime As Double,
                                           ByVal Frequency_PerfTime As Double, ByVal Frequency_Sys100NS As Double, ByVal IfInOctets As Double, ByVal NodeIfOutOctets As Double, ByVal NodeIfInUcastPkts As Double, ByVal NodeIfInNUcastPkts As Double,
                                           ByVal NodeIfInDiscards As Double, ByVal NodeIfInErrors As Double, ByVal NodeIfInUnknownProtos As Double, ByVal NodeIfOutUcastPkts As Double, ByVal NodeIfOutNUcastPkts As Double, ByVal NodeIfOutDiscards As Double, ByVal NodeIfOutErrors As Double, ByVal NodeIfOutQlen As Double,
                                           ByVal Failed As Boolean, ByVal NodeAdminStatus As Integer, ByVal NodeOperStatus As Integer, ByVal NodeLastChange As Integer, ByVal StatusText As String, ByVal Speed As Double,
                                           ByVal InterfaceType As Integer)

        Try
            ' While disconnected the counters are dropped, with nothing queued.
            If wcfClient.AgentConnected = True Then
                ' DeviceID is added in front, and all other arguments pass through unchanged. A
                ' FaultException clears AgentConnected; any other exception is swallowed and
                ' leaves it as it was.
                wcfClient.nsClient.Agent_SendInterfaceCounters(mdConfig.AgentConfiguration.DeviceID, MonitorTime, ipaddress,
                                                               Ifinterface, Timestamp_Sys100NS, Timestamp_PerfTime,
                                                               Frequency_PerfTime, Frequency_Sys100NS, IfInOctets, NodeIfOutOctets, NodeIfInUcastPkts, NodeIfInNUcastPkts,
                                                               NodeIfInDiscards, NodeIfInErrors, NodeIfInUnknownProtos, NodeIfOutUcastPkts, NodeIfOutNUcastPkts, NodeIfOutDiscards, NodeIfOutErrors, NodeIfOutQlen,
                                                               Failed, NodeAdminStatus, NodeOperStatus, NodeLastChange, StatusText, Speed, InterfaceType)
            End If
        Catch ex As ServiceModel.FaultException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.WMISendAllInterfaceCounters : Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
            wcfClient.AgentConnected = False
        Catch ex As Exception

        End Try
    End Sub

    Public Function WMIgetWindowsVersionInformation() As String
        Try
            ' Returns Nothing when WMI is disconnected, and also when WMIInstance is Nothing,
            ' through the caught exception.
            If WMIInstance.IsConnected = True Then
                ' The version text is returned as WMIgetSW_OperatingSystem_Version gives it.
                Return WMIInstance.WMIgetSW_OperatingSystem_Version()
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function WMIRebootDevice(ByVal Enhanced As Boolean, Optional Comment As String = "", Optional time As Integer = 0) As Boolean
        Try
            If WMIInstance.IsConnected = True Then
                ' Enhanced False calls WMIRebootDeviceEnhanced2 without comment or time; True
                ' passes both on. While disconnected, the function ends without a Return and
                ' yields False.
                If Enhanced = False Then
                    Return WMIInstance.WMIRebootDeviceEnhanced2()
                Else
                    Return WMIInstance.WMIRebootDeviceEnhanced(Comment, time)
                End If
            End If

        Catch ex As Exception
            ' Any exception, a Nothing WMIInstance included, returns False.
            Return False
        End Try

    End Function

    Public Sub StartServiceMonitoring()

    End Sub

    Public Sub CheckServicesNotRunning(ByVal State As Object)
        ' Runs every 5 minutes, first after 30 seconds, and does nothing while disconnected. Any
        ' exception, WCF or not, clears AgentConnected.
        If wcfClient.AgentConnected = True Then
            Try
                Dim lstServices As List(Of FGGeneral.WindowsServiceInfo)

                ' Makes one WMIConnect attempt when WMI is down. If that fails, nothing is sent
                ' this cycle.
                If WMIInstance.IsConnected = False Then
                    If WMIInstance.WMIConnect() = True Then
                        ' CType converts the query result, and the send below tests AgentConnected
                        ' once more before using nsClient.
                        lstServices = CType(WMIInstance.WMIQueryServices(), List(Of FGGeneral.WindowsServiceInfo))
                        If Not IsNothing(lstServices) Then
                            If wcfClient.AgentConnected = True Then
                                wcfClient.nsClient.Agent_SendWindowsServiceInfo(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, lstServices)
                            End If
                        End If
                    End If
                Else
                    lstServices = CType(WMIInstance.WMIQueryServices(), List(Of FGGeneral.WindowsServiceInfo))
                    If Not IsNothing(lstServices) Then
                        ' A faulted channel factory skips the send without clearing
                        ' AgentConnected. Only this already-connected path checks the factory.
                        If wcfClient.factory.State = ServiceModel.CommunicationState.Faulted Then
                            Exit Sub
                        End If
                        If wcfClient.AgentConnected = True Then
                            wcfClient.nsClient.Agent_SendWindowsServiceInfo(mdConfig.AgentConfiguration.DeviceID, mdConfig.AgentConfiguration.AgentIP, lstServices)
                        End If
                    End If

                End If
            Catch ex As ServiceModel.EndpointNotFoundException
                wcfClient.AgentConnected = False
            Catch ex As ServiceModel.FaultException
                mdConfig.DebugEventlog.WriteEntry("Error in WMI.CheckServicesNotRunning : Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
                wcfClient.AgentConnected = False
            Catch ex As ServiceModel.CommunicationException
                ' Endpoint and other communication failures clear the flag without logging.
                wcfClient.AgentConnected = False

            Catch ex As Exception
                mdConfig.DebugEventlog.WriteEntry("Error in WMI.CheckServicesNotRunning : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
                wcfClient.AgentConnected = False
            End Try

        End If

    End Sub

    Public Sub SaveWMIProcessData(ByVal ProcessData As FGGeneral.WMI_ProcessData, ByVal State As Boolean)
        Try
            Dim OldProcessData As New FGGeneral.WMI_ProcessData
            ' Only monitor IDs already present in ProcessList are tracked. A sample for any other
            ' ID is dropped here without an error.
            If ProcessList.Contains(ProcessData.ProcessMonitorID) Then
                ' The stored entry is cast back to WMI_ProcessData from the Hashtable.
                OldProcessData = CType(ProcessList(ProcessData.ProcessMonitorID), FGGeneral.WMI_ProcessData)
            Else
                Exit Sub
            End If
            ' RunFirstTime False on the stored entry means no baseline exists yet. The first
            ' running sample only records timestamp, CPU time and process ID. CPUPercent is
            ' computed from the second running sample onward.
            If OldProcessData.RunFirstTime = False Then
                If ProcessData.ProcessRunning = True Then
                    OldProcessData.Timestamp_Sys100NS = ProcessData.Timestamp_Sys100NS
                    OldProcessData.CPUTime = ProcessData.CPUTime
                    OldProcessData.ProcessID = ProcessData.ProcessID
                    OldProcessData.RunFirstTime = True
                    ' Written back under the same key, so the next sample finds the baseline.
                    ProcessList(ProcessData.ProcessMonitorID) = OldProcessData
                Else
                    ' A stopped first sample keeps its Loss and running flag, and leaves the entry
                    ' without a baseline.
                    OldProcessData.Loss = ProcessData.Loss
                    OldProcessData.ProcessRunning = ProcessData.ProcessRunning
                    OldProcessData.RunFirstTime = False
                    ProcessList(ProcessData.ProcessMonitorID) = OldProcessData
                End If
            Else
                If ProcessData.ProcessRunning = True Then
                    OldProcessData.RunFirstTime = True
                    ' The stored process ID is replaced only when both IDs are positive and
                    ' differ. The CPUTime baseline is left as it is.
                    If ProcessData.ProcessID > 0 And OldProcessData.ProcessID > 0 Then
                        If ProcessData.ProcessID = OldProcessData.ProcessID Then
                        Else
                            OldProcessData.ProcessID = ProcessData.ProcessID
                        End If
                    End If
                    ' CPU share from two samples of the same monitor: the CPUTime delta divided by
                    ' the Timestamp_Sys100NS delta, times 100. Example: CPUTime going from
                    ' 12,000,000 to 17,000,000 while the timestamp goes from 100,000,000 to
                    ' 150,000,000 gives 5,000,000 / 50,000,000 × 100 = 10. The result is written
                    ' to the incoming ProcessData. The stored entry only takes the new CPUTime and
                    ' timestamp as the next baseline.
                    ProcessData.CPUPercent = ((ProcessData.CPUTime - OldProcessData.CPUTime) / (ProcessData.Timestamp_Sys100NS - OldProcessData.Timestamp_Sys100NS)) * 100
                    OldProcessData.CPUTime = ProcessData.CPUTime
                    OldProcessData.Timestamp_Sys100NS = ProcessData.Timestamp_Sys100NS
                    ' Storing the updated entry makes this sample the baseline for the next one.
                    ProcessList(ProcessData.ProcessMonitorID) = OldProcessData
                Else
                    ' A stopped sample is flagged on the incoming data only. The stored baseline
                    ' is written back unchanged, so the next running sample is measured against
                    ' the last running one.
                    ProcessData.RunFirstTime = False
                    ProcessList(ProcessData.ProcessMonitorID) = OldProcessData
                End If
            End If

        Catch ex As ServiceModel.FaultException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.SaveWMIProcessData : Fault " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.EndpointNotFoundException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.SaveWMIProcessData : Endoint Error " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
            wcfClient.AgentConnected = False
        Catch ex As ServiceModel.CommunicationException
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.SaveWMIProcessData : Comm. Error " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
            wcfClient.AgentConnected = False
        Catch ex As Exception

            ' Other failures, such as an invalid cast from ProcessList, are logged and leave the
            ' stored entry as it was.
            mdConfig.DebugEventlog.WriteEntry("Error in WMI.SaveWMIProcessData : " + ex.Message, EventLogEntryType.Error, EventLogID.WMI_Monitor_Fault)
        End Try
    End Sub

End Module
