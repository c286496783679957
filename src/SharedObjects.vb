Imports System
Imports System.IO

''' <summary>
''' Static file-system helpers used by the stored procedures. The overloads that take a folder and a
''' name join them through GetFileNameWPath and then call the overload that takes one full path.
''' Most failures are rethrown wrapped with the path involved.
''' </summary>
Class SharedObjects

    Friend Shared Function GetFileNameWPath(ByVal FilePath As String _
                                  , ByVal FileName As String) As String
        'help function: concatenate file path and file name into a single string
        'inputs: file path, and file name
        'outputs: string that concatenates incoming file path and name (and inserts a "\" between the path and name)
        Try
            ' Both parts are trimmed before joining, so leading or trailing spaces never end up
            ' inside the resulting name; a Nothing argument fails here and lands in the catch.
            FilePath = FilePath.Trim
            FileName = FileName.Trim
            ' A separator is added only when it is missing, so "C:\Data" or "C:\Data\" joined with
            ' "a.txt" both give "C:\Data\a.txt".
            If FilePath.EndsWith("\") = False Then
                FilePath = FilePath + "\"
            End If
            Return FilePath & FileName
        Catch e As Exception
            ' The caught exception is kept as the inner exception, and the message shows both
            ' inputs in quotes, so stray characters in either part are visible in the error text.
            Throw New Exception("FilePath: """ & FilePath & """ FileName: """ & FileName & """", e)
        End Try
    End Function


    ''' <summary>
    ''' Returns the folder part of a full file name with a trailing backslash, so "C:\Data\a.txt"
    ''' gives "C:\Data\". The trim runs outside the Try, so a Nothing argument raises an error that
    ''' is not wrapped with the file name.
    ''' </summary>
    Friend Shared Function BreakFileNameWithPathForFilePath(ByVal FileNameWithPath As String) As String
        FileNameWithPath = FileNameWithPath.Trim
        Try
            Return System.IO.Path.GetDirectoryName(FileNameWithPath).Trim & "\"
        Catch e As Exception
            Throw New Exception("FileName: " & FileNameWithPath, e)
        End Try
    End Function

    Friend Shared Function FolderExistsCheck(ByVal FullDirectoryPath As String) As Boolean
        'function: check if a specified directory path exists
        'inputs: directory path
        'outputs: file existence flag (True or False))
        Dim bFolderExists As Boolean = False
        ' File.GetAttributes succeeds for any existing path, whether a file or a folder. Reaching
        ' the next line therefore means the path exists, and the two not-found exceptions below
        ' mean it does not.
        Try
            File.GetAttributes(FullDirectoryPath)
            bFolderExists = True
        Catch eFNotFound As FileNotFoundException
            bFolderExists = False
        Catch eDNotFound As DirectoryNotFoundException
            bFolderExists = False
        Catch e As Exception
            bFolderExists = False
            Throw New Exception("", e)
        End Try
        Return bFolderExists
    End Function

    ''' <summary>
    ''' Joins the folder and the name, then defers to the single-path overload, so the existence
    ''' test lives in one place.
    ''' </summary>
    Friend Shared Function FileExistsCheck(ByVal FilePath As String _
                                         , ByVal FileName As String) As Boolean
        'function: check if a specified file exists
        'inputs: directory path, file name
        'outputs: file existence flag (True or False))
        Dim sFileNameWithPath As String
        sFileNameWithPath = GetFileNameWPath(FilePath, FileName)
        Try
            Return FileExistsCheck(sFileNameWithPath)
        Catch e As Exception
            Throw New Exception("FileName: " & sFileNameWithPath, e)
        End Try
    End Function

    Friend Shared Function FileExistsCheck(ByVal FileNameWithPath As String) As Boolean
        Try
            ' FileInfo.Exists is False for a missing file and also for a path that names a folder,
            ' so this answers only for files. Constructing the FileInfo throws on a malformed
            ' path.
            Dim fInfo As FileInfo = New FileInfo(FileNameWithPath)
            Return fInfo.Exists()
        Catch e As Exception
            Throw New Exception("FileName: " & FileNameWithPath, e)
        End Try
    End Function

    Friend Shared Sub CopyFile(ByVal SourceFilePath As String _
                                     , ByVal SourceFileName As String _
                                     , ByVal DestinationFilePath As String _
                                     , ByVal DestinationFileName As String _
                                     , ByVal OverwriteExistingFileFlag As Boolean)
        Dim sSourceFileNameWithPath As String
        Dim sDestinationFileNameWithPath As String
        ' Both full names are built before the Try, so a failure while joining is raised by
        ' GetFileNameWPath with its own message rather than the one below.
        sSourceFileNameWithPath = GetFileNameWPath(SourceFilePath, SourceFileName)
        sDestinationFileNameWithPath = GetFileNameWPath(DestinationFilePath, DestinationFileName)
        Try
            ' With the flag False, an existing destination makes File.Copy throw; with the flag
            ' True, that file is replaced.
            System.IO.File.Copy(sSourceFileNameWithPath, sDestinationFileNameWithPath, OverwriteExistingFileFlag)
        Catch e As Exception
            Throw New Exception("SourceFileNameWithPath: """ & sSourceFileNameWithPath & """ DestinationFileNameWithPath: """ & sDestinationFileNameWithPath & """", e)
        End Try
    End Sub


    Friend Shared Sub MoveFile(ByVal SourceFilePath As String _
                                     , ByVal SourceFileName As String _
                                     , ByVal DestinationFilePath As String _
                                     , ByVal DestinationFileName As String _
                                     , ByVal OverwriteExistingFileFlag As Boolean)
        Dim sSourceFileNameWithPath As String
        Dim sDestinationFileNameWithPath As String
        sSourceFileNameWithPath = GetFileNameWPath(SourceFilePath, SourceFileName)
        sDestinationFileNameWithPath = GetFileNameWPath(DestinationFilePath, DestinationFileName)
        Try
            ' Overwriting is done by deleting the destination first, because the two-argument
            ' File.Move throws when the target exists. The delete runs only when the source is
            ' found, so a missing source leaves the destination untouched, and File.Move then
            ' fails.
            If OverwriteExistingFileFlag AndAlso FileExistsCheck(sSourceFileNameWithPath) Then
                DeleteFile(sDestinationFileNameWithPath)
            End If
            System.IO.File.Move(sSourceFileNameWithPath, sDestinationFileNameWithPath)
        Catch e As Exception
            Throw New Exception("SourceFileNameWithPath: """ & sSourceFileNameWithPath & """ DestinationFileNameWithPath: """ & sDestinationFileNameWithPath & """", e)
        End Try
    End Sub

    Friend Shared Sub DeleteFile(ByVal FilePath As String _
                               , ByVal FileName As String)
        Dim sFileNameWithPath As String
        sFileNameWithPath = GetFileNameWPath(FilePath, FileName)
        Try
            DeleteFile(sFileNameWithPath)
        Catch e As Exception
            Throw New Exception("FileName: " & sFileNameWithPath, e)
        End Try
    End Sub


    ''' <summary>
    ''' Deleting a file that is not there does nothing, so callers can ask for a delete without
    ''' checking first.
    ''' </summary>
    Friend Shared Sub DeleteFile(ByVal FileNameWithPath As String)
        Try
            If FileExistsCheck(FileNameWithPath) Then
                System.IO.File.Delete(FileNameWithPath)
            End If
        Catch e As Exception
            Throw New Exception("FileName: " & FileNameWithPath, e)
        End Try
    End Sub

    Friend Shared Sub DeleteFiles(ByVal FilePath As String _
                               , ByVal FilePattern As String)
        Dim sFile As String
        Dim sFilePath As String
        Dim sFilePattern As String
        Try
            ' Applies the same trailing-separator rule as GetFileNameWPath, written inline; for
            ' example "C:\Logs" becomes "C:\Logs\".
            If Right(FilePath.Trim, 1) = "\" Then
                sFilePath = FilePath.Trim
            Else
                sFilePath = FilePath.Trim & "\"
            End If
            sFilePattern = FilePattern.Trim
            ' Directory.GetFiles matches the wildcard pattern in this folder only, not in
            ' subfolders. The loop stops at the first file that cannot be deleted, which leaves
            ' earlier deletions in place and later files untouched.
            For Each sFile In System.IO.Directory.GetFiles(sFilePath, sFilePattern)
                System.IO.File.Delete(sFile)
            Next
        Catch e As Exception
            Throw New Exception("FilePath: " & FilePath.Trim & " Pattern: " & FilePattern.Trim, e)
        End Try
    End Sub

    ''' <summary>
    ''' This overload takes the name first and the folder second, unlike the other two-part helpers,
    ''' so callers must pass FileName before FilePath.
    ''' </summary>
    Friend Shared Sub GetFileSpecs(ByVal FileName As String _
                           , ByVal FilePath As String _
                           , ByRef FileSize As Long _
                           , ByRef FileDt As DateTime _
                           , ByRef FileExistFlag As Boolean)
        Dim sFileNameWithPath As String
        sFileNameWithPath = GetFileNameWPath(FilePath, FileName)
        Try
            GetFileSpecs(sFileNameWithPath, FileSize, FileDt, FileExistFlag)
        Catch e As Exception
            Throw New Exception("FileName: " & sFileNameWithPath, e)
        End Try
    End Sub

    Friend Shared Sub GetFileSpecs(ByVal FileNameWithPath As String _
                               , ByRef FileSize As Long _
                               , ByRef FileDt As DateTime _
                               , ByRef FileExistFlag As Boolean)
        Try
            Dim FileInfoObj As FileInfo = New FileInfo(FileNameWithPath)
            ' When the file is missing, only the flag is set; FileSize and FileDt keep whatever
            ' the caller passed in. Callers should read them only when the flag is True.
            If FileInfoObj.Exists Then
                FileExistFlag = True
                FileSize = FileInfoObj.Length
                ' LastWriteTime is reported in local time.
                FileDt = FileInfoObj.LastWriteTime
            Else
                FileExistFlag = False
            End If
        Catch e As Exception
            Throw New Exception("FileName: " & FileNameWithPath, e)
        End Try
    End Sub

    Friend Shared Function GetFileImage(ByVal FilePath As String _
                                      , ByVal FileName As String) As Byte()
        Dim sFileNameWithPath As String
        sFileNameWithPath = GetFileNameWPath(FilePath, FileName)
        Try
            Return GetFileImage(sFileNameWithPath)
        Catch e As Exception
            Throw New Exception("FileName: " & sFileNameWithPath, e)
        End Try
    End Function

    Friend Shared Function GetFileImage(ByVal FileNameWithPath As String) As Byte()
        Try
            ' A missing file gets its own message here, which the catch below then wraps with the
            ' file name.
            If Not FileExistsCheck(FileNameWithPath) Then
                Throw New System.Exception("File does not exist to get the file image.")
            End If
            Using fs As New FileStream(FileNameWithPath, FileMode.Open, FileAccess.Read)
                ' A VB array declaration gives the upper bound, so Length - 1 yields exactly
                ' Length elements. A 10-byte file gives indexes 0 to 9, and an empty file gives an
                ' empty array.
                Dim RtnBytes(fs.Length - 1) As Byte
                fs.Read(RtnBytes, 0, fs.Length)
                Return RtnBytes
            End Using
        Catch e As Exception
            Throw New Exception("FileName: " & FileNameWithPath, e)
        End Try
    End Function

    Friend Shared Sub SaveFileImage(ByVal FilePath As String _
                                  , ByVal FileName As String _
                                  , ByRef FileBytes() As Byte)
        Dim sFileNameWithPath As String
        sFileNameWithPath = GetFileNameWPath(FilePath, FileName)
        Try
            SaveFileImage(sFileNameWithPath, FileBytes)
        Catch e As Exception
            Throw New Exception("FileName: " & sFileNameWithPath, e)
        End Try
    End Sub

    Friend Shared Sub SaveFileImage(ByVal FileNameWithPath As String _
                                  , ByRef FileBytes() As Byte)
        Try
            ' FileMode.Create makes a new file or truncates an existing one, so the bytes written
            ' replace any earlier contents entirely. Using closes the stream even if Write fails.
            Using fs As New FileStream(FileNameWithPath, FileMode.Create)
                fs.Write(FileBytes, 0, FileBytes.Length)
            End Using
        Catch e As Exception
            Throw New Exception("FileName: " & FileNameWithPath, e)
        End Try
    End Sub

End Class
