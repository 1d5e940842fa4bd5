Imports Brinofen.Configuration
Imports Brinofen.Common.Data

Namespace Global.RENVATEC.Generic
    ''' <summary>
    ''' The product's SQL text run on the main database (MxAppSettings.ConnectionString).
    ''' </summary>
    Public Module RENVATECGeneric
        ''' <summary>
        ''' Fills ds.Tables(sTableName) with the query's rows. iTimeout is in seconds (0: default).
        ''' </summary>
        Public Function RENVATECGeneric_ListAll(ByVal sQry As String, ByVal sTableName As String, ByRef ds As DataSet, ByRef sError As String, Optional ByVal iTimeout As Integer = 0) As Boolean
            Dim server As New MXODBCServer.MXODBCServer With {.CommandTimeout = iTimeout}
            Return server.svrMXODBC_ListAll(MxAppSettings.ConnectionString, sQry, sTableName, ds, sError)
        End Function

        Public Function RENVATECGeneric_Execute(ByVal sQry As String, Optional ByRef sError As String = "") As Boolean
            Return New MXODBCServer.MXODBCServer().svrMXODBC_Execute(MxAppSettings.ConnectionString, sQry, sError)
        End Function

        Public Function RENVATECGeneric_Insert(ByVal sQry As String, ByRef sID As String, ByRef sError As String) As Boolean
            Return New MXODBCServer.MXODBCServer().svrMXODBC_Insert(MxAppSettings.ConnectionString, sQry, sID, sError)
        End Function

        ''' <summary>
        ''' "EXEC proc 'a', 'b', ..." with each value quoted; Nothing becomes NULL and dates are
        ''' written as yyyy-MM-dd HH:mm:ss.
        ''' </summary>
        Public Function RENVATECGeneric_BuildQueryString(ByVal sProcedure As String, ByVal ParamArray values() As Object) As String
            Dim args = values.Select(Function(v) If(v Is Nothing OrElse v Is DBNull.Value, "NULL",
                If(TypeOf v Is Date, "'" & CDate(v).ToString("yyyy-MM-dd HH:mm:ss") & "'", SQLEncode(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))))
            Return "EXEC " & sProcedure & " " & String.Join(", ", args)
        End Function
    End Module

    Public Module RENVATECMiscFunctions
        ''' <summary>The value as text; Nothing and DBNull give "".</summary>
        Public Function EvalNull(ByVal value As Object) As String
            If value Is Nothing OrElse value Is DBNull.Value Then Return ""
            Return value.ToString()
        End Function

        ''' <summary>The leading number of the text (Val), as an Integer; no number gives 0.</summary>
        Public Function ValCInt(ByVal sValue As String) As Integer
            Return CInt(Val(sValue))
        End Function

        ''' <summary>Doubles the quotes; with bQuote the text is also wrapped in quotes.</summary>
        Public Function SQLEncode(ByVal sValue As String, Optional ByVal bQuote As Boolean = True) As String
            Dim encoded = Replace(sValue, "'", "''")
            Return If(bQuote, "'" & encoded & "'", encoded)
        End Function

        ''' <summary>Writes one row of the audit log (tbAuditLog).</summary>
        Public Sub SetAuditEntry(ByVal dDate As Date, ByVal sCategory As String, ByVal sTitle As String, ByVal sMessage As String, ByVal iValue1 As Integer, ByVal iValue2 As Integer, ByVal sSource As String, ByVal sUser As String, Optional ByVal sApplication As String = "")
            Brinofen.Services.ServicesDb.Execute("qryRENVATECAuditLog_Insert", Nothing, "@AuditDate", dDate, "@Category", sCategory, "@Title", sTitle, "@Message", sMessage,
                "@Value1", iValue1, "@Value2", iValue2, "@Source", sSource, "@UserName", sUser, "@Application", sApplication)
        End Sub

    End Module

    ''' <summary>The log of polling and processing runs (tbPolledLog).</summary>
    Public Class RENVATECPolledLog
        Public Shared Sub PolledLog_Insert(ByVal sEntityID As String, ByVal sPollDate As String, ByVal sPollTime As String, ByVal sFileName As String, ByVal sRegisterID As String,
                                           ByVal sPOSType As String, ByVal iStatus As Integer, ByVal sMessage As String, ByVal sUserName As String, ByVal iRecords As Integer,
                                           ByVal iErrors As Integer, ByVal sDetail As String, ByVal sPage As String, ByVal sProcedure As String, ByVal sExtra As String)
            Brinofen.Services.ServicesDb.Execute("qryRENVATECPolledLog_Insert", Nothing, "@EntityID", sEntityID, "@PollDate", sPollDate, "@PollTime", sPollTime, "@FileName", sFileName, "@RegisterID", sRegisterID,
                "@POSType", sPOSType, "@Status", iStatus, "@Message", sMessage, "@UserName", sUserName, "@Records", iRecords,
                "@Errors", iErrors, "@Detail", sDetail, "@Page", sPage, "@ProcName", sProcedure, "@Extra", sExtra)
        End Sub
    End Class

    ''' <summary>Reads of DataRow values with a fallback for NULL.</summary>
    Public Class MxDataUtility
        Public Shared Function IntegerValue(ByVal value As Object, ByVal defaultValue As Integer) As Integer
            Return If(value Is Nothing OrElse value Is DBNull.Value, defaultValue, Convert.ToInt32(value))
        End Function

        Public Shared Function LongValue(ByVal value As Object, ByVal defaultValue As Long) As Long
            Return If(value Is Nothing OrElse value Is DBNull.Value, defaultValue, Convert.ToInt64(value))
        End Function

        Public Shared Function StringValue(ByVal value As Object, Optional ByVal defaultValue As String = "") As String
            Return If(value Is Nothing OrElse value Is DBNull.Value, defaultValue, Convert.ToString(value))
        End Function

        Public Shared Function TryGetValueFromRow(Of T)(ByVal row As DataRow, ByVal columnName As String, ByVal defaultValue As T) As T
            Return DataHelper.TryGetValueFromRow(row, columnName, defaultValue)
        End Function
    End Class
End Namespace
