Namespace Global.Brinofen.BusinessObjects
    Partial Public Class AutoNotification
        ''' <summary>The kinds of notice; tbAutoNotification names each kind's recipients.</summary>
        Public Enum AutoNotificationType
            RemoveUnusedItems
        End Enum
    End Class
End Namespace
