' Reads and controls Windows services through ServiceController. The machine's services are
' fetched as one snapshot into the shared LocalServices array. Starting or stopping opens a fresh
' controller for the named service, acts only when its current status calls for it, and then
' blocks until the target state is reached.
Imports System
Imports System.ServiceProcess

Module mdServices
    Public LocalServices() As ServiceController
    Public LocalDevices() As ServiceController
    Public evtSrvc As ServiceController


    ''' <summary>
    ''' If enumeration throws, LocalServices keeps its previous value, which may still be Nothing.
    ''' </summary>
    Public Sub getAllServices()
        Try
            LocalServices = ServiceController.GetServices()
        Catch ex As Exception

        End Try
    End Sub

    Public Sub AddEvnets()

    End Sub

    ''' <summary>
    ''' Only a Stopped service is started. Any other state, including a pending one, is left alone
    ''' and still returns True. Exceptions such as an unknown name propagate to the caller.
    ''' </summary>
    Public Function StartService(ServiceName As String) As Boolean
        Using sc As ServiceController = New ServiceController(ServiceName)
            If sc.Status = ServiceControllerStatus.Stopped Then
                sc.Start()
                ' WaitForStatus has no timeout, so this blocks until Running is reached.
                sc.WaitForStatus(ServiceControllerStatus.Running)
            End If
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Returns True when the service is not Running or stops successfully, and returns False on any
    ''' exception.
    ''' </summary>
    Public Function StopService(ServiceName As String) As Boolean
        Try
            Using sc As ServiceController = New ServiceController(ServiceName)
                If Not IsNothing(sc) Then
                    If sc.Status = ServiceControllerStatus.Running Then
                        If sc.CanStop Then
                            sc.Stop()
                            sc.WaitForStatus(ServiceControllerStatus.Stopped)
                        Else
                            sc.Stop()
                            sc.WaitForStatus(ServiceControllerStatus.Stopped)
                        End If
                    Else
                        Return True
                    End If
                Else
                    Return False
                End If
            End Using

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Module

Public Class ServiceInfo


End Class
