Imports Brinofen.Exports.Interfaces
Imports Brinofen.Services
Imports StructureMap

Namespace Global.Brinofen.Exports
    ''' <summary>
    ''' The export queue (tbExportQueue): one pending message a task and store, due after the task's
    ''' queue delay, with its queue number, priority and retries; OverwriteQueueMessage replaces a
    ''' pending one, otherwise a store already waiting is not queued twice.
    ''' </summary>
    <Pluggable("Default")>
    Public Class ExportsQueue
        Implements IExportsQueue

        Public Sub RunExportTaskFromExportQueue(ByVal taskNameId As Short, ByVal entityID As Long) Implements IExportsQueue.RunExportTaskFromExportQueue
            ServicesDb.Fill("qryRENVATECExportQueue_Add", Nothing, "@TaskNameId", taskNameId, "@EntityID", entityID)
        End Sub
    End Class
End Namespace
