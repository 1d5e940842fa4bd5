Namespace Global.Brinofen.MessageQueuing.Queues
    ''' <summary>
    ''' The families of numbered queues: MxMessageQueue(type, n) is the queue ".\private$\mx{type}-{n}".
    ''' </summary>
    Public Enum MxQueueType
        [Default]
        Transactional
        SqlQueue
        Session
        Bigger
    End Enum
End Namespace
