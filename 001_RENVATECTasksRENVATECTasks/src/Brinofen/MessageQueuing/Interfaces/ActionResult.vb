Namespace Global.Brinofen.MessageQueuing.Interfaces
    ''' <summary>
    ''' What became of a message: Success and Completed purge it, Error moves it to the error
    ''' queue, Reprocess leaves it on the queue.
    ''' </summary>
    Public Enum ActionResult
        Success
        [Error]
        Reprocess
        Completed
    End Enum
End Namespace
