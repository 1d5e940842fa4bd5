Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    Partial Public Class PollPOSService
        ''' <summary>The POS pollPosId when the store polls it (tbPollConfiguration), or Nothing.</summary>
        Public Shared Function GetEntityByPollPosId(ByVal pollPosId As Long, ByVal entityID As Long) As PollPos
            ' Both ids are narrowed with CInt, so a value outside the Integer range throws
            ' OverflowException.
            Dim rows = ServicesDb.Query("qryRENVATECPollPOS_GetByPollPOSIDEntityID", Nothing, "@PollPOSID", CInt(pollPosId), "@EntityID", CInt(entityID)).Rows
            If rows.Count = 0 Then Return Nothing
            Return New PollPos With {.PollPOSID = CInt(rows(0)("PollPOSID")), .RegisterType = CStr(rows(0)("RegisterType"))}
        End Function
    End Class

    Partial Public Class PollPOSRegisterService
        ''' <summary>
        ''' Maps "pollPosId/registerId" keys, such as "3/12", to store ids. It is shared by every
        ''' caller and thread.
        ''' </summary>
        Private Shared ReadOnly _registerEntities As New Concurrent.ConcurrentDictionary(Of String, Long)

        ''' <summary>
        ''' Clearing the cache makes later lookups read the register table again.
        ''' </summary>
        Public Shared Sub FlushRegisterEntityCache()
            _registerEntities.Clear()
        End Sub

        ''' <summary>The store of a POS's register (tbPollPOSRegister), 0 for none; kept until the cache is flushed.</summary>
        Public Shared Function GetEntityIDByRegister(ByVal pollPosId As Integer, ByVal registerId As Integer) As Long
            ' A missing register is cached as 0 as well, so a register added later still maps to 0
            ' until the cache is flushed.
            Return _registerEntities.GetOrAdd(pollPosId & "/" & registerId, Function(k) CLng(If(ServicesDb.Scalar("qryRENVATECPollPOSRegister_GetEntityID", Nothing, "@PollPOSID", pollPosId, "@RegisterID", registerId), 0)))
        End Function
    End Class
End Namespace
