Imports System.Data.SqlClient
Imports Brinofen.Configuration

Namespace Global.Brinofen.Services
    Partial Public Class ServicesUtility
        ''' <summary>The rows of a stored procedure run with the name/value pairs given (@Name, value, ...).</summary>
        Friend Shared Function Fill(ByVal procedure As String, ParamArray nameValues() As Object) As DataSet
            Using conn As New SqlConnection(MxAppSettings.ConnectionString), command As New SqlCommand(procedure, conn)
                command.CommandType = CommandType.StoredProcedure
                For i = 0 To nameValues.Length - 1 Step 2
                    command.Parameters.AddWithValue(CStr(nameValues(i)), If(nameValues(i + 1), DBNull.Value))
                Next
                Dim ds As New DataSet
                Call New SqlDataAdapter(command).Fill(ds)
                Return ds
            End Using
        End Function
    End Class
End Namespace
