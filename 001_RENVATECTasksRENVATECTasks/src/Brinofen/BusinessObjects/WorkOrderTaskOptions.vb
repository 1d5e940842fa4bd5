Namespace Global.Brinofen.BusinessObjects
    ''' <summary>The ages in days of unapproved work orders: escalate to the area manager, to head office, approve them.</summary>
    Public Class WorkOrderTaskOptions
        Public Property AreaManagerPeriod As Integer
        Public Property HeadOfficePeriod As Integer
        Public Property AutomaticApprovalPeriod As Integer
    End Class
End Namespace
