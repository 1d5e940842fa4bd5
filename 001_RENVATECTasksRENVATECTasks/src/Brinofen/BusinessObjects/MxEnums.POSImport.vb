Namespace Global.Brinofen.BusinessObjects
    Partial Public Class MxEnums
        ''' <summary>Where a Quest store's time and attendance comes from: elsewhere, or the Quest journal's T lines.</summary>
        Public Enum QuestAttendance
            None = 0
            Quest = 1
        End Enum
    End Class
End Namespace
