Imports System.Messaging
Imports RENVATEC.Utilities

Namespace Global.Brinofen.MessageQueuing.Interfaces
    ''' <summary>A message on an MxMessageQueue: the store and date it is for.</summary>
    Public Interface IMxMessage
        Property EntityId As Long
        Property PolledDate As Date
        Property UserInfo As String
        ''' <summary>Acts on the message for the task that received it; the result settles it.</summary>
        Function PerformAction(ByVal rawMsg As Message, ByVal caller As ITaskController) As ActionResult
    End Interface
End Namespace
