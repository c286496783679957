'tests: each procedure and function called as SQL Server calls it, with System.Data.SqlTypes values, in a folder of its own
Public Class RoutineTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own random folder under the temp path, because xUnit creates a new
    ''' instance of the class for each test.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        ' Runs before each test body, so every helper below can write into Folder without checking
        ' that it exists.
        Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete removes everything a test left behind, including the
        ' 3,000,000,000-byte file from MakeBigFile.
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' Returns the full path so that a test can later check whether that exact file still exists.
    ''' </summary>
    Private Function MakeFile(ByVal FileName As String, ByVal Text As String) As String
        File.WriteAllText(Path.Combine(Folder, FileName), Text)
        Return Path.Combine(Folder, FileName)
    End Function

    'a sparse file larger than 2 GB
    Private Sub MakeBigFile(ByVal FileName As String)
        Using fs As FileStream = File.Create(Path.Combine(Folder, FileName))
            ' SetLength extends the file without writing any data. 3,000,000,000 is above
            ' Int32.MaxValue (2,147,483,647), so a size that passed through a 32-bit integer would
            ' not come back as this value.
            fs.SetLength(3000000000L)
        End Using
    End Sub

    Private Function ReadFile(ByVal FileName As String) As String
        Return File.ReadAllText(Path.Combine(Folder, FileName))
    End Function

    'a failing procedure ends in ShowError: SQL Server returns 1, under Mono the context connection is refused and the call throws
    Private Shared Function Failed(ByVal Routine As Func(Of Integer)) As Boolean
        Try
            ' Any nonzero return counts as failure, and any exception does too, so one assertion
            ' covers both ways a procedure can fail.
            Return Routine() <> 0
        Catch
            Return True
        End Try
    End Function

    'call a table-valued function, then the fill-row method that its SqlFunction attribute names for each element, as SQL Server does; a NULL column comes back as Nothing
    Private Shared Function Rows(ByVal FunctionName As String, ByVal ParamArray Args() As Object) As List(Of String())
        ' The function is looked up by name among public members only.
        Dim Routine As MethodInfo = GetType(UserDefinedFunctions).GetMethod(FunctionName)
        Dim FillRow As MethodInfo = GetType(UserDefinedFunctions).GetMethod(Routine.GetCustomAttribute(Of SqlFunctionAttribute)().FillRowMethodName)
        Dim Result As New List(Of String())
        For Each obj In CType(Routine.Invoke(Nothing, Args), IEnumerable)
            ' A fresh array for each element. Slot 0 holds the element, and the remaining slots
            ' are the ByRef columns that the fill-row method sets and reflection copies back into
            ' the array.
            Dim Row(FillRow.GetParameters().Length - 1) As Object
            Row(0) = obj
            FillRow.Invoke(Nothing, Row)
            ' Every column must implement INullable, as the SqlTypes structures do. A NULL column
            ' becomes Nothing, and any other value becomes its ToString text, so an SqlInt64 of 5
            ' becomes "5".
            Result.Add(Row.Skip(1).Select(Function(c) If(CType(c, INullable).IsNull, Nothing, c.ToString())).ToArray())
        Next
        Return Result
    End Function

    <Fact>
    Public Sub MakeDirectoryCreatesTheFolderAndKeepsAnExistingOne()
        Dim SubFolder As String = Path.Combine(Folder, "sub")
        Assert.Equal(0, StoredProcedures.MSPMakeDirectory(SubFolder))
        File.WriteAllText(Path.Combine(SubFolder, "a.txt"), "A")
        ' The second call on a folder that already exists must still return 0 and leave a.txt in
        ' place.
        Assert.Equal(0, StoredProcedures.MSPMakeDirectory(SubFolder))
        Assert.True(File.Exists(Path.Combine(SubFolder, "a.txt")))
    End Sub

    <Fact>
    Public Sub CopyFileCopies()
        MakeFile("a.txt", "A")
        ' Overwrite flag 0 succeeds here because b.txt does not exist yet.
        Assert.Equal(0, StoredProcedures.MSPCopyFile(Folder, "a.txt", Folder, "b.txt", New SqlByte(0)))
        Assert.Equal("A", ReadFile("a.txt"))
        Assert.Equal("A", ReadFile("b.txt"))
    End Sub

    <Fact>
    Public Sub MoveFileMoves()
        Dim Source As String = MakeFile("a.txt", "A")
        Assert.Equal(0, StoredProcedures.MSPMoveFile(Folder, "a.txt", Folder, "b.txt", New SqlByte(0)))
        Assert.False(File.Exists(Source))
        Assert.Equal("A", ReadFile("b.txt"))
    End Sub

    <Fact>
    Public Sub OverwriteFlagDecidesWhetherCopyAndMoveReplaceTheDestination()
        Dim Source As String = MakeFile("a.txt", "new")
        MakeFile("b.txt", "old")
        ' With flag 0 and b.txt already present, both the copy and the move fail. The next two
        ' asserts show that b.txt keeps "old" and a.txt is not removed.
        Assert.True(Failed(Function() StoredProcedures.MSPCopyFile(Folder, "a.txt", Folder, "b.txt", New SqlByte(0))))
        Assert.True(Failed(Function() StoredProcedures.MSPMoveFile(Folder, "a.txt", Folder, "b.txt", New SqlByte(0))))
        Assert.Equal("old", ReadFile("b.txt"))
        Assert.True(File.Exists(Source))
        ' With flag 1 the copy replaces b.txt, and a.txt remains as the source for the move below.
        Assert.Equal(0, StoredProcedures.MSPCopyFile(Folder, "a.txt", Folder, "b.txt", New SqlByte(1)))
        Assert.Equal("new", ReadFile("b.txt"))
        ' Rewrites a.txt with different text, so the move's result cannot be mistaken for what the
        ' copy left.
        MakeFile("a.txt", "newer")
        Assert.Equal(0, StoredProcedures.MSPMoveFile(Folder, "a.txt", Folder, "b.txt", New SqlByte(1)))
        Assert.False(File.Exists(Source))
        Assert.Equal("newer", ReadFile("b.txt"))
    End Sub

    <Fact>
    Public Sub DeleteFileDeletes()
        Dim FileNameWithPath As String = MakeFile("a.txt", "A")
        Assert.Equal(0, StoredProcedures.MSPDeleteFile(Folder, "a.txt"))
        Assert.False(File.Exists(FileNameWithPath))
    End Sub

    <Fact>
    Public Sub DeleteFilesDeletesOnlyWhatMatchesThePattern()
        MakeFile("a.txt", "A")
        MakeFile("b.txt", "B")
        Dim Kept As String = MakeFile("c.log", "C")
        Assert.Equal(0, StoredProcedures.MSPDeleteFiles(Folder, "*.txt"))
        ' GetFiles returns full paths, so only the path of c.log may remain.
        Assert.Equal({Kept}, Directory.GetFiles(Folder))
    End Sub

    <Fact>
    Public Sub GetFileSpecsReturnsSizeDateAndFlag()
        Dim FileNameWithPath As String = MakeFile("a.txt", "Hello")
        Dim FileSize As SqlInt64, FileDt As SqlDateTime, FileExistFlag As SqlByte
        ' The three variables receive the OUTPUT values by reference.
        Assert.Equal(0, StoredProcedures.MSPGetFileSpecs(Folder, "a.txt", FileSize, FileDt, FileExistFlag))
        Assert.Equal(5, FileSize.Value)
        ' Both sides go through SqlDateTime, so each gets the same rounding to SqlDateTime's
        ' 1/300-second precision.
        Assert.Equal(New SqlDateTime(File.GetLastWriteTime(FileNameWithPath)), FileDt)
        Assert.Equal(1, FileExistFlag.Value)
        MakeBigFile("big.bin")
        ' Reuses the same output variables, and FileSize is overwritten with the large file's
        ' size.
        Assert.Equal(0, StoredProcedures.MSPGetFileSpecs(Folder, "big.bin", FileSize, FileDt, FileExistFlag))
        Assert.Equal(3000000000L, FileSize.Value)
    End Sub

    <Fact>
    Public Sub SaveFileImageWritesTheBytes()
        Assert.Equal(0, StoredProcedures.MSPSaveFileImage(Folder, "a.bin", New SqlBytes(New Byte() {1, 2, 3})))
        Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(Path.Combine(Folder, "a.bin")))
        'only the logical length of a larger buffer
        Dim Bytes As New SqlBytes(New Byte() {4, 5, 6, 7})
        ' Shortens the logical length to 2 while the buffer still holds 4 bytes, so the file must
        ' contain only 4 and 5.
        Bytes.SetLength(2)
        Assert.Equal(0, StoredProcedures.MSPSaveFileImage(Folder, "b.bin", Bytes))
        Assert.Equal(New Byte() {4, 5}, File.ReadAllBytes(Path.Combine(Folder, "b.bin")))
    End Sub

    <Fact>
    Public Sub BreakFileNameWithPathFunctionsSplitPathAndName()
        Dim FileNameWithPath As String = Path.Combine(Folder, "a.txt")
        Assert.Equal("a.txt", UserDefinedFunctions.MFBreakFileNameWithPathForFileName(FileNameWithPath).Value)
        ' The expected path part keeps a trailing backslash after the folder.
        Assert.Equal(Folder & "\", UserDefinedFunctions.MFBreakFileNameWithPathForFilePath(FileNameWithPath).Value)
        ' The table-valued form returns a single row with the path column first and the name
        ' column second.
        Assert.Equal({Folder & "\", "a.txt"}, Rows("MFBreakFileNameWithPath", New SqlString(FileNameWithPath)).Single())
        'NULL gives NULL, and a root has no folder part
        Assert.True(UserDefinedFunctions.MFBreakFileNameWithPathForFileName(SqlString.Null).IsNull)
        Assert.True(UserDefinedFunctions.MFBreakFileNameWithPathForFilePath(SqlString.Null).IsNull)
        Assert.Equal({Nothing, Nothing}, Rows("MFBreakFileNameWithPath", SqlString.Null).Single())
        Dim Root As String = Path.GetPathRoot(Folder)
        ' For a root such as a drive root, the scalar path function returns NULL. The row form
        ' gives a NULL path and an empty name.
        Assert.True(UserDefinedFunctions.MFBreakFileNameWithPathForFilePath(Root).IsNull)
        Assert.Equal({Nothing, ""}, Rows("MFBreakFileNameWithPath", New SqlString(Root)).Single())
    End Sub

    <Fact>
    Public Sub ExistsChecksFindFileAndFolder()
        MakeFile("a.txt", "A")
        Assert.Equal(1, UserDefinedFunctions.MFFileExistsCheck(Folder, "a.txt").Value)
        Assert.Equal(1, UserDefinedFunctions.MFFolderExistsCheck(Folder).Value)
    End Sub

    <Fact>
    Public Sub GetFileImageReadsTheBytes()
        MakeFile("a.txt", "Hello")
        Assert.Equal(Text.Encoding.ASCII.GetBytes("Hello"), UserDefinedFunctions.MFGetFileImage(Folder, "a.txt").Value)
    End Sub

    <Fact>
    Public Sub GetDirectoryListListsEachFile()
        Dim FileNameWithPath As String = MakeFile("a.txt", "A")
        ' One row per file: the folder with its trailing backslash, the file name, and the full
        ' path.
        Assert.Equal({Folder & "\", "a.txt", FileNameWithPath}, Rows("MFGetDirectoryList", Folder).Single())
    End Sub

    <Fact>
    Public Sub GetFileSpecsFunctionReturnsOneRow()
        Dim FileNameWithPath As String = MakeFile("a.txt", "Hello")
        Dim FileDt As New SqlDateTime(File.GetLastWriteTime(FileNameWithPath))
        ' The expected date text comes from SqlDateTime.ToString, so it matches how Rows turns the
        ' date column into text.
        Assert.Equal({"5", FileDt.ToString(), "1"}, Rows("MFGetFileSpecs", New SqlString(Folder), New SqlString("a.txt")).Single())
        MakeBigFile("big.bin")
        ' Column 0 is the size, which must read 3000000000 in full.
        Assert.Equal("3000000000", Rows("MFGetFileSpecs", New SqlString(Folder), New SqlString("big.bin")).Single()(0))
    End Sub

    <Fact>
    Public Sub MissingFileAndFolderAreReportedNotFound()
        Dim FileSize As SqlInt64, FileDt As SqlDateTime, FileExistFlag As SqlByte
        ' A missing file is not an error: the procedure returns 0, size and date are NULL, and the
        ' flag is 0.
        Assert.Equal(0, StoredProcedures.MSPGetFileSpecs(Folder, "none.txt", FileSize, FileDt, FileExistFlag))
        Assert.True(FileSize.IsNull And FileDt.IsNull)
        Assert.Equal(0, FileExistFlag.Value)
        Assert.Equal({Nothing, Nothing, "0"}, Rows("MFGetFileSpecs", New SqlString(Folder), New SqlString("none.txt")).Single())
        Assert.Equal(0, UserDefinedFunctions.MFFileExistsCheck(Folder, "none.txt").Value)
        Assert.Equal(0, UserDefinedFunctions.MFFolderExistsCheck(Path.Combine(Folder, "none")).Value)
        ' Deleting a file that does not exist also returns 0.
        Assert.Equal(0, StoredProcedures.MSPDeleteFile(Folder, "none.txt"))
    End Sub

    <Fact>
    Public Sub GetFileImageOfAMissingFileThrows()
        ' xUnit's Assert.Throws(Of Exception) passes only when the thrown type is exactly
        ' Exception, not a subclass.
        Dim e As Exception = Assert.Throws(Of Exception)(Function() UserDefinedFunctions.MFGetFileImage(Folder, "none.txt"))
        ' Walks the inner-exception chain, so the message may appear at any depth. If no level has
        ' it, e ends as Nothing and the NotNull check fails.
        Do Until e Is Nothing OrElse e.Message = "File does not exist to get the file image."
            e = e.InnerException
        Loop
        Assert.NotNull(e)
    End Sub

End Class
