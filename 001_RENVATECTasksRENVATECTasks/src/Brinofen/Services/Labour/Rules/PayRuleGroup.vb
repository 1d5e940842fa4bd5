Imports Brinofen.BusinessObjects.BaseSystem.Rules
Imports Brinofen.Services.Labour.Rules.Enums

Namespace Global.Brinofen.Services.Labour.Rules.Enums
    ''' <summary>The kind of day or week a pay scale applies to (tbPayScale.Calculated).</summary>
    Public Enum PayScaleCategory
        Base = 1
        Saturday = 2
        OverTime = 3
    End Enum

    ''' <summary>The rate class of paid hours (tbPayScale.LabourPayCategory, tbLabourPayAllocation).</summary>
    Public Enum LabourPayCategory
        Normal = 1
        OverTime = 2
        DoubleTime = 3
    End Enum
End Namespace

Namespace Global.Brinofen.Services.Labour.Rules
    ''' <summary>The longest shift allowed, in minutes (tbLabourRule.MaxShiftLength).</summary>
    Public Class ShiftLengthRuleGroup
        Inherits RuleGroup
        Public Property MaxShiftLength As Integer
    End Class

    ''' <summary>A store's pay rules (tbLabourRule) and its pay scales (tbPayScale).</summary>
    Public Class PayRuleGroup
        Inherits RuleGroup
        Public Property EntityId As Long
        ''' <summary>The percentage of a limit from which overtime is alerted.</summary>
        Public Property OvertimeAlertThreshold As Decimal
        Public Property WeeklyOTThreshold As Double?

        ''' <summary>The store's pay scales; Nothing when it has none.</summary>
        Public Function GetDefaultPayGroup() As PayScaleSet
            Dim scales = ServicesDb.Query("qryRENVATECPayScale_ListByEntityID", Nothing, "@EntityID", EntityId).Rows.Cast(Of DataRow).Select(
                Function(r) New PayScale With {.Calculated = CType(CInt(r("Calculated")), PayScaleCategory),
                    .LabourPayCategoryValue = CType(CInt(r("LabourPayCategory")), LabourPayCategory), .ToHours = CDec(r("ToHours")), .Rate = CDec(r("Rate"))}).ToList()
            Return If(scales.Count = 0, Nothing, New PayScaleSet With {.PayScales = scales, .WeeklyOTThreshold = WeeklyOTThreshold})
        End Function
    End Class

    Public Class PayScaleSet
        Public Property PayScales As List(Of PayScale)
        ''' <summary>The hours of a pay cycle past which overtime is paid.</summary>
        Public Property WeeklyOTThreshold As Double?
    End Class

    ''' <summary>Hours of a day past ToHours are paid at Rate times the employee's rate, as LabourPayCategoryValue.</summary>
    Public Class PayScale
        Public Property Calculated As PayScaleCategory
        Public Property LabourPayCategoryValue As LabourPayCategory
        Public Property ToHours As Decimal
        Public Property Rate As Decimal
    End Class
End Namespace
