Namespace Global.Brinofen.Services
    Partial Public Class MonitorService
        Public Enum ServiceType
            Polling
        End Enum

        Public Enum ServiceFunction
            ProcessPollPOS
        End Enum

        Public Enum LogMethod
            Appended
        End Enum

        ''' <summary>Adds one raw value of a store's service function to the monitor data (tbMonitorData).</summary>
        Public Shared Sub LogData(ByVal entityID As Long, ByVal type As ServiceType, ByVal [function] As ServiceFunction, ByVal rawValue As String, ByVal method As LogMethod, ByVal success As Boolean)
            PollingData.Procedure("qryRENVATECMonitorData_Insert", "@EntityID", CInt(entityID), "@ServiceType", type.ToString(),
                                  "@ServiceFunction", [function].ToString(), "@RawValue", rawValue, "@Success", success)
        End Sub
    End Class
End Namespace
