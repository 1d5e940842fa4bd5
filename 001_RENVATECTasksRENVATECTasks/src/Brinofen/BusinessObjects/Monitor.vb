Namespace Global.Brinofen.BusinessObjects
    ''' <summary>The state of one monitor of one entity (tbEntityMonitor with its type's repeat hours).</summary>
    Public Class Monitor
        Public Property EntityID As Long
        ''' <summary>The entity's name.</summary>
        Public Property Entity As String
        Public Property ServiceType As String
        Public Property ServiceFunction As String
        Public Property InUse As Boolean
        ''' <summary>0 no alarm, 1 errors only, 2 warnings and errors.</summary>
        Public Property AlarmActive As Integer
        ''' <summary>MxConstants.DATETIME_NULL unless the alarm is silenced.</summary>
        Public Property ReactivateAlarm As Date
        ''' <summary>DBNull until an alert is sent, then its time (UTC).</summary>
        Public Property AlertLastSent As Object
        ''' <summary>0 ok, 1 warning, 2 error.</summary>
        Public Property Status As Integer
        Public Property RawValue As String
        Public Property AlarmWarningRepeatHours As Integer
        Public Property AlarmErrorRepeatHours As Integer
    End Class

    Public Class MonitorList
        Inherits List(Of Monitor)
    End Class
End Namespace
