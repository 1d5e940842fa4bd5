Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    Partial Public Class CustomisationService
        ''' <summary>The customisation's value for the store (else for all stores, EntityID 0), or defaultValue.</summary>
        Public Shared Function GetCustomisation(ByVal customisation As MxCustomisation.CustomisationFunction, ByVal entityID As Long, ByVal defaultValue As Object) As Object
            Return If(ServicesDb.Scalar("qryRENVATECCustomisation_Get", Nothing, "@CustomisationFunction", customisation.ToString(), "@EntityID", CInt(entityID)), defaultValue)
        End Function
    End Class
End Namespace
