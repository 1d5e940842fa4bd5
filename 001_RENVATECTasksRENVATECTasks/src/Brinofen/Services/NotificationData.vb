Imports System.Data.SqlClient
Imports Brinofen.Configuration

Namespace Global.Brinofen.Services
    ''' <summary>
    ''' Runs the stored procedures of the notification services on the main database
    ''' (MxAppSettings.ConnectionString); the arguments are name/value pairs.
    ''' </summary>
    Friend NotInheritable Class NotificationData
        Public Shared Function Query(ByVal procedure As String, ByVal ParamArray nameValues() As Object) As DataTable
            Dim table As New DataTable
            Using conn As New SqlConnection(MxAppSettings.ConnectionString), adapter As New SqlDataAdapter(NewCommand(procedure, conn, nameValues))
                adapter.Fill(table)
            End Using
            Return table
        End Function

        Public Shared Sub Execute(ByVal procedure As String, ByVal ParamArray nameValues() As Object)
            Using conn As New SqlConnection(MxAppSettings.ConnectionString), command = NewCommand(procedure, conn, nameValues)
                conn.Open()
                command.ExecuteNonQuery()
            End Using
        End Sub

        Private Shared Function NewCommand(ByVal procedure As String, ByVal conn As SqlConnection, ByVal nameValues() As Object) As SqlCommand
            Dim command As New SqlCommand(procedure, conn) With {.CommandType = CommandType.StoredProcedure}
            For i = 0 To nameValues.Length - 1 Step 2
                command.Parameters.AddWithValue(CStr(nameValues(i)), If(nameValues(i + 1), DBNull.Value))
            Next
            Return command
        End Function
    End Class
End Namespace
