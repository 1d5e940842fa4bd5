Namespace Global.Brinofen.BusinessObjects
    ''' <summary>The outcome of a run: IntegerReference2 is the number of records it added.</summary>
    Public Class ExecutionStatus
        Public Property IntegerReference2 As Integer?
    End Class
End Namespace
