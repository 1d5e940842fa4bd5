Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    ''' <summary>The POS types that are polled (tbPollPOS) and the one a store polls.</summary>
    Partial Public Class PollPOSService
        ''' <summary>0 when there is no such POS.</summary>
        Public Shared Function GetPollPosIdByRegisterType(ByVal registerType As String) As Integer
            Return CInt(If(ServicesDb.Scalar("qryRENVATECPollPOS_GetByRegisterType", Nothing, "@RegisterType", registerType), 0))
        End Function

        ''' <summary>The store's POS, or Nothing. context is not used.</summary>
        Public Shared Function GetPollPOSByEntityID(ByVal entityID As Long, ByVal context As Object) As PollPos
            Dim rows = ServicesDb.Query("qryRENVATECPollPOS_GetByEntityID", Nothing, "@EntityID", CInt(entityID)).Rows
            If rows.Count = 0 Then Return Nothing
            Return New PollPos With {.PollPOSID = CInt(rows(0)("PollPOSID")), .RegisterType = CStr(rows(0)("RegisterType"))}
        End Function
    End Class

    Partial Public Class PollConfigurationService
        ''' <summary>The store that polls under that POS store code, or Nothing.</summary>
        Public Shared Function GetPollConfiguration_ByPOSStoreCode(ByVal posStoreCode As String) As PollConfiguration
            Dim rows = ServicesDb.Query("qryRENVATECPollConfiguration_GetByPOSStoreCode", Nothing, "@POSStoreCode", posStoreCode).Rows
            If rows.Count = 0 Then Return Nothing
            Return New PollConfiguration With {.EntityID = CInt(rows(0)("EntityID")), .PollPOSID = CInt(rows(0)("PollPOSID")), .POSStoreCode = posStoreCode}
        End Function
    End Class

    Partial Public Class PollPOSRegisterService
        ''' <summary>The store's registers of that POS: RegisterID, RegisterPosition.</summary>
        Public Shared Function GetByEntityIDPollPOSID(ByVal entityID As Long, ByVal pollPosID As Integer) As DataSet
            Dim ds As New DataSet
            ds.Tables.Add(ServicesDb.Query("qryRENVATECPollPOSRegister_GetByEntityIDPollPOSID", Nothing, "@EntityID", CInt(entityID), "@PollPOSID", pollPosID))
            Return ds
        End Function
    End Class
End Namespace
