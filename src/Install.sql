-- registers the built assembly and its routines in a SQL Server database
-- sqlcmd -S server -d database -i Install.sql -v AssemblyPath="C:\path\FileManipulationSQLCLRExternal.dll"
CREATE ASSEMBLY [FileManipulationSQLCLRExternal] FROM '$(AssemblyPath)' WITH PERMISSION_SET = EXTERNAL_ACCESS
GO
CREATE PROCEDURE dbo.MSPCopyFile @SourceFilePath nvarchar(4000), @SourceFileName nvarchar(4000), @DestinationFilePath nvarchar(4000), @DestinationFileName nvarchar(4000), @OverwriteExistingFileFlag tinyint
AS EXTERNAL NAME [FileManipulationSQLCLRExternal].[FileManipulationSQLCLRExternal.StoredProcedures].MSPCopyFile
GO
CREATE PROCEDURE dbo.MSPDeleteFile @FilePath nvarchar(4000), @FileName nvarchar(4000)
AS EXTERNAL NAME [FileManipulationSQLCLRExternal].[FileManipulationSQLCLRExternal.StoredProcedures].MSPDeleteFile
GO
CREATE PROCEDURE dbo.MSPDeleteFiles @FilePath nvarchar(4000), @FilePattern nvarchar(4000)
AS EXTERNAL NAME [FileManipulationSQLCLRExternal].[FileManipulationSQLCLRExternal.StoredProcedures].MSPDeleteFiles
GO
CREATE PROCEDURE dbo.MSPGetFileSpecs @FilePath nvarchar(4000), @FileName nvarchar(4000), @FileSize bigint OUTPUT, @FileDt datetime OUTPUT, @FileExistFlag tinyint OUTPUT
AS EXTERNAL NAME [FileManipulationSQLCLRExternal].[FileManipulationSQLCLRExternal.StoredProcedures].MSPGetFileSpecs
GO
CREATE PROCEDURE dbo.MSPMakeDirectory @FullDirectoryPath nvarchar(4000)
AS EXTERNAL NAME [FileManipulationSQLCLRExternal].[FileManipulationSQLCLRExternal.StoredProcedures].MSPMakeDirectory
GO
CREATE PROCEDURE dbo.MSPMoveFile @SourceFilePath nvarchar(4000), @SourceFileName nvarchar(4000), @DestinationFilePath nvarchar(4000), @DestinationFileName nvarchar(4000), @OverwriteExistingFileFlag tinyint
AS EXTERNAL NAME [FileManipulationSQLCLRExternal].[FileManipulationSQLCLRExternal.StoredProcedures].MSPMoveFile
GO
CREATE PROCEDURE dbo.MSPSaveFileImage @FilePath nvarchar(4000), @FileName nvarchar(4000), @FileBytes varbinary(max)
AS EXTERNAL NAME [FileManipulationSQLCLRExternal].[FileManipulationSQLCLRExternal.StoredProcedures].MSPSaveFileImage
GO
CREATE FUNCTION dbo.MFBreakFileNameWithPathForFileName (@FileNameWithPath nvarchar(4000)) RETURNS nvarchar(4000)
AS EXTERNAL NAME [FileManipulationSQLCLRExternal].[FileManipulationSQLCLRExternal.UserDefinedFunctions].MFBreakFileNameWithPathForFileName
GO
CREATE FUNCTION dbo.MFBreakFileNameWithPathForFilePath (@FileNameWithPath nvarchar(4000)) RETURNS nvarchar(4000)
AS EXTERNAL NAME [FileManipulationSQLCLRExternal].[FileManipulationSQLCLRExternal.UserDefinedFunctions].MFBreakFileNameWithPathForFilePath
GO
CREATE FUNCTION dbo.MFFileExistsCheck (@FilePath nvarchar(4000), @FileName nvarchar(4000)) RETURNS tinyint
AS EXTERNAL NAME [FileManipulationSQLCLRExternal].[FileManipulationSQLCLRExternal.UserDefinedFunctions].MFFileExistsCheck
GO
CREATE FUNCTION dbo.MFFolderExistsCheck (@FullDirectoryPath nvarchar(4000)) RETURNS tinyint
AS EXTERNAL NAME [FileManipulationSQLCLRExternal].[FileManipulationSQLCLRExternal.UserDefinedFunctions].MFFolderExistsCheck
GO
CREATE FUNCTION dbo.MFGetFileImage (@FilePath nvarchar(4000), @FileName nvarchar(4000)) RETURNS varbinary(max)
AS EXTERNAL NAME [FileManipulationSQLCLRExternal].[FileManipulationSQLCLRExternal.UserDefinedFunctions].MFGetFileImage
GO
CREATE FUNCTION dbo.MFBreakFileNameWithPath (@FileNameWithPath nvarchar(4000)) RETURNS TABLE (FilePath nvarchar(128), FileName nvarchar(128))
AS EXTERNAL NAME [FileManipulationSQLCLRExternal].[FileManipulationSQLCLRExternal.UserDefinedFunctions].MFBreakFileNameWithPath
GO
CREATE FUNCTION dbo.MFGetDirectoryList (@Directory nvarchar(4000)) RETURNS TABLE (FilePath nvarchar(128), FileName nvarchar(128), FileNameWithPath nvarchar(255))
AS EXTERNAL NAME [FileManipulationSQLCLRExternal].[FileManipulationSQLCLRExternal.UserDefinedFunctions].MFGetDirectoryList
GO
CREATE FUNCTION dbo.MFGetFileSpecs (@FilePath nvarchar(4000), @FileName nvarchar(4000)) RETURNS TABLE (FileSize bigint, FileDt datetime, FileExistFlag tinyint)
AS EXTERNAL NAME [FileManipulationSQLCLRExternal].[FileManipulationSQLCLRExternal.UserDefinedFunctions].MFGetFileSpecs
GO
