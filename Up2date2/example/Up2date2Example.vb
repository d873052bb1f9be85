' Fetches the file list at the URL given on the command line, then its files into the working folder.
Module Up2date2Example

    Sub Main(ByVal args As String())
        If args.Length < 1 Then
            Console.WriteLine("Usage: Up2date2Example.exe <update URL ending in />")
            Return
        End If
        Dim transfer As New HTTP_Transferclass
        Dim list As FileList = transfer.get_fileList(args(0))
        If list Is Nothing Then
            Console.WriteLine("get_fileList returned Nothing")
            Return
        End If
        Console.WriteLine("get_fileList returned " & list.Count & " entries")
        For Each item As FileListClass In list
            Console.WriteLine("  " & item.FileUrl & item.FileName & " -> " & item.RealFilename & " MD5 " & item.FileMD5)
        Next
        Console.WriteLine("getFiles returned " & transfer.getFiles(args(0), Environment.CurrentDirectory, list))
    End Sub

End Module
