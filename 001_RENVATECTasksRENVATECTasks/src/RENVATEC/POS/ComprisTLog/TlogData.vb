Imports Brinofen.BusinessObjects

Namespace Global.RENVATEC.POS.ComprisTLog
    ''' <summary>
    ''' A Compris TLog file of one store (a CSV transaction file, PolledRows.ReadCsv) sent as one
    ''' message of the store's POS to .\private$\mxtransactional-messageQueueNumber.
    ''' </summary>
    Public Class TlogData
        Public Const ComprisTlogPOSType As String = "COMPRIS"
        Private ReadOnly _pollConfig As PollConfiguration, _pos As PollPos, _queueNumber As Integer

        Public Sub New(ByVal pollConfig As PollConfiguration, ByVal pos As PollPos, ByVal messageQueueNumber As Integer)
            _pollConfig = pollConfig
            _pos = pos
            _queueNumber = messageQueueNumber
        End Sub

        Public Sub ProcessEntityFile(ByVal fileName As String)
            For Each table In PolledRows.ReadCsv(fileName, Function(register) _pollConfig.EntityID).Values
                PolledRows.Send(table, ComprisTlogPOSType, _pos.PollPOSID, _queueNumber)
            Next
        End Sub
    End Class
End Namespace
