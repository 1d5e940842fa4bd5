Imports System.Messaging
Imports Brinofen.Configuration
Imports RENVATEC.POS
Imports RENVATEC.Utilities

Namespace Global.Brinofen.Services.Sales
    Public Class TransactionTLDService
        ''' <summary>
        ''' Converts the Service Point files (*.xml, &lt;ServicePoint&gt; holding Transaction elements of the
        ''' POSixml layout, PolledRows.AddXmlTransaction) of the store folders of the ServicePointTLDPath
        ''' setting that are this instance's into polled data of the store's POS (tbPolledData), each
        ''' file then archived.
        ''' </summary>
        Public Shared Sub ConvertServicePointFilesMultiStore(ByVal thisInstance As Byte, ByVal maxInstances As Byte, ByVal task As ITaskController)
            PolledRows.ProcessStoreFiles(MxAppSettings.ServicePointTLDPath, "*.xml", thisInstance, maxInstances, task,
                Sub(file, entityId)
                    Dim root = XDocument.Load(file).Root
                    If root.Name.LocalName <> "ServicePoint" Then Throw New FormatException(file & " is no Service Point file")
                    Dim pollPos = PollPOSService.GetPollPOSByEntityID(entityId, Nothing)
                    If pollPos Is Nothing Then Throw New InvalidOperationException(String.Format("No POS for store {0}", entityId))
                    Dim ds As New DataSet
                    ds.Tables.Add(PolledRows.NewTable())
                    For Each tx In root.Elements("Transaction")
                        PolledRows.AddXmlTransaction(ds.Tables(0), tx, entityId, Function(payType) Nothing)
                    Next
                    If Not POSProcessing.ProcessPOSTransaction(entityId, pollPos.PollPOSID, ds, MessagePriority.Normal, IO.Path.GetFileName(file) & "@" & Date.Now.Ticks) Then
                        Throw New InvalidOperationException(file & " not written")
                    End If
                End Sub)
        End Sub
    End Class
End Namespace
