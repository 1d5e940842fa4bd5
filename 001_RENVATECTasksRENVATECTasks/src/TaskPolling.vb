Imports RENVATEC.Utilities
Imports System.Messaging

''' <summary>
''' Processes the polled data of each POS (ProcessPolledData, set by the public fields), then,
''' with Rewards, the new rewards data, and purges the queue tokens of queue tasks that have gone.
''' Each run is logged in the polled log.
''' </summary>
Public Class TaskPolling
    Inherits Task

#Region "Public Variables"
    Public CheckForDupes As Integer
    Public Transfer As Boolean
    Public Archive As Boolean
    Public UpdateItem As Boolean
    Public ItemsPerSale As Boolean
    Public Translate As Boolean
    Public RegenReps As Boolean
    Public Rewards As Boolean
    Public MaxFiles As Integer
#End Region

#Region "Public Procedures"
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    ''' <summary>
    ''' TranslatePollData and TransferPollData set Translate and Transfer.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean, ByVal TranslatePollData As Boolean, ByVal TransferPollData As Boolean)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
        Translate = TranslatePollData
        Transfer = TransferPollData
    End Sub

    Public Overrides Sub ProcessTask()
        Try
            If Not SetTaskRunning() Then Return
            ProcessData()
            If Rewards Then
                BatchProcessRewards()
                CleanNewRewardsData()
            End If
            PurgeSyncTokens()
        Finally
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    ''' <summary>
    ''' Always returns True and changes no state.
    ''' </summary>
    Public Overrides Function Cancel() As Object
        Return True
    End Function
#End Region

#Region "Private Procedures"

    Private Sub ProcessData()
        SetStatusMsg("Processing data")
        RENVATEC.Generic.RENVATECPolledLog.PolledLog_Insert("0", "", "", "", "0", "", 0, "Begin Polling Processing", "", 0, 0,
            "Begin Processing: " & Format(Now, "dd-MMM-yyyy hh:mm:ss"), "RENVATEC_EM_Main", "ProcessData", "")
        ProcessPolledData(Translate, Transfer, Archive, UpdateItem, ItemsPerSale, CheckForDupes, MaxFiles)
        RENVATEC.Generic.RENVATECPolledLog.PolledLog_Insert("0", "", "", "", "0", "", 0, "End Polling Processing", "", 0, 0,
            "End Processing: " & Format(Now, "dd-MMM-yyyy hh:mm:ss"), "RENVATEC_EM_Main", "ProcessData", "")
    End Sub

    ''' <summary>
    ''' Adds the new rewards data (the customers' sales that ProcessPolledData transferred) to each
    ''' customer's totals.
    ''' </summary>
    Private Sub BatchProcessRewards()
        SetStatusMsg("Processing rewards")
        Brinofen.Services.ServicesDb.Query("qryRENVATECRewards_BatchProcess", Nothing)
    End Sub

    ''' <summary>Deletes the new rewards data that BatchProcessRewards has processed.</summary>
    Private Sub CleanNewRewardsData()
        Brinofen.Services.ServicesDb.Query("qryRENVATECRewards_CleanNewData", Nothing)
    End Sub

    ''' <summary>
    ''' A queue task holds its queue's token at most TaskPollingMaxRunTime minutes (30 when not
    ''' set): a token twice that old was left by a task that has gone, and is deleted.
    ''' </summary>
    Private Sub PurgeSyncTokens()
        Dim minutes = CLng(Brinofen.Services.CustomisationService.GetCustomisation(Brinofen.BusinessObjects.MxCustomisation.CustomisationFunction.TaskPollingMaxRunTime, 0, Nothing))
        If minutes <= 0 Then minutes = 30
        Brinofen.Services.ServicesDb.Query("qryRENVATECQueueToken_Purge", Nothing, "@Minutes", CInt(2 * minutes))
    End Sub

#End Region

#Region "Public Poll Data Procedures"
    ''' <summary>
    ''' For each POS (ListPollPOS), works its oldest MaxFiles polled messages ("files") that are
    ''' not processed yet (qryRENVATECPolledData_Process): iCheckForDupes other than 0 drops
    ''' transactions already processed, bUpdateItem adds new PLU codes to the POS's PLU list,
    ''' bTranslate gives the rows the items of their PLU codes, bTransfer adds them to the daily
    ''' sales (and a customer's to the new rewards data), bItemsPerSale counts transactions and
    ''' items a store and day, and bArchive keeps the processed rows (else they are deleted).
    ''' The MaxFiles parameter, default 5000, hides the MaxFiles field inside this procedure.
    ''' </summary>
    Public Sub ProcessPolledData(ByVal bTranslate As Boolean, ByVal bTransfer As Boolean,
                                 ByVal bArchive As Boolean, ByVal bUpdateItem As Boolean,
                                 ByVal bItemsPerSale As Boolean, ByVal iCheckForDupes As Integer, Optional ByVal MaxFiles As Integer = 5000)
        Dim ds As DataSet = Nothing
        If Not ListPollPOS(ds) Then Exit Sub
        For Each pos As DataRow In ds.Tables("tbPollPOS").Rows
            SetStatusMsg("Processing polled data: " & pos("RegisterType"))
            Dim result = Brinofen.Services.ServicesDb.Query("qryRENVATECPolledData_Process", Nothing, "@PollPOSID", pos("PollPOSID"), "@Translate", bTranslate,
                "@Transfer", bTransfer, "@Archive", bArchive, "@UpdateItem", bUpdateItem, "@ItemsPerSale", bItemsPerSale,
                "@CheckForDupes", iCheckForDupes, "@MaxFiles", MaxFiles).Rows(0)
            Log(String.Format("Polled data {0}: {1} file(s), {2} record(s)", pos("RegisterType"), result("Files"), result("Records")))
        Next
    End Sub

    ''' <summary>
    ''' Fills ds (table tbPollPOS: PollPOSID, RegisterType, Description) with the POS types that
    ''' are polled; False, with the error logged, when it cannot.
    ''' </summary>
    Private Function ListPollPOS(ByRef ds As DataSet) As Boolean
        Dim sError As String = ""
        If RENVATEC.Generic.RENVATECGeneric.RENVATECGeneric_ListAll("EXEC qryRENVATECPollPOS_ListAll", "tbPollPOS", ds, sError) Then Return True
        Log("ListPollPOS: " & sError)
        Return False
    End Function

#End Region

End Class
