Imports System.Reflection
Imports Brinofen.BusinessObjects
Imports RENVATEC.Utilities

Namespace Global.Brinofen.Services
    ''' <summary>Runs service methods by name (tbServiceMethod) for the service-method tasks.</summary>
    Public Class ServiceMethodTaskService
        ''' <summary>The service method of that name, or Nothing.</summary>
        Public Shared Function GetServiceMethod(ByVal name As String) As ServiceMethod
            Dim rows = ServicesDb.Query("qryRENVATECServiceMethod_Get", Nothing, "@ServiceMethodName", name).Rows
            If rows.Count = 0 Then Return Nothing
            Return New ServiceMethod With {.Name = rows(0)("ServiceMethodName"), .TypeName = rows(0)("TypeName"), .MethodName = rows(0)("MethodName")}
        End Function

        ''' <summary>
        ''' Calls the public shared method on the type of that full name in the loaded assemblies;
        ''' a method that takes one argument is given the task's controller.
        ''' </summary>
        Public Shared Sub RunServiceMethod(ByVal method As ServiceMethod, ByVal controller As ITaskController)
            If method Is Nothing Then Throw New ArgumentNullException(NameOf(method), "No such service method")
            Dim type = AppDomain.CurrentDomain.GetAssemblies().Select(Function(a) a.GetType(method.TypeName)).FirstOrDefault(Function(t) t IsNot Nothing)
            If type Is Nothing Then Throw New TypeLoadException("Service method type not found: " & method.TypeName)
            Dim info = type.GetMethod(method.MethodName, BindingFlags.Public Or BindingFlags.Static)
            If info Is Nothing Then Throw New MissingMethodException(method.TypeName, method.MethodName)
            info.Invoke(Nothing, If(info.GetParameters().Length = 0, Nothing, New Object() {controller}))
        End Sub
    End Class
End Namespace
