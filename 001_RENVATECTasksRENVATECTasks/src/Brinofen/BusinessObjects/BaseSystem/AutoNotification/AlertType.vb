Namespace Global.Brinofen.BusinessObjects.BaseSystem.AutoNotification
    ''' <summary>tbAlert.AlertTypeID.</summary>
    Public Enum AlertType
        ''' <summary>
        ''' Labour is 1, so a default AlertType of 0 names no member.
        ''' </summary>
        Labour = 1
    End Enum
End Namespace
