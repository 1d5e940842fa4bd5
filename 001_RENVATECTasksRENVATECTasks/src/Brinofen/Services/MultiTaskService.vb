Imports Brinofen.BusinessObjects

Namespace Global.Brinofen.Services
    ''' <summary>
    ''' Builds multi-task objects from their stored steps. It keeps no state of its own, so each
    ''' call queries the database again.
    ''' </summary>
    Public Class MultiTaskService
        ''' <summary>The multi-task of that name with its steps (tbMultiTask, tbMultiTaskStep, tbTask).</summary>
        Public Shared Function GetByName(ByVal name As String) As MultiTask
            Dim multi As New MultiTask With {.Name = name}
            ' Steps are added in the order the procedure returns its rows; nothing here sorts them
            ' by Sequence. An unknown name still gives a MultiTask, with no steps added, rather
            ' than Nothing. Convert.ToString turns a NULL TaskDescription into an empty string,
            ' while CInt needs Sequence and TaskNameId to be set.
            multi.Steps.AddRange(ServicesDb.Query("qryRENVATECMultiTask_ListSteps", Nothing, "@Name", name).Rows.Cast(Of DataRow).Select(
                Function(r) New MultiTaskStep With {.Sequence = CInt(r("Sequence")), .TaskNameId = CInt(r("TaskNameId")), .TaskDescription = Convert.ToString(r("TaskDescription"))}))
            Return multi
        End Function
    End Class
End Namespace
