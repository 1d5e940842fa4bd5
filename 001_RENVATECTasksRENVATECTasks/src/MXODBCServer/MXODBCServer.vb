Imports System.Data.Common

Namespace Global.MXODBCServer
    ''' <summary>
    ''' Runs the product's SQL text on the database a connection string names: through ODBC when the
    ''' string names a Driver or DSN, otherwise on SQL Server through SqlClient. Each call opens and
    ''' closes its own connection, and returns False with the error text in sError.
    ''' </summary>
    Public Class MXODBCServer
        ''' <summary>Seconds a command may run; 0 keeps SqlClient's 30 seconds.</summary>
        Public CommandTimeout As Integer = 0

        Public Function svrMXODBC_ListAll(ByVal sConnect As String, ByVal sQry As String, ByVal sTableName As String, ByRef ds As DataSet, ByRef sError As String) As Boolean
            Return svrMXODBC_ListAllWithMaxRecords(sConnect, sQry, sTableName, 0, 0, ds, sError)
        End Function

        ''' <summary>
        ''' iMaxRecords 0 fills every row; otherwise the rows from iStartRecord, at most iMaxRecords.
        ''' </summary>
        Public Function svrMXODBC_ListAllWithMaxRecords(ByVal sConnect As String, ByVal sQry As String, ByVal sTableName As String, ByVal iStartRecord As Integer, ByVal iMaxRecords As Integer, ByRef ds As DataSet, ByRef sError As String) As Boolean
            Try
                If ds Is Nothing Then ds = New DataSet
                Using conn = Open(sConnect), adapter = Factory(sConnect).CreateDataAdapter()
                    adapter.SelectCommand = NewCommand(sQry, conn)
                    If iMaxRecords > 0 Then
                        adapter.Fill(ds, iStartRecord, iMaxRecords, sTableName)
                    Else
                        adapter.Fill(ds, sTableName)
                    End If
                End Using
                Return True
            Catch ex As Exception
                sError = ex.Message
                Return False
            End Try
        End Function

        Public Function svrMXODBC_Execute(ByVal sConnect As String, ByVal sQry As String, ByRef sError As String) As Boolean
            Try
                Using conn = Open(sConnect)
                    NewCommand(sQry, conn).ExecuteNonQuery()
                End Using
                Return True
            Catch ex As Exception
                sError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Writes the changed rows of ds.Tables(sTableName) back to the table that sQry selects.
        ''' </summary>
        Public Function svrMXODBC_Update(ByVal sConnect As String, ByVal sQry As String, ByVal sTableName As String, ByVal ds As DataSet, ByRef sError As String) As Boolean
            Try
                Using conn = Open(sConnect), adapter = Factory(sConnect).CreateDataAdapter(), builder = Factory(sConnect).CreateCommandBuilder()
                    adapter.SelectCommand = NewCommand(sQry, conn)
                    builder.DataAdapter = adapter
                    adapter.Update(ds, sTableName)
                End Using
                Return True
            Catch ex As Exception
                sError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Runs an insert whose first result is the new row's id, and hands that id back in sID.
        ''' </summary>
        Public Function svrMXODBC_Insert(ByVal sConnect As String, ByVal sQry As String, ByRef sID As String, ByRef sError As String) As Boolean
            Try
                Using conn = Open(sConnect)
                    sID = Convert.ToString(NewCommand(sQry, conn).ExecuteScalar())
                End Using
                Return True
            Catch ex As Exception
                sError = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Fills one table per query, each with at most iRowCount rows (0: all).
        ''' </summary>
        Public Function svrMXODBC_SelectDataSetMulti(ByVal sConnect As String, ByVal saSelect() As String, ByVal saTableName() As String, ByVal iRowCount As Integer, ByRef ds As DataSet, ByRef sError As String) As Boolean
            For i As Integer = 0 To saSelect.Length - 1
                If Not svrMXODBC_ListAllWithMaxRecords(sConnect, saSelect(i), saTableName(i), 0, iRowCount, ds, sError) Then Return False
            Next
            Return True
        End Function

        Private Shared Function Factory(ByVal sConnect As String) As DbProviderFactory
            Dim useOdbc = sConnect.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 OrElse sConnect.IndexOf("DSN=", StringComparison.OrdinalIgnoreCase) >= 0
            Return If(useOdbc, CType(System.Data.Odbc.OdbcFactory.Instance, DbProviderFactory), System.Data.SqlClient.SqlClientFactory.Instance)
        End Function

        Private Shared Function Open(ByVal sConnect As String) As DbConnection
            Dim conn = Factory(sConnect).CreateConnection()
            conn.ConnectionString = sConnect
            conn.Open()
            Return conn
        End Function

        Private Function NewCommand(ByVal sQry As String, ByVal conn As DbConnection) As DbCommand
            Dim command = conn.CreateCommand()
            command.CommandText = sQry
            If CommandTimeout > 0 Then command.CommandTimeout = CommandTimeout
            Return command
        End Function
    End Class
End Namespace
