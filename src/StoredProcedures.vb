Imports System
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.SqlServer.Server

''' <summary>
''' Entry points registered as SQL Server CLR stored procedures. Each one converts its SQL-typed
''' arguments and does its work through SharedObjects or System.IO. It returns 0 on success, or
''' raises the error to the caller through ShowError and returns 1.
''' </summary>
Public Class StoredProcedures
    <Microsoft.SqlServer.Server.SqlProcedure()> _
    Public Shared Function MSPCopyFile(ByVal SourceFilePath As SqlTypes.SqlString _
                                     , ByVal SourceFileName As SqlTypes.SqlString _
                                     , ByVal DestinationFilePath As SqlTypes.SqlString _
                                     , ByVal DestinationFileName As SqlTypes.SqlString _
                                     , ByVal OverwriteExistingFileFlag As SqlTypes.SqlByte) As Integer
        Dim bFlag As Boolean
        Try
            ' Only the byte value 1 turns overwriting on; 0 and every other value leave it off.
            If OverwriteExistingFileFlag = 1 Then
                bFlag = True
            Else
                bFlag = False
            End If
            ' The SqlString arguments are converted to String implicitly. A SQL NULL argument
            ' makes that conversion throw, which ends in return code 1.
            SharedObjects.CopyFile(SourceFilePath, SourceFileName, DestinationFilePath, DestinationFileName, bFlag)
            Return 0
        Catch eSQL As SqlClient.SqlException
            ShowError(eSQL.ToString)
            Return 1
        Catch eUnhandled As Exception
            ShowError(eUnhandled.ToString)
            Return 1
        End Try
    End Function

    <Microsoft.SqlServer.Server.SqlProcedure()> _
    Public Shared Function MSPDeleteFile(ByVal FilePath As SqlTypes.SqlString _
                                       , ByVal FileName As SqlTypes.SqlString) As Integer
        Try
            SharedObjects.DeleteFile(FilePath, FileName)
            Return 0
        Catch eSQL As SqlClient.SqlException
            ShowError(eSQL.ToString)
            Return 1
        Catch eUnhandled As Exception
            ShowError(eUnhandled.ToString)
            Return 1
        End Try
    End Function

    <Microsoft.SqlServer.Server.SqlProcedure()> _
    Public Shared Function MSPDeleteFiles(ByVal FilePath As SqlTypes.SqlString _
                                        , ByVal FilePattern As SqlTypes.SqlString) As Integer
        Try
            ' FilePattern is a file-system wildcard such as "*.tmp", applied to this one folder.
            SharedObjects.DeleteFiles(FilePath, FilePattern)
            Return 0
        Catch eSQL As SqlClient.SqlException
            ShowError(eSQL.ToString)
            Return 1
        Catch eUnhandled As Exception
            ShowError(eUnhandled.ToString)
            Return 1
        End Try
    End Function

    <Microsoft.SqlServer.Server.SqlProcedure()> _
    Public Shared Function MSPGetFileSpecs(ByVal FilePath As SqlTypes.SqlString _
                                         , ByVal FileName As SqlTypes.SqlString _
                                         , ByRef FileSize As SqlTypes.SqlInt64 _
                                         , ByRef FileDt As SqlTypes.SqlDateTime _
                                         , ByRef FileExistFlag As SqlTypes.SqlByte) As Integer
        Dim iFileSize As Long
        Dim dtFileDt As DateTime
        Dim bFileExistFlag As Boolean
        Try
            ' FileName goes before FilePath because SharedObjects.GetFileSpecs takes them in that
            ' order.
            SharedObjects.GetFileSpecs(FileName, FilePath, iFileSize, dtFileDt, bFileExistFlag)
            ' For a missing file, the size and date outputs are set to SQL NULL rather than left
            ' holding defaults, and the flag output is 0.
            If bFileExistFlag Then
                FileSize = iFileSize
                FileDt = dtFileDt
                FileExistFlag = 1
            Else
                FileSize = SqlTypes.SqlInt64.Null
                FileDt = SqlTypes.SqlDateTime.Null
                FileExistFlag = 0
            End If
            Return 0
        Catch eSQL As SqlClient.SqlException
            ShowError(eSQL.ToString)
            Return 1
        Catch eUnhandled As Exception
            ShowError(eUnhandled.ToString)
            Return 1
        End Try
    End Function

    <Microsoft.SqlServer.Server.SqlProcedure()> _
    Public Shared Function MSPMakeDirectory(ByVal FullDirectoryPath As SqlTypes.SqlString) As Integer
        Try
            ' Directory.CreateDirectory also creates any missing parent folders in the path, so
            ' one call can build a whole nested folder path.
            If SharedObjects.FolderExistsCheck(FullDirectoryPath) = False Then
                System.IO.Directory.CreateDirectory(FullDirectoryPath)
            End If
            Return 0
        Catch eSQL As SqlClient.SqlException
            ShowError(eSQL.ToString)
            Return 1
        Catch eUnhandled As Exception
            ShowError(eUnhandled.ToString)
            Return 1
        End Try
    End Function

    <Microsoft.SqlServer.Server.SqlProcedure()> _
    Public Shared Function MSPMoveFile(ByVal SourceFilePath As SqlTypes.SqlString _
                                     , ByVal SourceFileName As SqlTypes.SqlString _
                                     , ByVal DestinationFilePath As SqlTypes.SqlString _
                                     , ByVal DestinationFileName As SqlTypes.SqlString _
                                     , ByVal OverwriteExistingFileFlag As SqlTypes.SqlByte) As Integer
        Dim bFlag As Boolean
        Try
            If OverwriteExistingFileFlag = 1 Then
                bFlag = True
            Else
                bFlag = False
            End If
            ' Overwriting here means the existing destination is deleted before the move, as done
            ' in SharedObjects.MoveFile.
            SharedObjects.MoveFile(SourceFilePath, SourceFileName, DestinationFilePath, DestinationFileName, bFlag)
            Return 0
        Catch eSQL As SqlClient.SqlException
            ShowError(eSQL.ToString)
            Return 1
        Catch eUnhandled As Exception
            ShowError(eUnhandled.ToString)
            Return 1
        End Try
    End Function

    <Microsoft.SqlServer.Server.SqlProcedure()> _
    Public Shared Function MSPSaveFileImage(ByVal FilePath As SqlTypes.SqlString _
                                          , ByVal FileName As SqlTypes.SqlString _
                                          , ByVal FileBytes As SqlTypes.SqlBytes) As Integer
        Dim bArray() As Byte
        Try
            ' FileBytes.Value gives the whole binary input as a byte array. A NULL input throws
            ' here, which gives return code 1.
            bArray = FileBytes.Value
            SharedObjects.SaveFileImage(FilePath, FileName, bArray)
            Return 0
        Catch eSQL As SqlClient.SqlException
            ShowError(eSQL.ToString)
            Return 1
        Catch eUnhandled As Exception
            ShowError(eUnhandled.ToString)
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Raises ErrorMessage as a severity 16 RAISERROR over the context connection, so the text
    ''' reaches the calling session as an ordinary SQL error.
    ''' </summary>
    Public Shared Sub ShowError(ByRef ErrorMessage As String)
        'send out the error message so that it can be returned to the user
        Dim scntx As System.Data.SqlClient.SqlConnection
        scntx = New SqlConnection("context connection=true")
        Try
            scntx.Open()
            Dim shcmd As SqlCommand
            ' The message is passed as a parameter and used as the RAISERROR message text, rather
            ' than being pasted into the SQL string.
            Dim RaiseErrorStr As String = "RAISERROR(@ErrorMessage,16,1)"
            shcmd = New SqlCommand(RaiseErrorStr, scntx)
            ' Single quotes are replaced with double quotes before sending, and the parameter is
            ' declared as NVarChar sized to 4000 characters.
            shcmd.Parameters.Add("@ErrorMessage", SqlDbType.NVarChar, 4000).Value = ErrorMessage.Replace("'", """")
            SqlContext.Pipe.ExecuteAndSend(shcmd)
        Catch e As Exception
            ' If raising the error itself fails, the text of that failure is sent to the client as
            ' a plain message instead.
            SqlContext.Pipe.Send(e.ToString)
            scntx.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Works like ShowError but uses a connection supplied by the caller, opening it only if it is
    ''' not already open. Any failure in here is swallowed, so in that case nothing reaches the
    ''' client.
    ''' </summary>
    Public Shared Sub ShowErrorConn(ByRef ErrorMessage As String, ByVal SQLConnectionObj As SqlConnection)
        'send out the error message so that it can be returned to the user
        Try
            If SQLConnectionObj.State <> ConnectionState.Open Then
                SQLConnectionObj.Open()
            End If
            Dim shcmd As SqlCommand
            Dim RaiseErrorStr As String = "RAISERROR(@ErrorMessage,16,1)"
            shcmd = New SqlCommand(RaiseErrorStr, SQLConnectionObj)
            shcmd.Parameters.Add("@ErrorMessage", SqlDbType.NVarChar, 4000).Value = ErrorMessage.Replace("'", """")
            SqlContext.Pipe.ExecuteAndSend(shcmd)
        Catch e As Exception
        End Try
    End Sub
End Class
