Imports Brinofen.BusinessObjects.BaseSystem.Polling

Namespace Global.Brinofen.Services.BaseSystem.Polling
    Partial Public Class PosUpdateSettingService
        ''' <summary>The POS update setting, or Nothing when none is set.</summary>
        Public Shared Function GetPosUpdateSetting() As PosUpdateSetting
            ' Only the first row is read; any further rows are ignored.
            Dim rows = ServicesDb.Query("qryRENVATECPosUpdateSetting_Get", Nothing).Rows
            ' An empty result means no setting has been saved, so callers must handle Nothing.
            If rows.Count = 0 Then Return Nothing
            ' Each flag is taken straight from its column of that first row.
            Return New PosUpdateSetting With {.AutoUpdate = rows(0)("AutoUpdate"), .AutoUpdateStorePrice = rows(0)("AutoUpdateStorePrice"),
                                              .AutoUpdatePosPrice = rows(0)("AutoUpdatePosPrice"), .AutoSendToPos = rows(0)("AutoSendToPos")}
        End Function
    End Class
End Namespace
