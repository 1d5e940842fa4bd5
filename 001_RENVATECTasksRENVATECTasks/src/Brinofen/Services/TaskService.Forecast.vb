Namespace Global.Brinofen.Services
    Partial Public Class TaskService
        ''' <summary>Adds the web-service task (tbTask, or the row it has) with its settings; answers its TaskNameId.</summary>
        Public Shared Function AddWebService(ByVal name As String, ByVal description As String, ByVal logLevel As Integer, ByVal logEnabled As Integer, ByVal autoStart As Integer,
                                             ByVal url As String, ByVal childUrl As String, ByVal accessToken As String, ByVal secretKey As String, ByVal region As String,
                                             ByVal userName As String, ByVal password As String, ByVal webServiceImplementation As String, ByVal zoneId As Integer,
                                             ByVal targetFolder As String, ByVal fileName As String, ByVal forecastingNumOfDays As Integer, ByVal forecastingOffsetDays As Integer) As Integer
            ' The arguments after Nothing, the transaction slot that CountsSince fills with its
            ' SqlTransaction, alternate between a parameter name and its value, giving 18 pairs.
            ' This procedure takes @Name and @Description, not the @TaskName and @TaskDescription
            ' that the FTP procedures use. The scalar returned becomes the Integer result.
            ' LogEnabled and AutoStart are sent as Integers here, not as Booleans.
            Return ServicesDb.Scalar("qryRENVATECTask_AddWebService", Nothing, "@Name", name, "@Description", description, "@LogLevel", logLevel, "@LogEnabled", logEnabled,
                "@AutoStart", autoStart, "@Url", url, "@ChildUrl", childUrl, "@AccessToken", accessToken, "@SecretKey", secretKey, "@Region", region,
                "@UserName", userName, "@Password", password, "@WebServiceImplementation", webServiceImplementation, "@ZoneId", zoneId,
                "@TargetFolder", targetFolder, "@FileName", fileName, "@ForecastingNumOfDays", forecastingNumOfDays, "@ForecastingOffsetDays", forecastingOffsetDays)
        End Function

        ''' <summary>Answers the number of settings rows updated.</summary>
        Public Shared Function UpdateWebService(ByVal nameId As Integer, ByVal name As String, ByVal description As String, ByVal logLevel As Integer, ByVal logEnabled As Integer, ByVal autoStart As Integer,
                                                ByVal url As String, ByVal childUrl As String, ByVal accessToken As String, ByVal secretKey As String, ByVal region As String,
                                                ByVal userName As String, ByVal password As String, ByVal webServiceImplementation As String, ByVal zoneId As Integer,
                                                ByVal targetFolder As String, ByVal fileName As String, ByVal forecastingNumOfDays As Integer, ByVal forecastingOffsetDays As Integer) As Integer
            ' These are the same 18 pairs as AddWebService, with @TaskNameId in front. Each name
            ' is written out at the call, so a new setting needs its pair added to both the Add
            ' and Update calls, in any order, since the pairs are matched by name and not by
            ' position.
            Return ServicesDb.Scalar("qryRENVATECTask_UpdateWebService", Nothing, "@TaskNameId", nameId, "@Name", name, "@Description", description, "@LogLevel", logLevel, "@LogEnabled", logEnabled,
                "@AutoStart", autoStart, "@Url", url, "@ChildUrl", childUrl, "@AccessToken", accessToken, "@SecretKey", secretKey, "@Region", region,
                "@UserName", userName, "@Password", password, "@WebServiceImplementation", webServiceImplementation, "@ZoneId", zoneId,
                "@TargetFolder", targetFolder, "@FileName", fileName, "@ForecastingNumOfDays", forecastingNumOfDays, "@ForecastingOffsetDays", forecastingOffsetDays)
        End Function

        ''' <summary>Deletes the task with its settings and schedule; answers the number of tasks deleted.</summary>
        Public Shared Function DeleteWebService(ByVal nameId As Integer, ByVal name As String) As Integer
            ' The task is identified by @TaskNameId and @Name. The count comes back from the
            ' procedure's scalar.
            Return ServicesDb.Scalar("qryRENVATECTask_DeleteWebService", Nothing, "@TaskNameId", nameId, "@Name", name)
        End Function

        ''' <summary>Adds the service-method task (tbTask, or the row it has) with its settings; answers its TaskNameId.</summary>
        Public Shared Function AddServiceMethod(ByVal name As String, ByVal description As String, ByVal logLevel As Integer, ByVal logEnabled As Integer, ByVal autoStart As Integer,
                                                ByVal serviceMethod As String, ByVal eventDriven As Boolean, ByVal delaySeconds As Integer, ByVal retries As Integer,
                                                ByVal retryIntervalSeconds As Integer, ByVal queueNumber As Integer, ByVal eventList As String, ByVal zoneList As String) As Integer
            ' There are 13 name and value pairs. EventDriven goes out as a Boolean, while
            ' LogEnabled and AutoStart stay Integers. EventList and ZoneList are passed as the
            ' strings the caller gives, without being parsed here.
            Return ServicesDb.Scalar("qryRENVATECTask_AddServiceMethod", Nothing, "@Name", name, "@Description", description, "@LogLevel", logLevel, "@LogEnabled", logEnabled,
                "@AutoStart", autoStart, "@ServiceMethod", serviceMethod, "@EventDriven", eventDriven, "@DelaySeconds", delaySeconds, "@Retries", retries,
                "@RetryIntervalSeconds", retryIntervalSeconds, "@QueueNumber", queueNumber, "@EventList", eventList, "@ZoneList", zoneList)
        End Function

        ''' <summary>Answers the number of settings rows updated.</summary>
        Public Shared Function UpdateServiceMethod(ByVal nameId As Integer, ByVal name As String, ByVal description As String, ByVal logLevel As Integer, ByVal logEnabled As Integer, ByVal autoStart As Integer,
                                                   ByVal serviceMethod As String, ByVal eventDriven As Boolean, ByVal delaySeconds As Integer, ByVal retries As Integer,
                                                   ByVal retryIntervalSeconds As Integer, ByVal queueNumber As Integer, ByVal eventList As String, ByVal zoneList As String) As Integer
            ' These are the 13 pairs of AddServiceMethod, led by @TaskNameId. They are matched by
            ' name, so their order in the call does not matter.
            Return ServicesDb.Scalar("qryRENVATECTask_UpdateServiceMethod", Nothing, "@TaskNameId", nameId, "@Name", name, "@Description", description, "@LogLevel", logLevel, "@LogEnabled", logEnabled,
                "@AutoStart", autoStart, "@ServiceMethod", serviceMethod, "@EventDriven", eventDriven, "@DelaySeconds", delaySeconds, "@Retries", retries,
                "@RetryIntervalSeconds", retryIntervalSeconds, "@QueueNumber", queueNumber, "@EventList", eventList, "@ZoneList", zoneList)
        End Function

        ''' <summary>Deletes the task with its settings and schedule; answers the number of tasks deleted.</summary>
        Public Shared Function DeleteServiceMethod(ByVal nameId As Integer, ByVal name As String) As Integer
            ' The parameter names are the same as in DeleteWebService; only the procedure differs.
            Return ServicesDb.Scalar("qryRENVATECTask_DeleteServiceMethod", Nothing, "@TaskNameId", nameId, "@Name", name)
        End Function
    End Class
End Namespace
