Imports Brinofen.Services
Imports RENVATEC.Utilities

Namespace Global.RENVATEC.POS
    ''' <summary>
    ''' STM POS files: each *.txt of a store folder of dataDirectory (a CSV transaction file,
    ''' PolledRows.ReadCsv) is sent as one message of the store's POS to
    ''' .\private$\mxtransactional-messageQueueNumber and archived (PolledRows.ProcessStoreFiles).
    ''' </summary>
    Public Class STM
        Private ReadOnly _queueNumber As Integer, _dataDirectory As String, _maxInstances, _thisInstance As Byte, _task As ITaskController

        Public Sub New(ByVal messageQueueNumber As Integer, ByVal dataDirectory As String, ByVal maxInstances As Byte, ByVal thisInstance As Byte, ByVal task As ITaskController)
            _queueNumber = messageQueueNumber
            _dataDirectory = dataDirectory
            _maxInstances = maxInstances
            _thisInstance = thisInstance
            _task = task
        End Sub

        Public Sub Process()
            PolledRows.ProcessStoreFiles(_dataDirectory, "*.txt", _thisInstance, _maxInstances, _task,
                Sub(file, entityId)
                    Dim pollPos = PollPOSService.GetPollPOSByEntityID(entityId, Nothing)
                    If pollPos Is Nothing Then Throw New InvalidOperationException(String.Format("No POS for store {0}", entityId))
                    For Each table In PolledRows.ReadCsv(file, Function(register) entityId).Values
                        PolledRows.Send(table, "STM", pollPos.PollPOSID, _queueNumber)
                    Next
                End Sub)
        End Sub
    End Class
End Namespace
