Imports Brinofen.Services
Imports RENVATEC.POS

Namespace Global.Brinofen.Polling.POSixml
    ''' <summary>
    ''' Reads a POSixml file, &lt;POSixml StoreNumber="..."&gt; with &lt;Transaction Number Register Date Clerk
    ''' ClerkName&gt; elements of &lt;Item PLU Quantity Amount/&gt; and &lt;Payment PayType Name Amount/&gt;, and
    ''' sends its rows as one message of the store's POS (register type POSIXML). A payment of the
    ''' gift-card-sale pay type is a GiftCertificate row, one of the delivery-charge pay type a
    ''' DeliveryCharge row. An unknown store or one with no POS throws.
    ''' </summary>
    Public Class POSixmlPolling
        Public Const RegisterType As String = "POSIXML"
        Private ReadOnly _fileName As String
        Private ReadOnly _queueNumber, _giftCardSalePayType, _deliveryChargePayType As Integer

        Public Sub New(ByVal fileName As String, ByVal messageQueueNumber As Integer, ByVal giftCardSalePayType As Integer, ByVal deliveryChargePayType As Integer)
            _fileName = fileName
            _queueNumber = messageQueueNumber
            _giftCardSalePayType = giftCardSalePayType
            _deliveryChargePayType = deliveryChargePayType
        End Sub

        Public Sub ProcessExport()
            Dim root = XDocument.Load(_fileName).Root
            If root.Name.LocalName <> "POSixml" Then Throw New FormatException(String.Format("{0} is no POSixml file", _fileName))
            Dim entityId = EntityService.GetEntityIDByStoreNumber(root.@StoreNumber)
            If entityId <= 0 Then Throw New InvalidOperationException(String.Format("No store {0}", root.@StoreNumber))
            Dim pollPos = PollPOSService.GetPollPOSByEntityID(entityId, Nothing)
            If pollPos Is Nothing Then Throw New InvalidOperationException(String.Format("No POS for store {0}", root.@StoreNumber))
            Dim table = PolledRows.NewTable()
            For Each tx In root.Elements("Transaction")
                PolledRows.AddXmlTransaction(table, tx, entityId, Function(payType) If(payType = _giftCardSalePayType, "GiftCertificate", If(payType = _deliveryChargePayType, "DeliveryCharge", Nothing)))
            Next
            PolledRows.Send(table, RegisterType, pollPos.PollPOSID, _queueNumber)
        End Sub
    End Class
End Namespace
