Namespace Global.Brinofen.BusinessObjects
    Partial Public Class ProgressNotifier(Of T)
        Public Property State As T

        ''' <summary>
        ''' Raises Progressed with State; the handlers run before this returns, and nothing happens
        ''' when none is attached.
        ''' </summary>
        Public Sub NotifyProgress()
            RaiseEvent Progressed(Me, State)
        End Sub
    End Class
End Namespace
