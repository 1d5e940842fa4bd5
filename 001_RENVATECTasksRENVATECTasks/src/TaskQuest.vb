' Polls a directory for files matching a mask and hands each one, in sorted order, to one
' QuestData processor built from the task's POS id, queue number and attendance setting. Each
' processed file is archived and counted, and passes repeat with a one-second pause until
' cancellation, a minute limit, a file limit, or (with a limit of -1) an empty pass. The task's
' settings are added to, updated in or deleted from the database through NameId.
Imports System.IO
Imports Brinofen.Data
Imports Brinofen.Common
Imports Brinofen.Configuration
Imports Brinofen.BusinessObjects
Imports Brinofen.BusinessObjects.Base
Imports Brinofen.BusinessObjects.RetailPOS
Imports Brinofen.BusinessObjects.Ordering
Imports Brinofen.BusinessObjects.Labour
Imports Brinofen.BusinessObjects.Accounting
Imports Brinofen.BusinessObjects.MxEnums
Imports Brinofen.Services
Imports Brinofen.Services.Interfaces
Imports Brinofen.Services.Labour
Imports Brinofen.Services.Register.Interfaces
Imports Brinofen.Ordering.Services
Imports Brinofen.Polling
Imports Brinofen.Xml.Transformations
Imports Brinofen.Services.BusinessContexts.Interfaces
Imports Brinofen.Polling.POSixml
Imports RENVATEC.Generic
Imports RENVATEC.POS
Imports RENVATEC.Utilities
Imports RENVATEC.Utilities.RENVATECUtils

Public Class TaskQuest : Inherits Task

    ''' <summary>
    ''' Run-time limit in minutes, measured from the task start time with a minute DateDiff; 0 means
    ''' no time limit.
    ''' </summary>
    Public maxRunTime As Integer = 0
    ''' <summary>
    ''' A positive value stops the run after that many files across all passes, 0 means no limit,
    ''' and -1 stops the run when a pass finds no matching files.
    ''' </summary>
    Public maxFilesToProcess As Integer = 0
    Public QuestDirectory As String = "C:\"
    Public MessageQueueNumber As Integer = 1
    Public PollPosId As Integer = 0
    Public AttendanceMethod As Brinofen.BusinessObjects.MxEnums.QuestAttendance
    Public FileMask As String = "*.bjl"
    ''' <summary>
    ''' Reset only at the start of ProcessTask, not per pass, so the file limit spans passes.
    ''' </summary>
    Private numFilesProcessed As Integer = 0
    Private Quest As QuestData

    Private Class RecordType
        Public Const Header As String = "H"
        Public Const Financial As String = "F"
        Public Const ItemSales As String = "I"
        Public Const TimeAndAttendance As String = "T"
    End Class

    Private Class RecordSubType
        Public Const Rounding As String = "Rounding"
        Public Const Quest_T As String = "Quest-T"
        Public Const LoyaltyCard As String = "LoyaltyCard"

        Public Const StartShift As String = "S"
        Public Const EndShift As String = "E"
        Public Const StartBreak As String = "B"
        Public Const EndBreak As String = "K"
    End Class

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
    End Sub

    ''' <summary>
    ''' The fields are set before WriteToDatabase because that call reads them and stores the
    ''' returned id in NameId.
    ''' </summary>
    Public Sub New(ByVal Name As String, ByVal LogPath As String, ByVal LockFilePath As String, ByVal LockTask As Boolean, ByVal Description As String, ByVal pollingDirectory As String, ByVal Timeout As Integer, ByVal MaxFiles As Integer, ByVal AttendanceMethod As Brinofen.BusinessObjects.MxEnums.QuestAttendance, ByVal RunAsync As Boolean, ByVal AutoStart As Boolean, ByVal LogLevel As Integer, ByVal PollPosId As Integer, ByVal filemask As String, Optional ByVal MessageQueueNumber As Integer = 1, Optional ByVal LogEnabled As Boolean = True, Optional ByVal AddToDatabase As Boolean = True)
        MyBase.New(Name, LogPath, LockFilePath, LockTask)
        Me.Description = Description
        Me.QuestDirectory = pollingDirectory
        Me.PollPosId = PollPosId
        Me.MessageQueueNumber = MessageQueueNumber
        Me.maxRunTime = Timeout
        Me.maxFilesToProcess = MaxFiles
        Me.RunAsync = RunAsync
        Me.AutoMode = AutoStart
        Me.LogDebugLevel = LogLevel
        Me.LogEnabled = LogEnabled
        Me.AttendanceMethod = AttendanceMethod
        Me.FileMask = filemask
        LogEnabled = True

        LogStart()
        If (AddToDatabase) Then
            WriteToDatabase()
        End If
    End Sub

    Public Overrides Sub ProcessTask()
        Try
            ' Exit Sub inside the Try still runs the Finally block, so a refused start or a
            ' missing directory still reaches SetTaskCompleted unless the status is Err.
            If Not SetTaskRunning() Then Exit Sub

            If Not Directory.Exists(Me.QuestDirectory) Then
                SetStatusMsg(String.Format("Directory [{0}] does not exist", Me.QuestDirectory))
                Exit Sub
            End If

            ' Reset files processed
            Me.numFilesProcessed = 0

            ' Flush the register cache to ensure no stale entries are used
            PollPOSRegisterService.FlushRegisterEntityCache()

            ' Loop round processing files for a set period
            Dim files As String()
            ' One processor serves every file and pass of the run.
            Dim questProcessor As QuestData = New QuestData(Me.PollPosId, Me.MessageQueueNumber, Me.AttendanceMethod, Me)
            While Not Me.Cancelled
                ' Read files for the specified task
                files = Directory.GetFiles(Me.QuestDirectory, Me.FileMask)

                ' Order files for processing
                Array.Sort(files)

                ' Each file is processed, then archived, then counted; if ProcessFile throws, the
                ' run ends in the Catch and that file is left unarchived.
                For i As Integer = 0 To files.Length - 1
                    SetStatusMsg(questProcessor.QuestMessage(Me.numFilesProcessed + 1, Path.GetFileName(files(i)), 0))
                    ' Process the file
                    questProcessor.ProcessFile(files(i), i + 1)

                    ' Move to archive
                    RENVATEC.Utilities.RENVATECUtils.ManageFiles.ArchiveFile(files(i), RENVATEC.Utilities.RENVATECUtils.ManageFiles.ArchiveFolderStyle.Year_Month, RENVATEC.Utilities.RENVATECUtils.ManageFiles.ArchiveFileNameStyle.MilliSecondTimeStamp_Defined, "Archive")

                    ' Increment files processed
                    Me.numFilesProcessed += 1

                    ' Limits are checked after every file: with a limit of 5 and 3 files in the
                    ' first pass, the run ends after the second file of the next pass.
                    If (Me.maxRunTime > 0 AndAlso DateDiff(DateInterval.Minute, Me.StartTime, Now) >= Me.maxRunTime) OrElse (Me.maxFilesToProcess > 0 AndAlso Me.numFilesProcessed >= Me.maxFilesToProcess) Then Exit While
                    If Me.Cancelled Then Exit For
                Next i

                ' The time limit is checked again after each pass so that an idle run also ends.
                ' An empty pass with limit -1 also ends the run. Otherwise an empty pass reports
                ' the running total, and every pass waits one second.
                If (Me.maxRunTime > 0 AndAlso DateDiff(DateInterval.Minute, Me.StartTime, Now) >= Me.maxRunTime) OrElse (Me.maxFilesToProcess = -1 AndAlso files.Length = 0) Then
                    Exit While
                Else
                    If files.Length = 0 Then
                        SetStatusMsg(questProcessor.QuestMessage(Me.numFilesProcessed, String.Empty, 0))
                    End If
                    ' Sleep for 1 second
                    System.Threading.Thread.Sleep(1000)
                End If
            End While
        Catch ex As Exception
            ' Only the message is logged, and the Finally still marks the task completed unless
            ' the status is Err.
            Log(0, "Exception: [ProcessTask] " + ex.Message)
        Finally
            If Status <> TaskStatus.Err Then SetTaskCompleted()
        End Try
    End Sub

    ''' <summary>
    ''' AddQuest's result becomes NameId, and zero or less counts as failure; the flags are passed
    ''' as 1 or 0 through IIf.
    ''' </summary>
    Public Overloads Function WriteToDatabase() As Boolean
        Dim Result As Boolean = True

        Me.NameId = AddQuest(Me.Name, Me.Description, PollPosId, QuestDirectory, MessageQueueNumber, Me.maxFilesToProcess, CInt(Me.AttendanceMethod), Me.maxRunTime, Me.LogDebugLevel, IIf(Me.RunAsync, 1, 0), IIf(Me.AutoMode, 1, 0), FileMask)

        If Me.NameId <= 0 Then
            Result = False
            Log(0, "Error: Failed to add quest task to the database")
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Targets the row for NameId, so it needs an id from WriteToDatabase or set elsewhere; zero or
    ''' less is failure.
    ''' </summary>
    Public Function UpdateDatabase() As Boolean
        Dim Result As Boolean = True

        If (UpdateQuest(Me.NameId, Me.Name, Me.Description, PollPosId, QuestDirectory, MessageQueueNumber, Me.maxFilesToProcess, CInt(Me.AttendanceMethod), Me.maxRunTime, Me.LogDebugLevel, IIf(Me.RunAsync, 1, 0), IIf(Me.AutoMode, 1, 0), FileMask) <= 0) Then
            Result = False
            Log(0, "Error: Failed to update quest task in the database")
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Deletes by NameId and Name; zero or less is logged and returned as False.
    ''' </summary>
    Public Function DeleteFromDatabase() As Boolean
        Dim Result As Boolean = True

        If DeleteQuest(Me.NameId, Me.Name) <= 0 Then
            Result = False
            Log(0, "Error: Failed to delete quest task in the database")
        End If

        Return Result
    End Function


End Class
