''' <summary>
''' FTP and SFTP transfers through the Server Manager, against the loopback servers that
''' .ci/run starts: FTP on 127.0.0.1:2121 serving /tmp/renvatec-ftp, SFTP on 127.0.0.1:2222.
''' Each task has a pass of its own: under Mono, two of them compiling the transfer code at once
''' can crash the runtime.
''' </summary>
Public Class TaskFTPTests
    ''' <summary>
    ''' The FTP server serves FtpRoot, and SFTP logs in as User with SftpHome as the remote folder.
    ''' </summary>
    Private Const User As String = "renvatecftp", FtpRoot As String = "/tmp/renvatec-ftp", SftpHome As String = "/home/renvatecftp/"
    Private ReadOnly Folder As String = NewFolder()
    ''' <summary>
    ''' Id prefixes task names and file names, keeping them apart on the shared servers.
    ''' </summary>
    Private ReadOnly Id As String = Guid.NewGuid().ToString("N")

    ''' <summary>A due TaskFTP that deletes what it gets; the arguments in the constructor's order.</summary>
    Private Function FtpTask(ByVal name As String, ByVal port As String, ByVal local As String, ByVal remote As String, ByVal type As String, ByVal sftp As Boolean) As XElement
        ' Each task is scheduled due now under the name Id & name, with FTP as the setting key.
        UseSettings("AutoStartFTP", "True", "LogFTP", "True")
        Scalar("INSERT INTO tbTaskSchedule (TaskNameId, NextStart) SELECT ""TaskNameId"", now() FROM qryRENVATECTask_GetTask(@p0)", Id & name)
        Return TaskElement("TaskFTP", "FTP", Id & name, Folder, Folder, "False", name, User, User, "127.0.0.1", port, local, remote,
                           "True", "False", "False", "False", "False", "False", "True", type, "BinaryMode", "2", sftp.ToString(), "", "True")
    End Function

    ''' <summary>
    ''' Single() fails unless exactly one log for that task exists.
    ''' </summary>
    Private Function Log(ByVal name As String) As String
        Return File.ReadAllText(Directory.GetFiles(Folder, Id & name & "_*.log", SearchOption.AllDirectories).Single())
    End Function

    ''' <summary>
    ''' Each file holds its own name, so a read shows which file arrived where.
    ''' </summary>
    Private Function Write(ByVal path As String) As String
        File.WriteAllText(path, IO.Path.GetFileName(path))
        Return path
    End Function

    <Fact>
    Public Sub SendsOneFileByFtpAndGetsManyBySftp()
        Dim local = Write(Path.Combine(Folder, Id & "out.txt"))
        Write(SftpHome & Id & "1.txt") : Write(SftpHome & Id & "2.txt")

        Assert.Equal(0, RunServerManager(Folder, FtpTask("Send", "2121", local, "/" & Id & "sent.txt", "SendFile", False)))
        ' The trailing "\" marks the local target as a folder for the many files fetched.
        Assert.Equal(0, RunServerManager(Folder, FtpTask("GetMany", "2222", Path.Combine(Folder, "in") & "\", SftpHome & Id & "*.txt", "GetMultipleFiles", True)))

        Assert.Equal(Id & "out.txt", File.ReadAllText(Path.Combine(FtpRoot, Id & "sent.txt")))
        Dim sendLog = Log("Send")
        ' The FTP status line must appear, and before the task-completed line: its index lies in 0
        ' to that line's index.
        Assert.InRange(sendLog.IndexOf("FTP Status=[Complete]"), 0, sendLog.IndexOf("Info: Task completed"))
        Assert.Equal(2, CInt(Scalar("SELECT f.TransferType FROM tbTaskFTP f JOIN tbTask t ON t.TaskNameId = f.TaskNameId WHERE t.TaskName = @p0", Id & "Send")))
        Assert.Equal({Id & "1.txt", Id & "2.txt"}, Directory.GetFiles(Path.Combine(Folder, "in")).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
        ' The fetched remote files are gone, since the task deletes what it gets.
        Assert.Empty(Directory.GetFiles(SftpHome, Id & "*"))
        ' Removes the uploaded file so the FTP root stays clean for other runs.
        File.Delete(Path.Combine(FtpRoot, Id & "sent.txt"))
    End Sub

    <Fact>
    Public Sub GetsOneFileByFtpAndSendsManyBySftp()
        Write(Path.Combine(FtpRoot, Id & "get.txt"))
        Directory.CreateDirectory(Path.Combine(Folder, "out"))
        Write(Path.Combine(Folder, "out", Id & "a.txt")) : Write(Path.Combine(Folder, "out", Id & "b.txt"))

        Assert.Equal(0, RunServerManager(Folder, FtpTask("Get", "2121", Path.Combine(Folder, "got.txt"), "/" & Id & "get.txt", "GetFile", False)))
        Assert.Equal(0, RunServerManager(Folder, FtpTask("SendMany", "2222", Path.Combine(Folder, "out", "*.txt"), SftpHome, "SendMultipleFile", True)))

        Assert.Equal(Id & "get.txt", File.ReadAllText(Path.Combine(Folder, "got.txt")))
        ' Getting the file removes it from the FTP root.
        Assert.False(File.Exists(Path.Combine(FtpRoot, Id & "get.txt")))
        Assert.Equal({Id & "a.txt", Id & "b.txt"}, Directory.GetFiles(SftpHome, Id & "*").Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
        ' Removes the uploaded SFTP files.
        Array.ForEach(Directory.GetFiles(SftpHome, Id & "*"), AddressOf File.Delete)
    End Sub

    <Fact>
    Public Sub AnUnreachableHostIsLoggedAsAnErrorAndTheRunEnds()
        Dim local = Write(Path.Combine(Folder, Id & "out.txt"))

        ' Nothing listens on port 1, yet the pass still exits with 0.
        Assert.Equal(0, RunServerManager(Folder, FtpTask("Ftp", "1", local, "/x.txt", "SendFile", False)))
        Assert.Equal(0, RunServerManager(Folder, FtpTask("Sftp", "1", local, "x.txt", "SendFile", True)))

        Assert.Contains("FTP Status=[Error Connecting]", Log("Ftp"))
        Assert.Contains("Exception: [ProcessTask]", Log("Sftp"))
        ' Both failed tasks still get a LastRunTime; LIKE Id% matches exactly these two names.
        Assert.Equal(2, CInt(Scalar("SELECT count(*) FROM tbTaskSchedule s JOIN tbTask t ON t.TaskNameId = s.TaskNameId WHERE t.TaskName LIKE @p0 AND s.LastRunTime IS NOT NULL", Id & "%")))
    End Sub
End Class
