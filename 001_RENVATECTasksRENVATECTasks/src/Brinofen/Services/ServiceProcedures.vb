Imports System.Data.SqlClient
Imports Brinofen.Configuration

Namespace Global.Brinofen.Services
    ''' <summary>
    ''' Runs a stored procedure of the main database (MxAppSettings.ConnectionString); args are
    ''' parameter names and values in turn: "@EntityID", 5, "@Day", day, ...
    ''' </summary>
    Friend Module ServiceProcedures
        Public Function ListProcedure(ByVal procedure As String, ByVal ParamArray args() As Object) As DataSet
            Dim ds As New DataSet
            Using conn As New SqlConnection(MxAppSettings.ConnectionString), adapter As New SqlDataAdapter(NewCommand(conn, procedure, args))
                adapter.Fill(ds)
            End Using
            Return ds
        End Function

        ''' <summary>The first value of the first row, or Nothing.</summary>
        Public Function ExecuteProcedure(ByVal procedure As String, ByVal ParamArray args() As Object) As Object
            Using conn As New SqlConnection(MxAppSettings.ConnectionString), command = NewCommand(conn, procedure, args)
                conn.Open()
                Return command.ExecuteScalar()
            End Using
        End Function

        Private Function NewCommand(ByVal conn As SqlConnection, ByVal procedure As String, ByVal args() As Object) As SqlCommand
            Dim command As New SqlCommand(procedure, conn) With {.CommandType = CommandType.StoredProcedure}
            For i = 0 To args.Length - 1 Step 2
                command.Parameters.AddWithValue(CStr(args(i)), If(args(i + 1), DBNull.Value))
            Next
            Return command
        End Function
    End Module
End Namespace
