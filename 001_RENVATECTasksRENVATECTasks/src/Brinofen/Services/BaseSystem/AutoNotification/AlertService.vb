Imports Brinofen.BusinessObjects.BaseSystem.AutoNotification

Namespace Global.Brinofen.Services.BaseSystem.AutoNotification
    ''' <summary>The alerts of the entities (tbAlert) and who receives them (tbAlertUser, tbAlertRecipient).</summary>
    Partial Public Class AlertService
        ''' <summary>The users alerted for the entity.</summary>
        Public Shared Function GetAlertUsersByEntityId(ByVal entityId As Long) As List(Of String)
            Return ServicesDb.Query("qryRENVATECAlert_ListUsersByEntityID", Nothing, "@EntityID", entityId).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("UserName"))).ToList()
        End Function

        ''' <summary>The latest labour alert of the entity that nobody acknowledged; 0 when there is none.</summary>
        Public Shared Function PreviousLabourAlertsNotAcknowledged(ByVal entityId As Long) As Integer
            Return CInt(ServicesDb.Query("qryRENVATECAlert_GetNotAcknowledged", Nothing, "@EntityID", entityId, "@AlertTypeID", CInt(AlertType.Labour)).Rows(0)("AlertID"))
        End Function

        ''' <summary>Removes that alert and the earlier unacknowledged alerts of its entity and type.</summary>
        Public Shared Sub RemovePreviousDisregardedLabourAlerts(ByVal alertId As Integer)
            ServicesDb.Execute("qryRENVATECAlert_RemoveNotAcknowledged", Nothing, "@AlertID", alertId)
        End Sub

        ''' <summary>
        ''' Saves the alert for its target with the users who receive it; returns its ID. The zone,
        ''' group and role arguments are not used.
        ''' </summary>
        Public Shared Function InsertAlert(ByVal alert As Alert, ByVal target As Alert.AlertTarget, ByVal zoneId As Integer, ByVal groupId As Integer, ByVal userId As Long,
                                           ByVal roleId As Integer, ByVal notifyWho As String, ByVal users As List(Of String)) As Integer
            Return CInt(ServicesDb.Query("qryRENVATECAlert_Insert", Nothing, "@EntityID", alert.EntityId, "@AlertTypeID", CInt(alert.Type), "@Target", CInt(target),
                "@Subject", alert.Subject, "@Description", alert.Description, "@StartDate", alert.StartDate, "@EndDate", alert.EndDate,
                "@AutoOpen", alert.AutoOpen, "@NotifyWho", notifyWho, "@CreatedByUser", userId, "@DateCreated", alert.DateCreated,
                "@UserNames", String.Join(vbLf, If(users, New List(Of String)))).Rows(0)("AlertID"))
        End Function
    End Class
End Namespace
