Namespace Global.Brinofen.BusinessObjects
    ''' <summary>A Compris TLog task's definition (tbTaskComprisTLog).</summary>
    Public Class ComprisTLogTask
        Public Property TaskName As String
        Public Property RunAsync As Boolean
        Public Property AutoStart As Boolean
        Public Property PollingDirectory As String
        ''' <summary>
        ''' An Integer with no initialiser, so it is 0 until a value is loaded.
        ''' </summary>
        Public Property MaxFiles As Integer
        Public Property MessageQueueNumber As Integer
    End Class

    ''' <summary>
    ''' A plain List with no lookup by TaskName; tasks stay in the order they were added.
    ''' </summary>
    Public Class ComprisTLogTaskList
        Inherits List(Of ComprisTLogTask)
    End Class
End Namespace
