Imports Brinofen.BusinessObjects
Imports Brinofen.BusinessObjects.Labour
Imports Brinofen.Common.Utils
Imports Brinofen.Services.Interfaces.Labour
Imports Brinofen.Services.Labour.Rules
Imports Brinofen.Services.Labour.Rules.Enums
Imports StructureMap

Namespace Global.Brinofen.Services.Labour
    ''' <summary>
    ''' Builds an Employee from query rows that can each carry one job.
    ''' </summary>
    Public Class EmployeeService
        ''' <summary>The employee with their jobs; Nothing when there is none.</summary>
        Public Shared Function GetById(ByVal systemEmployeeId As Long) As Employee
            ' Name and pay rate come from the first row only; each row with a non-null LabourJobID
            ' adds an EmployeeJob, so a job repeated over rows is added twice.
            Dim rows = ServicesDb.Query("qryRENVATECEmployee_GetByID", Nothing, "@SystemEmployeeID", systemEmployeeId).Rows
            If rows.Count = 0 Then Return Nothing
            ' CStr and CDec throw when FullName or PayRate is null.
            Dim employee As New Employee With {.SystemEmployeeId = systemEmployeeId, .FullName = CStr(rows(0)("FullName")), .PayRate = CDec(rows(0)("PayRate"))}
            For Each r As DataRow In rows
                If r("LabourJobID") IsNot DBNull.Value Then employee.Jobs.Add(New EmployeeJob With {.LabourJob = New LabourJob With {.LabourJobID = CInt(r("LabourJobID")), .ExcludePay = CBool(r("ExcludePay"))}})
            Next
            Return employee
        End Function
    End Class

    Public Class ScheduledShiftService
        ''' <summary>The employee's rostered shifts at the entity on the labour days from to to.</summary>
        Public Shared Function GetShiftsByEmployee(ByVal systemEmployeeId As Long, ByVal entityId As Long, ByVal fromDay As Date, ByVal toDay As Date) As List(Of ScheduledShift)
            ' Time parts are dropped from the bounds; a null LabourDay, StartTime or EndTime
            ' throws in CDate.
            Return ServicesDb.Query("qryRENVATECScheduledShift_ListByEmployee", Nothing, "@SystemEmployeeID", systemEmployeeId, "@EntityID", entityId, "@FromDay", fromDay.Date, "@ToDay", toDay.Date).Rows.
                Cast(Of DataRow).Select(Function(r) New ScheduledShift With {.LabourDay = CDate(r("LabourDay")), .StartTime = CDate(r("StartTime")), .EndTime = CDate(r("EndTime"))}).ToList()
        End Function
    End Class

    Partial Public Class WorkedShiftService
        ''' <summary>The shifts of the entity's labour days from to to, with their rostered times.</summary>
        Public Shared Function GetAttendanceForLabourDayRange(ByVal entityId As Long, ByVal fromDay As Date, ByVal toDay As Date) As IWorkedShiftList
            ' ProcessAllLabourPay reads this for each entity it allocates; only the four start and
            ' end times may be null, every other column is required.
            Dim list As New WorkedShiftList
            For Each r As DataRow In ServicesDb.Query("qryRENVATECWorkedShift_ListByLabourDayRange", Nothing, "@EntityID", entityId, "@FromDay", fromDay.Date, "@ToDay", toDay.Date).Rows
                list.Add(New WorkedShift With {.WorkedShiftId = CLng(r("WorkedShiftID")), .EntityId = CLng(r("EntityID")), .SystemEmployeeId = CLng(r("SystemEmployeeID")),
                    .EmployeeName = CStr(r("EmployeeName")), .LabourDay = CDate(r("LabourDay")), .Active = CBool(r("Active")),
                    .StartTime = NullableDate(r("StartTime")), .EndTime = NullableDate(r("EndTime")),
                    .ScheduledStartTime = NullableDate(r("ScheduledStartTime")), .ScheduledEndTime = NullableDate(r("ScheduledEndTime"))})
            Next
            Return list
        End Function

        Private Shared Function NullableDate(ByVal value As Object) As Date?
            ' The CType to Date? matters: If(cond, Nothing, CDate(value)) would be typed Date,
            ' turning Nothing into Date.MinValue instead of null.
            Return If(value Is DBNull.Value, Nothing, CType(CDate(value), Date?))
        End Function
    End Class

    <Pluggable("Default")>
    Public Class LabourPayAllocationStatusService
        Implements ILabourPayAllocationStatusService

        ''' <summary>
        ''' No status row answers Nothing; a null ProcessTime becomes Date.MinValue, so callers test
        ''' for that value rather than for null.
        ''' </summary>
        Public Function GetByEntityId(ByVal entityId As Long) As LabourPayAllocationStatus Implements ILabourPayAllocationStatusService.GetByEntityId
            Dim rows = ServicesDb.Query("qryRENVATECLabourPayAllocationStatus_Get", Nothing, "@EntityID", entityId).Rows
            If rows.Count = 0 Then Return Nothing
            Return New LabourPayAllocationStatus With {.EntityId = entityId, .PayAllocationStatus = CInt(rows(0)("PayAllocationStatus")),
                .ProcessTime = If(rows(0)("ProcessTime") Is DBNull.Value, Date.MinValue, CDate(rows(0)("ProcessTime")))}
        End Function

        ''' <summary>Saves the state; saving it idle (0) stamps ProcessTime with the time the run ended.</summary>
        Public Sub Save(ByVal status As LabourPayAllocationStatus) Implements ILabourPayAllocationStatusService.Save
            ' The object's ProcessTime changes only when the saved row answers a non-null one;
            ' otherwise it keeps the value it had.
            Dim time = ServicesDb.Query("qryRENVATECLabourPayAllocationStatus_Save", Nothing, "@EntityID", status.EntityId, "@PayAllocationStatus", status.PayAllocationStatus).Rows(0)("ProcessTime")
            If time IsNot DBNull.Value Then status.ProcessTime = CDate(time)
        End Sub
    End Class

    Public Class AnalysisService
        ''' <summary>The store's pay cycle (tbLabourRule.PayCycleStart and PayCycleDays; else Monday to Sunday) holding the day.</summary>
        Public Shared Function GetPayCycleForDate(ByVal entityId As Long, ByVal day As Date) As DateTimeRange
            Dim row = ServicesDb.Query("qryRENVATECLabour_GetPayCycleForDate", Nothing, "@EntityID", entityId, "@Day", day.Date).Rows(0)
            ' NotifyStoresWithNoConfirmedSchedule steps to the next cycle with End.AddDays(1), so
            ' End is read as the cycle's last day.
            Return New DateTimeRange(CDate(row("StartDate")), CDate(row("EndDate")))
        End Function

        ''' <summary>
        ''' Allocates the pay of each store's ended shifts on the selected labour days (tbLabourPayAllocation,
        ''' replacing what was there): an employee's hours of a day past a Base pay scale's ToHours are paid
        ''' at its rate and category, the hours before the first at the employee's rate.
        ''' </summary>
        Public Shared Sub ProcessAllLabourPay(ByVal entityIds As List(Of Long), ByVal options As LabourProcessingOptions, ByVal notifier As ProgressNotifier(Of ProcessingProgress))
            ' One start time for the whole run, so ShiftsPerSecond averages over all entities
            ' processed so far, not per entity.
            Dim started = Date.Now
            For Each entityId In entityIds
                Dim rules = Global.Brinofen.Services.BaseSystem.Rules.RuleService.LoadRuleGroupByEntityId(Of PayRuleGroup)(BusinessObjects.BaseSystem.Rules.RuleModule.Labour, entityId, Nothing)
                Dim scaleSet = If(rules Is Nothing, Nothing, rules.GetDefaultPayGroup())
                ' Only Base scales count, in ascending ToHours, since each band ends at the next
                ' scale's ToHours; with no rule group or no scales every hour is paid at the
                ' employee's rate as Normal.
                Dim scales = If(scaleSet Is Nothing, New List(Of PayScale), scaleSet.PayScales.Where(Function(s) s.Calculated = PayScaleCategory.Base).OrderBy(Function(s) s.ToHours).ToList())
                ' Deleting first makes a rerun over the same days replace allocations rather than
                ' add to them; shifts filtered out below are left with none.
                ServicesDb.Execute("qryRENVATECLabourPayAllocation_Delete", Nothing, "@EntityID", entityId, "@FromDay", options.SelectedStartDate.Date, "@ToDay", options.SelectedEndDate.Date)
                Dim shifts = WorkedShiftService.GetAttendanceForLabourDayRange(entityId, options.SelectedStartDate, options.SelectedEndDate).Where(Function(s) s.Active AndAlso s.NetPayHours.HasValue)
                ' Key makes groups compare by employee and day; VB anonymous types without Key
                ' properties compare by reference, which would give one group per shift.
                For Each empDay In shifts.GroupBy(Function(s) New With {Key s.SystemEmployeeId, Key s.LabourDay})
                    Dim payRate = EmployeeService.GetById(empDay.Key.SystemEmployeeId.Value).PayRate
                    ' Hours already allocated on this employee's day; shifts in start order fill
                    ' the lower bands first, and each later shift starts where the earlier ones
                    ' stopped.
                    Dim done As Decimal = 0
                    For Each shift As WorkedShift In empDay.OrderBy(Function(s) s.StartTime)
                        Dim hours = CDec(shift.NetPayHours.Value)
                        ' Bands: up to the first scale at the employee's rate, then each scale up to the next.
                        For i = -1 To scales.Count - 1
                            ' Example: scales at 8 h (rate 1.5) and 10 h (rate 2), pay rate 20,
                            ' shifts of 6 h then 5 h. The first gives 6 h Normal; the second, with
                            ' done at 6, gives 2 h under 8 (40.00), 2 h from 8 to 10 (60.00) and 1
                            ' h past 10 (40.00).
                            Dim bandStart = If(i < 0, 0D, scales(i).ToHours), bandEnd = If(i + 1 < scales.Count, scales(i + 1).ToHours, Decimal.MaxValue)
                            Dim inBand = Math.Min(done + hours, bandEnd) - Math.Max(done, bandStart)
                            ' The shift misses this band; two scales with equal ToHours leave an
                            ' empty band that is skipped here.
                            If inBand <= 0 Then Continue For
                            Dim rate = If(i < 0, 1D, scales(i).Rate)
                            ' One row is written per shift per band it reaches; each Amount is
                            ' rounded on its own, to even at midpoints, so the rows' sum can
                            ' differ from a rounded total.
                            ServicesDb.Execute("qryRENVATECLabourPayAllocation_Insert", Nothing, "@WorkedShiftID", shift.WorkedShiftId, "@EntityID", entityId,
                                "@SystemEmployeeID", empDay.Key.SystemEmployeeId.Value, "@LabourDay", empDay.Key.LabourDay,
                                "@LabourPayCategory", CInt(If(i < 0, LabourPayCategory.Normal, scales(i).LabourPayCategoryValue)),
                                "@Hours", inBand, "@Amount", Math.Round(inBand * payRate * rate, 2))
                        Next
                        done += hours
                        notifier.State.NumberShiftsProcessed += 1
                        ' The 0.001-second floor keeps the division finite if the first shift
                        ' finishes within the same clock tick as the start.
                        notifier.State.ShiftsPerSecond = notifier.State.NumberShiftsProcessed / Math.Max((Date.Now - started).TotalSeconds, 0.001)
                    Next
                Next
            Next
        End Sub
    End Class

    <Pluggable("Default")>
    Public Class ResourceScheduleService
        Implements IResourceScheduleService

        ''' <summary>
        ''' Each online store with a Labour zone whose roster (tbResourceSchedule) for the pay cycle after
        ''' the one holding its local today is not confirmed gets a LabourScheduleNotConfirmed notice.
        ''' </summary>
        Public Sub NotifyStoresWithNoConfirmedSchedule() Implements IResourceScheduleService.NotifyStoresWithNoConfirmedSchedule
            For Each store In EntityService.ListByOnlineEntityTypeID(EntityType.Store)
                ' Stores without a Labour zone get no check.
                If EntityZoneService.GetEntityZone(store.EntityID, "Labour") Is Nothing Then Continue For
                ' A Monday-to-Sunday cycle and a local Wednesday give that week's Sunday as End;
                ' the next day, a Monday, picks the following week as nextCycle.
                Dim nextCycle = AnalysisService.GetPayCycleForDate(store.EntityID, AnalysisService.GetPayCycleForDate(store.EntityID, EntityService.GetLocalEntityTime(store.EntityID).Date).End.AddDays(1))
                ' Any confirmed roster for the store and that start date skips the notice; nothing
                ' here records a sent notice, so each run repeats the check.
                If CInt(ServicesDb.Query("qryRENVATECResourceSchedule_CountConfirmed", Nothing, "@EntityID", store.EntityID, "@StartDate", nextCycle.Start).Rows(0)(0)) > 0 Then Continue For
                AutoNotificationService.SendAutoNotificationByNoticeType(AutoNotification.AutoNotificationType.LabourScheduleNotConfirmed, "Labour schedule not confirmed",
                    String.Format("Store: {0}{1}The labour schedule starting {2:MM/dd/yyyy} has not been confirmed.", store.Entity, Environment.NewLine, nextCycle.Start), 0, store.EntityID)
            Next
        End Sub
    End Class
End Namespace
