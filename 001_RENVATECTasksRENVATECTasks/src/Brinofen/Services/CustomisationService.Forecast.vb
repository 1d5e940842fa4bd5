Imports System.Data.SqlClient
Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    Partial Public Class CustomisationService
        ''' <summary>
        ''' The entity's value of the customisation (tbCustomisation), else the value for all
        ''' entities (EntityID 0), else 0. It is read outside the caller's transaction.
        ''' </summary>
        Public Shared Function GetCustomisation(ByVal customisation As MxCustomisation.CustomisationFunction, ByVal entityId As Long, Optional ByVal transaction As SqlTransaction = Nothing) As Object
            Return If(ForecastDb.Scalar("qryRENVATECCustomisation_GetValue", "@CustomisationFunction", customisation.ToString(), "@EntityID", entityId), 0)
        End Function
    End Class
End Namespace
