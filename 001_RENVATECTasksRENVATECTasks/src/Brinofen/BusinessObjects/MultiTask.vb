Namespace Global.Brinofen.BusinessObjects
    ''' <summary>Tasks run one after another as one task (tbMultiTask, its steps in tbMultiTaskStep).</summary>
    Public Class MultiTask
        Public Property Name As String
        Public ReadOnly Property Steps As New List(Of MultiTaskStep)
    End Class

    Public Class MultiTaskStep
        Public Property Sequence As Integer
        Public Property TaskNameId As Integer
        Public Property TaskDescription As String
    End Class
End Namespace
