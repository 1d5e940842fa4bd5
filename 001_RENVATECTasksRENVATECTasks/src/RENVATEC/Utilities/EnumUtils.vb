Imports System.ComponentModel

Namespace Global.RENVATEC.Utilities
    ''' <summary>The text of an enum value: its Description (EnumDescription) attribute, else its name.</summary>
    Public NotInheritable Class EnumUtils(Of T)
        Public Shared Function GetDescription(ByVal value As T) As String
            Dim field = GetType(T).GetField(value.ToString())
            Dim description = If(field Is Nothing, Nothing, CType(Attribute.GetCustomAttribute(field, GetType(DescriptionAttribute)), DescriptionAttribute))
            Return If(description Is Nothing, value.ToString(), description.Description)
        End Function
    End Class
End Namespace
