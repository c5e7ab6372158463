''' <summary>
''' Each test drives a Synchronizer as a caller does, on SRC and DST under a new temporary folder.
''' </summary>
Public Class SynchronizerTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a new temporary root. SRC and DST are only paths here: tests create them
    ''' through MakeFile when needed, and the error-file test depends on SRC not existing yet.
    ''' </summary>
    Private ReadOnly mstrRoot As String = Directory.CreateTempSubdirectory("doubleback").FullName
    Private ReadOnly mstrSource As String = Path.Combine(mstrRoot, "SRC")
    Private ReadOnly mstrDest As String = Path.Combine(mstrRoot, "DST")
    Private ReadOnly mcolEvents As New List(Of String)
    ''' <summary>
    ''' Stays Nothing until the first ThreadDone. After that it holds the file count, files copied
    ''' and error count from the latest run.
    ''' </summary>
    Private mintDone As Integer()
    ''' <summary>
    ''' When set, OnCopyFile cancels the run from inside the first CopyFile event it receives.
    ''' </summary>
    Private mblnCancelOnCopy As Boolean = False
    Private WithEvents mobjSync As New Synchronizer

    ''' <summary>
    ''' Only the two folders are set here; every other option keeps its default unless a test
    ''' changes it.
    ''' </summary>
    Public Sub New()
        mobjSync.SourceFolder = mstrSource
        mobjSync.DestFolder = mstrDest
    End Sub

    ''' <summary>
    ''' Deletes the whole root recursively, so the error and history logs written under it are
    ''' removed too.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(mstrRoot, True)
    End Sub

    ''' <summary>
    ''' Writes strText to strFile under the temporary folder, creating its folders.
    ''' </summary>
    Private Function MakeFile(ByVal strFile As String, ByVal strText As String) As String
        ' strFile is relative to the root, such as "SRC/sub/b.txt". The full path is returned so a
        ' test can later rewrite the file or change its date.
        strFile = Path.Combine(mstrRoot, strFile)
        Directory.CreateDirectory(Path.GetDirectoryName(strFile))
        File.WriteAllText(strFile, strText)
        Return strFile
    End Function

    Private Sub OnThreadDone(ByVal intFileCount As Integer, ByVal intFilesCopied As Integer, ByVal intErrors As Integer) Handles mobjSync.ThreadDone
        ' Each run replaces the array, so the assertions after a second run see only that run's
        ' totals.
        mintDone = {intFileCount, intFilesCopied, intErrors}
    End Sub

    Private Sub OnNextFolder(ByVal strFolder As String, ByVal intFileCount As Integer) Handles mobjSync.NextFolder
        mcolEvents.Add("NextFolder " & strFolder)
    End Sub

    Private Sub OnCopyFile(ByVal strFolder As String, ByVal strFile As String) Handles mobjSync.CopyFile
        mcolEvents.Add("CopyFile " & Path.Combine(strFolder, strFile))
        ' Calls Cancel while SyncFolder is still raising events, which is how the cancel test
        ' stops a run partway through.
        If mblnCancelOnCopy Then mobjSync.Cancel()
    End Sub

    Private Sub OnDeleteFile(ByVal strFolder As String, ByVal strFile As String) Handles mobjSync.DeleteFile
        mcolEvents.Add("DeleteFile " & Path.Combine(strFolder, strFile))
    End Sub

    Private Sub OnDeleteFolder(ByVal strFolder As String, ByVal strSubFolder As String) Handles mobjSync.DeleteFolder
        mcolEvents.Add("DeleteFolder " & Path.Combine(strFolder, strSubFolder))
    End Sub

    Private Sub OnDiffFould(ByVal strType As String, ByVal strSourceFolder As String, ByVal strDestFolder As String, ByVal strFile As String, ByVal strDiff As String) Handles mobjSync.DiffFould
        ' Joins every argument with "|" so that each difference compares as one string. For a
        ' folder the file name is empty, which gives the "||" in the expected lines.
        mcolEvents.Add(String.Join("|", strType, strSourceFolder, strDestFolder, strFile, strDiff))
    End Sub

    Private Sub OnDiffDone() Handles mobjSync.DiffDone
        mcolEvents.Add("DiffDone")
    End Sub

    <Fact>
    Public Sub SyncFolder_MirrorsNewAndChangedFilesIntoNewFolders()
        Dim strChanged As String = MakeFile("SRC/a.txt", "one")
        MakeFile("SRC/sub/b.txt", "two")

        mobjSync.SyncFolder()

        ' The first run finds two files and copies both, creating DST and DST/sub along the way.
        Assert.Equal({2, 2, 0}, mintDone)
        Assert.Equal("two", File.ReadAllText(Path.Combine(mstrDest, "sub", "b.txt")))
        Assert.Contains("NextFolder " & Path.Combine(mstrSource, "sub"), mcolEvents)
        Assert.Contains("CopyFile " & Path.Combine(mstrSource, "sub", "b.txt"), mcolEvents)

        File.WriteAllText(strChanged, "ONE")
        ' The new write time is an hour ahead, so the date comparison sees a.txt as changed. The
        ' second run still counts 2 files but copies only that one.
        File.SetLastWriteTime(strChanged, Date.Now.AddHours(1))
        mobjSync.SyncFolder()

        Assert.Equal({2, 1, 0}, mintDone)
        Assert.Equal("ONE", File.ReadAllText(Path.Combine(mstrDest, "a.txt")))
    End Sub

    <Fact>
    Public Sub GetFileDiff_ModifiedDate_ThresholdIsInclusiveAndMissingFilesAreNamed()
        Dim strSource As String = MakeFile("SRC/a.txt", "same")
        Dim strDest As String = MakeFile("DST/a.txt", "same")
        Dim datTime As New Date(2026, 1, 1, 12, 0, 0)

        File.SetLastWriteTime(strSource, datTime)
        File.SetLastWriteTime(strDest, datTime.AddSeconds(60))
        ' A destination 60 seconds newer counts as no difference. One that is 61 seconds older
        ' counts as differing.
        Assert.Equal(Enums.None, mobjSync.GetFileDiff(strSource, strDest))
        File.SetLastWriteTime(strDest, datTime.AddSeconds(-61))
        Assert.Equal(Enums.Differences, mobjSync.GetFileDiff(strSource, strDest))

        ' Appending ".none" names a file that does not exist, so only one side is present.
        Assert.Equal(Enums.OnlySourceExists, mobjSync.GetFileDiff(strSource, strDest & ".none"))
        Assert.Equal(Enums.OnlyDestExists, mobjSync.GetFileDiff(strSource & ".none", strDest))
    End Sub

    <Fact>
    Public Sub GetFileDiff_CrcCheck_ComparesContentAndLogsStandardCrcs()
        Dim strSource As String = MakeFile("SRC/a.txt", "123456789")
        Dim strDest As String = MakeFile("DST/a.txt", "123456789")

        mobjSync.CompareType = CompareType.CrcCheck
        mobjSync.ErrorFile = Path.Combine(mstrRoot, "errors.csv")
        ' The destination is dated a day earlier, so the None result here must come from matching
        ' content under CrcCheck and not from dates.
        File.SetLastWriteTime(strDest, Date.Now.AddDays(-1))
        Assert.Equal(Enums.None, mobjSync.GetFileDiff(strSource, strDest))

        ' Emptying the destination makes its CRC 0. With ErrorFile set, the mismatch is written to
        ' the log with both values.
        File.WriteAllText(strDest, "")
        Assert.Equal(Enums.Differences, mobjSync.GetFileDiff(strSource, strDest))
        ' &HCBF43926 is the CRC-32 of "123456789", and 0 that of no bytes.
        Assert.Contains("CRC values differ: " & &HCBF43926 & " <> 0", File.ReadAllText(mobjSync.ErrorFile))
    End Sub

    <Fact>
    Public Sub GetFileDiff_ModifiedPlusCrc_ChecksContentOfFilesWithEqualDates()
        Dim strSource As String = MakeFile("SRC/a.txt", "abc")
        Dim strDest As String = MakeFile("DST/a.txt", "abd")

        mobjSync.CompareType = CompareType.ModifiedPlusCrc
        ' The dates are equal, so ModifiedPlusCrc has to compare content. "abc" and "abd" differ,
        ' and after the rewrite they match.
        File.SetLastWriteTime(strDest, File.GetLastWriteTime(strSource))
        Assert.Equal(Enums.Differences, mobjSync.GetFileDiff(strSource, strDest))

        File.WriteAllText(strDest, "abc")
        File.SetLastWriteTime(strDest, File.GetLastWriteTime(strSource))
        Assert.Equal(Enums.None, mobjSync.GetFileDiff(strSource, strDest))
    End Sub

    <Fact>
    Public Sub SyncFolder_ForceOverwriteWithCrcAfterCopy_CopiesEveryFileAndChecksIt()
        MakeFile("SRC/a.txt", "abc")
        mobjSync.CompareType = CompareType.ForceOverwrite
        mobjSync.CrcAfterCopy = True

        mobjSync.SyncFolder()
        ' Under ForceOverwrite the second run copies the unchanged file again, so mintDone shows
        ' one copy from that run.
        mobjSync.SyncFolder()

        Assert.Equal({1, 1, 0}, mintDone)
    End Sub

    <Fact>
    Public Sub SyncFolder_DeleteMissing_RemovesDestinationOnlyFilesAndFolders()
        MakeFile("SRC/a.txt", "a")
        MakeFile("DST/extra.txt", "x")
        MakeFile("DST/old/deep/x.txt", "x")
        ' With DeleteMissing, entries in DST that have no counterpart in SRC are removed. The
        ' later check shows that even the emptied "old" folder is gone.
        mobjSync.DeleteMissing = True

        mobjSync.SyncFolder()

        Assert.Equal({1, 1, 0}, mintDone)
        Assert.Equal({Path.Combine(mstrDest, "a.txt")}, Directory.GetFileSystemEntries(mstrDest))
        Assert.Contains("DeleteFile " & Path.Combine(mstrDest, "extra.txt"), mcolEvents)
        Assert.Contains("DeleteFolder " & Path.Combine(mstrDest, "old", "deep"), mcolEvents)
        Assert.Contains("DeleteFile " & Path.Combine(mstrDest, "old", "deep", "x.txt"), mcolEvents)
    End Sub

    <Fact>
    Public Sub SyncFolder_SkipsExcludedFilesAndFoldersIgnoringCase()
        MakeFile("SRC/keep.txt", "k")
        MakeFile("SRC/skip.txt", "s")
        MakeFile("SRC/tmp/c.txt", "c")
        ' The exclusions use a different case from the files on disk, so matching must ignore
        ' case. Both are full paths under the source folder.
        mobjSync.ExcludedFiles.Add(Path.Combine(mstrSource, "SKIP.TXT"))
        mobjSync.ExcludedFolders.Add(Path.Combine(mstrSource, "Tmp"))

        mobjSync.SyncFolder()

        Assert.Equal({1, 1, 0}, mintDone)
        Assert.Equal({Path.Combine(mstrDest, "keep.txt")}, Directory.GetFileSystemEntries(mstrDest))
        Assert.True(mobjSync.IsFolderExcluded(Path.Combine(mstrSource, "TMP")))
        Assert.False(mobjSync.IsFileExcluded(Path.Combine(mstrSource, "keep.txt")))
    End Sub

    <Fact>
    Public Sub FindDiffs_ReportsEachDifferenceAndChangesNothing()
        MakeFile("SRC/new.txt", "n")
        ' The source copy is dated a day back while the destination copy is newer, so changed.txt
        ' is reported as a difference.
        File.SetLastWriteTime(MakeFile("SRC/changed.txt", "c"), Date.Now.AddDays(-1))
        MakeFile("SRC/onlysrc/o.txt", "o")
        MakeFile("DST/changed.txt", "C")
        MakeFile("DST/gone.txt", "g")
        MakeFile("DST/gonedir/g.txt", "g")

        mobjSync.FindDiffs()

        Dim colExpected As New List(Of String) From {
            "File|" & mstrSource & "|" & mstrDest & "|gone.txt|NoSource",
            "Folder|" & Path.Combine(mstrSource, "gonedir") & "|" & Path.Combine(mstrDest, "gonedir") & "||NoSource",
            "File|" & mstrSource & "|" & mstrDest & "|changed.txt|Diff",
            "File|" & mstrSource & "|" & mstrDest & "|new.txt|NoDest",
            "Folder|" & Path.Combine(mstrSource, "onlysrc") & "|" & Path.Combine(mstrDest, "onlysrc") & "||NoDest",
            "DiffDone"}
        Assert.Equal("DiffDone", mcolEvents.Last())
        ' The differences are compared after sorting because the test does not fix their order.
        ' DiffDone's position as the last event is checked separately above.
        Assert.Equal(colExpected.OrderBy(Function(s) s), mcolEvents.OrderBy(Function(s) s))
        ' DST still holds its three files, including gonedir/g.txt, so FindDiffs copied and
        ' deleted nothing. This also shows that the one-argument CountFiles counts files in
        ' subfolders.
        Assert.Equal(3, Synchronizer.CountFiles(mstrDest))
    End Sub

    <Fact>
    Public Sub Cancel_FromAnEventHandlerStopsTheRunAndTheNextRunStartsAfresh()
        MakeFile("SRC/a.txt", "a")
        MakeFile("SRC/b.txt", "b")
        MakeFile("SRC/sub/c.txt", "c")
        mblnCancelOnCopy = True

        mobjSync.SyncFolder()

        Assert.Equal(1, mintDone(1))
        ' The cancel raised during the first CopyFile leaves exactly one file copied and one file
        ' in DST.
        Assert.Equal(1, Synchronizer.CountFiles(mstrDest))

        mblnCancelOnCopy = False
        mobjSync.SyncFolder()

        ' The next run counts all three files and copies only the two still missing, so the
        ' earlier cancel does not carry over.
        Assert.Equal({3, 2, 0}, mintDone)
    End Sub

    <Fact>
    Public Sub ErrorFile_WritesTheHeaderOnceAndARowForEachCountedFailure()
        ' SRC has not been created yet, so this run fails with a single counted error and no
        ' files.
        mobjSync.ErrorFile = Path.Combine(mstrRoot, "errors.csv")

        mobjSync.SyncFolder()
        Assert.Equal({0, 0, 1}, mintDone)

        MakeFile("SRC/a.txt", "a")
        ' A folder named a.txt in DST blocks the file copy, which gives the second logged error.
        Directory.CreateDirectory(Path.Combine(mstrDest, "a.txt"))
        mobjSync.SyncFolder()
        Assert.Equal({1, 0, 1}, mintDone)

        Dim strLines As String() = File.ReadAllLines(mobjSync.ErrorFile)
        ' Three lines across two runs means the header is written only when the log is first
        ' created.
        Assert.Equal(3, strLines.Length)
        Assert.Equal("""Date/Time"",""Source"",""Destination"",""Message""", strLines(0))
        Assert.EndsWith(",""" & mstrSource & """,""" & mstrDest & """,""Source folder does not exist!""", strLines(1))
        Assert.Contains("Error coping file to destination", strLines(2))
    End Sub

    <Fact>
    Public Sub HistoryFile_LogsStartCopyDeleteAndEnd()
        MakeFile("SRC/a.txt", "a")
        MakeFile("DST/b.txt", "b")
        ' DeleteMissing makes DST/b.txt a deletion, so the log contains both a delete and a copy
        ' entry.
        mobjSync.DeleteMissing = True
        mobjSync.HistoryFile = Path.Combine(mstrRoot, "history.log")

        mobjSync.SyncFolder()

        Dim strLines As String() = File.ReadAllLines(mobjSync.HistoryFile)
        Assert.Equal(4, strLines.Length)
        Assert.StartsWith("**** Backup Started [", strLines(0))
        ' The deletion appears before the copy between the start and end markers.
        Assert.Equal("Deleted """ & Path.Combine(mstrDest, "b.txt") & """", strLines(1))
        Assert.Equal("Copied """ & Path.Combine(mstrSource, "a.txt") & """ to """ & Path.Combine(mstrDest, "a.txt") & """", strLines(2))
        Assert.StartsWith("**** Backup Ended [", strLines(3))
    End Sub

    <Fact>
    Public Sub CountFiles_CountsSubfoldersOnlyWhenRecursive()
        MakeFile("SRC/a.txt", "a")
        MakeFile("SRC/sub/deep/b.txt", "b")

        Assert.Equal(2, Synchronizer.CountFiles(mstrSource, True))
        ' Without recursion only SRC/a.txt is counted, and sub/deep/b.txt is skipped.
        Assert.Equal(1, Synchronizer.CountFiles(mstrSource, False))
    End Sub

    <Fact>
    Public Sub ManualFileCopy_OverwritesAReadOnlyFile()
        Dim strSource As String = MakeFile("SRC/a.txt", "new")
        Dim strDest As String = MakeFile("DST/a.txt", "old")
        ' The read-only attribute makes the destination a file that ManualFileCopy must still
        ' replace.
        File.SetAttributes(strDest, FileAttributes.ReadOnly)

        Synchronizer.ManualFileCopy(strSource, strDest)

        Assert.Equal("new", File.ReadAllText(strDest))
    End Sub

    <Fact>
    Public Sub ManualFolderCopy_CopiesTheTreeOnlyWhenRecursive()
        MakeFile("SRC/a.txt", "a")
        MakeFile("SRC/sub/b.txt", "b")

        ' The non-recursive copy brings over only a.txt. The recursive call that follows adds
        ' sub/b.txt.
        Synchronizer.ManualFolderCopy(mstrSource, mstrDest, False)
        Assert.Equal(1, Synchronizer.CountFiles(mstrDest))

        Synchronizer.ManualFolderCopy(mstrSource, mstrDest, True)
        Assert.Equal("b", File.ReadAllText(Path.Combine(mstrDest, "sub", "b.txt")))
    End Sub

    <Fact>
    Public Sub TrimBackTo_ReturnsTheTextAfterTheLastSeparator()
        Assert.Equal("b.txt", Synchronizer.TrimBackTo("C:\a\b.txt", "\"))
        ' With no separator present, the whole string is returned.
        Assert.Equal("b.txt", Synchronizer.TrimBackTo("b.txt", "\"))
    End Sub
End Class
