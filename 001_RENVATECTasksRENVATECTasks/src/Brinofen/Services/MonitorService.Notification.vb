Imports Brinofen.BusinessObjects
Imports RENVATEC.Generic
Imports RENVATEC.Utilities

Namespace Global.Brinofen.Services
    ''' <summary>
    ''' The monitors of the entities: events are logged as raw data, and processing them sets each
    ''' monitor's status from the minutes since its last event (thresholds of tbMonitor).
    ''' </summary>
    Partial Public Class MonitorService
        Public Enum ServiceType
            Polling
        End Enum

        ''' <summary>The description is the function's name in the monitors.</summary>
        Public Enum ServiceFunction
            <EnumDescription("Data Processed")> ProcessPollPOS
        End Enum

        Public Enum LogMethod
            ''' <summary>The event is added to those logged before.</summary>
            Appended
        End Enum

        ''' <summary>Logs one event of an entity's monitor; the last argument is not used.</summary>
        Public Shared Sub LogData(ByVal entityId As Long, ByVal type As ServiceType, ByVal func As ServiceFunction, ByVal rawValue As String, ByVal method As LogMethod, ByVal unused As Boolean)
            ServicesDb.Execute("qryRENVATECMonitor_LogData", Nothing, "@EntityID", entityId, "@ServiceType", type.ToString(),
                                     "@ServiceFunction", EnumUtils(Of ServiceFunction).GetDescription(func), "@RawValue", rawValue)
        End Sub

        Public Shared Sub ProcessRawData()
            ServicesDb.Execute("qryRENVATECMonitor_ProcessRawData", Nothing)
        End Sub

        ''' <summary>The monitors in warning (status 1) or error (2).</summary>
        Public Shared Function GetStoresWithWarningOrError() As MonitorList
            Dim list As New MonitorList
            For Each row As DataRow In ServicesDb.Query("qryRENVATECMonitor_ListWarningOrError", Nothing).Rows
                list.Add(New Monitor With {.EntityID = CLng(row("EntityID")), .Entity = Convert.ToString(row("Entity")),
                    .ServiceType = CStr(row("ServiceType")), .ServiceFunction = CStr(row("ServiceFunction")), .InUse = CBool(row("InUse")),
                    .AlarmActive = CInt(row("AlarmActive")), .ReactivateAlarm = If(row("ReactivateAlarm") Is DBNull.Value, Brinofen.Common.Data.MxConstants.DATETIME_NULL, CDate(row("ReactivateAlarm"))),
                    .AlertLastSent = row("AlertLastSent"), .Status = CInt(row("Status")), .RawValue = Convert.ToString(row("RawValue")),
                    .AlarmWarningRepeatHours = MxDataUtility.IntegerValue(row("AlarmWarningRepeatHours"), 0),
                    .AlarmErrorRepeatHours = MxDataUtility.IntegerValue(row("AlarmErrorRepeatHours"), 0)})
            Next
            Return list
        End Function

        Public Shared Sub UpdateAlertLastSent(ByVal entityId As Long, ByVal type As String, ByVal func As String)
            ServicesDb.Execute("qryRENVATECMonitor_UpdateAlertLastSent", Nothing, "@EntityID", entityId, "@ServiceType", type, "@ServiceFunction", func)
        End Sub
    End Class
End Namespace
