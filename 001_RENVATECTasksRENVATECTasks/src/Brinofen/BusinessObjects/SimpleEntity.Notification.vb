Namespace Global.Brinofen.BusinessObjects
    ''' <summary>An entity's ID and name, as lists of entities hold it.</summary>
    Partial Public Class SimpleEntity
        Public Property EntityID As Long
        Public Property Entity As String
    End Class

    Partial Public Class SimpleEntityList
        Inherits List(Of SimpleEntity)

        Public Sub New()
        End Sub

        ''' <summary>One item per row of a table with the columns EntityID and Entity.</summary>
        Public Sub New(ByVal table As DataTable)
            AddRange(table.Rows.Cast(Of DataRow).Select(Function(r) New SimpleEntity With {.EntityID = CLng(r("EntityID")), .Entity = Convert.ToString(r("Entity"))}))
        End Sub
    End Class
End Namespace
