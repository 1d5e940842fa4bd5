Namespace Global.Brinofen.ARTS.Exceptions
    ''' <summary>A transaction's store is no known entity.</summary>
    Public Class ArtsInvalidEntityException
        Inherits Exception
        Public ReadOnly Property EntityId As Integer
        Public Sub New(ByVal message As String, ByVal entityId As Integer)
            MyBase.New(message)
            Me.EntityId = entityId
        End Sub
    End Class

    ''' <summary>A POSLog file that cannot be read.</summary>
    Public Class ArtsFileProcessException
        Inherits Exception
        Public Sub New(ByVal message As String, ByVal inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    ''' <summary>A file that is no POSLog document.</summary>
    Public Class ArtsXmlException
        Inherits Exception
        Public Sub New(ByVal message As String, Optional ByVal inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class
End Namespace
