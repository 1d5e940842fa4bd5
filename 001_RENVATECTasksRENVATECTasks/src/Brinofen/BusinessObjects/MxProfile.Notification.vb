Namespace Global.Brinofen.BusinessObjects
    ''' <summary>Who is signed in; a program running on its own runs as the system user (ID 0).</summary>
    Partial Public Class MxProfile
        Public Property UserID As Long

        Public Shared ReadOnly Property CurrentOrSystemUser As MxProfile
            Get
                Return New MxProfile With {.UserID = 0}
            End Get
        End Property
    End Class
End Namespace
