Imports System
Imports System.IO
Imports System.Runtime.InteropServices
Public Class UserDefinedFunctions
    <Microsoft.SqlServer.Server.SqlFunction()> _
    Public Shared Function MFBreakFileNameWithPathForFileName(ByVal FileNameWithPath As SqlTypes.SqlString) As SqlTypes.SqlString
        'description: break out the file name part of the incoming string that includes the file path and name
        Dim sFileNameWithPath As String = If(FileNameWithPath.IsNull, Nothing, FileNameWithPath.Value.Trim)
        Try
            Return System.IO.Path.GetFileName(sFileNameWithPath)
        Catch e As SqlClient.SqlException
            Throw New Exception("FileName: " & sFileNameWithPath, e)
        Catch eUnhandled As Exception
            Throw New Exception("FileName: " & sFileNameWithPath, eUnhandled)
        End Try
    End Function

    <Microsoft.SqlServer.Server.SqlFunction()> _
    Public Shared Function MFBreakFileNameWithPathForFilePath(ByVal FileNameWithPath As SqlTypes.SqlString) As SqlTypes.SqlString
        'description: break out the path part of the incoming string that includes the file path and name
        Dim sFileNameWithPath As String = If(FileNameWithPath.IsNull, Nothing, FileNameWithPath.Value.Trim)
        Try
            Dim sFilePath As String = System.IO.Path.GetDirectoryName(sFileNameWithPath)
            Return If(sFilePath Is Nothing, SqlTypes.SqlString.Null, sFilePath.Trim & "\")
        Catch e As SqlClient.SqlException
            Throw New Exception("FileName: " & sFileNameWithPath, e)
        Catch eUnhandled As Exception
            Throw New Exception("FileName: " & sFileNameWithPath, eUnhandled)
        End Try
    End Function

    <Microsoft.SqlServer.Server.SqlFunction()> _
    Public Shared Function MFFileExistsCheck(ByVal FilePath As SqlTypes.SqlString, _
                                             ByVal FileName As SqlTypes.SqlString) As SqlTypes.SqlByte
        'function: check if a specified file exists
        'inputs: directory path, file name
        'outputs: file existence flag (True or False))
        Try
            If SharedObjects.FileExistsCheck(FilePath, FileName) Then
                Return 1
            Else
                Return 0
            End If
        Catch e As SqlClient.SqlException
            Throw New Exception("", e)
        Catch eUnhandled As Exception
            Throw New Exception("", eUnhandled)
        End Try
    End Function

    <Microsoft.SqlServer.Server.SqlFunction()> _
    Public Shared Function MFFolderExistsCheck(ByVal FullDirectoryPath As SqlTypes.SqlString) As SqlTypes.SqlByte
        'function: check if a specified directory path exists
        'inputs: directory path
        'outputs: file existence flag (True or False))
        Try
            If SharedObjects.FolderExistsCheck(FullDirectoryPath) Then
                Return 1
            Else
                Return 0
            End If
        Catch e As SqlClient.SqlException
            Throw New Exception("", e)
        Catch eUnhandled As Exception
            Throw New Exception("", eUnhandled)
        End Try
    End Function

    <Microsoft.SqlServer.Server.SqlFunction()> _
    Public Shared Function MFGetFileImage(ByVal FilePath As SqlTypes.SqlString _
                                        , ByVal FileName As SqlTypes.SqlString) As SqlTypes.SqlBytes
        Try
            Return New SqlTypes.SqlBytes(SharedObjects.GetFileImage(FilePath, FileName))
        Catch e As SqlClient.SqlException
            Throw New Exception("", e)
        Catch eUnhandled As Exception
            Throw New Exception("", eUnhandled)
        End Try
    End Function

    'break out the path and file name from the incoming string that includes the file path and name and return as a table result for a cross apply
    <Microsoft.SqlServer.Server.SqlFunction( _
      IsDeterministic:=True, _
      IsPrecise:=False, _
      FillRowMethodName:="MFBreakFileNameWithPath_FillRow", _
      TableDefinition:="FilePath nvarchar(128), FileName nvarchar(128)")> _
    Public Shared Function MFBreakFileNameWithPath(ByVal FileNameWithPath As SqlTypes.SqlString) As Collections.IEnumerable
        Dim sFileNameWithPath(0) As String
        Try
            sFileNameWithPath(0) = If(FileNameWithPath.IsNull, Nothing, FileNameWithPath.Value.Trim)
            Return sFileNameWithPath
        Catch e As SqlClient.SqlException
            Throw New Exception("FileName: " & sFileNameWithPath(0), e)
        Catch eUnhandled As Exception
            Throw New Exception("FileName: " & sFileNameWithPath(0), eUnhandled)
        End Try
    End Function

    Public Shared Sub MFBreakFileNameWithPath_FillRow(obj As Object, _
              <Out()> ByRef FilePath As SqlTypes.SqlString, _
              <Out()> ByRef FileName As SqlTypes.SqlString)
        Dim sFileNameWithPath As String = CType(obj, String)
        Try
            Dim sFilePath As String = System.IO.Path.GetDirectoryName(sFileNameWithPath)
            FilePath = If(sFilePath Is Nothing, SqlTypes.SqlString.Null, sFilePath.Trim & "\")
            FileName = System.IO.Path.GetFileName(sFileNameWithPath)
        Catch e As SqlClient.SqlException
            Throw New Exception("FileName: " & sFileNameWithPath, e)
        Catch eUnhandled As Exception
            Throw New Exception("FileName: " & sFileNameWithPath, eUnhandled)
        End Try
    End Sub

    'get all files listed in a specified directory and return as a table result for a cross apply
    <Microsoft.SqlServer.Server.SqlFunction( _
    IsDeterministic:=False, _
    IsPrecise:=False, _
    FillRowMethodName:="MFGetDirectoryList_FillRow", _
    TableDefinition:="FilePath nvarchar(128), FileName nvarchar(128), FileNameWithPath nvarchar(255)")> _
    Public Shared Function MFGetDirectoryList(ByVal Directory As String) As Collections.IEnumerable
        Try
            Dim DirectoryInfoObj As New DirectoryInfo(Directory)
            Return DirectoryInfoObj.GetFiles("*.*")
        Catch e As SqlClient.SqlException
            Throw New Exception("", e)
        Catch eUnhandled As Exception
            Throw New Exception("", eUnhandled)
        End Try
    End Function

    Public Shared Sub MFGetDirectoryList_FillRow(obj As Object, _
          <Out()> ByRef FilePath As SqlTypes.SqlString, _
          <Out()> ByRef FileName As SqlTypes.SqlString, _
          <Out()> ByRef FileNameWithPath As SqlTypes.SqlString)
        Try
            Dim FileInfoObj As FileInfo = CType(obj, System.IO.FileInfo)
            If Not FileInfoObj.DirectoryName.EndsWith("\") Then
                FilePath = FileInfoObj.DirectoryName.Trim & "\"
            Else
                FilePath = FileInfoObj.DirectoryName
            End If
            FileName = FileInfoObj.Name
            FileNameWithPath = FileInfoObj.FullName
        Catch e As SqlClient.SqlException
            Throw New Exception("", e)
        Catch eUnhandled As Exception
            Throw New Exception("", eUnhandled)
        End Try
    End Sub

    'get "file specs" for all files listed in a specified directory and return as a table result for a cross apply
    <Microsoft.SqlServer.Server.SqlFunction( _
        IsDeterministic:=False, _
        IsPrecise:=False, _
        FillRowMethodName:="MFGetFileSpecs_FillRow", _
        TableDefinition:="FileSize bigint, FileDt datetime, FileExistFlag tinyint")> _
    Public Shared Function MFGetFileSpecs(ByVal FilePath As SqlTypes.SqlString, _
                                          ByVal FileName As SqlTypes.SqlString) As Collections.IEnumerable
        'function: get "File specs" (file size and "last modified" date) file exists check for a specified file 
        'inputs: file path and file name
        'outputs: three values contained in one row: file size (bigint), file "last modified" date (DateTime), file existence flag (tinyint))
        Dim sFileNameWithPath(0) As String
        Try
            sFileNameWithPath(0) = SharedObjects.GetFileNameWPath(FilePath, FileName)
            Return sFileNameWithPath
        Catch e As SqlClient.SqlException
            Throw New Exception("FileName: " & sFileNameWithPath(0), e)
        Catch eUnhandled As Exception
            Throw New Exception("FileName: " & sFileNameWithPath(0), eUnhandled)
        End Try
    End Function

    Public Shared Sub MFGetFileSpecs_FillRow(obj As Object, _
          <Out()> ByRef FileSize As SqlTypes.SqlInt64, _
          <Out()> ByRef FileDt As SqlTypes.SqlDateTime, _
          <Out()> ByRef FileExistFlag As SqlTypes.SqlByte)
        Dim sFileNameWithPath As String = CType(obj, String)
        Dim bFileExistFlag As Boolean
        Dim dtFileDt As DateTime
        Dim iFileSize As Long
        Try
            SharedObjects.GetFileSpecs(sFileNameWithPath, iFileSize, dtFileDt, bFileExistFlag)
            If bFileExistFlag Then
                FileSize = iFileSize
                FileDt = dtFileDt
                FileExistFlag = 1
            Else
                FileSize = SqlTypes.SqlInt64.Null
                FileDt = SqlTypes.SqlDateTime.Null
                FileExistFlag = 0
            End If
        Catch e As SqlClient.SqlException
            Throw New Exception("FileName: " & sFileNameWithPath, e)
        Catch eUnhandled As Exception
            Throw New Exception("FileName: " & sFileNameWithPath, eUnhandled)
        End Try
    End Sub

End Class
