Namespace Global.Brinofen.MessageQueuing
    Partial Public Class MessageUtility
        ''' <summary>The number (1 to count) of the queue "baseQueue-n" holding the fewest messages; the lowest on a tie.</summary>
        Public Shared Function GetSmallestQueue(ByVal baseQueue As String, ByVal count As Integer) As Integer
            Return Enumerable.Range(1, count).OrderBy(Function(n) CountMessageQueue(baseQueue & "-" & n)).First()
        End Function
    End Class
End Namespace
