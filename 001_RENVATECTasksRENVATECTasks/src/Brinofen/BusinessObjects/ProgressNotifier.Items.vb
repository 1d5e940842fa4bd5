Namespace Global.Brinofen.BusinessObjects
    ''' <summary>Passes a long job's progress (a T) to whoever handles Progressed.</summary>
    Partial Public Class ProgressNotifier(Of T)
        Public Event Progressed(ByVal sender As Object, ByVal e As T)
    End Class
End Namespace
