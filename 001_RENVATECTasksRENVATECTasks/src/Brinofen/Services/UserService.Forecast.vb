Imports System.Security.Principal
Imports System.Threading

Namespace Global.Brinofen.Services
    Partial Public Class UserService
        ''' <summary>Makes the user the identity of the current thread, outside any web session.</summary>
        Public Shared Sub LogonNonWeb(ByVal userName As String)
            Thread.CurrentPrincipal = New GenericPrincipal(New GenericIdentity(userName), New String() {})
        End Sub
    End Class
End Namespace
