Namespace Global.Brinofen.BusinessObjects
    Partial Public Class MxProfile
        ''' <summary>
        ''' Defaults to "System", so CurrentOrSystemUser, which sets only UserID 0, reads as System.
        ''' </summary>
        Public Property FullName As String = "System"
    End Class
End Namespace
