Imports System.Data.SqlClient
Imports Brinofen.Configuration

Namespace Global.Brinofen.Services
    ''' <summary>
    ''' Runs a stored procedure on the main database (MxAppSettings.ConnectionString), its values
    ''' given as name/value pairs: "@Name", value, ...
    ''' </summary>
    Friend NotInheritable Class ForecastDb
        Public Shared Function Table(ByVal procedure As String, ByVal ParamArray nameValues() As Object) As DataTable
            Using conn As New SqlConnection(MxAppSettings.ConnectionString), command As New SqlCommand(procedure, conn)
                command.CommandType = CommandType.StoredProcedure
                For i = 0 To nameValues.Length - 1 Step 2
                    command.Parameters.AddWithValue(CStr(nameValues(i)), If(nameValues(i + 1), DBNull.Value))
                Next
                conn.Open()
                Dim result As New DataTable
                Using reader = command.ExecuteReader()
                    result.Load(reader)
                End Using
                Return result
            End Using
        End Function

        ''' <summary>The first value of the first row, or Nothing when there is no row or the value is NULL.</summary>
        Public Shared Function Scalar(ByVal procedure As String, ByVal ParamArray nameValues() As Object) As Object
            Dim rows = Table(procedure, nameValues).Rows
            Return If(rows.Count = 0 OrElse IsDBNull(rows(0)(0)), Nothing, rows(0)(0))
        End Function
    End Class
End Namespace
