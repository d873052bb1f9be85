''' <summary>
''' The agent's link to the management server: one ChannelFactory on BasicHttpBinding to
''' http://server:port/AgentService, with nsClient for the monitor calls and mgr for the
''' performance figures.
''' </summary>
Public Module wcfClient

    Public AgentConnected As Boolean
    ''' <summary>
    ''' True when the link was opened without a DeviceID; StartReconnect opens it again once one is set.
    ''' </summary>
    Public WaitingForDeviceID As Boolean
    Public nsClient As IAgentService
    Public mgr As IAgentService
    Public factory As ServiceModel.ChannelFactory(Of IAgentService)

    ''' <summary>
    ''' Opens the channels and asks the server for its time. False when there is no server name or
    ''' the server does not answer within ConnectionTimeout seconds.
    ''' </summary>
    Public Function connectToServer(ByVal Server As String, ByVal Port As String) As Boolean
        Try
            CloseAgentConnection()
            If String.IsNullOrEmpty(Server) Then Return False
            Dim binding As New ServiceModel.BasicHttpBinding()
            If mdConfig.AgentConfiguration.ConnectionTimeout > 0 Then
                binding.OpenTimeout = New TimeSpan(0, 0, mdConfig.AgentConfiguration.ConnectionTimeout)
                binding.SendTimeout = binding.OpenTimeout
            End If
            factory = New ServiceModel.ChannelFactory(Of IAgentService)(binding, New ServiceModel.EndpointAddress("http://" + Server + ":" + Port + "/AgentService"))
            factory.Open()
            nsClient = factory.CreateChannel()
            mgr = factory.CreateChannel()
            nsClient.AgentGetServerTime()
            WaitingForDeviceID = String.IsNullOrEmpty(mdConfig.AgentConfiguration.DeviceID)
            Return True
        Catch ex As Exception
            CloseAgentConnection()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Closes both channels and the factory; a channel that cannot close is aborted.
    ''' </summary>
    Public Sub CloseAgentConnection()
        For Each channel As Object In New Object() {nsClient, mgr, factory}
            Dim comm As ServiceModel.ICommunicationObject = TryCast(channel, ServiceModel.ICommunicationObject)
            If Not IsNothing(comm) Then
                Try
                    If comm.State = ServiceModel.CommunicationState.Faulted Then comm.Abort() Else comm.Close()
                Catch ex As Exception
                    comm.Abort()
                End Try
            End If
        Next
        nsClient = Nothing
        mgr = Nothing
    End Sub

End Module
