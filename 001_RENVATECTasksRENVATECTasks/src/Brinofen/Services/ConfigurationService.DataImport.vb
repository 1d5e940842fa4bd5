Imports System.Globalization
Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    Partial Public Class ConfigurationService
        ''' <summary>True when the key's value (see GetConfigurationString) is "1" or "true".</summary>
        Public Shared Function GetConfigurationBoolean(ByVal key As ConfigurationEnum, ByVal entityId As Long) As Boolean
            Dim value = GetConfigurationString(key, entityId).Trim()
            Return value = "1" OrElse value.Equals("true", StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>The key's value as a number, else 0.</summary>
        Public Shared Function GetConfigurationDecimal(ByVal key As ConfigurationEnum, ByVal entityId As Long) As Decimal
            Dim value As Decimal
            Decimal.TryParse(GetConfigurationString(key, entityId), NumberStyles.Number, CultureInfo.InvariantCulture, value)
            Return value
        End Function
    End Class
End Namespace
