Namespace Global.Brinofen.BusinessObjects
    Partial Public Class Entity
        ''' <summary>
        ''' Contact details of the entity; each String is Nothing, not empty, until set.
        ''' </summary>
        Public Property FirstName As String
        Public Property LastName As String
        Public Property Telephone As String
        Public Property Fax As String
        Public Property Contact_Email As String
    End Class
End Namespace
