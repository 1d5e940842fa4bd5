Namespace Global.Brinofen.BusinessObjects.BaseSystem.Polling
    ''' <summary>How price templates reach the stores and tills (tbPosUpdateSetting).</summary>
    Partial Public Class PosUpdateSetting
        Public Property AutoUpdate As Boolean
        Public Property AutoUpdateStorePrice As Boolean
        Public Property AutoUpdatePosPrice As Boolean
        Public Property AutoSendToPos As Boolean
    End Class
End Namespace
