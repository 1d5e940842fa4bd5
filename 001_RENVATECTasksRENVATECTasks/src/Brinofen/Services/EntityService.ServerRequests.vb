Namespace Global.Brinofen.Services
    Partial Public Class EntityService
        ''' <summary>Every store: EntityID, Entity, Contact_Email.</summary>
        Public Shared Function ListAll() As DataSet
            ' Returns the filled DataSet directly, without mapping it to business objects.
            Return ServicesDb.Fill("qryRENVATECEntity_ListAll", Nothing)
        End Function
    End Class
End Namespace
