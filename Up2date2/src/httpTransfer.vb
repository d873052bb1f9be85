Imports System
Imports System.IO
Imports System.Net
Imports System.Xml
Imports System.Xml.Serialization
Public Class HTTP_Transferclass

    Function get_fileList(ByVal httpPath As String) As FileList

        Try

            'On s'appelle
            Dim myRequest As WebRequest

            myRequest = WebRequest.Create(httpPath + "filelist.xml")
            ' The timeout is in milliseconds, so a server that does not answer within three
            ' seconds raises an error, and the catch below turns it into Nothing.
            myRequest.Timeout = 3000
            Dim myResponse As WebResponse = myRequest.GetResponse
            Dim FileListDocument As New StreamReader(myResponse.GetResponseStream)
            ' LoadFileFromStream also closes the reader and returns Nothing when the XML cannot be
            ' read, so callers must check for Nothing in both cases.
            Dim currentFilelist As FileList = LoadFileFromStream(FileListDocument)
            FileListDocument.Close()
            myResponse.Close()
            myRequest = Nothing

            Return currentFilelist
        Catch e As Exception
            Debug.WriteLine("Error in get_FileList " & e.Message)
            Return Nothing

        End Try

    End Function

    Function getFiles(ByVal httpPath As String, ByVal NewPath As String, ByVal filelist As FileList) As Boolean

        Try
            ' An empty list skips the loop. Control then reaches the end of the function with no
            ' Return, which gives False, the default Boolean value. Any exception caught below
            ' ends the same way.
            If filelist.Count > 0 Then

                For Each myFile As FileListClass In filelist

                    ' Each entry's own URL prefix is used, so one list can point at several
                    ' servers.
                    Dim fileUrl As String = myFile.FileUrl & myFile.FileName
                    Console.Write("Retrieving From : " & fileUrl)
                    'On s'appelle
                    Dim myRequest As WebRequest

                    myRequest = WebRequest.Create(fileUrl)
                    myRequest.Timeout = 10000
                    Console.WriteLine("Retrieving : " & myFile.RealFilename)
                    ' GetTargetPath runs before any download, so an entry that points outside the
                    ' working folder throws and aborts the whole batch.
                    Dim targetPath As String = GetTargetPath(myFile.RealFilename)
                    ' The download goes to a file beside the target, which replaces it only once its checksum is right.
                    Dim downloadPath As String = targetPath & ".download"
                    Using myResponse As WebResponse = myRequest.GetResponse, FileStreamRecv As New FileStream(downloadPath, FileMode.Create)

                        Dim respStream As Stream = myResponse.GetResponseStream

                        Dim m_oReader As BinaryReader
                        Dim m_oWriter As BinaryWriter
                        Dim bytInput As Byte

                        m_oReader = New BinaryReader(respStream)
                        m_oWriter = New BinaryWriter(FileStreamRecv)

                        ' The reader has no length to work from, so it copies one byte at a time
                        ' until ReadByte throws, usually at the end of the stream. Any other read
                        ' error also ends the copy, and the MD5 check below then rejects the short
                        ' file.
                        While True
                            Try
                                bytInput = m_oReader.ReadByte
                            Catch ex As Exception
                                Exit While
                            End Try
                            m_oWriter.Write(bytInput)
                        End While

                        m_oReader.Close()
                        m_oWriter.Close()

                        FileStreamRecv.Close()
                    End Using

                    Console.WriteLine(" : " & myFile.RealFilename & " Retrieved")
                    Console.WriteLine("Retrieving : Checking MD5 checksum")
                    Dim valMD5 As String = Module1.ComputeMD5(downloadPath)

                    ' The strings are compared exactly, including case, so FileMD5 must match the
                    ' format that ComputeMD5 produces. The first mismatch returns False at once,
                    ' and files already replaced earlier in the loop stay in place.
                    If valMD5.Equals(myFile.FileMD5) = False Then
                        Console.WriteLine("Error in file checksum, MD5 is not true")
                        File.Delete(downloadPath)
                        Return (False)
                    Else
                        ' The copy overwrites the existing target, and the temporary file is
                        ' removed only after the copy succeeds.
                        File.Copy(downloadPath, targetPath, True)
                        File.Delete(downloadPath)
                        Console.WriteLine(" checksum for file is OK !!!")
                    End If

                Next

                Return (True)

            End If

        Catch e As Exception
            Console.WriteLine("Error in Getfiles " & e.Message)
            Debug.WriteLine("Error in getFiles " & e.Message)

        End Try

    End Function

    Private Function GetTargetPath(ByVal fileName As String) As String
        Dim baseDir As String = Path.GetFullPath(Environment.CurrentDirectory)
        ' The trailing separator stops a sibling folder from passing the prefix test, for example
        ' "C:\app2\x" being accepted for "C:\app".
        If Not baseDir.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
            baseDir = baseDir & Path.DirectorySeparatorChar
        End If
        ' GetFullPath resolves "..", so with a base of "C:\app\" the name "..\x.dll" becomes
        ' "C:\x.dll", fails StartsWith and throws.
        Dim fullPath As String = Path.GetFullPath(baseDir & fileName)
        If Not fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then
            Throw New IOException("File name is outside the working folder: " & fileName)
        End If
        Return fullPath
    End Function

    Function LoadFileFromStream(ByVal data As StreamReader) As FileList

        Try

            Dim deserializer As XmlSerializer

            deserializer = New XmlSerializer(GetType(FileList))

            ' XmlSerializer handles FileList as a collection through its public Add method and its
            ' integer indexer, so only its items are read from the XML.
            Dim result As FileList = CType(deserializer.Deserialize(data), FileList)
            data.Close()
            data = Nothing
            deserializer = Nothing

            Return result

        Catch e As Exception
            Debug.WriteLine("Error in LoadDeviceConfigurationFromDisk " & e.Message)
            Return Nothing
        End Try

    End Function

End Class

<Serializable()> _
Public Class FileListClass

    Public FileName As String
    Public RealFilename As String
    Public FileMD5 As String
    Public FileUrl As String


End Class

<Serializable()> _
Public Class FileList : Implements ICollection

#Region "Properties"
    Public CreationDate As String
    Public m_fileList As New ArrayList
#End Region

#Region "Methods"
    Default Public ReadOnly Property Item(ByVal index As Integer) As FileListClass
        Get
            ' The backing ArrayList is public, so any object placed in it directly fails this cast
            ' when it is read here.
            Return CType(m_fileList.Item(index), FileListClass)
        End Get
    End Property

    ''' <summary>
    ''' This returns the count after adding, which is the new index plus one. On an empty list it
    ''' returns 1.
    ''' </summary>
    Function Add(ByVal newFile As FileListClass) As Integer

        m_fileList.Add(newFile)
        Return m_fileList.Count

    End Function
#End Region

#Region "ICollection"
    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        m_fileList.CopyTo(array, index)
    End Sub

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return m_fileList.Count()
        End Get
    End Property

    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' The instance itself is used as the lock object, because the collection does no locking of
    ''' its own.
    ''' </summary>
    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return Me
        End Get
    End Property
#End Region

#Region "IEnumerable"
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_fileList.GetEnumerator
    End Function
#End Region

End Class
