Imports System.Collections.ObjectModel
Imports System.Management.Automation
Imports System.Management.Automation.Runspaces

''' <summary>
''' Runs a PowerShell script either on a remote host over WS-Management or in a local runspace, then
''' flattens the returned objects into a one-table DataSet. PowerShellQueryHost chooses the path:
''' with a credential it builds the user name and calls QueryPowerShellRemote, otherwise
''' QueryPowerShellLocal. It times the call, converts the output with PowerShellToDataset, and
''' reports success or the error text in a DataSetData instead of throwing. Both query functions
''' queue one Add-PSSnapin script per snap-in ahead of the caller's script in the same pipeline, so
''' the snap-ins are loaded before the script runs.
''' </summary>
Module PowerShell

	Public Function QueryPowerShellRemote(ByVal Host As String, ByVal Username As String, ByVal Password As String, ByVal Script As String, ByVal SnapIns As ArrayList, ByVal Authentication As String) As Collection(Of PSObject)

		Dim PowerShellData As New Collection(Of PSObject)

		Try

			' The endpoint is always plain HTTP on port 5985 at /wsman, and Host is inserted into
			' the URI unchanged.
			Dim uri As New Uri("http://" & Host & ":5985/wsman")
			Dim secureStringPwd As System.Security.SecureString = FGGeneral.mdSyslogFunctions.ConvertPasswordToSecureString(Password)
			Dim credential As New System.Management.Automation.PSCredential(Username, secureStringPwd)
			Dim connInfo As New System.Management.Automation.Runspaces.WSManConnectionInfo(uri, "http://schemas.microsoft.com/powershell/Microsoft.PowerShell", credential)

			' Matching is exact and case-sensitive; any other value, including Nothing, leaves the
			' mechanism at the connection object's own default.
			Select Case Authentication
				Case "Basic"
					connInfo.AuthenticationMechanism = System.Management.Automation.Runspaces.AuthenticationMechanism.Basic
				Case "Kerberos"
					connInfo.AuthenticationMechanism = System.Management.Automation.Runspaces.AuthenticationMechanism.Kerberos
				Case "Default"
					connInfo.AuthenticationMechanism = System.Management.Automation.Runspaces.AuthenticationMechanism.Default
				Case Else
					'Ignore Error and Use Default
			End Select

			'using statement diposes runspace automatically
			Using runspace As Runspace = RunspaceFactory.CreateRunspace(connInfo)

				runspace.Open()

				Using pipeline As Pipeline = runspace.CreatePipeline()
					'Override to add Snapins
					If Not IsNothing(SnapIns) Then
						For Each item As String In SnapIns
							' Each entry is cast to String, so an ArrayList holding a non-string
							' item fails here and surfaces through the Catch below.
							pipeline.Commands.AddScript("Add-PSSnapin " + item)
						Next
					End If
					pipeline.Commands.AddScript(Script)
					'load data into Powershell Data
					PowerShellData = pipeline.Invoke()

					' If Invoke gives back Nothing, execution leaves both Using blocks without a
					' Return, and the function returns Nothing.
					If Not IsNothing(PowerShellData) Then
						Return PowerShellData
					End If

				End Using
			End Using
		Catch ex As Exception
			' Only the message and the inner exception carry over; the caught exception's own type
			' and stack trace are replaced by a plain Exception.
			Throw (New Exception(ex.Message.ToString, ex.InnerException))
		End Try

	End Function

	''' <summary>
	''' Runs in a default local runspace under the current process identity, with the same snap-in
	''' and script ordering as the remote call.
	''' </summary>
	Public Function QueryPowerShellLocal(ByVal Script As String, ByVal SnapIns As ArrayList, ByVal Authentication As String) As Collection(Of PSObject)

		Dim PowerShellData As New Collection(Of PSObject)

		Try
			'using statement diposes runspace automatically
			Using runspace As Runspace = RunspaceFactory.CreateRunspace()

				runspace.Open()

				Using pipeline As Pipeline = runspace.CreatePipeline()
					'Override to add Snapins
					If Not IsNothing(SnapIns) Then
						For Each item As String In SnapIns
							pipeline.Commands.AddScript("Add-PSSnapin " + item)
						Next
					End If
					pipeline.Commands.AddScript(Script)
					'load data into Powershell Data
					PowerShellData = pipeline.Invoke()

					If Not IsNothing(PowerShellData) Then
						Return PowerShellData
					End If

				End Using
			End Using
		Catch ex As Exception
			Throw (New Exception(ex.Message.ToString, ex.InnerException))
		End Try

	End Function

	Public Function PowerShellQueryHost(ByVal Host As String, ByVal Cred As FGGeneral.DeviceCredential, ByVal QueryString As String, ByVal Snapins As ArrayList, ByVal Authentication As String) As FGGeneral.DataSetData

		Dim DataToReturn As New FGGeneral.DataSetData
		Dim data As DataSet
		Dim Powershellcollection As Collection(Of PSObject)
		Dim QueryStopwatch As Stopwatch = New Stopwatch

		Try

			Try

				QueryStopwatch.Start()

				' A Nothing credential selects the local path, and Host is then not used.
				If Not IsNothing(Cred) Then

					'append domain optinally
					Dim domainUserName As String
					' For example, Domain "CORP" and Username "svc" give "CORP\svc"; an empty
					' Domain sends just "svc".
					If Not String.IsNullOrEmpty(Cred.Domain) Then
						domainUserName = Cred.Domain & "\" & Cred.Username
					Else
						domainUserName = Cred.Username
					End If

					Select Case Authentication
						Case "Basic"
							'Use add with Basic
						Case "Kerberos"
							'Use Domain Name with Kerberos
						Case "Default"
							'Use Domain Name with Default
						Case Else
							'Use Domain Name with no Defined Authentication
					End Select

					Powershellcollection = QueryPowerShellRemote(Host, domainUserName, Cred.Password, QueryString, Snapins, Authentication)

				Else


					Powershellcollection = QueryPowerShellLocal(QueryString, Snapins, Authentication)
				End If

				QueryStopwatch.Stop()

				' Status is True on both branches, and Data can still be Nothing when
				' PowerShellToDataset hits an error.
				If Not IsNothing(Powershellcollection) Then

					data = PowerShellToDataset(Powershellcollection)

					DataToReturn.Data = data
					DataToReturn.Status = True
					DataToReturn.StatusText = "Report Created Succesfully"
					DataToReturn.QueryTimeElapsed = QueryStopwatch.ElapsedMilliseconds
				Else
					DataToReturn.Status = True
					DataToReturn.StatusText = "No data in report"
					DataToReturn.QueryTimeElapsed = QueryStopwatch.ElapsedMilliseconds
				End If

			Catch ex As Exception
				' Any failure in either query ends here, with the time measured up to the failure.
				QueryStopwatch.Stop()
				DataToReturn.Status = False
				DataToReturn.StatusText = (ex.Message.ToString)
				DataToReturn.QueryTimeElapsed = QueryStopwatch.ElapsedMilliseconds
			End Try

			Return DataToReturn

		Catch ex As Exception
			' This outer path leaves QueryTimeElapsed at its default.
			DataToReturn.Status = False
			DataToReturn.StatusText = (ex.Message.ToString)
			Return DataToReturn
		End Try

	End Function

	''' <summary>
	''' Columns come only from the first object's properties, and each of the later objects fills
	''' just the columns whose names it shares.
	''' </summary>
	Private Function PowerShellToDataset(ByVal PowershellData As Collection(Of PSObject)) As DataSet

		Dim data As New DataSet

		Try

			data.Tables.Add("PowerShellTable")

			If Not IsNothing(PowershellData) Then
				For Each psobj In PowershellData
					For Each property1 In psobj.Properties
						Try
							' A duplicate property name makes Add throw, and the Catch skips it;
							' columns get the default String type.
							data.Tables(0).Columns.Add(property1.Name)
						Catch ex As Exception
						End Try
					Next
					' Leaves after the first object, so a Nothing first element throws on
					' Properties and the function returns Nothing.
					Exit For
				Next
			End If

			' With a Nothing collection this loop throws, and the outer Catch returns Nothing.
			For Each psobj In PowershellData
				Dim row As DataRow = data.Tables(0).NewRow()

				If Not IsNothing(psobj) Then
					For Each item In psobj.Properties
						Try
							' A property with no matching column throws, and its value is dropped;
							' unmatched columns stay DBNull.
							row(item.Name) = item.Value
						Catch ex As Exception
						End Try
					Next
					' Nothing elements add no row.
					data.Tables(0).Rows.Add(row)
				End If
			Next

			Return data
		Catch ex As Exception
			Return Nothing
		End Try

	End Function

End Module
