Imports RENVATEC.Tasks.RENVATECTasks
Imports Brinofen.Configuration
Namespace Global.RENVATEC.Tasks
''' <summary>
''' Holds every server manager setting as a Shared property, so callers read them without an
''' instance. Most settings come as a pair: a typed property that reads through GetBooleanValue,
''' GetStringValue, GetIntegerValue or GetShortValue with a fallback literal, and a _KeyExists
''' property that asks Provider.AppSettings whether the key is present. Each key is written out
''' three times, in the getter, the setter and _KeyExists. All three must match exactly, or the
''' property and its existence check silently look at different entries.
''' </summary>
Public NotInheritable Class ServerManagerConfiguration
    Inherits MxAppSettingsBase

    ''' <summary>
    ''' AutoStart is a key of its own and does not switch the AutoStartXxx keys below on or off.
    ''' AutoStartPolling, for example, is read from its own entry whatever AutoStart holds.
    ''' </summary>
    Public Shared Property AutoStart() As Boolean
        Get
            ' Every AutoStart key in this class is read with a False fallback.
            Return GetBooleanValue("AutoStart", False)
        End Get
        Set(ByVal value As Boolean)
            ' The setter writes under the same literal the getter reads, so the next read of
            ' AutoStart asks the provider for the value set here. No check runs before the write.
            SetBooleanValue("AutoStart", value)
        End Set
    End Property

    ''' <summary>
    ''' Checks only that the key is present. The stored text is never looked at, so a key with any
    ''' value, even one the typed getter would not accept, counts as existing. Every _KeyExists
    ''' property in this class works the same way.
    ''' </summary>
    Public Shared ReadOnly Property AutoStart_KeyExists() As Boolean
        Get
            ' Worked case: with no AutoStart entry, both AutoStart and this property return False.
            ' With an entry holding False, AutoStart still returns False but this returns True,
            ' which is the only way to tell the two apart.
            Return Provider.AppSettings("AutoStart") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' One of four Exceptions keys, with RunAsyncExceptions, LockExceptions and LogExceptions. Each
    ''' is read from its own entry, and all four fall back to False.
    ''' </summary>
    Public Shared Property AutoStartExceptions() As Boolean
        Get
            Return GetBooleanValue("AutoStartExceptions", False)
        End Get
        Set(ByVal value As Boolean)
            ' Only the AutoStartExceptions entry is written here. The other three Exceptions keys
            ' keep whatever they held.
            SetBooleanValue("AutoStartExceptions", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartExceptions_KeyExists() As Boolean
        Get
            ' Returns True for any entry under this exact key, so it can report the key as present
            ' while AutoStartExceptions still reads False.
            Return Provider.AppSettings("AutoStartExceptions") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' AutoStartPolling and AutoStartPollingTransfer share a prefix, but each getter passes its
    ''' full literal as the key, so setting one never changes what the other reads.
    ''' </summary>
    Public Shared Property AutoStartPolling() As Boolean
        Get
            ' Falls back to False, whereas LockPolling in the same family falls back to True. With
            ' no Polling entries at all, polling does not auto-start, yet LockPolling reads True.
            Return GetBooleanValue("AutoStartPolling", False)
        End Get
        Set(ByVal value As Boolean)
            ' Writes only the AutoStartPolling entry. RunAsyncPolling, LockPolling and LogPolling
            ' are untouched.
            SetBooleanValue("AutoStartPolling", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartPolling_KeyExists() As Boolean
        Get
            ' Needed wherever the fallback and an explicit False must be told apart, since both
            ' make AutoStartPolling read False.
            Return Provider.AppSettings("AutoStartPolling") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Part of the PollingTransfer family with RunAsyncPollingTransfer, LockPollingTransfer and
    ''' LogPollingTransfer. Of these, only the Lock member falls back to True.
    ''' </summary>
    Public Shared Property AutoStartPollingTransfer() As Boolean
        Get
            ' With no entry this reads False. An entry under AutoStartPolling has no effect on it.
            Return GetBooleanValue("AutoStartPollingTransfer", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartPollingTransfer", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartPollingTransfer_KeyExists() As Boolean
        Get
            ' Reports only on the PollingTransfer entry. A present AutoStartPolling entry does not
            ' make this return True.
            Return Provider.AppSettings("AutoStartPollingTransfer") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' The ServerRequests family has AutoStart, RunAsync, Lock and Log members. All four fall back
    ''' to False, so none is on until the configuration says so.
    ''' </summary>
    Public Shared Property AutoStartServerRequests() As Boolean
        Get
            Return GetBooleanValue("AutoStartServerRequests", False)
        End Get
        Set(ByVal value As Boolean)
            ' The setter stores the Boolean under this key alone and leaves the RunAsync, Lock and
            ' Log members unchanged.
            SetBooleanValue("AutoStartServerRequests", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartServerRequests_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartServerRequests") IsNot Nothing
        End Get
    End Property


    ''' <summary>
    ''' One of four keys sharing this suffix with the RunAsync, Lock and Log prefixes, all read with
    ''' a False fallback. The export and posting settings further down that share the prefix are
    ''' separate entries.
    ''' </summary>
    Public Shared Property AutoStartSAP() As Boolean
        Get
            Return GetBooleanValue("AutoStartSAP", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartSAP", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartSAP_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartSAP") IsNot Nothing
        End Get
    End Property


    ''' <summary>
    ''' The task suffix differs between key families. AutoStartGenerateReportsTask and
    ''' LockGenerateReportsTask end in Task, but RunAsyncGenerateReports and LogGenerateReports do
    ''' not. Each key is read exactly as spelled, so making the names uniform would stop existing
    ''' configuration entries from being read.
    ''' </summary>
    Public Shared Property AutoStartGenerateReportsTask() As Boolean
        Get
            ' Worked case for the spelling rule above: an entry keyed AutoStartGenerateReports,
            ' without Task, is never read. This getter still returns False, and
            ' AutoStartGenerateReportsTask_KeyExists returns False.
            Return GetBooleanValue("AutoStartGenerateReportsTask", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartGenerateReportsTask", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartGenerateReportsTask_KeyExists() As Boolean
        Get
            ' Looks only for the key ending in Task. A present AutoStartGenerateReports entry
            ' leaves this False.
            Return Provider.AppSettings("AutoStartGenerateReportsTask") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' The Rewards stem appears in five Boolean keys here: AutoStartRewards, RunAsyncRewards,
    ''' LockRewards, LogRewards and ProcessRewards. Each has its own entry and a False fallback.
    ''' </summary>
    Public Shared Property AutoStartRewards() As Boolean
        Get
            Return GetBooleanValue("AutoStartRewards", False)
        End Get
        Set(ByVal value As Boolean)
            ' Writing this entry has no effect on ProcessRewards, which is read from its own key.
            SetBooleanValue("AutoStartRewards", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartRewards_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartRewards") IsNot Nothing
        End Get
    End Property


    ''' <summary>
    ''' AutoStartScheduledReports, AutoStartReports and AutoStartGenerateReportsTask are three
    ''' distinct keys. Turning one on leaves the other two at their own values or fallbacks.
    ''' </summary>
    Public Shared Property AutoStartScheduledReports() As Boolean
        Get
            ' Falls back to False, as do RunAsyncScheduledReports, LockScheduledReports and
            ' LogScheduledReports.
            Return GetBooleanValue("AutoStartScheduledReports", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartScheduledReports", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartScheduledReports_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartScheduledReports") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Its RunAsync counterpart, RunAsyncReports, falls back to False, unlike
    ''' RunAsyncGenerateReports. With nothing configured, the Reports and GenerateReports families
    ''' therefore differ in their RunAsync member.
    ''' </summary>
    Public Shared Property AutoStartReports() As Boolean
        Get
            ' Reads only the AutoStartReports entry. An AutoStartScheduledReports entry is not
            ' consulted, even though the name contains Reports.
            Return GetBooleanValue("AutoStartReports", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartReports", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartReports_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartReports") IsNot Nothing
        End Get
    End Property


    ''' <summary>
    ''' The ActionDates family has AutoStart, RunAsync, Lock and Log members, and every member reads
    ''' False until entries are added.
    ''' </summary>
    Public Shared Property AutoStartActionDates() As Boolean
        Get
            Return GetBooleanValue("AutoStartActionDates", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartActionDates", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartActionDates_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartActionDates") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' StocktakeStyle further down is a String setting of its own, spelled with a lower-case t. It
    ''' is not part of this Boolean StockTake family and is not read here.
    ''' </summary>
    Public Shared Property AutoStartStockTake() As Boolean
        Get
            ' Falls back to False, as do RunAsyncStockTake, LockStockTake and LogStockTake.
            Return GetBooleanValue("AutoStartStockTake", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartStockTake", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartStockTake_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartStockTake") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' All four Maintenance keys, AutoStart, RunAsync, Lock and Log, fall back to False.
    ''' </summary>
    Public Shared Property AutoStartMaintenance() As Boolean
        Get
            Return GetBooleanValue("AutoStartMaintenance", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartMaintenance", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartMaintenance_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartMaintenance") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' All four AutoNotification keys fall back to False, and each is written and read under its
    ''' own literal.
    ''' </summary>
    Public Shared Property AutoStartAutoNotification() As Boolean
        Get
            Return GetBooleanValue("AutoStartAutoNotification", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartAutoNotification", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartAutoNotification_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartAutoNotification") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' AutoStartXSLT, RunAsyncXSLT, LockXSLT and LogXSLT form one set. RunAsyncXSLTExports,
    ''' LockXSLTExports and LogXSLTExports form another, and LogAutoXSLT is a separate key. None of
    ''' these properties reads another's entry.
    ''' </summary>
    Public Shared Property AutoStartXSLT() As Boolean
        Get
            ' Worked case for the summary above: setting AutoStartXSLT to False leaves
            ' RunAsyncXSLTExports reading True while its own entry is absent, because the two sets
            ' share no entry.
            Return GetBooleanValue("AutoStartXSLT", False)
        End Get
        Set(ByVal value As Boolean)
            ' Writes AutoStartXSLT only. RunAsyncXSLT, LockXSLT and LogXSLT keep their own values.
            SetBooleanValue("AutoStartXSLT", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartXSLT_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartXSLT") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' This key and its RunAsync, Lock and Log counterparts all fall back to False.
    ''' </summary>
    Public Shared Property AutoStartSyscoOrderAck() As Boolean
        Get
            Return GetBooleanValue("AutoStartSyscoOrderAck", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartSyscoOrderAck", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartSyscoOrderAck_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartSyscoOrderAck") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' ResyncSalesItems and ResyncGenericSalesItems differ only by the word Generic. Each has its
    ''' own four entries, so enabling one family leaves the other at False.
    ''' </summary>
    Public Shared Property AutoStartResyncSalesItems() As Boolean
        Get
            Return GetBooleanValue("AutoStartResyncSalesItems", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartResyncSalesItems", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartResyncSalesItems_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartResyncSalesItems") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Reads from the Generic entry only. An AutoStartResyncSalesItems entry does not reach this
    ''' getter.
    ''' </summary>
    Public Shared Property AutoStartResyncGenericSalesItems() As Boolean
        Get
            Return GetBooleanValue("AutoStartResyncGenericSalesItems", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartResyncGenericSalesItems", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartResyncGenericSalesItems_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartResyncGenericSalesItems") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' ClosingStock family: AutoStart, RunAsync, Lock and Log keys, all False when absent.
    ''' </summary>
    Public Shared Property AutoStartClosingStock() As Boolean
        Get
            Return GetBooleanValue("AutoStartClosingStock", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartClosingStock", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartClosingStock_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartClosingStock") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' CubeSecurity family: AutoStart, RunAsync, Lock and Log keys, all False when absent.
    ''' </summary>
    Public Shared Property AutoStartCubeSecurity() As Boolean
        Get
            Return GetBooleanValue("AutoStartCubeSecurity", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartCubeSecurity", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartCubeSecurity_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartCubeSecurity") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' A Boolean flag. The String setting further down whose name also ends in TradingDay is a
    ''' different entry with an empty fallback, and it is not consulted here.
    ''' </summary>
    Public Shared Property AutoStartTradingDay() As Boolean
        Get
            Return GetBooleanValue("AutoStartTradingDay", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartTradingDay", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartTradingDay_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartTradingDay") IsNot Nothing
        End Get
    End Property


    ''' <summary>
    ''' The Sales and Inventory keys with this stem form two families of four, AutoStart, RunAsync,
    ''' Lock and Log. Every member falls back to False.
    ''' </summary>
    Public Shared Property AutoStartJiwaSales() As Boolean
        Get
            Return GetBooleanValue("AutoStartJiwaSales", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartJiwaSales", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartJiwaSales_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartJiwaSales") IsNot Nothing
        End Get
    End Property


    Public Shared Property AutoStartJiwaInventory() As Boolean
        Get
            ' Read from the Inventory entry alone. The Sales key with the same stem does not
            ' affect it.
            Return GetBooleanValue("AutoStartJiwaInventory", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartJiwaInventory", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartJiwaInventory_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartJiwaInventory") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' AutoStartForecast falls back to False but LogForecast falls back to True. With neither entry
    ''' present, the forecast does not auto-start, yet LogForecast reads as enabled.
    ''' </summary>
    Public Shared Property AutoStartForecast() As Boolean
        Get
            Return GetBooleanValue("AutoStartForecast", False)
        End Get
        Set(ByVal value As Boolean)
            ' Writing this entry leaves ForecastTaskCount, an Integer setting with its own key and
            ' a fallback of 3, unchanged.
            SetBooleanValue("AutoStartForecast", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartForecast_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartForecast") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' AutoStartScheduledOrders and AutoStartScheduledOrdersPending are separate keys. Each getter
    ''' passes its whole literal as the key, so neither picks up the other's entry.
    ''' </summary>
    Public Shared Property AutoStartScheduledOrders() As Boolean
        Get
            Return GetBooleanValue("AutoStartScheduledOrders", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartScheduledOrders", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartScheduledOrders_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartScheduledOrders") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Worked case with nothing configured: this reads False, LogScheduledOrders reads True and
    ''' LogScheduledOrdersPending reads False.
    ''' </summary>
    Public Shared Property AutoStartScheduledOrdersPending() As Boolean
        Get
            Return GetBooleanValue("AutoStartScheduledOrdersPending", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartScheduledOrdersPending", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartScheduledOrdersPending_KeyExists() As Boolean
        Get
            ' An entry for AutoStartScheduledOrders alone does not make this True, because the
            ' Pending literal is looked up as a whole.
            Return Provider.AppSettings("AutoStartScheduledOrdersPending") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' The LabourProcess family mixes fallbacks. AutoStartLabourProcess, LockLabourProcess and
    ''' LogLabourProcess read False, while RunAsyncLabourProcess reads True.
    ''' </summary>
    Public Shared Property AutoStartLabourProcess() As Boolean
        Get
            Return GetBooleanValue("AutoStartLabourProcess", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartLabourProcess", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartLabourProcess_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartLabourProcess") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' The AutoOrders keys in this class are this one, falling back to False, and LogAutoOrders,
    ''' falling back to True.
    ''' </summary>
    Public Shared Property AutoStartAutoOrders() As Boolean
        Get
            Return GetBooleanValue("AutoStartAutoOrders", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartAutoOrders", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartAutoOrders_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartAutoOrders") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' AutoStartTransfers and LogTransfers use the plural form. Transfer and the PollingTransfer
    ''' keys are spelled differently and are read separately.
    ''' </summary>
    Public Shared Property AutoStartTransfers() As Boolean
        Get
            ' With nothing configured this reads False while LogTransfers reads True.
            Return GetBooleanValue("AutoStartTransfers", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartTransfers", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartTransfers_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartTransfers") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' RemoveUnusedItems family: the AutoStart, RunAsync and Lock members fall back to False, but
    ''' LogRemoveUnusedItems falls back to True.
    ''' </summary>
    Public Shared Property AutoStartRemoveUnusedItems() As Boolean
        Get
            Return GetBooleanValue("AutoStartRemoveUnusedItems", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartRemoveUnusedItems", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartRemoveUnusedItems_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartRemoveUnusedItems") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Its only counterpart here is LogAutoUpdateUPT, which falls back to True.
    ''' AutoStartAutoUpdateNewItemFlagForEntityItem shares the AutoStartAutoUpdate prefix but is an
    ''' unrelated entry.
    ''' </summary>
    Public Shared Property AutoStartAutoUpdateUPT() As Boolean
        Get
            Return GetBooleanValue("AutoStartAutoUpdateUPT", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartAutoUpdateUPT", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartAutoUpdateUPT_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartAutoUpdateUPT") IsNot Nothing
        End Get
    End Property


    ''' <summary>
    ''' Its Log counterpart falls back to True. SpeedOfServiceTimerFilePath and
    ''' SpeedOfServiceTimerFileMask further down are separate String entries with empty fallbacks.
    ''' </summary>
    Public Shared Property AutoStartSpeedOfServiceTimer() As Boolean
        Get
            Return GetBooleanValue("AutoStartSpeedOfServiceTimer", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartSpeedOfServiceTimer", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartSpeedOfServiceTimer_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartSpeedOfServiceTimer") IsNot Nothing
        End Get
    End Property


    ''' <summary>
    ''' The AutoStart key contains Task (AutoStartTaskLabourSchedulerConfirmedCheck) while the
    ''' matching log key does not (LogLabourSchedulerConfirmedCheck). Configuration entries must use
    ''' each spelling as written here.
    ''' </summary>
    Public Shared Property AutoStartTaskLabourSchedulerConfirmedCheck() As Boolean
        Get
            Return GetBooleanValue("AutoStartTaskLabourSchedulerConfirmedCheck", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartTaskLabourSchedulerConfirmedCheck", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartTaskLabourSchedulerConfirmedCheck_KeyExists() As Boolean
        Get
            ' Worked case: an entry keyed AutoStartLabourSchedulerConfirmedCheck, without Task, is
            ' not found here. This returns False, and the getter above falls back to False.
            Return Provider.AppSettings("AutoStartTaskLabourSchedulerConfirmedCheck") IsNot Nothing
        End Get
    End Property


    ''' <summary>
    ''' The PricingTemplates keys in this class are this one and RunAsyncPricingTemplates, both
    ''' falling back to False.
    ''' </summary>
    Public Shared Property AutoStartPricingTemplates() As Boolean
        Get
            Return GetBooleanValue("AutoStartPricingTemplates", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartPricingTemplates", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartPricingTemplates_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartPricingTemplates") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Read with a True fallback, unlike RunAsyncReports, which is a different key with a False
    ''' fallback. RunAsyncXSLTExports, RunAsyncDataImports and RunAsyncLabourProcess also use True.
    ''' For these four, leaving the key out does not give False.
    ''' </summary>
    Public Shared Property RunAsyncGenerateReports() As Boolean
        Get
            Return GetBooleanValue("RunAsyncGenerateReports", True)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncGenerateReports", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncGenerateReports_KeyExists() As Boolean
        Get
            ' Because the getter falls back to True, an absent entry and an entry of True both
            ' read True. This check returns False in the first case and True in the second.
            Return Provider.AppSettings("RunAsyncGenerateReports") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Falls back to False even though LogForecast falls back to True.
    ''' </summary>
    Public Shared Property RunAsyncForecast() As Boolean
        Get
            Return GetBooleanValue("RunAsyncForecast", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncForecast", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncForecast_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("RunAsyncForecast") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' RunAsyncRewards falls back to False, like the other four Rewards keys.
    ''' </summary>
    Public Shared Property RunAsyncRewards() As Boolean
        Get
            Return GetBooleanValue("RunAsyncRewards", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncRewards", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncRewards_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("RunAsyncRewards") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Separate from RunAsyncReports and RunAsyncGenerateReports. Only the GenerateReports member
    ''' of the three falls back to True.
    ''' </summary>
    Public Shared Property RunAsyncScheduledReports() As Boolean
        Get
            Return GetBooleanValue("RunAsyncScheduledReports", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncScheduledReports", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncScheduledReports_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("RunAsyncScheduledReports") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' With no Polling entries, RunAsyncPolling reads False and LockPolling reads True.
    ''' </summary>
    Public Shared Property RunAsyncPolling() As Boolean
        Get
            Return GetBooleanValue("RunAsyncPolling", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncPolling", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncPolling_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("RunAsyncPolling") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Same pattern as RunAsyncPolling: False here when absent, True for LockPollingTransfer.
    ''' </summary>
    Public Shared Property RunAsyncPollingTransfer() As Boolean
        Get
            Return GetBooleanValue("RunAsyncPollingTransfer", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncPollingTransfer", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncPollingTransfer_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("RunAsyncPollingTransfer") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' RunAsyncServerRequests falls back to False. The setter below writes only this entry.
    ''' </summary>
    Public Shared Property RunAsyncServerRequests() As Boolean
        Get
            Return GetBooleanValue("RunAsyncServerRequests", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncServerRequests", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncServerRequests_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("RunAsyncServerRequests") IsNot Nothing
        End Get
    End Property

    Public Shared Property RunAsyncSAP() As Boolean
        Get
            Return GetBooleanValue("RunAsyncSAP", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncSAP", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncSAP_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("RunAsyncSAP") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Worked case with nothing configured: RunAsyncReports reads False while
    ''' RunAsyncGenerateReports reads True.
    ''' </summary>
    Public Shared Property RunAsyncReports() As Boolean
        Get
            Return GetBooleanValue("RunAsyncReports", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncReports", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncReports_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("RunAsyncReports") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' RunAsyncActionDates falls back to False, like the rest of its family.
    ''' </summary>
    Public Shared Property RunAsyncActionDates() As Boolean
        Get
            Return GetBooleanValue("RunAsyncActionDates", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncActionDates", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncActionDates_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("RunAsyncActionDates") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' RunAsyncExceptions falls back to False. AutoStartExceptions, LockExceptions and
    ''' LogExceptions are read from their own entries.
    ''' </summary>
    Public Shared Property RunAsyncExceptions() As Boolean
        Get
            Return GetBooleanValue("RunAsyncExceptions", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncExceptions", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncExceptions_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("RunAsyncExceptions") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' RunAsyncStockTake falls back to False.
    ''' </summary>
    Public Shared Property RunAsyncStockTake() As Boolean
        Get
            Return GetBooleanValue("RunAsyncStockTake", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncStockTake", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncStockTake_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("RunAsyncStockTake") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' RunAsyncMaintenance falls back to False.
    ''' </summary>
    Public Shared Property RunAsyncMaintenance() As Boolean
        Get
            Return GetBooleanValue("RunAsyncMaintenance", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncMaintenance", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncMaintenance_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("RunAsyncMaintenance") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' RunAsyncAutoNotification falls back to False.
    ''' </summary>
    Public Shared Property RunAsyncAutoNotification() As Boolean
        Get
            Return GetBooleanValue("RunAsyncAutoNotification", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncAutoNotification", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncAutoNotification_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("RunAsyncAutoNotification") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' RunAsyncXSLT falls back to False while RunAsyncXSLTExports falls back to True, so with
    ''' neither entry set the two return different values.
    ''' </summary>
    Public Shared Property RunAsyncXSLT() As Boolean
        Get
            Return GetBooleanValue("RunAsyncXSLT", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncXSLT", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncXSLT_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("RunAsyncXSLT") IsNot Nothing
        End Get
    End Property


    Public Shared Property RunAsyncSyscoOrderAck() As Boolean
        Get
            Return GetBooleanValue("RunAsyncSyscoOrderAck", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncSyscoOrderAck", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncSyscoOrderAck_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("RunAsyncSyscoOrderAck") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Reads the plain ResyncSalesItems entry. The Generic variant below has its own key.
    ''' </summary>
    Public Shared Property RunAsyncResyncSalesItems() As Boolean
        Get
            Return GetBooleanValue("RunAsyncResyncSalesItems", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncResyncSalesItems", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncResyncSalesItems_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("RunAsyncResyncSalesItems") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Read under the Generic literal. Setting RunAsyncResyncSalesItems does not change it.
    ''' </summary>
    Public Shared Property RunAsyncResyncGenericSalesItems() As Boolean
        Get
            Return GetBooleanValue("RunAsyncResyncGenericSalesItems", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncResyncGenericSalesItems", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncResyncGenericSalesItems_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("RunAsyncResyncGenericSalesItems") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' RunAsyncClosingStock falls back to False.
    ''' </summary>
    Public Shared Property RunAsyncClosingStock() As Boolean
        Get
            Return GetBooleanValue("RunAsyncClosingStock", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncClosingStock", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncClosingStock_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("RunAsyncClosingStock") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' RunAsyncCubeSecurity falls back to False.
    ''' </summary>
    Public Shared Property RunAsyncCubeSecurity() As Boolean
        Get
            Return GetBooleanValue("RunAsyncCubeSecurity", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncCubeSecurity", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncCubeSecurity_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("RunAsyncCubeSecurity") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' RunAsyncTradingDay falls back to False.
    ''' </summary>
    Public Shared Property RunAsyncTradingDay() As Boolean
        Get
            Return GetBooleanValue("RunAsyncTradingDay", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncTradingDay", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncTradingDay_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("RunAsyncTradingDay") IsNot Nothing
        End Get
    End Property

    Public Shared Property RunAsyncJiwaSales() As Boolean
        Get
            Return GetBooleanValue("RunAsyncJiwaSales", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncJiwaSales", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncJiwaSales_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("RunAsyncJiwaSales") IsNot Nothing
        End Get
    End Property

    Public Shared Property RunAsyncJiwaInventory() As Boolean
        Get
            Return GetBooleanValue("RunAsyncJiwaInventory", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncJiwaInventory", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncJiwaInventory_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("RunAsyncJiwaInventory") IsNot Nothing
        End Get
    End Property


    ''' <summary>
    ''' A separate entry from RunAsyncXSLT. LockXSLTExports and LogXSLTExports in the same set fall
    ''' back to False.
    ''' </summary>
    Public Shared Property RunAsyncXSLTExports() As Boolean
        Get
            Return GetBooleanValue("RunAsyncXSLTExports", True)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncXSLTExports", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncXSLTExports_KeyExists() As Boolean
        Get
            ' With no entry, RunAsyncXSLTExports reads True and this reads False. An entry holding
            ' False makes the getter read False and this read True.
            Return Provider.AppSettings("RunAsyncXSLTExports") IsNot Nothing
        End Get
    End Property


    ''' <summary>
    ''' DataImports set: RunAsyncDataImports falls back to True, while LockDataImports and
    ''' LogDataImports fall back to False. DataImportMappedImportTypes further down is a String
    ''' entry and is not read here.
    ''' </summary>
    Public Shared Property RunAsyncDataImports() As Boolean
        Get
            Return GetBooleanValue("RunAsyncDataImports", True)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncDataImports", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncDataImports_KeyExists() As Boolean
        Get
            ' Since the getter defaults to True, this is the only way to see whether an entry set
            ' RunAsyncDataImports explicitly.
            Return Provider.AppSettings("RunAsyncDataImports") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' With nothing configured, RunAsyncLabourProcess reads True while AutoStartLabourProcess reads
    ''' False.
    ''' </summary>
    Public Shared Property RunAsyncLabourProcess() As Boolean
        Get
            Return GetBooleanValue("RunAsyncLabourProcess", True)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncLabourProcess", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncLabourProcess_KeyExists() As Boolean
        Get
            ' Worked case: with no entry this returns False while RunAsyncLabourProcess returns
            ' True.
            Return Provider.AppSettings("RunAsyncLabourProcess") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' RunAsyncRemoveUnusedItems falls back to False, while LogRemoveUnusedItems falls back to
    ''' True.
    ''' </summary>
    Public Shared Property RunAsyncRemoveUnusedItems() As Boolean
        Get
            Return GetBooleanValue("RunAsyncRemoveUnusedItems", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncRemoveUnusedItems", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncRemoveUnusedItems_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("RunAsyncRemoveUnusedItems") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' RunAsyncPricingTemplates falls back to False, the same as AutoStartPricingTemplates.
    ''' </summary>
    Public Shared Property RunAsyncPricingTemplates() As Boolean
        Get
            Return GetBooleanValue("RunAsyncPricingTemplates", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("RunAsyncPricingTemplates", value)
        End Set
    End Property

    Public Shared ReadOnly Property RunAsyncPricingTemplates_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("RunAsyncPricingTemplates") IsNot Nothing
        End Get
    End Property


    ''' <summary>
    ''' LockScheduledReports falls back to False. LockReports and LockGenerateReportsTask are
    ''' distinct entries.
    ''' </summary>
    Public Shared Property LockScheduledReports() As Boolean
        Get
            Return GetBooleanValue("LockScheduledReports", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockScheduledReports", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockScheduledReports_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockScheduledReports") IsNot Nothing
        End Get
    End Property


    ''' <summary>
    ''' Spelled with Task like AutoStartGenerateReportsTask, while RunAsyncGenerateReports and
    ''' LogGenerateReports are not. An entry named LockGenerateReports is never read here.
    ''' </summary>
    Public Shared Property LockGenerateReportsTask() As Boolean
        Get
            Return GetBooleanValue("LockGenerateReportsTask", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockGenerateReportsTask", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockGenerateReportsTask_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockGenerateReportsTask") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' LockXSLTExports falls back to False, unlike RunAsyncXSLTExports, which falls back to True.
    ''' </summary>
    Public Shared Property LockXSLTExports() As Boolean
        Get
            Return GetBooleanValue("LockXSLTExports", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockXSLTExports", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockXSLTExports_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockXSLTExports") IsNot Nothing
        End Get
    End Property


    ''' <summary>
    ''' LockDataImports falls back to False.
    ''' </summary>
    Public Shared Property LockDataImports() As Boolean
        Get
            Return GetBooleanValue("LockDataImports", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockDataImports", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockDataImports_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockDataImports") IsNot Nothing
        End Get
    End Property


    ''' <summary>
    ''' LockForecast falls back to False.
    ''' </summary>
    Public Shared Property LockForecast() As Boolean
        Get
            Return GetBooleanValue("LockForecast", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockForecast", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockForecast_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockForecast") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' LockRewards falls back to False.
    ''' </summary>
    Public Shared Property LockRewards() As Boolean
        Get
            Return GetBooleanValue("LockRewards", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockRewards", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockRewards_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockRewards") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Unlike the Lock flags around it, this is a String holding a path, with an empty fallback.
    ''' </summary>
    Public Shared Property LockFilePath() As String
        Get
            ' Worked case: with neither entry set, LockFilePath returns an empty string while
            ' LogFilePath returns "Log". The literals differ only by Lock and Log, so the two must
            ' not be confused.
            Return GetStringValue("LockFilePath", "")
        End Get
        Set(ByVal value As String)
            ' The String is stored as given. An empty or relative path is not rejected here.
            SetStringValue("LockFilePath", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockFilePath_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockFilePath") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' LockPolling and LockPollingTransfer are the only Lock keys read with a True fallback. Every
    ''' other Lock key falls back to False.
    ''' </summary>
    Public Shared Property LockPolling() As Boolean
        Get
            Return GetBooleanValue("LockPolling", True)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockPolling", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockPolling_KeyExists() As Boolean
        Get
            ' Worked case: with no entry, LockPolling reads True and this reads False. An entry
            ' holding False makes the getter read False and this read True.
            Return Provider.AppSettings("LockPolling") IsNot Nothing
        End Get
    End Property

    Public Shared Property LockPollingTransfer() As Boolean
        Get
            ' Same True fallback as LockPolling but from its own entry, so setting LockPolling to
            ' False leaves this reading True.
            Return GetBooleanValue("LockPollingTransfer", True)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockPollingTransfer", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockPollingTransfer_KeyExists() As Boolean
        Get
            ' With no entry this returns False while LockPollingTransfer reads True.
            Return Provider.AppSettings("LockPollingTransfer") IsNot Nothing
        End Get
    End Property

    Public Shared Property LockServerRequests() As Boolean
        Get
            ' LockServerRequests falls back to False, unlike the Lock keys of the two Polling
            ' families.
            Return GetBooleanValue("LockServerRequests", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockServerRequests", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockServerRequests_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockServerRequests") IsNot Nothing
        End Get
    End Property

    Public Shared Property LockSAP() As Boolean
        Get
            Return GetBooleanValue("LockSAP", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockSAP", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockSAP_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockSAP") IsNot Nothing
        End Get
    End Property

    Public Shared Property LockReports() As Boolean
        Get
            ' LockReports falls back to False.
            Return GetBooleanValue("LockReports", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockReports", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockReports_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockReports") IsNot Nothing
        End Get
    End Property

    Public Shared Property LockActionDates() As Boolean
        Get
            ' LockActionDates falls back to False.
            Return GetBooleanValue("LockActionDates", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockActionDates", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockActionDates_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockActionDates") IsNot Nothing
        End Get
    End Property

    Public Shared Property LockExceptions() As Boolean
        Get
            ' LockExceptions falls back to False.
            Return GetBooleanValue("LockExceptions", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockExceptions", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockExceptions_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockExceptions") IsNot Nothing
        End Get
    End Property

    Public Shared Property LockStockTake() As Boolean
        Get
            ' LockStockTake falls back to False.
            Return GetBooleanValue("LockStockTake", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockStockTake", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockStockTake_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockStockTake") IsNot Nothing
        End Get
    End Property

    Public Shared Property LockMaintenance() As Boolean
        Get
            ' LockMaintenance falls back to False.
            Return GetBooleanValue("LockMaintenance", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockMaintenance", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockMaintenance_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockMaintenance") IsNot Nothing
        End Get
    End Property

    Public Shared Property LockAutoNotification() As Boolean
        Get
            ' LockAutoNotification falls back to False.
            Return GetBooleanValue("LockAutoNotification", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockAutoNotification", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockAutoNotification_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockAutoNotification") IsNot Nothing
        End Get
    End Property

    Public Shared Property LockXSLT() As Boolean
        Get
            ' LockXSLT falls back to False. LockXSLTExports is a different entry.
            Return GetBooleanValue("LockXSLT", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockXSLT", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockXSLT_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockXSLT") IsNot Nothing
        End Get
    End Property

    Public Shared Property LockSyscoOrderAck() As Boolean
        Get
            Return GetBooleanValue("LockSyscoOrderAck", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockSyscoOrderAck", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockSyscoOrderAck_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockSyscoOrderAck") IsNot Nothing
        End Get
    End Property

    Public Shared Property LockResyncSalesItems() As Boolean
        Get
            ' Reads only the plain Resync entry. LockResyncGenericSalesItems below is separate.
            Return GetBooleanValue("LockResyncSalesItems", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockResyncSalesItems", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockResyncSalesItems_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockResyncSalesItems") IsNot Nothing
        End Get
    End Property


    Public Shared Property LockResyncGenericSalesItems() As Boolean
        Get
            Return GetBooleanValue("LockResyncGenericSalesItems", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockResyncGenericSalesItems", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockResyncGenericSalesItems_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockResyncGenericSalesItems") IsNot Nothing
        End Get
    End Property

    Public Shared Property LockClosingStock() As Boolean
        Get
            ' LockClosingStock falls back to False.
            Return GetBooleanValue("LockClosingStock", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockClosingStock", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockClosingStock_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockClosingStock") IsNot Nothing
        End Get
    End Property


    Public Shared Property LockCubeSecurity() As Boolean
        Get
            ' LockCubeSecurity falls back to False.
            Return GetBooleanValue("LockCubeSecurity", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockCubeSecurity", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockCubeSecurity_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockCubeSecurity") IsNot Nothing
        End Get
    End Property


    Public Shared Property LockTradingDay() As Boolean
        Get
            ' LockTradingDay falls back to False.
            Return GetBooleanValue("LockTradingDay", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockTradingDay", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockTradingDay_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockTradingDay") IsNot Nothing
        End Get
    End Property


    Public Shared Property LockJiwaSales() As Boolean
        Get
            Return GetBooleanValue("LockJiwaSales", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockJiwaSales", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockJiwaSales_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockJiwaSales") IsNot Nothing
        End Get
    End Property

    Public Shared Property LockJiwaInventory() As Boolean
        Get
            Return GetBooleanValue("LockJiwaInventory", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockJiwaInventory", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockJiwaInventory_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockJiwaInventory") IsNot Nothing
        End Get
    End Property


    Public Shared Property LockLabourProcess() As Boolean
        Get
            ' LockLabourProcess falls back to False, while RunAsyncLabourProcess falls back to
            ' True.
            Return GetBooleanValue("LockLabourProcess", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockLabourProcess", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockLabourProcess_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockLabourProcess") IsNot Nothing
        End Get
    End Property


    Public Shared Property LockRemoveUnusedItems() As Boolean
        Get
            ' LockRemoveUnusedItems falls back to False, while LogRemoveUnusedItems falls back to
            ' True.
            Return GetBooleanValue("LockRemoveUnusedItems", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LockRemoveUnusedItems", value)
        End Set
    End Property

    Public Shared ReadOnly Property LockRemoveUnusedItems_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LockRemoveUnusedItems") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogDataImports() As Boolean
        Get
            ' LogDataImports falls back to False, while RunAsyncDataImports in the same set falls
            ' back to True.
            Return GetBooleanValue("LogDataImports", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogDataImports", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogDataImports_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogDataImports") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogXSLTExports() As Boolean
        Get
            ' LogXSLTExports falls back to False.
            Return GetBooleanValue("LogXSLTExports", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogXSLTExports", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogXSLTExports_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogXSLTExports") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogAutoXSLT() As Boolean
        Get
            ' Worked case: setting LogXSLT to True leaves this reading False while its own entry
            ' is absent.
            Return GetBooleanValue("LogAutoXSLT", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogAutoXSLT", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogAutoXSLT_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogAutoXSLT") IsNot Nothing
        End Get
    End Property


    Public Shared Property LogRewards() As Boolean
        Get
            ' LogRewards falls back to False.
            Return GetBooleanValue("LogRewards", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogRewards", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogRewards_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogRewards") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogScheduledReports() As Boolean
        Get
            ' LogScheduledReports falls back to False.
            Return GetBooleanValue("LogScheduledReports", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogScheduledReports", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogScheduledReports_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogScheduledReports") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogGenerateReports() As Boolean
        Get
            ' Worked case: an entry keyed LogGenerateReportsTask is not read here, so this stays
            ' False unless LogGenerateReports itself is set.
            Return GetBooleanValue("LogGenerateReports", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogGenerateReports", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogGenerateReports_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogGenerateReports") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogPolling() As Boolean
        Get
            ' LogPolling and LockPolling differ only by Log and Lock yet have opposite fallbacks,
            ' False here and True there.
            Return GetBooleanValue("LogPolling", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogPolling", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogPolling_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogPolling") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogPollingTransfer() As Boolean
        Get
            ' Falls back to False, the opposite of LockPollingTransfer, whose literal differs by
            ' Log and Lock.
            Return GetBooleanValue("LogPollingTransfer", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogPollingTransfer", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogPollingTransfer_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogPollingTransfer") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogServerRequests() As Boolean
        Get
            ' LogServerRequests falls back to False.
            Return GetBooleanValue("LogServerRequests", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogServerRequests", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogServerRequests_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogServerRequests") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogSAP() As Boolean
        Get
            Return GetBooleanValue("LogSAP", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogSAP", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogSAP_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogSAP") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogReports() As Boolean
        Get
            ' LogReports falls back to False.
            Return GetBooleanValue("LogReports", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogReports", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogReports_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogReports") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogActionDates() As Boolean
        Get
            ' LogActionDates falls back to False.
            Return GetBooleanValue("LogActionDates", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogActionDates", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogActionDates_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogActionDates") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogExceptions() As Boolean
        Get
            ' LogExceptions falls back to False.
            Return GetBooleanValue("LogExceptions", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogExceptions", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogExceptions_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogExceptions") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogStockTake() As Boolean
        Get
            ' LogStockTake falls back to False.
            Return GetBooleanValue("LogStockTake", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogStockTake", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogStockTake_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogStockTake") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogMaintenance() As Boolean
        Get
            ' LogMaintenance falls back to False.
            Return GetBooleanValue("LogMaintenance", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogMaintenance", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogMaintenance_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogMaintenance") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogAutoNotification() As Boolean
        Get
            ' LogAutoNotification falls back to False.
            Return GetBooleanValue("LogAutoNotification", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogAutoNotification", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogAutoNotification_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogAutoNotification") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogXSLT() As Boolean
        Get
            ' LogXSLT is the Log member of the AutoStartXSLT set and falls back to False.
            Return GetBooleanValue("LogXSLT", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogXSLT", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogXSLT_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogXSLT") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogSyscoOrderAck() As Boolean
        Get
            Return GetBooleanValue("LogSyscoOrderAck", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogSyscoOrderAck", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogSyscoOrderAck_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogSyscoOrderAck") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogResyncSalesItems() As Boolean
        Get
            ' Reads the plain Resync entry. The Generic variant below has its own key.
            Return GetBooleanValue("LogResyncSalesItems", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogResyncSalesItems", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogResyncSalesItems_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogResyncSalesItems") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogResyncGenericSalesItems() As Boolean
        Get
            Return GetBooleanValue("LogResyncGenericSalesItems", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogResyncGenericSalesItems", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogResyncGenericSalesItems_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogResyncGenericSalesItems") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogClosingStock() As Boolean
        Get
            ' LogClosingStock falls back to False.
            Return GetBooleanValue("LogClosingStock", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogClosingStock", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogClosingStock_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogClosingStock") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogCubeSecurity() As Boolean
        Get
            ' LogCubeSecurity falls back to False.
            Return GetBooleanValue("LogCubeSecurity", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogCubeSecurity", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogCubeSecurity_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogCubeSecurity") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogTradingDay() As Boolean
        Get
            ' LogTradingDay falls back to False.
            Return GetBooleanValue("LogTradingDay", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogTradingDay", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogTradingDay_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogTradingDay") IsNot Nothing
        End Get
    End Property


    Public Shared Property LogJiwaSales() As Boolean
        Get
            Return GetBooleanValue("LogJiwaSales", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogJiwaSales", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogJiwaSales_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogJiwaSales") IsNot Nothing
        End Get
    End Property


    Public Shared Property LogJiwaInventory() As Boolean
        Get
            Return GetBooleanValue("LogJiwaInventory", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogJiwaInventory", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogJiwaInventory_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogJiwaInventory") IsNot Nothing
        End Get
    End Property


    ' ----- Logging for Forecast and Auto Orders default to TRUE
    Public Shared Property LogForecast() As Boolean
        Get
            ' LogForecast shares its True fallback with LogScheduledOrders, LogAutoOrders,
            ' LogTransfers, LogRemoveUnusedItems, LogAutoUpdateUPT, LogSpeedOfServiceTimer and
            ' LogLabourSchedulerConfirmedCheck. Every Log key above this block falls back to
            ' False.
            Return GetBooleanValue("LogForecast", True)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogForecast", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogForecast_KeyExists() As Boolean
        Get
            ' With no entry, LogForecast reads True and this reads False.
            Return Provider.AppSettings("LogForecast") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogScheduledOrders() As Boolean
        Get
            ' Falls back to True, while the Pending variant below falls back to False.
            Return GetBooleanValue("LogScheduledOrders", True)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogScheduledOrders", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogScheduledOrders_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogScheduledOrders") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogScheduledOrdersPending() As Boolean
        Get
            ' Read with False, unlike LogScheduledOrders and the other Log keys around it, which
            ' use True.
            Return GetBooleanValue("LogScheduledOrdersPending", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogScheduledOrdersPending", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogScheduledOrdersPending_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogScheduledOrdersPending") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogLabourProcess() As Boolean
        Get
            ' Falls back to False, though it sits among True-fallback Log keys. With nothing
            ' configured, RunAsyncLabourProcess reads True and this reads False.
            Return GetBooleanValue("LogLabourProcess", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogLabourProcess", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogLabourProcess_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogLabourProcess") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogAutoOrders() As Boolean
        Get
            ' LogAutoOrders falls back to True, while AutoStartAutoOrders falls back to False.
            Return GetBooleanValue("LogAutoOrders", True)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogAutoOrders", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogAutoOrders_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogAutoOrders") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogTransfers() As Boolean
        Get
            ' LogTransfers falls back to True. The singular Transfer key is read separately and
            ' falls back to False.
            Return GetBooleanValue("LogTransfers", True)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogTransfers", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogTransfers_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogTransfers") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogRemoveUnusedItems() As Boolean
        Get
            ' LogRemoveUnusedItems falls back to True, the only member of its family that does.
            Return GetBooleanValue("LogRemoveUnusedItems", True)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogRemoveUnusedItems", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogRemoveUnusedItems_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogRemoveUnusedItems") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogAutoUpdateUPT() As Boolean
        Get
            ' LogAutoUpdateUPT falls back to True, while AutoStartAutoUpdateUPT falls back to
            ' False.
            Return GetBooleanValue("LogAutoUpdateUPT", True)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogAutoUpdateUPT", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogAutoUpdateUPT_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogAutoUpdateUPT") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogSpeedOfServiceTimer() As Boolean
        Get
            ' LogSpeedOfServiceTimer falls back to True, while AutoStartSpeedOfServiceTimer falls
            ' back to False.
            Return GetBooleanValue("LogSpeedOfServiceTimer", True)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogSpeedOfServiceTimer", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogSpeedOfServiceTimer_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogSpeedOfServiceTimer") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogLabourSchedulerConfirmedCheck() As Boolean
        Get
            ' Spelled without Task, unlike AutoStartTaskLabourSchedulerConfirmedCheck. It falls
            ' back to True, while that key falls back to False.
            Return GetBooleanValue("LogLabourSchedulerConfirmedCheck", True)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogLabourSchedulerConfirmedCheck", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogLabourSchedulerConfirmedCheck_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogLabourSchedulerConfirmedCheck") IsNot Nothing
        End Get
    End Property

    ' Enables Cross-Thread NHibernate session caching
    Public Shared Property NHibernateSessionLifeCyclePerRequest() As Boolean
        Get
            ' The fallback is True, so this reads as enabled unless the configuration holds an
            ' entry that says otherwise.
            Return GetBooleanValue("NHibernateSessionLifeCyclePerRequest", True)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("NHibernateSessionLifeCyclePerRequest", value)
        End Set
    End Property

    Public Shared ReadOnly Property NHibernateSessionLifeCyclePerRequest_KeyExists() As Boolean
        Get
            ' With no entry the getter reads True and this reads False, so only this check reveals
            ' whether the value was configured.
            Return Provider.AppSettings("NHibernateSessionLifeCyclePerRequest") IsNot Nothing
        End Get
    End Property

    Public Shared Property Translate() As Boolean
        Get
            ' Translate falls back to False.
            Return GetBooleanValue("Translate", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("Translate", value)
        End Set
    End Property

    Public Shared ReadOnly Property Translate_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("Translate") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Transfer is its own key, distinct from AutoStartTransfers, LogTransfers and the
    ''' PollingTransfer keys.
    ''' </summary>
    Public Shared Property Transfer() As Boolean
        Get
            Return GetBooleanValue("Transfer", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("Transfer", value)
        End Set
    End Property

    Public Shared ReadOnly Property Transfer_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("Transfer") IsNot Nothing
        End Get
    End Property

    Public Shared Property Archive() As Boolean
        Get
            ' Archive falls back to False.
            Return GetBooleanValue("Archive", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("Archive", value)
        End Set
    End Property

    Public Shared ReadOnly Property Archive_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("Archive") IsNot Nothing
        End Get
    End Property

    Public Shared Property UpdateItem() As Boolean
        Get
            ' UpdateItem falls back to False.
            Return GetBooleanValue("UpdateItem", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("UpdateItem", value)
        End Set
    End Property

    Public Shared ReadOnly Property UpdateItem_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("UpdateItem") IsNot Nothing
        End Get
    End Property

    Public Shared Property CheckForDupes() As Integer
        Get
            ' Held as Integer, not Boolean, with 0 as the fallback. This class does not restrict
            ' the value to any set of numbers.
            Return GetIntegerValue("CheckForDupes", 0)
        End Get
        Set(ByVal value As Integer)
            SetIntegerValue("CheckForDupes", value)
        End Set
    End Property

    Public Shared ReadOnly Property CheckForDupes_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("CheckForDupes") IsNot Nothing
        End Get
    End Property

    Public Shared Property ProcessRewards() As Boolean
        Get
            ' ProcessRewards is a separate key from AutoStartRewards, RunAsyncRewards, LockRewards
            ' and LogRewards, and none of those reads it.
            Return GetBooleanValue("ProcessRewards", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("ProcessRewards", value)
        End Set
    End Property

    Public Shared ReadOnly Property ProcessRewards_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("ProcessRewards") IsNot Nothing
        End Get
    End Property

    Public Shared Property BelowNormalPriority() As Boolean
        Get
            ' BelowNormalPriority falls back to False. Reading it does not change anything about
            ' the running process.
            Return GetBooleanValue("BelowNormalPriority", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("BelowNormalPriority", value)
        End Set
    End Property

    Public Shared ReadOnly Property BelowNormalPriority_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("BelowNormalPriority") IsNot Nothing
        End Get
    End Property

    Public Shared Property MaxPollingFiles() As Integer
        Get
            ' Fallback is 50. The value is an Integer with no clamp in this class.
            Return GetIntegerValue("MaxPollingFiles", 50)
        End Get
        Set(ByVal value As Integer)
            SetIntegerValue("MaxPollingFiles", value)
        End Set
    End Property

    Public Shared ReadOnly Property MaxPollingFiles_KeyExists() As Boolean
        Get
            ' With no entry MaxPollingFiles reads 50 and this reads False.
            Return Provider.AppSettings("MaxPollingFiles") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' The Suspend flag is read independently of SuspendStartTime and SuspendEndTime. This class
    ''' does not link the flag to the two times.
    ''' </summary>
    Public Shared Property Suspend() As Boolean
        Get
            ' Worked case with nothing configured: Suspend reads False while SuspendStartTime and
            ' SuspendEndTime read empty strings.
            Return GetBooleanValue("Suspend", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("Suspend", value)
        End Set
    End Property

    Public Shared ReadOnly Property Suspend_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("Suspend") IsNot Nothing
        End Get
    End Property

    Public Shared Property SuspendStartTime() As String
        Get
            ' Times are held as plain strings. This class neither parses them nor checks that the
            ' start comes before SuspendEndTime.
            Return GetStringValue("SuspendStartTime", "")
        End Get
        Set(ByVal value As String)
            SetStringValue("SuspendStartTime", value)
        End Set
    End Property

    Public Shared ReadOnly Property SuspendStartTime_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("SuspendStartTime") IsNot Nothing
        End Get
    End Property

    Public Shared Property SuspendEndTime() As String
        Get
            ' Empty fallback, held as plain text like SuspendStartTime.
            Return GetStringValue("SuspendEndTime", "")
        End Get
        Set(ByVal value As String)
            SetStringValue("SuspendEndTime", value)
        End Set
    End Property

    Public Shared ReadOnly Property SuspendEndTime_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("SuspendEndTime") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' AutoCloseWeeks and AutoDeletePolledData both use a True fallback, so only an entry in the
    ''' configuration can make either one read False.
    ''' </summary>
    Public Shared Property AutoCloseWeeks() As Boolean
        Get
            Return GetBooleanValue("AutoCloseWeeks", True)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoCloseWeeks", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoCloseWeeks_KeyExists() As Boolean
        Get
            ' Worked case: with no entry, AutoCloseWeeks reads True and this reads False. An entry
            ' holding False makes the getter read False and this read True.
            Return Provider.AppSettings("AutoCloseWeeks") IsNot Nothing
        End Get
    End Property

    Public Shared Property AutoCloseWeeks_NumWeeksAgo() As Integer
        Get
            ' A week count held as Integer with a fallback of 6. The setter passes any Integer
            ' through, including zero or negative numbers, and this class applies no range check.
            Return GetIntegerValue("AutoCloseWeeks_NumWeeksAgo", 6)
        End Get
        Set(ByVal value As Integer)
            SetIntegerValue("AutoCloseWeeks_NumWeeksAgo", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoCloseWeeks_NumWeeksAgo_KeyExists() As Boolean
        Get
            ' With no entry the week count reads 6 and this reads False.
            Return Provider.AppSettings("AutoCloseWeeks_NumWeeksAgo") IsNot Nothing
        End Get
    End Property


    Public Shared Property AutoDeletePolledData() As Boolean
        Get
            ' With nothing configured this reads True, AutoDeletePolledData_NumWeeksAgoToLeave
            ' reads 2 and AutoDeletePolledData_MaxRecordsToDelete reads 100000, each from its own
            ' key.
            Return GetBooleanValue("AutoDeletePolledData", True)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoDeletePolledData", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoDeletePolledData_KeyExists() As Boolean
        Get
            ' Since the getter defaults to True, only this check shows whether deletion was
            ' enabled by an entry.
            Return Provider.AppSettings("AutoDeletePolledData") IsNot Nothing
        End Get
    End Property

    Public Shared Property AutoDeletePolledData_NumWeeksAgoToLeave() As Integer
        Get
            ' Fallback is 2 and the value is unchecked like the one above. It is a separate key
            ' from AutoCloseWeeks_NumWeeksAgo, so changing one does not move the other.
            Return GetIntegerValue("AutoDeletePolledData_NumWeeksAgoToLeave", 2)
        End Get
        Set(ByVal value As Integer)
            SetIntegerValue("AutoDeletePolledData_NumWeeksAgoToLeave", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoDeletePolledData_NumWeeksAgoToLeave_KeyExists() As Boolean
        Get
            ' With no entry the getter reads 2 and this reads False.
            Return Provider.AppSettings("AutoDeletePolledData_NumWeeksAgoToLeave") IsNot Nothing
        End Get
    End Property

    ' Number of records deleted in a single SQL delete statement
    Public Shared Property AutoDeletePolledData_MaxRecordsToDelete() As Integer
        Get
            ' Fallback is 100000. As an Integer, the largest value it can hold is 2,147,483,647.
            ' No lower bound is enforced here, so zero or negative values pass through as given.
            Return GetIntegerValue("AutoDeletePolledData_MaxRecordsToDelete", 100000)
        End Get
        Set(ByVal value As Integer)
            SetIntegerValue("AutoDeletePolledData_MaxRecordsToDelete", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoDeletePolledData_MaxRecordsToDelete_KeyExists() As Boolean
        Get
            ' With no entry the getter reads 100000 and this reads False.
            Return Provider.AppSettings("AutoDeletePolledData_MaxRecordsToDelete") IsNot Nothing
        End Get
    End Property

    Public Shared Property AutoStartLoyalty() As Boolean
        Get
            ' AutoStartLoyalty falls back to False.
            Return GetBooleanValue("AutoStartLoyalty", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartLoyalty", value)
        End Set
    End Property

    Public Shared ReadOnly Property AutoStartLoyalty_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("AutoStartLoyalty") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogLoyalty() As Boolean
        Get
            ' LogLoyalty falls back to False.
            Return GetBooleanValue("LogLoyalty", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("LogLoyalty", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogLoyalty_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LogLoyalty") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' SAPExportDCA and SAPExportBPOS are Boolean keys separate from AutoStartSAP, RunAsyncSAP,
    ''' LockSAP and LogSAP. This class does not tie any of them together.
    ''' </summary>
    Public Shared Property SAPExportDCA() As Boolean
        Get
            Return GetBooleanValue("SAPExportDCA", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("SAPExportDCA", value)
        End Set
    End Property

    Public Shared ReadOnly Property SAPExportDCA_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("SAPExportDCA") IsNot Nothing
        End Get
    End Property

    Public Shared Property SAPExportBPOS() As Boolean
        Get
            Return GetBooleanValue("SAPExportBPOS", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("SAPExportBPOS", value)
        End Set
    End Property

    Public Shared ReadOnly Property SAPExportBPOS_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("SAPExportBPOS") IsNot Nothing
        End Get
    End Property

    Public Shared Property SAPExportStartDate() As String
        Get
            ' Dates are held as plain strings. This class does not parse them, check their format,
            ' or check that the start date is not after SAPExportEndDate.
            Return GetStringValue("SAPExportStartDate", "")
        End Get
        Set(ByVal value As String)
            SetStringValue("SAPExportStartDate", value)
        End Set
    End Property

    Public Shared ReadOnly Property SAPExportStartDate_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("SAPExportStartDate") IsNot Nothing
        End Get
    End Property

    Public Shared Property SAPExportEndDate() As String
        Get
            ' Empty fallback, held as unparsed text like SAPExportStartDate.
            Return GetStringValue("SAPExportEndDate", "")
        End Get
        Set(ByVal value As String)
            SetStringValue("SAPExportEndDate", value)
        End Set
    End Property

    Public Shared ReadOnly Property SAPExportEndDate_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("SAPExportEndDate") IsNot Nothing
        End Get
    End Property

    Public Shared Property SAPPostingDate() As String
        Get
            ' A date held as a String with an empty fallback. This class does not parse or check
            ' it.
            Return GetStringValue("SAPPostingDate", "")
        End Get
        Set(ByVal value As String)
            SetStringValue("SAPPostingDate", value)
        End Set
    End Property

    Public Shared ReadOnly Property SAPPostingDate_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("SAPPostingDate") IsNot Nothing
        End Get
    End Property

    Public Shared Property SAPTradingDay() As String
        Get
            ' A String with an empty fallback. It is separate from the Boolean TradingDay keys
            ' above.
            Return GetStringValue("SAPTradingDay", "")
        End Get
        Set(ByVal value As String)
            SetStringValue("SAPTradingDay", value)
        End Set
    End Property

    Public Shared ReadOnly Property SAPTradingDay_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("SAPTradingDay") IsNot Nothing
        End Get
    End Property

    Public Shared Property DBName() As String
        Get
            ' Empty fallback. This is a different entry from ReportDBName below.
            Return GetStringValue("DBName", "")
        End Get
        Set(ByVal value As String)
            SetStringValue("DBName", value)
        End Set
    End Property

    Public Shared ReadOnly Property DBName_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("DBName") IsNot Nothing
        End Get
    End Property

    ' SOS
    Public Shared Property SpeedOfServiceTimerFilePath() As String
        Get
            ' Empty fallback, unlike LogFilePath, which falls back to "Log".
            Return GetStringValue("SpeedOfServiceTimerFilePath", "")
        End Get
        Set(ByVal value As String)
            SetStringValue("SpeedOfServiceTimerFilePath", value)
        End Set
    End Property

    Public Shared ReadOnly Property SpeedOfServiceTimerFilePath_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("SpeedOfServiceTimerFilePath") IsNot Nothing
        End Get
    End Property

    Public Shared Property SpeedOfServiceTimerFileMask() As String
        Get
            ' A file mask held as text with an empty fallback. This class does not check its
            ' pattern.
            Return GetStringValue("SpeedOfServiceTimerFileMask", "")
        End Get
        Set(ByVal value As String)
            SetStringValue("SpeedOfServiceTimerFileMask", value)
        End Set
    End Property

    Public Shared ReadOnly Property SpeedOfServiceTimerFileMask_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("SpeedOfServiceTimerFileMask") IsNot Nothing
        End Get
    End Property

    Public Shared Property LibraryFilePath() As String
        Get
            ' Empty fallback, returned as stored text.
            Return GetStringValue("LibraryFilePath", "")
        End Get
        Set(ByVal value As String)
            SetStringValue("LibraryFilePath", value)
        End Set
    End Property

    Public Shared ReadOnly Property LibraryFilePath_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("LibraryFilePath") IsNot Nothing
        End Get
    End Property

    Public Shared Property StocktakeStyle() As String
        Get
            ' Empty fallback. This class applies no list of allowed styles.
            Return GetStringValue("StocktakeStyle", "")
        End Get
        Set(ByVal value As String)
            SetStringValue("StocktakeStyle", value)
        End Set
    End Property

    Public Shared ReadOnly Property StocktakeStyle_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("StocktakeStyle") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Held as String even though it reads like a flag. No Boolean parsing happens in this class,
    ''' so callers get the stored text exactly as written.
    ''' </summary>
    Public Shared Property POSIncludesTax() As String
        Get
            Return GetStringValue("POSIncludesTax", "")
        End Get
        Set(ByVal value As String)
            SetStringValue("POSIncludesTax", value)
        End Set
    End Property

    Public Shared ReadOnly Property POSIncludesTax_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("POSIncludesTax") IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Like POSIncludesTax, this is a String rather than a Boolean and is returned as stored text.
    ''' </summary>
    Public Shared Property SSLEnabled() As String
        Get
            Return GetStringValue("SSLEnabled", "")
        End Get
        Set(ByVal value As String)
            SetStringValue("SSLEnabled", value)
        End Set
    End Property

    Public Shared ReadOnly Property SSLEnabled_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("SSLEnabled") IsNot Nothing
        End Get
    End Property

    Public Shared Property TransactionSalesItem() As String
        Get
            ' Empty fallback, returned as stored text.
            Return GetStringValue("TransactionSalesItem", "")
        End Get
        Set(ByVal value As String)
            SetStringValue("TransactionSalesItem", value)
        End Set
    End Property

    Public Shared ReadOnly Property TransactionSalesItem_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("TransactionSalesItem") IsNot Nothing
        End Get
    End Property

    Public Shared Property TransferControlInfo() As String
        Get
            ' Empty fallback, returned as stored text with no parsing here.
            Return GetStringValue("TransferControlInfo", "")
        End Get
        Set(ByVal value As String)
            SetStringValue("TransferControlInfo", value)
        End Set
    End Property

    Public Shared ReadOnly Property TransferControlInfo_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("TransferControlInfo") IsNot Nothing
        End Get
    End Property

    Public Shared Property LogFilePath() As String
        Get
            ' The fallback "Log" is a relative path. A relative path given to .NET file APIs
            ' resolves against the process's current directory, which need not be the folder of
            ' the executable.
            Return GetStringValue("LogFilePath", "Log")
        End Get
        Set(ByVal value As String)
            ' The String is written as given. A relative path stays relative and is resolved by
            ' whatever file API later receives it.
            SetStringValue("LogFilePath", value)
        End Set
    End Property

    Public Shared ReadOnly Property LogFilePath_KeyExists() As Boolean
        Get
            ' Worked case: with no entry LogFilePath reads "Log" and this reads False, so the two
            ' together tell a default path from a configured one.
            Return Provider.AppSettings("LogFilePath") IsNot Nothing
        End Get
    End Property

    Public Shared Property ReportDBName() As String
        Get
            ' Empty fallback. This entry is separate from DBName, so setting one leaves the other
            ' empty.
            Return GetStringValue("ReportDBName", "")
        End Get
        Set(ByVal value As String)
            SetStringValue("ReportDBName", value)
        End Set
    End Property

    Public Shared ReadOnly Property ReportDBName_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("ReportDBName") IsNot Nothing
        End Get
    End Property

    Public Shared Property ReportDBServerName() As String
        Get
            ' Empty fallback, held as text.
            Return GetStringValue("ReportDBServerName", "")
        End Get
        Set(ByVal value As String)
            SetStringValue("ReportDBServerName", value)
        End Set
    End Property

    Public Shared ReadOnly Property ReportDBServerName_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("ReportDBServerName") IsNot Nothing
        End Get
    End Property

    Public Shared Property ReportFilePath() As String
        Get
            ' Empty fallback, unlike LogFilePath.
            Return GetStringValue("ReportFilePath", "")
        End Get
        Set(ByVal value As String)
            SetStringValue("ReportFilePath", value)
        End Set
    End Property

    Public Shared ReadOnly Property ReportFilePath_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("ReportFilePath") IsNot Nothing
        End Get
    End Property

    Public Shared Property ReportFileNames() As String
        Get
            ' The name is plural, but the value comes back as one unparsed string. Any splitting
            ' happens outside this class.
            Return GetStringValue("ReportFileNames", "")
        End Get
        Set(ByVal value As String)
            SetStringValue("ReportFileNames", value)
        End Set
    End Property

    Public Shared ReadOnly Property ReportFileNames_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("ReportFileNames") IsNot Nothing
        End Get
    End Property


    Public Shared Property ReportTiming() As String
        Get
            ' The fallback is the text "Yesterday". The value comes back as text, with no check
            ' that it belongs to any known set.
            Return GetStringValue("ReportTiming", "Yesterday")
        End Get
        Set(ByVal value As String)
            SetStringValue("ReportTiming", value)
        End Set
    End Property

    Public Shared ReadOnly Property ReportTiming_KeyExists() As Boolean
        Get
            ' With no entry ReportTiming reads "Yesterday" and this reads False.
            Return Provider.AppSettings("ReportTiming") IsNot Nothing
        End Get
    End Property

    Public Shared Property ForecastTaskCount() As Integer
        Get
            ' Fallback is 3. The value is an Integer with no bounds check in this class.
            Return GetIntegerValue("ForecastTaskCount", 3)
        End Get
        Set(ByVal value As Integer)
            SetIntegerValue("ForecastTaskCount", value)
        End Set
    End Property

    Public Shared ReadOnly Property ForecastTaskCount_KeyExists() As Boolean
        Get
            ' With no entry ForecastTaskCount reads 3 and this reads False.
            Return Provider.AppSettings("ForecastTaskCount") IsNot Nothing
        End Get
    End Property

    Public Shared Property ScheduledOrdersPendingThresholdMinutes() As Integer
        Get
            ' A whole number of minutes with a fallback of 60, which is one hour. A threshold
            ' shorter than a minute cannot be expressed. For example, 90 means an hour and a half.
            Return GetIntegerValue("ScheduledOrdersPendingThresholdMinutes", 60)
        End Get
        Set(ByVal value As Integer)
            SetIntegerValue("ScheduledOrdersPendingThresholdMinutes", value)
        End Set
    End Property

    Public Shared ReadOnly Property ScheduledOrdersPendingThresholdMinutes_KeyExists() As Boolean
        Get
            ' With no entry the threshold reads 60 and this reads False.
            Return Provider.AppSettings("ScheduledOrdersPendingThresholdMinutes") IsNot Nothing
        End Get
    End Property

    Public Shared Property DebugOfflineCashupMessages() As Boolean
        Get
            ' DebugOfflineCashupMessages falls back to False.
            Return GetBooleanValue("DebugOfflineCashupMessages", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("DebugOfflineCashupMessages", value)
        End Set
    End Property

    Public Shared ReadOnly Property DebugOfflineCashupMessages_KeyExists() As Boolean
        Get
            Return Provider.AppSettings("DebugOfflineCashupMessages") IsNot Nothing
        End Get
    End Property

    Public Shared Property DataImportMappedImportTypes() As String
        Get
            ' A comma-separated list with eleven entries by default. A configured value replaces
            ' the whole list rather than adding to it, so keeping the default types plus one more
            ' means writing out all twelve names.
            Return GetStringValue("DataImportMappedImportTypes", "Employees,LabourHours,Customer_SalesItem,Customer_SalesItemGroup,Customer_SalesItemDepartment,Customer_SalesItemCategory,Customer_Item,Customer_ItemGroup,Customer_ItemSubGroup,ExternalItemSummary,ItemTransfer")
        End Get
        Set(ByVal value As String)
            ' The setter writes the whole string. Storing one name replaces all eleven defaults
            ' rather than extending them.
            SetStringValue("DataImportMappedImportTypes", value)
        End Set
    End Property

    Public Shared ReadOnly Property DataImportMappedImportTypes_KeyExists() As Boolean
        Get
            ' With no entry the getter returns the eleven default names and this reads False.
            Return Provider.AppSettings("DataImportMappedImportTypes") IsNot Nothing
        End Get
    End Property


#Region "Sprint 16.13.05 Labour Scheduling"

    Public Shared Property LabourProcessingSettings() As String
        Get
            ' The default has two comma-separated parts. The text is returned unparsed, so a
            ' malformed value only shows up where it is split.
            Return GetStringValue("LabourProcessingSettings", "LastN,1")
        End Get
        Set(ByVal value As String)
            ' The text is stored unparsed, so a value with the wrong number of parts is only
            ' caught where it is split.
            SetStringValue("LabourProcessingSettings", value)
        End Set
    End Property

    Public Shared ReadOnly Property LabourProcessingSettings_KeyExists() As Boolean
        Get
            ' With no entry the getter returns the two-part default and this reads False.
            Return Provider.AppSettings("LabourProcessingSettings") IsNot Nothing
        End Get
    End Property

#End Region

    Public Shared Property WorkOrderTaskSettings() As String
        Get
            ' The default is three comma-separated numbers, returned as one unparsed string.
            Return GetStringValue("WorkOrderTaskSettings", "4,7,12")
        End Get
        Set(ByVal value As String)
            ' Stored as given. No count or numeric check is applied to the parts here.
            SetStringValue("WorkOrderTaskSettings", value)
        End Set
    End Property

    Public Shared ReadOnly Property WorkOrderTaskSettings_KeyExists() As Boolean
        Get
            ' With no entry the getter returns its three-part default and this reads False.
            Return Provider.AppSettings("WorkOrderTaskSettings") IsNot Nothing
        End Get
    End Property

    Public Shared Property InstanceNo() As Short
        Get
            ' Held as Short, not Integer, so the range is -32768 to 32767. Assigning an Integer
            ' above 32767 needs a narrowing conversion, which overflows. Fallback is 1.
            Return GetShortValue("InstanceNo", 1)
        End Get
        Set(ByVal value As Short)
            SetShortValue("InstanceNo", value)
        End Set
    End Property

    Public Shared ReadOnly Property InstanceNo_KeyExists() As Boolean
        Get
            ' With no entry InstanceNo reads 1 and this reads False.
            Return Provider.AppSettings("InstanceNo") IsNot Nothing
        End Get
    End Property

    Public Shared Property AutoStartSortInventoryItems() As Boolean
        Get
            ' AutoStartSortInventoryItems falls back to False like the other AutoStart keys.
            Return GetBooleanValue("AutoStartSortInventoryItems", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartSortInventoryItems", value)
        End Set
    End Property

    Public Shared Property AutoStartAutoUpdateNewItemFlagForEntityItem() As Boolean
        Get
            ' Falls back to False. Its key shares the AutoStartAutoUpdate prefix with
            ' AutoStartAutoUpdateUPT, but the two are read from different entries.
            Return GetBooleanValue("AutoStartAutoUpdateNewItemFlagForEntityItem", False)
        End Get
        Set(ByVal value As Boolean)
            SetBooleanValue("AutoStartAutoUpdateNewItemFlagForEntityItem", value)
        End Set
    End Property


    ''' <summary>
    ''' This existence check belongs to AutoStartSortInventoryItems, not to the property directly
    ''' above it.
    ''' </summary>
    Public Shared ReadOnly Property AutoStartSortInventoryItems_KeyExists() As Boolean
        Get
            ' Worked case: with no entry, AutoStartSortInventoryItems reads False and this reads
            ' False. An entry holding False leaves the getter at False but makes this read True.
            Return Provider.AppSettings("AutoStartSortInventoryItems") IsNot Nothing
        End Get
    End Property

    Public Shared Property LabourProcessingStoreSelectSql() As String
        Get
            ' SQL text read from the configuration with an empty fallback. It is returned as
            ' stored, and this class neither checks nor alters it.
            Return GetStringValue("LabourProcessingStoreSelectSql", "")
        End Get
        Set(ByVal value As String)
            ' Stored exactly as given. Nothing here escapes, trims or checks the text before it is
            ' written.
            SetStringValue("LabourProcessingStoreSelectSql", value)
        End Set
    End Property

    Public Shared ReadOnly Property LabourProcessingStoreSelectSql_KeyExists() As Boolean
        Get
            ' With no entry the getter returns an empty string and this reads False.
            Return Provider.AppSettings("LabourProcessingStoreSelectSql") IsNot Nothing
        End Get
    End Property

End Class

End Namespace
