Imports System.ComponentModel

Namespace Global.RENVATEC.Utilities
    Partial Public Class EnumUtils(Of T)
        ''' <summary>The member's description (EnumDescription), else its name.</summary>
        Public Shared Function GetDescription(ByVal value As T) As String
            Dim field = GetType(T).GetField(value.ToString())
            Dim description = If(field Is Nothing, Nothing, CType(Attribute.GetCustomAttribute(field, GetType(DescriptionAttribute)), DescriptionAttribute))
            Return If(description Is Nothing, value.ToString(), description.Description)
        End Function
    End Class
End Namespace
