Imports System.Data.SqlClient
Imports System.Globalization
Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    Partial Public Class CustomisationService
        ''' <summary>The customisation's number for the store, else the one for all stores (0), else 0.</summary>
        Public Shared Function GetCustomisation(ByVal customisation As MxCustomisation.CustomisationFunction, ByVal entityID As Long, Optional ByVal transaction As SqlTransaction = Nothing) As Decimal
            ' Unlike the overload taking a default, this one runs in the caller's transaction when
            ' one is given.
            Dim rows = ServicesDb.Query("qryRENVATECCustomisation_Get", transaction, "@CustomisationFunction", customisation.ToString(), "@EntityID", entityID).Rows
            ' No row gives 0. The Value is converted with the invariant culture, so stored text
            ' "1.5" reads as 1.5 whatever the server's locale.
            Return If(rows.Count = 0, 0D, Convert.ToDecimal(rows(0)("Value"), CultureInfo.InvariantCulture))
        End Function
    End Class
End Namespace
