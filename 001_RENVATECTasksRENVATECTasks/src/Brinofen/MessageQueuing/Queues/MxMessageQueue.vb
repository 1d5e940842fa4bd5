Imports System.Data.SqlClient
Imports System.Messaging
Imports System.Threading
Imports Brinofen.Configuration
Imports Brinofen.MessageQueuing.Interfaces
Imports Brinofen.MsmqLibs

Namespace Global.Brinofen.MessageQueuing.Queues
    ''' <summary>
    ''' A message queue (System.Messaging; on Mono its RabbitMQ provider, where the path
    ''' "machine\private$\q" is the queue "private$\q" of the broker on that machine) whose
    ''' messages are T objects written with the binary formatter. Each message type has its
    ''' error queue, ".\private$\{type}_error". Messages past the first are reached through
    ''' GetMessageEnumerator, as Mono has neither cursors nor GetMessageEnumerator2.
    ''' </summary>
    Partial Public Class MxMessageQueue(Of T)
        ''' <summary>The ids of the messages this instance has handed out.</summary>
        Private ReadOnly _handedOut As New HashSet(Of String)

        ''' <summary>The queue's path, lower case: "machine\private$\name".</summary>
        Public ReadOnly Property QueueName As String

        Public ReadOnly Property FormatName As String
            Get
                Return "DIRECT=OS:" & QueueName
            End Get
        End Property

        ''' <summary>The database the messages are for: that of the main connection string.</summary>
        Public ReadOnly Property Database As String
            Get
                Return New SqlConnectionStringBuilder(MxAppSettings.ConnectionString).InitialCatalog
            End Get
        End Property

        Public Sub New()
            Me.New(MxQueueType.Default, 1)
        End Sub

        Public Sub New(ByVal type As MxQueueType, ByVal queueNumber As Integer)
            Me.New(String.Format(".\private$\mx{0}-{1}", type, queueNumber))
        End Sub

        ''' <summary>queueName: a path or format name (MsmqHelper.ParseFormatName).</summary>
        Public Sub New(ByVal queueName As String)
            Dim machine As String = Nothing, queue As String = Nothing
            MsmqHelper.ParseFormatName(queueName, machine, queue)
            Me.QueueName = (machine & "\" & queue).ToLowerInvariant()
        End Sub

        Public Function Send(ByVal msg As T, ByVal label As String) As Boolean
            Return Send(msg, MessagePriority.Normal, label)
        End Function

        Public Function Send(ByVal msg As T, ByVal priority As MessagePriority, ByVal label As String) As Boolean
            Using queue As New MessageQueue(QueueName)
                queue.Send(New Message(msg, New BinaryMessageFormatter()) With {.Priority = priority}, label)
            End Using
            Return True
        End Function

        ''' <summary>
        ''' Waits up to timeoutSeconds for a message this instance has not handed out yet and hands
        ''' it out, leaving it on the queue until PurgeMessage or MoveMessageToErrorQueue settles it.
        ''' msg is Nothing when the body is no T. False when there was none.
        ''' </summary>
        Public Function ReceiveNextAndLeave(ByRef msg As T, ByVal timeoutSeconds As Long, ByRef rawMsg As Message) As Boolean
            Dim deadline = Now.AddSeconds(timeoutSeconds)
            msg = Nothing
            Using queue As New MessageQueue(QueueName)
                Try
                    rawMsg = queue.Peek(TimeSpan.FromSeconds(Math.Max(timeoutSeconds, 0)))
                Catch ex As MessageQueueException
                    rawMsg = Nothing
                    Return False
                End Try
                If Not _handedOut.Add(rawMsg.Id) Then
                    rawMsg = Nothing
                    Using messages = queue.GetMessageEnumerator()
                        While rawMsg Is Nothing AndAlso messages.MoveNext()
                            If _handedOut.Add(messages.Current.Id) Then rawMsg = messages.Current
                        End While
                    End Using
                    If rawMsg Is Nothing Then
                        Thread.Sleep(CInt(Math.Max(0, (deadline - Now).TotalMilliseconds)))
                        Return False
                    End If
                End If
            End Using
            rawMsg.Formatter = New BinaryMessageFormatter()
            Try
                msg = CType(rawMsg.Body, T)
            Catch ex As Exception
                msg = Nothing
            End Try
            Return True
        End Function

        ''' <summary>Takes the message off the queue.</summary>
        Public Sub PurgeMessage(ByVal rawMsg As Message)
            Using queue As New MessageQueue(QueueName)
                queue.ReceiveById(rawMsg.Id)
            End Using
        End Sub

        ''' <summary>Puts a copy on its type's error queue, labelled label, and takes it off this queue.</summary>
        Public Sub MoveMessageToErrorQueue(ByVal rawMsg As Message, ByVal label As String)
            Dim body = rawMsg.Body
            Using errorQueue As New MessageQueue(ErrorQueueName(CType(body, IMxMessage)))
                errorQueue.Send(New Message(body, New BinaryMessageFormatter()) With {.Priority = rawMsg.Priority}, label)
            End Using
            PurgeMessage(rawMsg)
        End Sub

        Public Function ErrorQueueName(ByVal msg As IMxMessage) As String
            Return String.Format(".\private$\{0}_error", msg.GetType().Name).ToLowerInvariant()
        End Function
    End Class
End Namespace
