' HTTP_Transferclass against an update folder served on 127.0.0.1, files landing in a temp working folder.
Public Class HttpTransferTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own randomly named temp folder, so parallel or repeated runs
    ''' never share files.
    ''' </summary>
    Private ReadOnly work As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly update As String = Path.Combine(work, "update")
    Private ReadOnly listener As New HttpListener
    ''' <summary>
    ''' The port comes from FreePort; HttpListener prefixes must end in "/", and the same URL is
    ''' written into filelist.xml as FileUrl.
    ''' </summary>
    Private ReadOnly url As String = "http://127.0.0.1:" & FreePort() & "/"
    Private ReadOnly transfer As New HTTP_Transferclass

    Public Sub New()
        Directory.CreateDirectory(update)
        ' Downloaded files land in the working folder, which is process-wide state; Dispose moves
        ' away from it before deleting it.
        Environment.CurrentDirectory = work
        listener.Prefixes.Add(url)
        listener.Start()
        ' Serve blocks on GetContext, so it runs on a background thread that cannot keep the test
        ' process alive.
        Dim server As New Thread(AddressOf Serve)
        server.IsBackground = True
        server.Start()
    End Sub

    Private Shared Function FreePort() As Integer
        ' Binding port 0 lets the OS choose an unused loopback port; it is read, then released for
        ' the listener or for an unreachable URL.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Private Sub Serve()
        Do
            Dim c As HttpListenerContext
            Try
                ' GetContext throws once Dispose closes the listener, and that ends the thread.
                c = listener.GetContext()
            Catch
                Return
            End Try
            ' A request path maps onto the update folder, e.g. "/filelist.xml" to
            ' update\filelist.xml.
            Dim file As String = Path.Combine(update, c.Request.Url.AbsolutePath.TrimStart("/"c))
            If IO.File.Exists(file) Then
                Dim b As Byte() = IO.File.ReadAllBytes(file)
                c.Response.OutputStream.Write(b, 0, b.Length)
            Else
                c.Response.StatusCode = 404
            End If
            c.Response.Close()
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
        ' Windows will not delete the folder that is the current directory, so the current
        ' directory is moved to the temp root first.
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(work, True)
    End Sub

    ' Serves agent.dll and a filelist.xml naming it as realName, with its checksum made as Module1.ComputeMD5 makes it.
    Private Sub Publish(ByVal realName As String, Optional ByVal md5 As String = "")
        IO.File.WriteAllText(Path.Combine(update, "agent.dll"), "new agent")
        If md5 = "" Then
            For Each b As Byte In Security.Cryptography.MD5.Create().ComputeHash(IO.File.ReadAllBytes(Path.Combine(update, "agent.dll")))
                ' Hex does not pad, so byte 0x0A adds "A" rather than "0A", and the checksum can
                ' be shorter than 32 characters.
                md5 &= Hex(b)
            Next
        End If
        IO.File.WriteAllText(Path.Combine(update, "filelist.xml"), "<ArrayOfFileListClass><FileListClass><FileName>agent.dll</FileName><RealFilename>" &
            realName & "</RealFilename><FileMD5>" & md5 & "</FileMD5><FileUrl>" & url & "</FileUrl></FileListClass></ArrayOfFileListClass>")
    End Sub

    <Fact>
    Public Sub GetFileList_ReadsTheServedList()
        Publish("agent2.dll", "0BAD")
        Dim list As FileList = transfer.get_fileList(url)
        Assert.Equal(1, list.Count)
        Assert.Equal("agent.dll", list(0).FileName)
        Assert.Equal("agent2.dll", list(0).RealFilename)
        Assert.Equal("0BAD", list(0).FileMD5)
        Assert.Equal(url, list(0).FileUrl)
    End Sub

    <Fact>
    Public Sub GetFiles_DownloadsEachFileAsItsRealNameAndChecksIt()
        Publish("agent2.dll")
        Assert.True(transfer.getFiles(url, work, transfer.get_fileList(url)))
        Assert.Equal("new agent", IO.File.ReadAllText(Path.Combine(work, "agent2.dll")))
    End Sub

    <Fact>
    Public Sub GetFileList_NothingWhenUnreachableOrUnreadable()
        ' Nothing listens on a newly probed port, so the request fails.
        Assert.Null(transfer.get_fileList("http://127.0.0.1:" & FreePort() & "/"))
        IO.File.WriteAllText(Path.Combine(update, "filelist.xml"), "not a list")
        Assert.Null(transfer.get_fileList(url))
    End Sub

    <Fact>
    Public Sub GetFiles_FalseOnAChecksumMismatchAndTheOldFileStays()
        Publish("agent2.dll", "0BAD")
        ' This copy must survive because the download does not match "0BAD".
        IO.File.WriteAllText(Path.Combine(work, "agent2.dll"), "old agent")
        Assert.False(transfer.getFiles(url, work, transfer.get_fileList(url)))
        Assert.Equal("old agent", IO.File.ReadAllText(Path.Combine(work, "agent2.dll")))
    End Sub

    <Fact>
    Public Sub GetFiles_RefusesANameOutsideTheWorkingFolder()
        Publish("../outside.dll")
        Assert.False(transfer.getFiles(url, work, transfer.get_fileList(url)))
        ' The working folder sits directly under the temp path, so "../outside.dll" would land
        ' there.
        Assert.False(IO.File.Exists(Path.Combine(Path.GetTempPath(), "outside.dll")))
    End Sub

End Class
