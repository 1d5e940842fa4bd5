Namespace Global.Brinofen.BusinessObjects
    ''' <summary>A named service method (tbServiceMethod): a public shared method of a loaded type.</summary>
    Public Class ServiceMethod
        Public Property Name As String
        Public Property TypeName As String
        Public Property MethodName As String
    End Class
End Namespace
