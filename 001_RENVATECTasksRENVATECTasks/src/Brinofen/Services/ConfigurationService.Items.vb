Imports System.Globalization
Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    Partial Public Class ConfigurationService
        ''' <summary>The key's whole number for the store, else the one for all stores (0), else 0.</summary>
        Public Shared Function GetConfigurationInteger(ByVal key As ConfigurationEnum, ByVal entityID As Long) As Integer
            Dim rows = ServicesDb.Query("qryRENVATECConfiguration_Get", Nothing, "@ConfigurationKey", key.ToString(), "@EntityID", entityID).Rows
            Return If(rows.Count = 0, 0, Convert.ToInt32(rows(0)("Value"), CultureInfo.InvariantCulture))
        End Function
    End Class
End Namespace
