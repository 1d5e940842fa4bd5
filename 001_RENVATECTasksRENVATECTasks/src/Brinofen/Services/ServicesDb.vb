Imports System.Data.SqlClient
Imports Brinofen.Configuration

Namespace Global.Brinofen.Services
    ''' <summary>
    ''' Runs the stored procedures (qry...) of the services with named parameters given as pairs
    ''' ("@Name", value, ...): in the caller's transaction when one is given, else on a connection
    ''' of their own to the main database (MxAppSettings.ConnectionString).
    ''' </summary>
    Friend NotInheritable Class ServicesDb
        ''' <summary>The procedure's rows.</summary>
        Friend Shared Function Query(ByVal procedure As String, ByVal transaction As SqlTransaction, ParamArray nameValues() As Object) As DataTable
            Dim table As New DataTable
            Run(procedure, transaction, nameValues, Sub(command) Call New SqlDataAdapter(command).Fill(table))
            Return table
        End Function

        ''' <summary>The procedure's rows as a DataSet.</summary>
        Friend Shared Function Fill(ByVal procedure As String, ByVal transaction As SqlTransaction, ParamArray nameValues() As Object) As DataSet
            Dim ds As New DataSet
            Run(procedure, transaction, nameValues, Sub(command) Call New SqlDataAdapter(command).Fill(ds))
            Return ds
        End Function

        ''' <summary>The first value of the first row, or Nothing when there is no row or the value is NULL.</summary>
        Friend Shared Function Scalar(ByVal procedure As String, ByVal transaction As SqlTransaction, ParamArray nameValues() As Object) As Object
            Dim rows = Query(procedure, transaction, nameValues).Rows
            Return If(rows.Count = 0 OrElse rows(0).IsNull(0), Nothing, rows(0)(0))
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
