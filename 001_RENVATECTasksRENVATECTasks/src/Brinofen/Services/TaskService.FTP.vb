Imports System.Data.SqlClient
Imports Brinofen.Configuration
Imports RENVATEC.Utilities.MMSftp

Namespace Global.Brinofen.Services
    ''' <summary>
    ''' The FTP tasks' settings (table tbTaskFTP, one row a task in tbTask).
    ''' </summary>
    Partial Public Class TaskService
        Private Shared ReadOnly FTPParameters() As String = Split("TaskName TaskDescription UserName Password Address Port LocalPath RemotePath DeleteFiles ArchiveFiles OverrideExistingFiles RecreateFolderStructure SafeSend RunAsync AutoStart TransferType DataTransferMethod LogLevel UseSFTP SFTPCertificatePath")

        ''' <summary>Saves the settings under the task's name; returns its TaskNameId.</summary>
        Public Shared Function AddFTP(ByVal name As String, ByVal description As String, ByVal userName As String, ByVal password As String, ByVal address As String, ByVal port As Short, ByVal localPath As String, ByVal remotePath As String, ByVal deleteFiles As Boolean, ByVal archiveFiles As Boolean, ByVal overrideExistingFiles As Boolean, ByVal recreateFolderStructure As Boolean, ByVal safeSend As Boolean, ByVal runAsync As Boolean, ByVal autoStart As Boolean, ByVal transferType As ftpTransferType, ByVal dataTransferMethod As ftpDataTransferMethod, ByVal logLevel As Integer, ByVal useSFTP As Boolean, ByVal sftpCertificatePath As String) As Integer
            ' The two enum settings are sent as their Integer values through CInt, and the other
            ' values go through unchanged.
            Return ExecuteTaskProcedure("qryRENVATECTaskFTP_Add", FTPParameters, name, description, userName, password, address, port, localPath, remotePath, deleteFiles, archiveFiles, overrideExistingFiles, recreateFolderStructure, safeSend, runAsync, autoStart, CInt(transferType), CInt(dataTransferMethod), logLevel, useSFTP, sftpCertificatePath)
        End Function

        ''' <summary>Saves the settings of the task with that id (and renames it); returns the rows changed.</summary>
        Public Shared Function UpdateFTP(ByVal nameId As Integer, ByVal name As String, ByVal description As String, ByVal userName As String, ByVal password As String, ByVal address As String, ByVal port As Short, ByVal localPath As String, ByVal remotePath As String, ByVal deleteFiles As Boolean, ByVal archiveFiles As Boolean, ByVal overrideExistingFiles As Boolean, ByVal recreateFolderStructure As Boolean, ByVal safeSend As Boolean, ByVal runAsync As Boolean, ByVal autoStart As Boolean, ByVal transferType As ftpTransferType, ByVal dataTransferMethod As ftpDataTransferMethod, ByVal logLevel As Integer, ByVal useSFTP As Boolean, ByVal sftpCertificatePath As String) As Integer
            ' TaskNameId is put in front, making 21 names that line up with nameId followed by the
            ' same 20 settings that AddFTP sends.
            Return ExecuteTaskProcedure("qryRENVATECTaskFTP_Update", {"TaskNameId"}.Concat(FTPParameters).ToArray(), nameId, name, description, userName, password, address, port, localPath, remotePath, deleteFiles, archiveFiles, overrideExistingFiles, recreateFolderStructure, safeSend, runAsync, autoStart, CInt(transferType), CInt(dataTransferMethod), logLevel, useSFTP, sftpCertificatePath)
        End Function

        ''' <summary>Deletes the task, its settings and its schedule; returns the rows deleted.</summary>
        Public Shared Function DeleteFTP(ByVal nameId As Integer, ByVal name As String) As Integer
            ' The procedure is given both the id and the name of the task.
            Return ExecuteTaskProcedure("qryRENVATECTaskFTP_Delete", {"TaskNameId", "TaskName"}, nameId, name)
        End Function

        ''' <summary>
        ''' Pairs names(i) with values(i) by index and returns the procedure's first column of its
        ''' first row as an Integer. The names drive the loop, so extra values are ignored, and
        ''' fewer values than names throw IndexOutOfRangeException before the connection is opened.
        ''' </summary>
        Private Shared Function ExecuteTaskProcedure(ByVal procedure As String, ByVal names() As String, ParamArray values() As Object) As Integer
            Using conn As New SqlConnection(MxAppSettings.ConnectionString), command As New SqlCommand(procedure, conn)
                command.CommandType = CommandType.StoredProcedure
                For i = 0 To names.Length - 1
                    ' A Nothing value is sent as DBNull.Value. A boxed number or Boolean is never
                    ' Nothing, so a port of 21 or False is sent as it stands.
                    command.Parameters.AddWithValue("@" & names(i), If(values(i), DBNull.Value))
                Next
                conn.Open()
                ' When the procedure returns no result set, ExecuteScalar gives Nothing and CInt
                ' makes it 0. A DBNull result throws InvalidCastException. Using closes the
                ' connection on return or on an exception.
                Return CInt(command.ExecuteScalar())
            End Using
        End Function
    End Class
End Namespace
