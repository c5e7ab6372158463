' Mirrors a source folder tree onto a destination tree, or only reports how the two differ,
' raising events for progress and writing optional error and history logs. The public SyncFolder()
' clears the cancel flag, writes start and end lines to the history log, and walks the tree
' through the private SyncFolder overload. That overload first removes destination extras when
' DeleteMissing is set, then passes each non-excluded file to SyncFile and recurses into
' non-excluded subfolders. SyncFile decides through GetFileDiff and copies through CopyFileToDest.
' FindDiffs walks the same tree through DiffFolder but only raises DiffFould events, and both
' walks share mblnCancelled and the comparison settings.
Imports System.IO

Public Class Synchronizer
#Region "Events"
    ''' <summary>
    ''' Raised once, at the end of the public SyncFolder, with the totals gathered ByRef through the
    ''' recursion: non-excluded source files examined, files copied, and errors counted.
    ''' </summary>
    Public Event ThreadDone(ByVal intFileCount As Integer, ByVal intFilesCopied As Integer, ByVal intErrors As Integer)
    ''' <summary>
    ''' Raised before each copy attempt with the source folder and the bare file name, so it also
    ''' fires for copies that then fail.
    ''' </summary>
    Public Event CopyFile(ByVal strFolder As String, ByVal strFile As String)
    Public Event DeleteFile(ByVal strFolder As String, ByVal strFile As String)
    ''' <summary>
    ''' Raised before each folder deletion is attempted; for nested folders it fires once per level,
    ''' with that level's parent path.
    ''' </summary>
    Public Event DeleteFolder(ByVal strFolder As String, ByVal strSubFolder As String)
    ''' <summary>
    ''' Raised on entering each folder, before the folder's existence is checked, with the running
    ''' count of files examined so far.
    ''' </summary>
    Public Event NextFolder(ByVal strFolder As String, ByVal intFileCount As Integer)

    ''' <summary>
    ''' Raised only by DiffFolder; strType is "File" or "Folder", strDiff is "NoSource", "NoDest" or
    ''' "Diff", and strFile is empty for folder entries.
    ''' </summary>
    Public Event DiffFould(ByVal strType As String, ByVal strSourceFolder As String, ByVal strDestFolder As String, ByVal strFile As String, ByVal strDiff As String)
    Public Event DiffDone()
#End Region
#Region "Member Variables"
    ''' <summary>
    ''' CSV delimiters for the error log; a text delimiter inside a quoted field is written twice so
    ''' the field stays intact.
    ''' </summary>
    Private Const conErrorLogFieldDelimeter As String = ","
    Private Const conErrorLogTextDelimeter As String = """"
    Private mstrTitle As String = ""
    Private mstrSourceFolder As String
    Private mstrDestFolder As String
    ''' <summary>
    ''' A zero-length path turns error logging off; LogError checks this first.
    ''' </summary>
    Private mstrErrorFile As String = ""
    ''' <summary>
    ''' A zero-length path turns history logging off in the same way.
    ''' </summary>
    Private mstrHistoryFile As String = ""
    Private mblnRecursive As Boolean = True
    Private mblnDeleteMissingFiles As Boolean = False
    Private menmCompareType As CompareType = CompareType.ModifiedDate
    Private mblnCrcAfterCopy As Boolean = False
    ''' <summary>
    ''' Tolerance in seconds for the modified-date comparison in GetFileDiff; times 45 seconds apart
    ''' count as equal with the default of 60.
    ''' </summary>
    Private mlngDateDiffThreshold As Long = 60
    ''' <summary>
    ''' Set by Cancel and cleared at the start of SyncFolder() and FindDiffs; it is polled only when
    ''' a folder or a file is started.
    ''' </summary>
    Private mblnCancelled As Boolean = False
    ''' <summary>
    ''' Entries are compared case-insensitively with whole paths as returned by
    ''' Directory.GetDirectories, so a bare folder name here never matches.
    ''' </summary>
    Private mcolExcludedFolders As New List(Of String)
    ''' <summary>
    ''' Entries are compared case-insensitively with whole paths as returned by Directory.GetFiles,
    ''' so a bare file name here never matches.
    ''' </summary>
    Private mcolExcludedFiles As New List(Of String)
#End Region
#Region "Properties"
    Public Property Title() As String
        Get
            Return mstrTitle
        End Get
        Set(ByVal Value As String)
            mstrTitle = Value
        End Set
    End Property

    Public Property SourceFolder() As String
        Get
            Return mstrSourceFolder
        End Get
        Set(ByVal Value As String)
            mstrSourceFolder = Value
        End Set
    End Property

    Public Property DestFolder() As String
        Get
            Return mstrDestFolder
        End Get
        Set(ByVal Value As String)
            mstrDestFolder = Value
        End Set
    End Property

    Public Property Recursive() As Boolean
        Get
            Return mblnRecursive
        End Get
        Set(ByVal Value As Boolean)
            mblnRecursive = Value
        End Set
    End Property

    Public Property DeleteMissing() As Boolean
        Get
            Return mblnDeleteMissingFiles
        End Get
        Set(ByVal value As Boolean)
            mblnDeleteMissingFiles = value
        End Set
    End Property

    Public Property CompareType() As CompareType
        Get
            Return menmCompareType
        End Get
        Set(ByVal Value As CompareType)
            menmCompareType = Value
        End Set
    End Property

    Public Property CrcAfterCopy() As Boolean
        Get
            Return mblnCrcAfterCopy
        End Get
        Set(ByVal Value As Boolean)
            mblnCrcAfterCopy = Value
        End Set
    End Property

    Public Property DateDiffThreshold() As Long
        Get
            Return mlngDateDiffThreshold
        End Get
        Set(ByVal Value As Long)
            mlngDateDiffThreshold = Value
        End Set
    End Property

    Public Property ErrorFile() As String
        Get
            Return mstrErrorFile
        End Get
        Set(ByVal Value As String)
            mstrErrorFile = Value
        End Set
    End Property

    Public Property HistoryFile() As String
        Get
            Return mstrHistoryFile
        End Get
        Set(ByVal Value As String)
            mstrHistoryFile = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live list, so callers configure exclusions by adding to it directly.
    ''' </summary>
    Public ReadOnly Property ExcludedFolders() As List(Of String)
        Get
            Return mcolExcludedFolders
        End Get
    End Property

    Public ReadOnly Property ExcludedFiles() As List(Of String)
        Get
            Return mcolExcludedFiles
        End Get
    End Property
#End Region
    ''' <summary>
    ''' Only raises a flag; a copy already under way finishes, and the deletion pass of the current
    ''' folder is not interrupted.
    ''' </summary>
    Public Sub Cancel()
        'Stop a running synchronization
        mblnCancelled = True
    End Sub

    ''' <summary>
    ''' Appends one CSV row (time, source, destination, message) to the error file, creating the
    ''' file with a header row on first use.
    ''' </summary>
    Public Sub LogError(ByVal strSourceFilename As String, ByVal strDestFilename As String, ByVal strErrorMsg As String)
        Dim objLogFile As StreamWriter
        Dim strErrorLine As String
        Dim objException As Exception

        If mstrErrorFile.Length = 0 Then
            Exit Sub
        End If

        ' Any failure while writing is swallowed, so logging can never abort a sync or a diff.
        Try
            strErrorMsg = strErrorMsg.Trim()
            ' The header row is written only when the file is created; appended rows rely on the
            ' header already being there.
            If File.Exists(mstrErrorFile) = False Then 'Create a log file
                strErrorLine = conErrorLogTextDelimeter & "Date/Time" & conErrorLogTextDelimeter
                strErrorLine &= conErrorLogFieldDelimeter
                strErrorLine &= conErrorLogTextDelimeter & "Source" & conErrorLogTextDelimeter
                strErrorLine &= conErrorLogFieldDelimeter
                strErrorLine &= conErrorLogTextDelimeter & "Destination" & conErrorLogTextDelimeter
                strErrorLine &= conErrorLogFieldDelimeter
                strErrorLine &= conErrorLogTextDelimeter & "Message" & conErrorLogTextDelimeter
                objLogFile = File.CreateText(mstrErrorFile)
                objLogFile.WriteLine(strErrorLine)
            Else 'Append error to existing file
                objLogFile = File.AppendText(mstrErrorFile)
            End If
            'Write an error message (Date/Time, Source file, Destination file, Message)
            strErrorLine = Now().ToString() & conErrorLogFieldDelimeter
            ' Embedded quotes are doubled, so a message such as Say "hi" is stored as "Say
            ' ""hi""".
            strErrorLine &= conErrorLogTextDelimeter & Replace(strSourceFilename, conErrorLogTextDelimeter, conErrorLogTextDelimeter & conErrorLogTextDelimeter) & conErrorLogTextDelimeter
            strErrorLine &= conErrorLogFieldDelimeter
            strErrorLine &= conErrorLogTextDelimeter & Replace(strDestFilename, conErrorLogTextDelimeter, conErrorLogTextDelimeter & conErrorLogTextDelimeter) & conErrorLogTextDelimeter
            strErrorLine &= conErrorLogFieldDelimeter
            strErrorLine &= conErrorLogTextDelimeter & Replace(strErrorMsg, conErrorLogTextDelimeter, conErrorLogTextDelimeter & conErrorLogTextDelimeter) & conErrorLogTextDelimeter

            objLogFile.WriteLine(strErrorLine)
            objLogFile.Flush()
            objLogFile.Close()
        Catch objException
        End Try
    End Sub

    ''' <summary>
    ''' Appends one plain line per action; only the start and end lines written by SyncFolder()
    ''' carry a timestamp.
    ''' </summary>
    Public Sub LogHistory(ByVal strAction As String)
        Dim objLogFile As StreamWriter
        Dim objException As Exception

        If mstrHistoryFile.Length = 0 Then
            Exit Sub
        End If

        ' Write failures are swallowed, as in LogError.
        Try
            If File.Exists(mstrHistoryFile) = False Then 'Create a log file
                objLogFile = File.CreateText(mstrHistoryFile)
            Else 'Append to existing file
                objLogFile = File.AppendText(mstrHistoryFile)
            End If
            'Write the action
            objLogFile.WriteLine(strAction)
            objLogFile.Flush()
            objLogFile.Close()
        Catch objException
        End Try
    End Sub

    ''' <summary>
    ''' Classifies a file pair; the existence checks come first, then CompareType selects between a
    ''' CRC comparison and a modified-time comparison with an optional CRC confirmation.
    ''' </summary>
    Public Function GetFileDiff(ByVal strSourceFileName As String, ByVal strDestFileName As String) As Enums

        ' The destination is tested first, so when both files are missing the result is
        ' OnlySourceExists.
        If File.Exists(strDestFileName) = False Then
            Return Enums.OnlySourceExists
        End If

        If File.Exists(strSourceFileName) = False Then
            Return Enums.OnlyDestExists
        End If

        ' CrcCheck mode ignores timestamps entirely and always reads both files.
        If menmCompareType = CompareType.CrcCheck Then 'Do a CRC check on the files
            If Not FileCrcCheck(strSourceFileName, strDestFileName) Then
                Return Enums.Differences
            Else
                Return Enums.None
            End If
        End If

        'Else: compare file date/time modified
        Dim lngDateDiff As Long

        ' The absolute difference makes the direction irrelevant: source at 10:00:00 and
        ' destination at 10:02:00 gives 120 > 60, so Differences, and an older source is treated
        ' the same as a newer one.
        lngDateDiff = Math.Abs(DateDiff(DateInterval.Second, File.GetLastWriteTime(strSourceFileName), File.GetLastWriteTime(strDestFileName)))
        If lngDateDiff <= mlngDateDiffThreshold Then
            'Date/times are the same (to a threshold of seconds)
            If menmCompareType = CompareType.ModifiedPlusCrc OrElse menmCompareType = CompareType.ForceOverwrite Then 'Do a CRC check on the files
                If Not FileCrcCheck(strSourceFileName, strDestFileName) Then
                    Return Enums.Differences
                Else
                    Return Enums.None
                End If
            Else
                'Date/time guarantees we don't need to sync, don't do a CRC check
                Return Enums.None
            End If
        Else
            Return Enums.Differences
        End If
    End Function

    ''' <summary>
    ''' Syncs one file given by bare name; the counters are passed ByRef so the totals accumulate
    ''' across the whole walk.
    ''' </summary>
    Private Sub SyncFile(ByVal strFilename As String, ByVal strSourceFolder As String, ByVal strDestFolder As String, ByRef intFilesCopied As Integer, ByRef intErrors As Integer)
        Dim strSourceFilename As String
        Dim strDestFilename As String

        strSourceFilename = strSourceFolder & Path.DirectorySeparatorChar & strFilename
        strDestFilename = strDestFolder & Path.DirectorySeparatorChar & strFilename

        ' Checked per file, so a cancel takes effect before the next file rather than only at the
        ' next folder.
        If mblnCancelled = True Then
            'Copy will be cancelled
            Exit Sub
        End If

        Try
            ' ForceOverwrite copies unconditionally, without calling GetFileDiff.
            If menmCompareType = CompareType.ForceOverwrite Then
                CopyFileToDest(strFilename, strSourceFolder, strDestFolder, intFilesCopied, intErrors)

            Else
                ' Only OnlySourceExists and Differences copy; None and OnlyDestExists leave the
                ' destination untouched.
                Select Case GetFileDiff(strSourceFilename, strDestFilename)
                    Case Enums.OnlySourceExists, Enums.Differences
                        CopyFileToDest(strFilename, strSourceFolder, strDestFolder, intFilesCopied, intErrors)

                End Select
            End If

        Catch objException As Exception
            'Log the error and be done with it
            LogError(strSourceFilename, strDestFilename, objException.Message)
            ' Errors from CopyFileToDest are counted there; this catch covers failures inside
            ' GetFileDiff, such as reading timestamps.
            intErrors = intErrors + 1
        End Try
    End Sub

    ''' <summary>
    ''' Processes one folder level: optional pruning of destination extras, then files, then
    ''' subfolders. The counters are shared ByRef with every nested call.
    ''' </summary>
    Private Sub SyncFolder(ByVal strSourceFolder As String, ByVal strDestFolder As String, ByRef intFileCount As Integer, ByRef intFilesCopied As Integer, ByRef intErrors As Integer)
        Dim strFilename As String
        Dim strSubFolder As String
        Dim colSourceFiles As SortedDictionary(Of String, String)
        Dim colDestFiles As SortedDictionary(Of String, String)
        Dim kvpFiles As KeyValuePair(Of String, String)
        Dim colSourceFolders As SortedDictionary(Of String, String)
        Dim colDestFolders As SortedDictionary(Of String, String)
        Dim kvpFolders As KeyValuePair(Of String, String)

        If mblnCancelled Then
            'Stop the loop
            Exit Sub
        End If

        ' Fires even for a source folder that turns out to be missing, so listeners see every
        ' folder attempted.
        RaiseEvent NextFolder(strSourceFolder, intFileCount)

        ' A missing source is logged and counted as one error, and nothing under it is touched.
        If Not Directory.Exists(strSourceFolder) Then
            LogError(strSourceFolder, strDestFolder, "Source folder does not exist!")
            intErrors += 1
            Return
        End If

        Try

            'Make sure dest folder exists
            If Not Directory.Exists(strDestFolder) Then
                ' Created up front so that File.Copy into it and Directory.GetFiles on it below do
                ' not fail.
                Directory.CreateDirectory(strDestFolder)
            End If

            ' Pruning runs before copying, so names in the destination that are absent from the
            ' source are removed before new files arrive.
            If mblnDeleteMissingFiles Then
                'Loop through any files that exist in the destination, but not the source
                colSourceFiles = New SortedDictionary(Of String, String)
                colDestFiles = New SortedDictionary(Of String, String)

                For Each strFilename In Directory.GetFiles(strSourceFolder)
                    ' Keyed by bare name with the full path as the value; matching works on names
                    ' only, because the two folders have different parents.
                    colSourceFiles.Add(TrimBackTo(strFilename, Path.DirectorySeparatorChar), strFilename)
                Next
                For Each strFilename In Directory.GetFiles(strDestFolder)
                    colDestFiles.Add(TrimBackTo(strFilename, Path.DirectorySeparatorChar), strFilename)
                Next

                ' Removing matched keys only shrinks the source set; what remains of it is not
                ' used afterwards.
                For Each kvpFiles In colDestFiles
                    If colSourceFiles.ContainsKey(kvpFiles.Key) Then
                        colSourceFiles.Remove(kvpFiles.Key)
                    Else
                        ' Exclusions are not consulted here: a destination file is kept only if a
                        ' file with the same name is listed in the source.
                        DeleteFromDest(kvpFiles.Key, strDestFolder, intErrors)
                    End If
                Next

                'Loop through any folders that exist in the destination, but not the source
                colSourceFolders = New SortedDictionary(Of String, String)
                colDestFolders = New SortedDictionary(Of String, String)

                For Each strSubFolder In Directory.GetDirectories(strSourceFolder)
                    colSourceFolders.Add(TrimBackTo(strSubFolder, Path.DirectorySeparatorChar), strSubFolder)
                Next
                For Each strSubFolder In Directory.GetDirectories(strDestFolder)
                    colDestFolders.Add(TrimBackTo(strSubFolder, Path.DirectorySeparatorChar), strSubFolder)
                Next

                For Each kvpFolders In colDestFolders
                    If colSourceFolders.ContainsKey(kvpFolders.Key) Then
                        colSourceFolders.Remove(kvpFolders.Key)
                    Else
                        ' Extra destination subfolders are removed whole, and this happens even
                        ' when Recursive is False.
                        DeleteFolderFromDest(kvpFolders.Key, strDestFolder, intErrors)
                    End If
                Next

            End If


            '...Files...
            For Each strFilename In Directory.GetFiles(strSourceFolder)
                ' The full path is tested, so the exclusion lists must hold full paths.
                If Not IsFileExcluded(strFilename) Then
                    ' Counts files examined, not files copied; excluded files are not counted.
                    intFileCount += 1
                    strFilename = TrimBackTo(strFilename, Path.DirectorySeparatorChar)
                    SyncFile(strFilename, strSourceFolder, strDestFolder, intFilesCopied, intErrors)
                End If
            Next

            '...Sub-folders...
            If mblnRecursive = True Then
                For Each strSubFolder In Directory.GetDirectories(strSourceFolder)
                    ' Excluded subfolders are skipped entirely, including their files and their
                    ' own pruning.
                    If Not IsFolderExcluded(strSubFolder) Then
                        strSubFolder = TrimBackTo(strSubFolder, Path.DirectorySeparatorChar)
                        ' Recursing with matching child paths keeps the source and destination
                        ' trees aligned level by level.
                        SyncFolder(strSourceFolder & Path.DirectorySeparatorChar & strSubFolder, strDestFolder & Path.DirectorySeparatorChar & strSubFolder, intFileCount, intFilesCopied, intErrors)
                    End If
                Next
            End If
        Catch objException As Exception
            ' An exception stops the rest of this level only; nested calls catch their own errors,
            ' so sibling folders higher up still run.
            LogError(strSourceFolder, strDestFolder, objException.Message)
            intErrors += 1
        End Try
    End Sub

    ''' <summary>
    ''' Counts files in a folder, and in all of its subfolders when blnRecursive is set, without
    ''' applying the exclusion lists.
    ''' </summary>
    Public Shared Function CountFiles(ByVal strFolder As String, Optional ByVal blnRecursive As Boolean = True) As Integer
        Return CountFiles(New DirectoryInfo(strFolder), blnRecursive)
    End Function

    Private Shared Function CountFiles(ByVal objDirectoryInfo As IO.DirectoryInfo, ByVal blnRecursive As Boolean) As Integer
        Dim intFiles As Integer

        ' Throws for a missing or unreadable folder; the exception is not caught here.
        intFiles = objDirectoryInfo.GetFiles().Length
        If blnRecursive Then
            Dim objChildDir As DirectoryInfo

            For Each objChildDir In objDirectoryInfo.GetDirectories()
                intFiles += CountFiles(objChildDir, blnRecursive)
            Next objChildDir
        End If

        Return intFiles
    End Function

    ''' <summary>
    ''' Returns the text after the last occurrence of strBackTo by repeatedly dropping everything up
    ''' to the first occurrence: "C:\a\b.txt" becomes "a\b.txt", then "b.txt".
    ''' </summary>
    Public Shared Function TrimBackTo(ByVal strTarget As String, ByVal strBackTo As String) As String
        While InStr(strTarget, strBackTo) > 0
            strTarget = Right(strTarget, Len(strTarget) - InStr(strTarget, strBackTo))
        End While

        Return strTarget
    End Function

    ''' <summary>
    ''' Copies a single file with overwrite, clearing a read-only flag on the target first;
    ''' exceptions go to the caller, and no events or logs are produced.
    ''' </summary>
    Public Shared Sub ManualFileCopy(ByVal strSourceFile As String, ByVal strDestFile As String)
        'In case the file is readonly, change it
        If File.Exists(strDestFile) = True Then
            If (File.GetAttributes(strDestFile) And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                ' The ReadOnly bit alone is cleared; the other attributes are kept.
                File.SetAttributes(strDestFile, File.GetAttributes(strDestFile) And (Not FileAttributes.ReadOnly))
            End If
        End If

        File.Copy(strSourceFile, strDestFile, True)
    End Sub

    ''' <summary>
    ''' Copies a whole tree without comparing files, raising events or logging; the first failure
    ''' propagates and stops the rest.
    ''' </summary>
    Public Shared Sub ManualFolderCopy(ByVal strSourceFolder As String, ByVal strDestFolder As String, ByVal blnRecursive As Boolean)
        Dim strFile As String
        Dim strSubFolder As String

        'Create destination folder if needed
        If Directory.Exists(strDestFolder) = False Then Directory.CreateDirectory(strDestFolder)

        For Each strFile In Directory.GetFiles(strSourceFolder)
            ManualFileCopy(strFile, strDestFolder & Path.DirectorySeparatorChar & TrimBackTo(strFile, Path.DirectorySeparatorChar))
        Next
        If blnRecursive Then
            For Each strSubFolder In Directory.GetDirectories(strSourceFolder)
                ManualFolderCopy(strSubFolder, strDestFolder & Path.DirectorySeparatorChar & TrimBackTo(strSubFolder, Path.DirectorySeparatorChar), True)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Copies one file by bare name, counts it, and records it in the history log; the copy is
    ''' optionally verified by CRC.
    ''' </summary>
    Private Sub CopyFileToDest(ByVal strFilename As String, ByVal strSourceFolder As String, ByVal strDestFolder As String, ByRef intFilesCopied As Integer, ByRef intErrors As Integer)
        Dim strSourceFilename As String
        Dim strDestFilename As String

        strSourceFilename = strSourceFolder & Path.DirectorySeparatorChar & strFilename
        strDestFilename = strDestFolder & Path.DirectorySeparatorChar & strFilename

        Try
            RaiseEvent CopyFile(strSourceFolder, strFilename)

            'In case the file is readonly, change it
            If File.Exists(strDestFilename) = True Then
                ' File.Copy with overwrite fails on a read-only target, so the flag is cleared
                ' first.
                If (File.GetAttributes(strDestFilename) And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                    File.SetAttributes(strDestFilename, File.GetAttributes(strDestFilename) And (Not FileAttributes.ReadOnly))
                End If
            End If

            'Copy the file!
            File.Copy(strSourceFilename, strDestFilename, True)
            ' A failed verification adds an error but still counts the file as copied;
            ' FileCrcCheck has already logged the mismatch.
            If mblnCrcAfterCopy AndAlso Not FileCrcCheck(strSourceFilename, strDestFilename) Then
                intErrors += 1
            End If
            intFilesCopied += 1
            ' Written only after a completed copy, so failed attempts appear only in the error
            ' log.
            LogHistory("Copied """ & strSourceFilename & """ to """ & strDestFilename & """")

        Catch objException As Exception
            'Log the error and be done with it
            LogError(strSourceFilename, strDestFilename, "Error coping file to destination: " & objException.Message)
            intErrors += 1
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one destination file by bare name, clearing read-only first so that File.Delete can
    ''' remove it.
    ''' </summary>
    Private Sub DeleteFromDest(ByVal strFilename As String, ByVal strDestFolder As String, ByRef intErrors As Integer)
        Dim strDestFilename As String

        strDestFilename = strDestFolder & Path.DirectorySeparatorChar & strFilename

        Try
            RaiseEvent DeleteFile(strDestFolder, strFilename)

            'In case the file is readonly, change it
            If File.Exists(strDestFilename) = True Then
                If (File.GetAttributes(strDestFilename) And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                    File.SetAttributes(strDestFilename, File.GetAttributes(strDestFilename) And (Not FileAttributes.ReadOnly))
                End If
            End If

            File.Delete(strDestFilename)
            LogHistory("Deleted """ & strDestFilename & """")

        Catch objException As Exception
            'Log the error and be done with it
            LogError("", strDestFilename, "Error deleting file from destination: " & objException.Message)
            intErrors += 1
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a destination folder bottom-up, routing each file through DeleteFromDest so every
    ''' file gets its event, history line, and error handling.
    ''' </summary>
    Private Sub DeleteFolderFromDest(ByVal strFoldername As String, ByVal strDestFolder As String, ByRef intErrors As Integer)
        Dim strDestFoldername As String
        Dim strDestSubFolder As String

        strDestFoldername = strDestFolder & Path.DirectorySeparatorChar & strFoldername

        Try
            RaiseEvent DeleteFolder(strDestFolder, strFoldername)

            'Delete all folders and files recursively
            For Each strDestSubFolder In Directory.GetDirectories(strDestFoldername)
                ' Children are handled before their parent so that the parent is empty when it is
                ' deleted.
                DeleteFolderFromDest(TrimBackTo(strDestSubFolder, Path.DirectorySeparatorChar), strDestFoldername, intErrors)
            Next
            For Each strFilename As String In Directory.GetFiles(strDestFoldername)
                DeleteFromDest(TrimBackTo(strFilename, Path.DirectorySeparatorChar), strDestFoldername, intErrors)
            Next

            ' The non-recursive delete requires an empty folder, so if any child failed to delete,
            ' this throws and is logged as a further error.
            Directory.Delete(strDestFoldername)
            LogHistory("Deleted """ & strDestFoldername & """")

        Catch objException As Exception
            'Log the error and be done with it
            LogError("", strDestFoldername, "Error deleting folder from destination: " & objException.Message)
            intErrors += 1
        End Try
    End Sub

    ''' <summary>
    ''' Case-insensitive exact match against the excluded folder list; an empty list short-circuits
    ''' to False.
    ''' </summary>
    Public Function IsFolderExcluded(ByVal strFolderName As String) As Boolean
        Dim strExcludedFolder As String

        If mcolExcludedFolders.Count > 0 Then
            For Each strExcludedFolder In mcolExcludedFolders
                If strFolderName.ToUpper() = strExcludedFolder.ToUpper() Then Return True
            Next
            'Not excluded folder
            Return False
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Case-insensitive exact match against the excluded file list; an empty list short-circuits to
    ''' False.
    ''' </summary>
    Public Function IsFileExcluded(ByVal strFileName As String) As Boolean
        Dim strExcludedFile As String

        If mcolExcludedFiles.Count > 0 Then
            For Each strExcludedFile In mcolExcludedFiles
                If strFileName.ToUpper() = strExcludedFile.ToUpper() Then Return True
            Next
            'Not excluded file
            Return False
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Entry point for a full sync: resets the counters and the cancel flag, brackets the run with
    ''' history lines, and reports the totals through ThreadDone.
    ''' </summary>
    Public Sub SyncFolder()
        Dim intErrors As Integer = 0
        Dim intFileCount As Integer = 0
        Dim intFilesCopied As Integer = 0

        ' Cleared here so that a cancel from an earlier run does not stop this one at its first
        ' check.
        mblnCancelled = False

        LogHistory("**** Backup Started [" & Now().ToString() & "] ****")
        SyncFolder(mstrSourceFolder, mstrDestFolder, intFileCount, intFilesCopied, intErrors)
        ' The end line mentions errors only when some were counted, for example "(With 3 Errors)".
        If intErrors = 0 Then
            LogHistory("**** Backup Ended [" & Now().ToString() & "] ****")
        Else
            LogHistory("**** Backup Ended [" & Now().ToString() & "] (With " & intErrors.ToString() & " Errors) ****")
        End If

        RaiseEvent ThreadDone(intFileCount, intFilesCopied, intErrors)
    End Sub

    ''' <summary>
    ''' Entry point for a read-only comparison; it clears cancellation and raises DiffDone when the
    ''' walk returns, whether or not it was cancelled.
    ''' </summary>
    Public Sub FindDiffs()

        mblnCancelled = False

        DiffFolder(mstrSourceFolder, mstrDestFolder)

        RaiseEvent DiffDone()
    End Sub

    ''' <summary>
    ''' Reports differences for one folder level and recurses without changing either tree. Results
    ''' leave only through DiffFould events.
    ''' </summary>
    Private Sub DiffFolder(ByVal strSourceFolder As String, ByVal strDestFolder As String)
        Dim strFilename As String
        Dim strSubFolder As String
        Dim colSourceFiles As SortedDictionary(Of String, String)
        Dim colDestFiles As SortedDictionary(Of String, String)
        Dim kvpFiles As KeyValuePair(Of String, String)
        Dim colSourceFolders As SortedDictionary(Of String, String)
        Dim colDestFolders As SortedDictionary(Of String, String)
        Dim kvpFolders As KeyValuePair(Of String, String)

        If mblnCancelled Then
            'Stop the loop
            Exit Sub
        End If

        ' Every exception is swallowed without logging, so an unreadable folder simply yields no
        ' events for the rest of its level.
        Try

            '...Deletes...

            If Directory.Exists(strSourceFolder) = False Then
                ' A missing source is reported once for the folder, and its contents are not
                ' examined.
                RaiseEvent DiffFould("Folder", strSourceFolder, strDestFolder, "", "NoSource")
                Return
            Else
                If Directory.Exists(strDestFolder) = False Then
                    ' A missing destination is reported as a single folder event rather than one
                    ' NoDest event per file.
                    RaiseEvent DiffFould("Folder", strSourceFolder, strDestFolder, "", "NoDest")
                    Return
                End If
            End If

            'Loop through any files that exist in the destination, but not the source
            colSourceFiles = New SortedDictionary(Of String, String)
            colDestFiles = New SortedDictionary(Of String, String)

            For Each strFilename In Directory.GetFiles(strSourceFolder)
                colSourceFiles.Add(TrimBackTo(strFilename, Path.DirectorySeparatorChar), strFilename)
            Next
            For Each strFilename In Directory.GetFiles(strDestFolder)
                colDestFiles.Add(TrimBackTo(strFilename, Path.DirectorySeparatorChar), strFilename)
            Next

            ' Destination-only files are reported as NoSource regardless of the exclusion lists.
            For Each kvpFiles In colDestFiles
                If colSourceFiles.ContainsKey(kvpFiles.Key) Then
                    colSourceFiles.Remove(kvpFiles.Key)
                Else
                    RaiseEvent DiffFould("File", strSourceFolder, strDestFolder, kvpFiles.Key, "NoSource")
                End If
            Next

            ' Unlike SyncFolder, the check for extra destination folders happens only in recursive
            ' mode.
            If mblnRecursive Then
                'Loop through any folders that exist in the destination, but not the source
                colSourceFolders = New SortedDictionary(Of String, String)
                colDestFolders = New SortedDictionary(Of String, String)

                For Each strSubFolder In Directory.GetDirectories(strSourceFolder)
                    colSourceFolders.Add(TrimBackTo(strSubFolder, Path.DirectorySeparatorChar), strSubFolder)
                Next
                For Each strSubFolder In Directory.GetDirectories(strDestFolder)
                    colDestFolders.Add(TrimBackTo(strSubFolder, Path.DirectorySeparatorChar), strSubFolder)
                Next

                For Each kvpFolders In colDestFolders
                    If colSourceFolders.ContainsKey(kvpFolders.Key) Then
                        colSourceFolders.Remove(kvpFolders.Key)
                    Else
                        ' Full paths are built for both sides, because the event carries no file
                        ' name for folder entries.
                        RaiseEvent DiffFould("Folder", strSourceFolder & Path.DirectorySeparatorChar & kvpFolders.Key, strDestFolder & Path.DirectorySeparatorChar & kvpFolders.Key, "", "NoSource")
                    End If
                Next
            End If


            '...Differences...
            '...Files...
            For Each strFilename In Directory.GetFiles(strSourceFolder)
                If Not IsFileExcluded(strFilename) Then
                    strFilename = TrimBackTo(strFilename, Path.DirectorySeparatorChar)
                    Select Case GetFileDiff(strSourceFolder & Path.DirectorySeparatorChar & strFilename, strDestFolder & Path.DirectorySeparatorChar & strFilename)
                        ' Reached only if a source file disappears between the listing and the
                        ' check, since the loop runs over source files.
                        Case Enums.OnlyDestExists
                            RaiseEvent DiffFould("File", strSourceFolder, strDestFolder, strFilename, "NoSource")
                        Case Enums.OnlySourceExists
                            RaiseEvent DiffFould("File", strSourceFolder, strDestFolder, strFilename, "NoDest")
                        Case Enums.Differences
                            ' What counts as "Diff" follows CompareType and DateDiffThreshold,
                            ' exactly as in a sync.
                            RaiseEvent DiffFould("File", strSourceFolder, strDestFolder, strFilename, "Diff")
                    End Select
                End If
            Next

            '...Sub-folders...
            If mblnRecursive Then
                For Each strSubFolder In Directory.GetDirectories(strSourceFolder)
                    If Not IsFolderExcluded(strSubFolder) Then
                        strSubFolder = TrimBackTo(strSubFolder, Path.DirectorySeparatorChar)
                        ' The same exclusion rule as SyncFolder applies, so a diff covers the same
                        ' folders that a sync would.
                        DiffFolder(strSourceFolder & Path.DirectorySeparatorChar & strSubFolder, strDestFolder & Path.DirectorySeparatorChar & strSubFolder)
                    End If
                Next
            End If

        Catch objException As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when both files can be read and their CRC32 values match; a mismatch or a
    ''' read failure is written to the error log and returns False.
    ''' </summary>
    Private Function FileCrcCheck(ByVal strSourceFile As String, ByVal strDestFile As String) As Boolean
        Dim intCrcSource As Integer
        Dim intCrcDest As Integer
        Dim objCrc32 As CRC32
        Dim objFileStream As FileStream = Nothing

        Try
            objCrc32 = New CRC32
            ' Read-only access with FileShare.Read lets other readers keep the file open during
            ' the check.
            objFileStream = New FileStream(strSourceFile, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
            intCrcSource = objCrc32.GetCrc32(objFileStream)
            objFileStream.Dispose()
            objFileStream = New FileStream(strDestFile, FileMode.Open, FileAccess.Read, FileShare.Read, 8192)
            intCrcDest = objCrc32.GetCrc32(objFileStream)
            objFileStream.Dispose()

            If intCrcSource = intCrcDest Then
                Return True
            Else
                ' Both values go into the message so that the mismatch can be inspected from the
                ' error log.
                LogError(strSourceFile, strDestFile, "CRC values differ: " & intCrcSource.ToString() & " <> " & intCrcDest.ToString())
                Return False
            End If

        Catch objException As Exception
            LogError(strSourceFile, strDestFile, "CRC check failed: " & objException.Message)
            Return False
        Finally
            ' Covers a stream left open by an exception; disposing an already disposed FileStream
            ' has no effect.
            If objFileStream IsNot Nothing Then objFileStream.Dispose()
        End Try
    End Function

End Class
