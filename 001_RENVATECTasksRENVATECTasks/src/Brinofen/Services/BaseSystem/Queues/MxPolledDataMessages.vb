Imports System.Messaging
Imports Brinofen.MessageQueuing.Interfaces
Imports RENVATEC.Utilities

Namespace Global.Brinofen.Services.BaseSystem.Queues
    <Serializable>
    Public MustInherit Class MxMessageBase
        Implements IMxMessage

        Public Property EntityId As Long Implements IMxMessage.EntityId
        Public Property PolledDate As Date Implements IMxMessage.PolledDate
        Public Property UserInfo As String Implements IMxMessage.UserInfo

        ''' <summary>A message with no action of its own is an error where it is acted on.</summary>
        Public Overridable Function PerformAction(ByVal rawMsg As Message, ByVal caller As ITaskController) As ActionResult Implements IMxMessage.PerformAction
            Return ActionResult.Error
        End Function
    End Class

    ''' <summary>
    ''' Polled POS data: one table of rows (RecordType, RecordSubType, EntityId, PollDate,
    ''' PollAmount, PollCount, TransactionId, ClerkId, RegisterId, PLUCodeId, PLUCode, SequenceNo,
    ''' Flag, ...) from the POS registerType (PollPOSID pollPosId). The store and date are those
    ''' of the first row.
    ''' </summary>
    <Serializable>
    Public MustInherit Class MxPolledDataMessageBase
        Inherits MxMessageBase

        Private _data As DataSet
        Public Property RegisterType As String
        Public Property POSTypeId As Integer
        Public Property Database As String

        Protected Sub New()
        End Sub

        Protected Sub New(ByVal data As DataSet, ByVal registerType As String, ByVal pollPosId As Integer, ByVal database As String)
            _data = data
            Me.RegisterType = registerType
            POSTypeId = pollPosId
            Me.Database = database
            If data.Tables.Count > 0 AndAlso data.Tables(0).Rows.Count > 0 Then
                Dim first = data.Tables(0).Rows(0)
                EntityId = Convert.ToInt64(first("EntityId"))
                Date.TryParse(Convert.ToString(first("PollDate")), PolledDate)
            End If
        End Sub

        Public Function GetTransaction() As DataSet
            Return _data
        End Function
    End Class

    ''' <summary>A POS transaction or report: sales.</summary>
    <Serializable>
    Public Class mxPolledData_Message
        Inherits MxPolledDataMessageBase
        Public Sub New()
        End Sub
        Public Sub New(ByVal data As DataSet, ByVal registerType As String, ByVal pollPosId As Integer, ByVal database As String)
            MyBase.New(data, registerType, pollPosId, database)
        End Sub
    End Class

    ''' <summary>Item sales for the stock on hand.</summary>
    <Serializable>
    Public Class MxPolledData_Inventory_Message
        Inherits MxPolledDataMessageBase
        Public Sub New()
        End Sub
        Public Sub New(ByVal data As DataSet, ByVal registerType As String, ByVal pollPosId As Integer, ByVal database As String)
            MyBase.New(data, registerType, pollPosId, database)
        End Sub
    End Class

    ''' <summary>A POS's totals for a day, which replace those it sent before for that day.</summary>
    <Serializable>
    Public Class MxPolledData_Summary_Message
        Inherits MxPolledDataMessageBase
        Public Sub New()
        End Sub
        Public Sub New(ByVal data As DataSet, ByVal registerType As String, ByVal pollPosId As Integer, ByVal database As String)
            MyBase.New(data, registerType, pollPosId, database)
        End Sub
    End Class

    ''' <summary>A time and attendance record of a clerk; AttendanceType "P" is a tip.</summary>
    <Serializable>
    Public Class mxPolledData_TA_Message
        Inherits MxMessageBase
        Public Property PosTypeId As Integer
        Public Property TransactionId As Long
        Public Property AttendanceType As String
        Public Property ClerkId As Integer
        Public Property ClerkName As String
        Public Property POSJobCode As String
        Public Property POSRoleId As Integer
        Public Property PayRate As Decimal
        Public Property ExternalReference As String
        Public Property PunchAction As String
        Public Property PunchHours As Decimal
    End Class
End Namespace
