Imports StructureMap

Namespace Global.Brinofen.Exports.Interfaces
    ''' <summary>The export queue; IoC.Resolve gives Brinofen.Exports.ExportsQueue.</summary>
    <PluginFamily()>
    Public Interface IExportsQueue
        ''' <summary>
        ''' taskNameId is a Short though XSLTExportTask.TaskNameId is an Integer, so narrowing an id
        ''' above 32767 overflows.
        ''' </summary>
        Sub RunExportTaskFromExportQueue(ByVal taskNameId As Short, ByVal entityID As Long)
    End Interface
End Namespace
