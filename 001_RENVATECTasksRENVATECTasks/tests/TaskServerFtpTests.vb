Imports RENVATEC.Generic.mod_RENVATEC_ServerRequest

''' <summary>
''' TaskServer's ftp* requests, one transfer at a time, against the loopback FTP server
''' (127.0.0.1:2121 serving /tmp/renvatec-ftp, started by .ci/run).
''' </summary>
Public Class TaskServerFtpTests
    Private Const User As String = "renvatecftp", FtpRoot As String = "/tmp/renvatec-ftp"
    Private ReadOnly Folder As String = NewFolder()
    Private ReadOnly Id As String = Guid.NewGuid().ToString("N")

    ''' <summary>A pending ftp request (user, password, host, port, then the request's own parameters).</summary>
    Private Shared Function Request(ByVal kind As String, ByVal port As String, ParamArray parameters() As String) As Integer
        Dim values = {kind, User, User, "127.0.0.1", port}.Concat(parameters).ToArray()
        Dim columns = String.Join(", ", values.Skip(1).Select(Function(v, i) "Parameter" & (i + 1)))
        Return CInt(Scalar("INSERT INTO tbServerRequest (RequestID, " & columns & ") VALUES (" & String.Join(", ", values.Select(Function(v, i) "@p" & i)) & ") RETURNING ServerRequestID", values))
    End Function

    Private Shared Function StatusOf(ByVal id As Integer) As ServerRequest_Status
        Return CType(CInt(Scalar("SELECT Status FROM tbServerRequest WHERE ServerRequestID = @p0", id)), ServerRequest_Status)
    End Function

    <Fact>
    Public Sub EachTransferEndsWithItsOwnStatus()
        Scalar("UPDATE tbServerRequest SET Status = 2 WHERE Status = 0")
        Dim local = Path.Combine(Folder, Id & "out.txt")
        File.WriteAllText(local, "sent")
        File.WriteAllText(Path.Combine(FtpRoot, Id & "get.txt"), "got")
        ' The first request is started at once, the others from the callback of the one before.
        Dim unreachable = Request("ftpSendFile", "1", local, "/" & Id & "never.txt", "False", "0")
        ' An order refused at its last line takes long enough for the first transfer to end before the rest are queued.
        File.WriteAllLines(Path.Combine(Folder, "order.csv"), Enumerable.Repeat("0,0,1", 500).Concat({"x"}))
        Dim slow = Sub() Scalar("INSERT INTO tbServerRequest (RequestID, Parameter1) VALUES ('Import_Monthly_Order', @p0)", Path.Combine(Folder, "order.csv"))
        slow()
        Dim sent = Request("ftpSendFile", "2121", local, "/" & Id & "sent.txt", "False", "0")
        Dim noPort = Request("ftpSendFile", "", local, "/" & Id & "never.txt", "False", "0")
        Dim got = Request("ftpGetFile", "2121", Path.Combine(Folder, "got.txt"), "/" & Id & "get.txt", "True", "0")
        UseSettings("AutoStartServerRequests", "True")
        Dim name = "ServerRequests" & Id
        Scalar("INSERT INTO tbTaskSchedule (TaskNameId, NextStart) SELECT ""TaskNameId"", now() FROM qryRENVATECTask_GetTask(@p0)", name)

        Dim run = Threading.Tasks.Task.Run(Function() RunServerManager(Folder, TaskElement("TaskServer", "ServerRequests", name, Folder, Folder, "False")))
        Assert.True(run.Wait(60000))
        Assert.Equal(0, run.Result)

        Assert.Equal(ServerRequest_Status.Failed, StatusOf(unreachable))
        Assert.Equal(ServerRequest_Status.Failed, StatusOf(noPort))
        Assert.Equal(ServerRequest_Status.Complete, StatusOf(sent))
        Assert.Equal(ServerRequest_Status.Complete, StatusOf(got))
        Assert.Equal("sent", File.ReadAllText(Path.Combine(FtpRoot, Id & "sent.txt")))
        Assert.Equal("got", File.ReadAllText(Path.Combine(Folder, "got.txt")))
        Assert.False(File.Exists(Path.Combine(FtpRoot, Id & "get.txt")))
        File.Delete(Path.Combine(FtpRoot, Id & "sent.txt"))

        ' A weekly return with no dates fails the next pass after a transfer has started; the transfers still run.
        Request("ftpSendFile", "1", local, "/" & Id & "never.txt", "False", "0")
        slow()
        Dim queued = Request("ftpSendFile", "1", local, "/" & Id & "never.txt", "False", "0")
        Scalar("INSERT INTO tbServerRequest (RequestID) VALUES ('Submit_Weekly_Return'); UPDATE tbTaskSchedule SET NextStart = now() WHERE TaskNameId = (SELECT ""TaskNameId"" FROM qryRENVATECTask_GetTask(@p0))", name)
        RunServerManager(Folder, TaskElement("TaskServer", "ServerRequests", name, Folder, Folder, "False"))
        Assert.True(Threading.SpinWait.SpinUntil(Function() StatusOf(queued) = ServerRequest_Status.Failed, 30000))
    End Sub
End Class
