Imports System.Messaging
Imports Brinofen.MessageQueuing.Queues

Namespace Global.Brinofen.MessageQueuing
    Partial Public Class MessageUtility
        ''' <summary>
        ''' The number of messages on a queue (path or format name); 0 for one never used. Counted
        ''' with GetMessageEnumerator: Mono has no GetMessageEnumerator2 or GetAllMessages.
        ''' </summary>
        Public Shared Function CountMessageQueue(ByVal queueName As String) As Long
            Dim count As Long
            Using queue As New MessageQueue(New MxMessageQueue(Of Object)(queueName).QueueName), messages = queue.GetMessageEnumerator()
                While messages.MoveNext()
                    count += 1
                End While
            End Using
            Return count
        End Function
    End Class
End Namespace
