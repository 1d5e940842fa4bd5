Imports System.Messaging
Imports Brinofen.BusinessObjects
Imports Brinofen.BusinessObjects.Labour
Imports Brinofen.MessageQueuing.Interfaces
Imports RENVATEC.Utilities

Namespace Global.Brinofen.Services.BaseSystem.Queues.MxMessages
    ''' <summary>A store whose labour pay is to be allocated for the labour days StartDate to EndDate.</summary>
    <Serializable>
    Public Class LabourProcessEntityMessage
        Inherits MxMessageBase
        Public Property UserId As Long
        Public Property TaskNameId As Integer
        ''' <summary>
        ''' StartDate and EndDate bound the labour days handed on as SelectedStartDate and
        ''' SelectedEndDate when the message is acted on.
        ''' </summary>
        Public Property StartDate As Date
        Public Property EndDate As Date

        Public Sub New()
        End Sub

        Public Sub New(ByVal entityId As Long, ByVal userId As Long, ByVal taskNameId As Integer, ByVal startDate As Date, ByVal endDate As Date)
            Me.EntityId = entityId
            Me.UserId = userId
            Me.TaskNameId = taskNameId
            Me.StartDate = startDate
            Me.EndDate = endDate
            ' PolledDate records when the message was built, in the server's local time.
            PolledDate = Date.Now
        End Sub

        Public Overrides Function PerformAction(ByVal rawMsg As Message, ByVal caller As ITaskController) As ActionResult
            ' The message's single store goes to ProcessAllLabourPay as a one-item list. The
            ' progress notifier gets a fresh ProcessingProgress that nothing here reads
            ' afterwards.
            Labour.AnalysisService.ProcessAllLabourPay(New List(Of Long) From {EntityId}, New LabourProcessingOptions With {.SelectedStartDate = StartDate, .SelectedEndDate = EndDate},
                                                       New ProgressNotifier(Of ProcessingProgress) With {.State = New ProcessingProgress})
            ' Success is returned once processing returns; an exception from ProcessAllLabourPay
            ' is not caught here and passes to the caller.
            Return ActionResult.Success
        End Function
    End Class
End Namespace
