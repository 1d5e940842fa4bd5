Imports System.Data.SqlClient
Imports Brinofen.Configuration

Namespace Global.Brinofen.Services
    ''' <summary>
    ''' Runs the item and inventory procedures (qry...) with named parameters given as pairs
    ''' ("@Name", value, ...): in the caller's transaction when one is given, else on a connection
    ''' of their own to the main database (MxAppSettings.ConnectionString).
    ''' </summary>
    Friend NotInheritable Class ItemsDb
        Friend Shared Function Query(ByVal procedure As String, ByVal transaction As SqlTransaction, ParamArray nameValues() As Object) As DataTable
            Dim table As New DataTable
            Run(procedure, transaction, nameValues, Sub(command) table.Load(command.ExecuteReader()))
            Return table
        End Function

        Friend Shared Sub Execute(ByVal procedure As String, ByVal transaction As SqlTransaction, ParamArray nameValues() As Object)
            Run(procedure, transaction, nameValues, Sub(command) command.ExecuteNonQuery())
        End Sub

        ''' <summary>A NULL date as Nothing.</summary>
        Friend Shared Function DateOrNothing(ByVal value As Object) As Date?
            Return If(IsDBNull(value), CType(Nothing, Date?), CDate(value))
        End Function

        Private Shared Sub Run(ByVal procedure As String, ByVal transaction As SqlTransaction, ByVal nameValues() As Object, ByVal action As Action(Of SqlCommand))
            Dim connection = If(transaction IsNot Nothing, transaction.Connection, New SqlConnection(MxAppSettings.ConnectionString))
            Try
                Using command As New SqlCommand(procedure, connection, transaction) With {.CommandType = CommandType.StoredProcedure}
                    For i = 0 To nameValues.Length - 1 Step 2
                        command.Parameters.AddWithValue(CStr(nameValues(i)), If(nameValues(i + 1), DBNull.Value))
                    Next
                    If connection.State <> ConnectionState.Open Then connection.Open()
                    action(command)
                End Using
            Finally
                If transaction Is Nothing Then connection.Dispose()
            End Try
        End Sub
    End Class
End Namespace
