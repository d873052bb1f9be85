' Gathers facts about the local Windows machine into module-level fields and lists the installed
' .NET Framework versions from the registry. DiscoverLocalWindows must run before
' PrintEnvironmentVariables, because the loop enumerates the dictionary that discovery stores. The
' version lookup walks the NDP key, taking each v-prefixed subkey's own Version value or, when
' that is missing, the Version stored under its Full child.
Imports Microsoft.Win32

Module mdWindowsInformation
    Public LocalMachineName As String

    Public LocalOSVersion As OperatingSystem

    Public LocalDrives() As String

    Public LocalSystemDirectory As String

    ''' <summary>
    ''' Declared without a type, so this is an Object holding the IDictionary from
    ''' GetEnvironmentVariables, and the loop over it is late-bound.
    ''' </summary>
    Public LocalEnvironmentVariables

    Public Sub DiscoverLocalWindows()

        LocalOSVersion = Environment.OSVersion

        LocalMachineName = Environment.MachineName

        LocalSystemDirectory = Environment.SystemDirectory

        LocalDrives = Environment.GetLogicalDrives

        LocalEnvironmentVariables = Environment.GetEnvironmentVariables()

    End Sub

    Public Sub PrintEnvironmentVariables()

        For Each Var As DictionaryEntry In LocalEnvironmentVariables

        Next

    End Sub

    ''' <summary>
    ''' Returns Nothing rather than an empty list when anything throws. For example, a missing NDP
    ''' key leaves RegKey as Nothing, and GetSubKeyNames then fails.
    ''' </summary>
    Public Function getDotNetFrameWorkVersions() As List(Of String)

        Dim DotNetFrameWorkList As New List(Of String)

        Try

            Dim RegKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\NET Framework Setup\\NDP")

            Dim subKeys() As String = RegKey.GetSubKeyNames

            If Not IsNothing(subKeys) Then ' loop is valid only if there are any NET FrameworkVersions Found

                For i = 0 To subKeys.Length - 1

                    ' The check is case-sensitive, so "v4" or "v3.5" qualify while a name such as
                    ' "CDF" is skipped.
                    If subKeys(i).StartsWith("v") Then

                        Dim VersionKeyName As String = subKeys(i)

                        Dim VersionKey As RegistryKey = RegKey.OpenSubKey(VersionKeyName)

                        Dim VersionNumber As String = TryCast(VersionKey.GetValue("Version", Nothing), String)

                        ' A version key without its own Version value falls back to a child named
                        ' exactly "Full". For example, a key like v4 keeps its number under
                        ' v4\Full\Version.
                        If String.IsNullOrEmpty(VersionNumber) Then ' Its <="v4"

                            Dim SubKeyNames As String() = VersionKey.GetSubKeyNames

                            If Not IsNothing(SubKeyNames) Then ' only for the Value "Full"


                                For SubKeyIndex As Integer = 0 To SubKeyNames.Length - 1

                                    If SubKeyNames(SubKeyIndex) = "Full" Then

                                        Dim SubKeyFull As RegistryKey = VersionKey.OpenSubKey(SubKeyNames(SubKeyIndex))

                                        If Not IsNothing(SubKeyFull) Then

                                            ' GetValue returns Object, and it is converted to
                                            ' String implicitly when added.
                                            DotNetFrameWorkList.Add(SubKeyFull.GetValue("Version"))
                                            SubKeyFull.Close()

                                        End If

                                    End If

                                Next

                            End If

                        Else

                            DotNetFrameWorkList.Add(VersionNumber)

                        End If
                        VersionKey.Close()

                    End If

                Next

            End If
            RegKey.Close()

            Return DotNetFrameWorkList

        Catch ex As Exception

            Return Nothing

        End Try

    End Function
End Module
