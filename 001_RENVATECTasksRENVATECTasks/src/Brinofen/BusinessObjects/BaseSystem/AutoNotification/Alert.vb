Namespace Global.Brinofen.BusinessObjects.BaseSystem.AutoNotification
    ''' <summary>A message shown to the users of an entity from StartDate to EndDate (tbAlert).</summary>
    Partial Public Class Alert
        Public Enum AlertTarget
            Entity = 1
        End Enum

        Public Property AutoOpen As Boolean
        Public Property CreatedByUser As Long
        Public Property DateCreated As Date
        Public Property Description As String
        Public Property Subject As String
        Public Property StartDate As Date
        Public Property EndDate As Date
        Public Property Type As AlertType
        Public Property EntityId As Long
    End Class
End Namespace
