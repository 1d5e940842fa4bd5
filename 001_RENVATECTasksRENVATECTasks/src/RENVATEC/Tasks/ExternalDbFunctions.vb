' Writes log entries around an external SQL command. The first entry comes before execution and
' lists the input parameters, the second comes after and lists every parameter with its direction,
' and the third records an exception. All three go to the General category under the same event
' id.
Imports RENVATEC.Tasks.RENVATECTasks
Imports System.Data.SqlClient
Imports System.Text
Imports RENVATEC.Utilities

Namespace Global.RENVATEC.Tasks
Friend Module ExternalDbFunctions
    Public Sub LogExternalCall(ByVal command As SqlCommand)
        Dim message As New StringBuilder
        message.AppendFormat("Executing external command {0} " & vbCrLf, command.CommandText)
        For Each param As SqlParameter In command.Parameters
            ' Output and return-value parameters are skipped here; LogExternalCallResult lists
            ' them with their direction.
            If param.Direction = ParameterDirection.Input Then
                message.AppendFormat("   Parameter {0} value {1}" & vbCrLf, param.ParameterName, param.Value)
            End If
        Next
        MxLogger.LogMessage(MxLogger.LogCategory.General, MxLogger.EventId.MxToRcMainLoop, MxLogger.LogPriority.Normal, TraceEventType.Information, "External DB Command", Nothing, message.ToString())
    End Sub
    Public Sub LogExternalCallResult(ByVal command As SqlCommand)
        Dim message As New StringBuilder
        message.AppendFormat("Finished executing external command {0} " & vbCrLf, command.CommandText)
        For Each param As SqlParameter In command.Parameters
            ' Placeholder {2} is the direction, so the line reads name, then direction in
            ' brackets, then value.
            message.AppendFormat("   Parameter {0} ({2}) value {1}" & vbCrLf, param.ParameterName, param.Value, param.Direction)
        Next
        MxLogger.LogMessage(MxLogger.LogCategory.General, MxLogger.EventId.MxToRcMainLoop, MxLogger.LogPriority.Normal, TraceEventType.Information, "External DB Command Result", Nothing, message.ToString())
    End Sub

    Public Sub LogException(ByVal command As SqlCommand, ByVal ex As Exception)
        ' Logs ex.ToString() rather than only the message, so the stack trace is kept.
        MxLogger.LogError(MxLogger.LogCategory.General, MxLogger.EventId.MxToRcMainLoop, 0, "External DB Command Exception", Nothing, _
                          "Command {0}{1}Exception {2}", command.CommandText, vbCrLf, ex.ToString())
    End Sub
End Module
End Namespace
