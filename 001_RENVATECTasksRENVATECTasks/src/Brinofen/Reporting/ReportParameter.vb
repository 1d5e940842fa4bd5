Namespace Global.Brinofen.Reporting
    ''' <summary>One parameter a report takes: its value, or the function that gives it when the report is produced.</summary>
    Public Class ReportParameter
        ''' <summary>The parameters reports take; a report's procedure receives each as @Name.</summary>
        Public Enum ParameterType
            EntityID
            FiscalYear
            PeriodNo
            FeeID
            StoreId
            BeginDate
            EndDate
            ExceptionAmount
            TransactionSupplyOrderID
        End Enum

        Public Delegate Function FillParameterFunction(ByVal parameters As ParameterCollection) As String

        Public Sub New(ByVal type As ParameterType)
            Me.Type = type
        End Sub

        Public ReadOnly Property Type As ParameterType
        Public Property Value As String
        Public Property FillParameter As FillParameterFunction
    End Class

    ''' <summary>The parameters of a report, by type.</summary>
    Public Class ParameterCollection
        Inherits Dictionary(Of ReportParameter.ParameterType, ReportParameter)
    End Class
End Namespace
