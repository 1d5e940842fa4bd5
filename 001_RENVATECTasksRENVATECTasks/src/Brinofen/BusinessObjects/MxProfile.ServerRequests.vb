Namespace Global.Brinofen.BusinessObjects
    ''' <summary>A user's profile.</summary>
    Partial Public Class MxProfile
        Public Property UserID As Long

        ''' <summary>The signed-on user, or the system user (user 0) as in the Server Manager, where no one signs on.</summary>
        Public Shared ReadOnly Property CurrentOrSystemUser As MxProfile
            Get
                Return New MxProfile()
            End Get
        End Property
    End Class
End Namespace
