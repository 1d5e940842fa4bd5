-- ============================================================================================
-- Labour and work orders: employees and jobs, worked and rostered shifts, labour
-- rules and pay scales, pay allocation, rosters, assets and work orders, multi-tasks.
-- ============================================================================================
CREATE TABLE IF NOT EXISTS dbo.tbEntity (EntityID serial PRIMARY KEY);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS Entity varchar(100);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS Contact_Email varchar(255);

CREATE TABLE IF NOT EXISTS dbo.tbZone (ZoneID serial PRIMARY KEY);
ALTER TABLE dbo.tbZone ADD COLUMN IF NOT EXISTS Zone varchar(100);
CREATE TABLE IF NOT EXISTS dbo.tbEntityZone (EntityZoneID serial PRIMARY KEY);
ALTER TABLE dbo.tbEntityZone ADD COLUMN IF NOT EXISTS ZoneID int;
ALTER TABLE dbo.tbEntityZone ADD COLUMN IF NOT EXISTS EntityID int;

CREATE TABLE IF NOT EXISTS dbo.tbEmployee (EmployeeID serial PRIMARY KEY);
ALTER TABLE dbo.tbEmployee ADD COLUMN IF NOT EXISTS FirstName varchar(50);
ALTER TABLE dbo.tbEmployee ADD COLUMN IF NOT EXISTS LastName varchar(50);
ALTER TABLE dbo.tbEmployee ADD COLUMN IF NOT EXISTS PayRate numeric(10,2) NOT NULL DEFAULT 0;

-- Jobs; ExcludePay marks a salaried (manager) job.
CREATE TABLE IF NOT EXISTS dbo.tbLabourJob (LabourJobID serial PRIMARY KEY, LabourJob varchar(50), ExcludePay boolean NOT NULL DEFAULT false);
CREATE TABLE IF NOT EXISTS dbo.tbEmployeeJob (EmployeeJobID serial PRIMARY KEY, EmployeeID int, LabourJobID int);

CREATE TABLE IF NOT EXISTS dbo.tbWorkedShift (WorkedShiftID serial PRIMARY KEY);
ALTER TABLE dbo.tbWorkedShift ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbWorkedShift ADD COLUMN IF NOT EXISTS SystemEmployeeID int;
ALTER TABLE dbo.tbWorkedShift ADD COLUMN IF NOT EXISTS LabourDay date;
ALTER TABLE dbo.tbWorkedShift ADD COLUMN IF NOT EXISTS StartTime timestamp;
ALTER TABLE dbo.tbWorkedShift ADD COLUMN IF NOT EXISTS EndTime timestamp;
ALTER TABLE dbo.tbWorkedShift ADD COLUMN IF NOT EXISTS Active boolean NOT NULL DEFAULT true;
ALTER TABLE dbo.tbWorkedShift ADD COLUMN IF NOT EXISTS ScheduledShiftID int;

CREATE TABLE IF NOT EXISTS dbo.tbScheduledShift (
    ScheduledShiftID serial PRIMARY KEY, EntityID int, SystemEmployeeID int, LabourDay date, StartTime timestamp, EndTime timestamp);

-- A store's labour rules: the longest shift (minutes), the overtime alert percentage, the hours of
-- a pay cycle past which overtime is paid, and its pay cycle (a first day and its length).
CREATE TABLE IF NOT EXISTS dbo.tbLabourRule (
    EntityID int PRIMARY KEY, MaxShiftLength int, OvertimeAlertThreshold numeric(6,2), WeeklyOTThreshold numeric(6,2),
    PayCycleStart date, PayCycleDays int);
-- Calculated: 1 Base, 2 Saturday, 3 OverTime; LabourPayCategory: 1 Normal, 2 OverTime, 3 DoubleTime.
CREATE TABLE IF NOT EXISTS dbo.tbPayScale (
    PayScaleID serial PRIMARY KEY, EntityID int, Calculated int, LabourPayCategory int, ToHours numeric(6,2), Rate numeric(6,3));

CREATE TABLE IF NOT EXISTS dbo.tbLabourPayAllocationStatus (EntityID int PRIMARY KEY, PayAllocationStatus int NOT NULL DEFAULT 0, ProcessTime timestamp);
CREATE TABLE IF NOT EXISTS dbo.tbLabourPayAllocation (
    LabourPayAllocationID serial PRIMARY KEY, WorkedShiftID int, EntityID int, SystemEmployeeID int, LabourDay date,
    LabourPayCategory int, Hours numeric(8,2), Amount numeric(12,2));

-- A store's roster for the pay cycle starting StartDate.
CREATE TABLE IF NOT EXISTS dbo.tbResourceSchedule (ResourceScheduleID serial PRIMARY KEY, EntityID int, StartDate date, Confirmed boolean NOT NULL DEFAULT false);

CREATE TABLE IF NOT EXISTS dbo.tbAsset (AssetID serial PRIMARY KEY, EntityID int, UserID int, Asset varchar(100));
-- Status: Logged until approved; Approved (by a user) or AutoApproved closes it (ClosedDate).
CREATE TABLE IF NOT EXISTS dbo.tbAssetWorkOrder (
    AssetWorkOrderID serial PRIMARY KEY, AssetID int, ProblemDescription varchar(1000), LoggedDate timestamp,
    Status varchar(20) NOT NULL DEFAULT 'Logged', ClosedDate timestamp);

CREATE TABLE IF NOT EXISTS dbo.tbMultiTask (MultiTaskID serial PRIMARY KEY, Name varchar(100) UNIQUE);
CREATE TABLE IF NOT EXISTS dbo.tbMultiTaskStep (MultiTaskStepID serial PRIMARY KEY, MultiTaskID int, Sequence int, TaskNameId int);

CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntity_GetContactByEntityID(entityid bigint)
RETURNS TABLE ("EntityID" int, "Entity" varchar, "Contact_Email" varchar) LANGUAGE sql AS $$
    SELECT e.EntityID, e.Entity, e.Contact_Email FROM dbo.tbEntity e WHERE e.EntityID = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntityZone_GetByZoneName(entityid bigint, zone varchar)
RETURNS TABLE ("EntityID" int, "Entity" varchar, "ZoneID" int) LANGUAGE sql AS $$
    SELECT e.EntityID, e.Entity, z.ZoneID FROM dbo.tbEntityZone ez JOIN dbo.tbZone z ON z.ZoneID = ez.ZoneID
    JOIN dbo.tbEntity e ON e.EntityID = ez.EntityID WHERE ez.EntityID = $1 AND z.Zone = $2 LIMIT 1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECEmployee_GetByID(systememployeeid bigint)
RETURNS TABLE ("FullName" text, "PayRate" numeric, "LabourJobID" int, "ExcludePay" boolean) LANGUAGE sql AS $$
    SELECT trim(coalesce(p.FirstName, '') || ' ' || coalesce(p.LastName, '')), p.PayRate, j.LabourJobID, j.ExcludePay
    FROM dbo.tbEmployee p LEFT JOIN dbo.tbEmployeeJob ej ON ej.EmployeeID = p.EmployeeID LEFT JOIN dbo.tbLabourJob j ON j.LabourJobID = ej.LabourJobID
    WHERE p.EmployeeID = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECScheduledShift_ListByEmployee(systememployeeid bigint, entityid bigint, fromday timestamp, today timestamp)
RETURNS TABLE ("LabourDay" timestamp, "StartTime" timestamp, "EndTime" timestamp) LANGUAGE sql AS $$
    SELECT s.LabourDay::timestamp, s.StartTime, s.EndTime FROM dbo.tbScheduledShift s
    WHERE s.SystemEmployeeID = $1 AND s.EntityID = $2 AND s.LabourDay BETWEEN $3::date AND $4::date ORDER BY s.StartTime;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECWorkedShift_ListByLabourDayRange(entityid bigint, fromday timestamp, today timestamp)
RETURNS TABLE ("WorkedShiftID" int, "EntityID" int, "SystemEmployeeID" int, "EmployeeName" text, "LabourDay" timestamp, "Active" boolean,
               "StartTime" timestamp, "EndTime" timestamp, "ScheduledStartTime" timestamp, "ScheduledEndTime" timestamp) LANGUAGE sql AS $$
    SELECT s.WorkedShiftID, s.EntityID, s.SystemEmployeeID, trim(coalesce(p.FirstName, '') || ' ' || coalesce(p.LastName, '')),
           s.LabourDay::timestamp, s.Active, s.StartTime, s.EndTime, r.StartTime, r.EndTime
    FROM dbo.tbWorkedShift s LEFT JOIN dbo.tbEmployee p ON p.EmployeeID = s.SystemEmployeeID
    LEFT JOIN dbo.tbScheduledShift r ON r.ScheduledShiftID = s.ScheduledShiftID
    WHERE s.EntityID = $1 AND s.LabourDay BETWEEN $2::date AND $3::date ORDER BY s.StartTime;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECLabourRule_GetByEntityID(entityid bigint)
RETURNS TABLE ("MaxShiftLength" int, "OvertimeAlertThreshold" numeric, "WeeklyOTThreshold" numeric) LANGUAGE sql AS $$
    SELECT r.MaxShiftLength, r.OvertimeAlertThreshold, r.WeeklyOTThreshold FROM dbo.tbLabourRule r WHERE r.EntityID = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECPayScale_ListByEntityID(entityid bigint)
RETURNS TABLE ("Calculated" int, "LabourPayCategory" int, "ToHours" numeric, "Rate" numeric) LANGUAGE sql AS $$
    SELECT s.Calculated, s.LabourPayCategory, s.ToHours, s.Rate FROM dbo.tbPayScale s WHERE s.EntityID = $1 ORDER BY s.ToHours;
$$;

-- The pay cycle holding the day: PayCycleDays-long cycles from PayCycleStart (default: weeks from a Monday).
CREATE OR REPLACE FUNCTION dbo.qryRENVATECLabour_GetPayCycleForDate(entityid bigint, day timestamp)
RETURNS TABLE ("StartDate" timestamp, "EndDate" timestamp) LANGUAGE sql AS $$
    SELECT (c.s + c.n * floor(($2::date - c.s)::numeric / c.n)::int)::timestamp,
           (c.s + c.n * floor(($2::date - c.s)::numeric / c.n)::int + c.n - 1)::timestamp
    FROM (SELECT coalesce((SELECT r.PayCycleStart FROM dbo.tbLabourRule r WHERE r.EntityID = $1), DATE '2000-01-03') AS s,
                 coalesce((SELECT nullif(r.PayCycleDays, 0) FROM dbo.tbLabourRule r WHERE r.EntityID = $1), 7) AS n) c;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECLabourPayAllocationStatus_Get(entityid bigint)
RETURNS TABLE ("PayAllocationStatus" int, "ProcessTime" timestamp) LANGUAGE sql AS $$
    SELECT s.PayAllocationStatus, s.ProcessTime FROM dbo.tbLabourPayAllocationStatus s WHERE s.EntityID = $1;
$$;

-- Saving a store idle (0) stamps ProcessTime: the time its run ended.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECLabourPayAllocationStatus_Save(entityid bigint, payallocationstatus int)
RETURNS TABLE ("ProcessTime" timestamp) LANGUAGE sql AS $$
    INSERT INTO dbo.tbLabourPayAllocationStatus AS s (EntityID, PayAllocationStatus, ProcessTime)
    VALUES ($1, $2, CASE WHEN $2 = 0 THEN localtimestamp END)
    ON CONFLICT (EntityID) DO UPDATE SET PayAllocationStatus = $2, ProcessTime = CASE WHEN $2 = 0 THEN localtimestamp ELSE s.ProcessTime END
    RETURNING ProcessTime;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECLabourPayAllocation_Delete(entityid bigint, fromday timestamp, today timestamp)
RETURNS void LANGUAGE sql AS $$
    DELETE FROM dbo.tbLabourPayAllocation a WHERE a.EntityID = $1 AND a.LabourDay BETWEEN $2::date AND $3::date;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECLabourPayAllocation_Insert(workedshiftid bigint, entityid bigint, systememployeeid bigint, labourday timestamp,
                                                                      labourpaycategory int, hours numeric, amount numeric)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO dbo.tbLabourPayAllocation (WorkedShiftID, EntityID, SystemEmployeeID, LabourDay, LabourPayCategory, Hours, Amount)
    VALUES ($1, $2, $3, $4::date, $5, $6, $7);
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECResourceSchedule_CountConfirmed(entityid bigint, startdate timestamp)
RETURNS TABLE ("Confirmed" int) LANGUAGE sql AS $$
    SELECT count(*)::int FROM dbo.tbResourceSchedule r WHERE r.EntityID = $1 AND r.StartDate = $2::date AND r.Confirmed;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECAsset_GetByID(assetid bigint)
RETURNS TABLE ("EntityID" int, "UserID" int) LANGUAGE sql AS $$
    SELECT a.EntityID, coalesce(a.UserID, 0) FROM dbo.tbAsset a WHERE a.AssetID = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECAssetWorkOrder_ListUnapproved(days int)
RETURNS TABLE ("AssetWorkOrderID" int, "AssetID" int, "ProblemDescription" varchar, "LoggedDate" timestamp) LANGUAGE sql AS $$
    SELECT w.AssetWorkOrderID, w.AssetID, w.ProblemDescription, w.LoggedDate FROM dbo.tbAssetWorkOrder w
    WHERE w.Status = 'Logged' AND w.LoggedDate < localtimestamp - make_interval(days => $1) ORDER BY w.AssetWorkOrderID;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECAssetWorkOrder_AutoClose(days int)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbAssetWorkOrder SET Status = 'AutoApproved', ClosedDate = localtimestamp
    WHERE Status = 'Logged' AND LoggedDate < localtimestamp - make_interval(days => $1);
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECMultiTask_ListSteps(name varchar)
RETURNS TABLE ("Sequence" int, "TaskNameId" int, "TaskDescription" varchar) LANGUAGE sql AS $$
    SELECT s.Sequence, s.TaskNameId, t.TaskDescription FROM dbo.tbMultiTask m JOIN dbo.tbMultiTaskStep s ON s.MultiTaskID = m.MultiTaskID
    LEFT JOIN dbo.tbTask t ON t.TaskNameId = s.TaskNameId WHERE m.Name = $1 ORDER BY s.Sequence;
$$;
