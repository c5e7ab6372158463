''' <summary>
''' The library's example: lists the differences between SOURCE and DEST, then mirrors SOURCE into
''' DEST. Run as: dotnet run --project example -- SOURCE DEST
''' </summary>
Module Program
    ''' <summary>
    ''' WithEvents lets the Handles clauses below attach the console handlers to this one instance,
    ''' so events raised during FindDiffs and SyncFolder print as they occur.
    ''' </summary>
    Private WithEvents mobjSynchronizer As New Synchronizer

    Sub Main(ByVal strArgs As String())
        ' Any argument count other than two prints the usage line and returns without touching
        ' either folder.
        If strArgs.Length <> 2 Then
            Console.WriteLine("Usage: dotnet run --project example -- SOURCE DEST")
            Exit Sub
        End If

        mobjSynchronizer.SourceFolder = strArgs(0)
        mobjSynchronizer.DestFolder = strArgs(1)
        ' Recursive is set so that subfolders are compared and mirrored as well.
        mobjSynchronizer.Recursive = True

        ' FindDiffs runs before SyncFolder, so the listed differences describe DEST as it stood
        ' before the mirror changed it.
        mobjSynchronizer.FindDiffs()
        mobjSynchronizer.SyncFolder()
    End Sub

    Private Sub mobjSynchronizer_DiffFould(ByVal strType As String, ByVal strSourceFolder As String, ByVal strDestFolder As String, ByVal strFile As String, ByVal strDiff As String) Handles mobjSynchronizer.DiffFould
        Console.WriteLine(strDiff & ": " & strType & " " & strSourceFolder & " " & strFile)
    End Sub

    Private Sub mobjSynchronizer_CopyFile(ByVal strFolder As String, ByVal strFile As String) Handles mobjSynchronizer.CopyFile
        Console.WriteLine("Copying " & strFolder & " " & strFile)
    End Sub

    Private Sub mobjSynchronizer_ThreadDone(ByVal intFileCount As Integer, ByVal intFilesCopied As Integer, ByVal intErrors As Integer) Handles mobjSynchronizer.ThreadDone
        Console.WriteLine("Done: " & intFileCount & " files, " & intFilesCopied & " copied, " & intErrors & " errors")
    End Sub
End Module
