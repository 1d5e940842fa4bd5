' Runs pending server requests on a worker thread of its own: XSLT exports, weekly returns and
' invoices, clearing on-hand values, monthly order imports and FTP transfers. Each request's
' outcome is recorded as Complete or Failed against its ServerRequestID. ProcessTask only signals
' the worker, which runs ProcessServerRequests and then blocks on MyFtpEvent until that pass has
' no FTP work left. FTP transfers run one at a time: the first starts at once, later ones are
' queued, and each transfer's callback starts the next. MyReadCompletedEvent tells that callback
' chain when the request loop has queued everything, so an empty queue can be told apart from one
' still being filled.
Imports System
Imports System.Threading
Imports RENVATEC.Generic
Imports RENVATEC.Utilities
Imports RENVATEC.Utilities.MMSftp
Imports RENVATEC.POS.XSLTExport
Imports Brinofen.Services
Imports Brinofen.BusinessObjects
Imports Brinofen.Reporting

Public Class TaskServer
    Inherits Task

    Public Enum ProcessStatus
        Idle
        Processing
        ProcessingFtp
        Completed
        Err
    End Enum

    ''' <summary>
    ''' Holds one FTP request row as text exactly as read. ProcessFtp decides, by RequestID, which
    ''' parameters are passed through and which are converted to numbers.
    ''' </summary>
    Public Structure Request
        Public ServerRequestID, RequestID As String
        Public Parameter1 As String
        Public Parameter2 As String
        Public Parameter3 As String
        Public Parameter4 As String
        Public Parameter5 As String
        Public Parameter6 As String
        Public Parameter7 As String
        Public Parameter8 As String
        Public Parameter9 As String
        Public Parameter10 As String
        Public EntityID As String
        Public Sub New(ByVal ServerRequestID As String, ByVal RequestID As String, ByVal Parameter1 As String, _
                       ByVal Parameter2 As String, ByVal Parameter3 As String, ByVal Parameter4 As String, _
                       ByVal Parameter5 As String, ByVal Parameter6 As String, ByVal Parameter7 As String, _
                       ByVal Parameter8 As String, ByVal Parameter9 As String, ByVal Parameter10 As String, _
                       ByVal EntityID As String)

            Me.ServerRequestID = ServerRequestID
            Me.RequestID = RequestID
            Me.Parameter1 = Parameter1
            Me.Parameter2 = Parameter2
            Me.Parameter3 = Parameter3
            Me.Parameter4 = Parameter4
            Me.Parameter5 = Parameter5
            Me.Parameter6 = Parameter6
            Me.Parameter7 = Parameter7
            Me.Parameter8 = Parameter8
            Me.Parameter9 = Parameter9
            Me.Parameter10 = Parameter10
            Me.EntityID = EntityID
        End Sub
    End Structure

#Region "Vars"
    ''' <summary>
    ''' Used for every lock acquire below. If the lock is not granted in time, ReaderWriterLock
    ''' throws ApplicationException to the caller.
    ''' </summary>
    Private Const Timeout As Long = 100000 ' 100 Second Timeout
    ''' <summary>
    ''' Auto-reset, so one Set releases one WaitOne in the worker and then re-arms itself.
    ''' </summary>
    Private MyProcessEvent As New AutoResetEvent(False)
    ''' <summary>
    ''' Manual-reset, so once set it stays set for every ProcessNextFtpRequest call that follows in
    ''' the pass. The worker clears it only after the pass ends.
    ''' </summary>
    Private MyReadCompletedEvent As New ManualResetEvent(False)
    ''' <summary>
    ''' The worker waits on this after ProcessServerRequests. It is set either by the request loop
    ''' when no transfer is running, or by the FTP chain when the queue is drained or cancelled.
    ''' </summary>
    Private MyFtpEvent As New AutoResetEvent(False)
    ''' <summary>
    ''' Guards ftpRequests and ftpRequestIndex, which the request loop writes while transfer
    ''' callbacks read them.
    ''' </summary>
    Private MyReadWriteLock As New ReaderWriterLock
    ''' <summary>
    ''' Entries are not removed as they are taken. ftpRequestIndex marks the next one, and the whole
    ''' list is cleared only once it has been drained.
    ''' </summary>
    Private ftpRequests As New ArrayList
    ''' <summary>
    ''' The request whose transfer is running now; FtpPostProcessCallBack records its result against
    ''' this value.
    ''' </summary>
    Private ftpRequest As New Request
    Private ftpRequestIndex As Integer = 0
    ''' <summary>
    ''' Read by the Fill methods at report time; SubmitInvoiceForWeek must set it before each
    ''' GenerateReport call.
    ''' </summary>
    Private reportParams As New InvoiceReportParameters
#End Region

    ''' <summary>
    ''' Every constructor starts the worker thread at once; it does nothing until ProcessTask sets
    ''' MyProcessEvent.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ProcessThread = New Thread(AddressOf Me.WaitForProcessEvent)
        ProcessThread.Name = "ServerProcess"
        ProcessThread.Start()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
        ProcessThread = New Thread(AddressOf Me.WaitForProcessEvent)
        ProcessThread.Name = Me.Name
        ProcessThread.Start()
    End Sub

    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, _
                   ByVal LockTask As Boolean)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
        ProcessThread = New Thread(AddressOf Me.WaitForProcessEvent)
        ProcessThread.Name = Me.Name
        ProcessThread.Start()
    End Sub

#Region "Overrides"

    ''' <summary>
    ''' Abort raises ThreadAbortException in the worker. The catch in WaitForProcessEvent sees it,
    ''' but the runtime raises it again at the end of the catch, so the thread still ends.
    ''' </summary>
    Public Overrides Sub Close()
        ProcessThread.Abort()
    End Sub

    ''' <summary>
    ''' Returns before any request is handled, since the pass runs on the worker thread.
    ''' </summary>
    Public Overrides Sub ProcessTask()
        SendProcessEvent()
        GetCurrentStatus()
    End Sub

    Public Overrides Sub ProcessTaskThread()
        ProcessTask()
    End Sub

    ''' <summary>
    ''' Check to see if we should stop processing tasks.
    ''' </summary>
    Public Overrides Function CheckForCancel() As Boolean
        ' Polled after each request row and before each queued transfer. Cancelled is not Err, so
        ' WaitForProcessEvent's loop keeps serving later signals.
        If Me.Cancelled Then
            Me.Status = TaskStatus.Cancelled
            Me.SetStatusMsg("")
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Several calls before the worker wakes still produce one pass, because the event is
    ''' auto-reset.
    ''' </summary>
    Public Function SendProcessEvent() As Boolean
        MyProcessEvent.Set()
    End Function

#End Region

    ''' <summary>
    ''' A writer lock is taken because a transfer callback may be reading the list on another thread
    ''' at the same time.
    ''' </summary>
    Private Function AddFtpRequest(ByVal ftpRequest As Request) As Boolean
        MyReadWriteLock.AcquireWriterLock(Timeout)
        ftpRequests.Add(ftpRequest)
        MyReadWriteLock.ReleaseWriterLock()
    End Function

    ''' <summary>
    ''' Runs one queued transfer at a time, in queue order. When a started transfer finishes,
    ''' its callback calls back in here for the next one. A request that fails to start gets no
    ''' callback, so it is marked Failed and the loop moves straight on to the next entry.
    ''' </summary>
    Private Function ProcessNextFtpRequest() As Boolean
        Dim readCompleted As Boolean = False
        Dim ftpProcessed As Boolean = False
        ' On cancel, requests still queued are neither started nor given a status, and the worker
        ' is released.
        If Me.CheckForCancel Then
            MyFtpEvent.Set()
            Return False
        End If

        Dim invalidRequest As Boolean = False
        Do
            Dim requestFound As Boolean = False
            ' Cleared first so that an empty queue never hands the previous request to ProcessFtp
            ' again.
            ftpRequest = New Request
            MyReadWriteLock.AcquireReaderLock(Timeout)
            ' With FTP rows A, B and C, A starts directly while B and C sit at indexes 0 and 1.
            ' A's callback takes B and moves the index to 1, and B's callback takes C and moves it
            ' to 2. C's callback then finds 2 equal to Count, waits on the already set event,
            ' reads empty again, and ends the pass.
            If ftpRequestIndex < ftpRequests.Count Then
                ftpRequest = CType(ftpRequests(ftpRequestIndex), Request)
                ftpRequestIndex += 1
                requestFound = True
            End If
            MyReadWriteLock.ReleaseReaderLock()

            If requestFound Then
                ' True means a callback will follow, so the loop stops and that callback resumes
                ' the chain. False means none will come, so the entry is marked Failed and the
                ' next one is tried here.
                If ProcessFtp(ftpRequest) Then
                    ftpProcessed = True
                Else
                    mod_RENVATEC_ServerRequest.RENVATECServerRequest_UpdateStatus(ftpRequest.ServerRequestID, _
                            mod_RENVATEC_ServerRequest.ServerRequest_Status.Failed)
                End If
            Else
                ' The first empty read may come before the reading thread has queued
                ' everything, so it waits for MyReadCompletedEvent and then tries again. Only
                ' a second empty read means the queue is drained. The event stays set until the
                ' pass ends, so the calls from later callbacks do not wait again.
                If Not readCompleted Then
                    MyReadCompletedEvent.WaitOne()
                    readCompleted = True
                Else
                    ' We have finished
                    ' Clear the array
                    MyReadWriteLock.AcquireWriterLock(Timeout)
                    ' Rewinding to index 0 on an empty list lets the next pass queue from scratch.
                    ftpRequests.Clear()
                    ftpRequestIndex = 0
                    MyReadWriteLock.ReleaseWriterLock()
                    ' Releases the worker blocked in WaitForProcessEvent, ending the pass.
                    MyFtpEvent.Set()

                    invalidRequest = True
                End If
            End If

        Loop Until ftpProcessed = True Or invalidRequest = True


    End Function

    Private Function FtpPostProcessCallBack(ByVal TransferStatus As ftpTransferStatus) As Boolean
        ' Only Complete and VerifyCheckPassed count as success; any other transfer status records
        ' Failed.
        Select Case TransferStatus
            Case ftpTransferStatus.Complete, ftpTransferStatus.VerifyCheckPassed
                ' The status is recorded against the ftpRequest field, which is set to each
                ' request before it starts. This depends on only one transfer running at a time.
                mod_RENVATEC_ServerRequest.RENVATECServerRequest_UpdateStatus(ftpRequest.ServerRequestID, _
                            mod_RENVATEC_ServerRequest.ServerRequest_Status.Complete)
            Case Else
                mod_RENVATEC_ServerRequest.RENVATECServerRequest_UpdateStatus(ftpRequest.ServerRequestID, _
                                mod_RENVATEC_ServerRequest.ServerRequest_Status.Failed)
        End Select

        ' Process Next
        ProcessNextFtpRequest()
    End Function

    ''' <summary>
    ''' Builds a fresh ftp object for each request. It returns the Boolean from the matching
    ''' asynchronous call, which the chain reads as a promise that FtpPostProcessCallBack will run.
    ''' The progress message shows Parameter5, except for ftpGetFile, which shows Parameter6.
    ''' </summary>
    Private Function ProcessFtp(ByVal ftpRequest As Request) As Boolean
        Dim MyFTP As New ftp
        Dim retVal As Boolean = True
        Dim bytesSent As Integer


        Try
            With ftpRequest

                Select Case .RequestID

                    Case "ftpSendFile"
                        Me.SetStatusMsg("FTP Send: " & .Parameter5)
                        retVal = MyFTP.AsyncSendFile(.Parameter1, .Parameter2, .Parameter3, CShort(.Parameter4), _
                                            .Parameter5, .Parameter6, .Parameter7, CInt(.Parameter8), _
                                            New ftpCallBack(AddressOf FtpPostProcessCallBack), Nothing)
                    Case "ftpSendMultipleFiles"
                        Me.SetStatusMsg("FTP Send: " & .Parameter5)
                        retVal = MyFTP.AsyncSendMultipleFiles(.Parameter1, .Parameter2, .Parameter3, CShort(.Parameter4), _
                                            .Parameter5, .Parameter6, .Parameter7, .Parameter8, _
                                            CInt(.Parameter9), New ftpCallBack(AddressOf FtpPostProcessCallBack), _
                                            Nothing)
                    Case "ftpGetFile"
                        Me.SetStatusMsg("FTP Get: " & .Parameter6)
                        retVal = MyFTP.AsyncGetFile(.Parameter1, .Parameter2, .Parameter3, _
                                            CShort(.Parameter4), .Parameter5, .Parameter6, .Parameter7, _
                                            CInt(.Parameter8), New ftpCallBack(AddressOf FtpPostProcessCallBack), _
                                            Nothing, False)
                    Case "ftpGetMultipleFiles"
                        Me.SetStatusMsg("FTP Get: " & .Parameter5)
                        retVal = MyFTP.AsyncGetMultipleFiles(.Parameter1, .Parameter2, .Parameter3, _
                                            CShort(.Parameter4), .Parameter5, .Parameter6, .Parameter7, .Parameter8, _
                                            CInt(.Parameter9), New ftpCallBack(AddressOf FtpPostProcessCallBack), _
                                            Nothing, False)
                    ' An unrecognised RequestID starts nothing, so both callers mark it Failed.
                    Case Else
                        Return False

                End Select

                Return retVal

            End With
        Catch ex As Exception
            ' Parameter4 must convert to Short, and Parameter8 (Parameter9 for the
            ' multiple-file cases) to Integer. A request where CShort or CInt throws starts
            ' nothing.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads all pending requests and handles the non-FTP ones synchronously, in row order. It
    ''' starts the first FTP transfer and queues the rest. Every exit path either sets MyFtpEvent
    ''' itself or sets MyReadCompletedEvent so the running FTP chain can finish and set it.
    ''' </summary>
    Private Sub ProcessServerRequests()
        Dim dsRequests As DataSet
        Dim dsMessages, dsRightsProfiles As DataSet
        Dim bytesSent As Integer
        Dim dRow As DataRow
        Dim FriendlyName As String
        Dim DetailLevel As Integer
        Dim ReportParameterNames As String
        Dim ReportParameterValues As String
        Dim isFtpProcessStarted As Boolean = False


        Dim errDescr As String = ""
        Dim sSql As String = "Execute qryRENVATECServerRequest_ListByServerRequest " & _
                                CStr(0)
        Dim errFound As Boolean = False
        Dim isFtpPreProcessStarted As Boolean = False
        Try

            ' If no request set can be read, nothing is processed and the worker is released at
            ' once.
            If Not mod_RENVATEC_ServerRequest.RENVATECServerRequest_GetRequests(dsRequests) Then
                MyFtpEvent.Set()
                errFound = True
                Exit Sub
            End If

#Region "Process Ro validate and push"

            ' An exception outside the XSLT case's own Try, such as CDate or CLng failing on a
            ' parameter, jumps to the outer Catch. The remaining rows are then abandoned, and the
            ' failing row's status is left unchanged.
            For Each dRow In dsRequests.Tables("tbServerRequest").Rows
                ' A RequestID matching no case is skipped without a status update.
                Select Case dRow("RequestID")

                    Case "Generate_XSLT_Exports"

                        Me.SetStatusMsg("XSLT Exports")
                        Try
                            Dim data As New XSLTExport
                            data.GeneratePendingExports()
                            mod_RENVATEC_ServerRequest.RENVATECServerRequest_UpdateStatus(CStr(dRow("ServerRequestID")), mod_RENVATEC_ServerRequest.ServerRequest_Status.Complete)
                        Catch ex As Exception
                            mod_RENVATEC_ServerRequest.RENVATECServerRequest_UpdateStatus(CStr(dRow("ServerRequestID")), mod_RENVATEC_ServerRequest.ServerRequest_Status.Failed)
                        End Try

                    Case "Submit_Weekly_Return"
                        Me.SetStatusMsg("Weekly Return")
                        ' The result of SubmitEntityForWeek is not checked, so this row is marked
                        ' Complete unless the call throws.
                        Call mod_RENVATEC_Submit.SubmitEntityForWeek(EvalNull(dRow("Parameter1")), EvalNull(dRow("Parameter2")), _
                                                                Format(CDate(dRow("Parameter3")), "dd-MMM-yyyy"), _
                                                                Format(CDate(dRow("Parameter4")), "dd-MMM-yyyy"), _
                                                                EvalNull(dRow("Parameter5")))
                        mod_RENVATEC_ServerRequest.RENVATECServerRequest_UpdateStatus(CStr(dRow("ServerRequestID")), mod_RENVATEC_ServerRequest.ServerRequest_Status.Complete)

                    Case "Submit_Weekly_Invoice"
                        Me.SetStatusMsg("Weekly Invoice")
                        ' Parameter6 is passed as the billing ID for SubmitInvoiceForWeek.
                        ' Parameter3 and Parameter4 are parsed as dates and passed on as
                        ' dd-MMM-yyyy text.
                        If SubmitInvoiceForWeek(CLng(EvalNull(dRow("Parameter6"))), EvalNull(dRow("Parameter1")), EvalNull(dRow("Parameter2")), _
                                                                            Format(CDate(dRow("Parameter3")), "dd-MMM-yyyy"), _
                                                                            Format(CDate(dRow("Parameter4")), "dd-MMM-yyyy"), _
                                                                            EvalNull(dRow("Parameter5")), EvalNull(dRow("SessionUserID")), EvalNull(dRow("SessionUserName"))) Then
                            mod_RENVATEC_ServerRequest.RENVATECServerRequest_UpdateStatus(CStr(dRow("ServerRequestID")), mod_RENVATEC_ServerRequest.ServerRequest_Status.Complete)
                        Else
                            mod_RENVATEC_ServerRequest.RENVATECServerRequest_UpdateStatus(CStr(dRow("ServerRequestID")), mod_RENVATEC_ServerRequest.ServerRequest_Status.Failed)
                        End If

                    Case "ClearOnHandValuesForAStore"
                        Me.SetStatusMsg("Clear OnHand Values For A Store")
                        ' Parameter1 and Parameter2 are converted directly, without EvalNull, so
                        ' an empty value there throws into the outer Catch.
                        InventoryProcessing.ClearOnHandValuesForAStore(CLng(dRow("Parameter1")), CDate(dRow("Parameter2")), _
                                CLng(EvalNull(dRow("Parameter3"))), EvalNull(dRow("Parameter4")), EvalNull(dRow("Parameter5")), _
                                CLng(EvalNull(dRow("Parameter6"))))
                        mod_RENVATEC_ServerRequest.RENVATECServerRequest_UpdateStatus(CStr(dRow("ServerRequestID")), mod_RENVATEC_ServerRequest.ServerRequest_Status.Complete)


                    Case "ftpSendFile", "ftpSendMultipleFiles", "ftpGetFile", "ftpGetMultipleFiles"

                        Dim newFtpReq As Request

                        newFtpReq = New Request(CStr(dRow("ServerRequestID")), CStr(dRow("RequestID")), _
                                                EvalNull(dRow("Parameter1")), EvalNull(dRow("Parameter2")), _
                                                EvalNull(dRow("Parameter3")), EvalNull(dRow("Parameter4")), _
                                                EvalNull(dRow("Parameter5")), EvalNull(dRow("Parameter6")), _
                                                EvalNull(dRow("Parameter7")), EvalNull(dRow("Parameter8")), _
                                                EvalNull(dRow("Parameter9")), EvalNull(dRow("Parameter10")), _
                                                EvalNull(dRow("EntityID")))
                        ' Only the first FTP row that starts successfully runs directly. If row A
                        ' has a Parameter4 that will not convert to Short, A is marked Failed and
                        ' the flag stays False. Row B is then started directly, and only later
                        ' rows are queued.
                        If Not isFtpProcessStarted Then
                            ' The transfer's callback records its status against the ftpRequest field.
                            ftpRequest = newFtpReq
                            If ProcessFtp(newFtpReq) Then
                                isFtpProcessStarted = True
                            Else
                                mod_RENVATEC_ServerRequest.RENVATECServerRequest_UpdateStatus(newFtpReq.ServerRequestID, _
                                        mod_RENVATEC_ServerRequest.ServerRequest_Status.Failed)
                            End If
                        Else
                            ' Add request to ftpRequestArrayList
                            AddFtpRequest(newFtpReq)
                        End If

                    Case "Import_Monthly_Order"
                        Me.SetStatusMsg("Import Monthly Order")
                        If mod_RENVATEC_HO_Orders.ImportMonthlyOrder(EvalNull(dRow("Parameter1"))) Then
                            mod_RENVATEC_ServerRequest.RENVATECServerRequest_UpdateStatus(CStr(dRow("ServerRequestID")), mod_RENVATEC_ServerRequest.ServerRequest_Status.Complete)
                        Else
                            mod_RENVATEC_ServerRequest.RENVATECServerRequest_UpdateStatus(CStr(dRow("ServerRequestID")), mod_RENVATEC_ServerRequest.ServerRequest_Status.Failed)
                        End If

                End Select

                ' If a transfer is running, setting MyReadCompletedEvent lets the chain reach its
                ' own cancel check, which sets MyFtpEvent. Otherwise nothing else would set
                ' MyFtpEvent, so it is set here.
                If Me.CheckForCancel Then
                    If Not isFtpProcessStarted Then
                        MyFtpEvent.Set()
                        errFound = True
                    Else
                        MyReadCompletedEvent.Set()
                    End If
                    Exit Sub
                End If

            Next

#End Region

            ' All requests have been parsed
            If Not isFtpProcessStarted Then
                ' No transfer is running, so no callback will ever set MyFtpEvent; setting it here
                ' lets the worker finish the pass.
                MyFtpEvent.Set()
                errFound = True
            Else
                ' Initiate Ftp
                MyReadCompletedEvent.Set()
            End If

        Catch ex As Exception
            ' Setting Err here marks the task's state; the worker still waits on MyFtpEvent before
            ' the pass ends.
            Me.Status = TaskStatus.Err
            Me.SetStatusMsg("ProcessServerRequests: " & ex.Message)

            ' If a transfer is already running, MyFtpEvent is left for the FTP chain to set,
            ' and its wait for the rest of the queue is released.
            If Not isFtpProcessStarted And Not errFound Then
                MyFtpEvent.Set()
            ElseIf isFtpProcessStarted Then
                MyReadCompletedEvent.Set()
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Loops once per signal: idle, wait, run one pass, wait for FTP work to finish, then reset all
    ''' three events. The loop ends when Status is Err at the bottom check.
    ''' </summary>
    Public Sub WaitForProcessEvent()
        Do
            Try

                Me.Status = TaskStatus.Idle
                MyProcessEvent.WaitOne()

                ' When SetTaskRunning returns False, the signal is dropped and the worker goes
                ' back to Idle.
                If Me.SetTaskRunning Then

                    Me.SetStatusMsg("Server Requests Processing")
                    ProcessServerRequests()
                    Me.SetStatusMsg("Processing FTP Requests")
                    ' There is no timeout here: the pass ends only when the request loop or the
                    ' FTP chain sets MyFtpEvent.
                    MyFtpEvent.WaitOne()
                    Me.SetTaskCompleted()
                    ' Resetting MyProcessEvent drops any ProcessTask signal that arrived during
                    ' the pass.
                    MyProcessEvent.Reset()
                    MyFtpEvent.Reset()
                    ' Must be cleared so the next pass's chain waits again until its own request
                    ' loop has finished queuing.
                    MyReadCompletedEvent.Reset()
                End If


            Catch ex As Exception
                Me.Status = TaskStatus.Err
                Me.SetStatusMsg("WaitForProcessEvent: " & ex.Message)
            End Try
        Loop Until Me.Status = TaskStatus.Err

    End Sub

    ''' <summary>
    ''' Values handed to the report through the Fill methods. FeeID selects which of the two
    ''' invoices is produced.
    ''' </summary>
    Private Structure InvoiceReportParameters
        Dim EntityID As Long
        Dim FiscalYear As String
        Dim PeriodNo As Integer
        Dim FeeID As Long
    End Structure

    ''' <summary>
    ''' Produces the tax invoice PDF twice, for FeeID 1 and then FeeID 2. It sends both file paths,
    ''' comma-joined, in one auto notification and then sets the billing invoice status to 1. It
    ''' returns False at the first step that fails, and steps already done are not undone. A
    ''' non-numeric entity, period or user ID throws out of the method rather than returning False.
    ''' </summary>
    Public Function SubmitInvoiceForWeek(ByVal billingID As Long, ByVal sEntityID As String, _
        ByVal sOldFiscalYear As String, ByVal sOldStartDate As String, ByVal sOldEndDate As String, _
        ByVal sOldPeriodNo As String, ByVal sSessionUserID As String, ByVal sSessionUserName As String) As Boolean

        Dim filepath1, filePath2 As String
        reportParams.EntityID = CLng(sEntityID)
        reportParams.FiscalYear = sOldFiscalYear
        reportParams.PeriodNo = CInt(sOldPeriodNo)

        reportParams.FeeID = 1
        filepath1 = GenerateReport("RENVATEC_Report_TaxInvoice.rpt", "PDF", False)

        ' Dir returns an empty string when no file matches the path, which is taken as the report
        ' not having been produced.
        If Dir(filepath1) = "" Then
            Return False
        End If

        ' The Fill methods return whatever reportParams holds when they are called. FeeID
        ' therefore has to change here, between the two GenerateReport calls.
        reportParams.FeeID = 2
        filePath2 = GenerateReport("RENVATEC_Report_TaxInvoice.rpt", "PDF", False)

        If Dir(filePath2) = "" Then
            Return False
        End If

        ' Lets send the auto notifications, shall we?
        If Not AutoNotificationService.SendAutoNotificationByNoticeType(AutoNotification.AutoNotificationType.MF_Tax_Invoice, "Remittance Invoice Details for Week Ending: " + sOldEndDate, "", _
                                            CLng(sSessionUserID), CLng(sEntityID), Join(New String() {filepath1, filePath2}, ",")) Then
            Return False
        End If

        Try
            ' The invoice status is updated only after the notification succeeded; any exception
            ' from the update becomes False.
            TransactionHOBillingService.UpdateInvoiceStatus(billingID, 1)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    Private Function GenerateReport(ByVal reportName As String, ByVal reportFormat As String, _
            ByVal uploadImmediately As Boolean) As String

        ' Creates the report, points its known parameters at the Fill methods, and returns the
        ' output path from ProduceReport, which the caller checks with Dir.
        Dim report As IMxReport = ReportFactory.CreateReport(reportName, "", False)
        SetupParameterFillers(report)
        Return ReportUtility.ProduceReport(report, reportFormat, "Server Manager", uploadImmediately, Nothing, _
                                           ReportUtility.ReportCreationOptions.None)

    End Function

    ''' <summary>
    ''' Only parameters the report actually declares get a filler; any others are left as the report
    ''' defines them.
    ''' </summary>
    Private Sub SetupParameterFillers(ByVal report As IMxReport)
        Dim params As ParameterCollection = report.ParameterSet
        If params.ContainsKey(ReportParameter.ParameterType.FiscalYear) Then
            params.Item(ReportParameter.ParameterType.FiscalYear).FillParameter = AddressOf FillFiscalYear
        End If
        If params.ContainsKey(ReportParameter.ParameterType.EntityID) Then
            params.Item(ReportParameter.ParameterType.EntityID).FillParameter = AddressOf FillEntityID
        End If
        If params.ContainsKey(ReportParameter.ParameterType.PeriodNo) Then
            params.Item(ReportParameter.ParameterType.PeriodNo).FillParameter = AddressOf FillPeriodNo
        End If
        If params.ContainsKey(ReportParameter.ParameterType.FeeID) Then
            params.Item(ReportParameter.ParameterType.FeeID).FillParameter = AddressOf FillFeeID
        End If
    End Sub
    ''' <summary>
    ''' Each filler ignores the collection passed in and returns the matching reportParams field as
    ''' text.
    ''' </summary>
    Private Function FillFiscalYear(ByVal parameters As ParameterCollection) As String
        Return reportParams.FiscalYear
    End Function

    Private Function FillEntityID(ByVal parameters As ParameterCollection) As String
        Return CStr(reportParams.EntityID)
    End Function

    Private Function FillPeriodNo(ByVal parameters As ParameterCollection) As String
        Return CStr(reportParams.PeriodNo)
    End Function
    Private Function FillFeeID(ByVal parameters As ParameterCollection) As String
        Return CStr(reportParams.FeeID)
    End Function
    Private Function FillDateFormat(ByVal parameters As ParameterCollection) As String
        Dim format As String
        format = "dd-MMM-yyyy"
        Return format
    End Function

End Class
