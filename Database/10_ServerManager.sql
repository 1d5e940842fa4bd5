-- ============================================================================================
-- Server Manager: tasks, their schedule, monitors, the audit and polled logs
-- ============================================================================================
CREATE TABLE IF NOT EXISTS dbo.tbTask (
    TaskNameId serial PRIMARY KEY,
    TaskName varchar(100) NOT NULL UNIQUE,
    TaskDescription varchar(255)
);

-- One schedule row a task: when it last ran, when it is next due, and the minutes between runs
-- (NULL or 0: it runs once at NextStart and then waits for a new NextStart).
CREATE TABLE IF NOT EXISTS dbo.tbTaskSchedule (
    TaskNameId int PRIMARY KEY REFERENCES dbo.tbTask (TaskNameId),
    LastRunTime timestamp,
    NextStart timestamp,
    IntervalMinutes int
);

CREATE TABLE IF NOT EXISTS dbo.tbMonitor (
    MonitorID serial PRIMARY KEY,
    Source varchar(100) NOT NULL,
    MonitorName varchar(200) NOT NULL,
    WarningMaxThreshold int,
    ErrorMaxThreshold int,
    WarningRepeatHours int,
    ErrorRepeatHours int,
    UNIQUE (Source, MonitorName)
);

CREATE TABLE IF NOT EXISTS dbo.tbAuditLog (
    AuditLogID serial PRIMARY KEY,
    AuditDate timestamp NOT NULL,
    Category varchar(100),
    Title varchar(255),
    Message text,
    Value1 int,
    Value2 int,
    Source varchar(100),
    UserName varchar(100),
    Application varchar(100)
);

CREATE TABLE IF NOT EXISTS dbo.tbPolledLog (
    PolledLogID serial PRIMARY KEY,
    LogDate timestamp NOT NULL DEFAULT now(),
    EntityID varchar(20), PollDate varchar(30), PollTime varchar(30), FileName varchar(255),
    RegisterID varchar(20), POSType varchar(50), Status int, Message varchar(255),
    UserName varchar(100), Records int, Errors int, Detail text, Page varchar(100),
    ProcName varchar(100), Extra varchar(255)
);

-- A task's row, made the first time the task asks for it.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECTask_GetTask(taskname varchar)
RETURNS TABLE ("TaskNameId" int, "TaskDescription" varchar) LANGUAGE sql AS $$
    INSERT INTO dbo.tbTask (TaskName, TaskDescription) VALUES (taskname, taskname)
    ON CONFLICT (TaskName) DO NOTHING;
    SELECT t.TaskNameId, t.TaskDescription FROM dbo.tbTask t WHERE t.TaskName = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTask_GetNextStartTime(tasknameid int)
RETURNS TABLE ("NextStart" timestamp) LANGUAGE sql AS $$
    SELECT s.NextStart FROM dbo.tbTaskSchedule s WHERE s.TaskNameId = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTask_GetLastRunTime(tasknameid int)
RETURNS TABLE ("LastRunTime" timestamp, "NextStart" timestamp) LANGUAGE sql AS $$
    SELECT s.LastRunTime, s.NextStart FROM dbo.tbTaskSchedule s WHERE s.TaskNameId = $1;
$$;

-- Records the run and moves NextStart on by whole intervals to the first time after now (one
-- interval when it is already ahead, as for a task started a moment early or run by hand); a
-- task with no interval has no next start until one is set.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECTask_UpdateLastRunTime(tasknameid int)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO dbo.tbTaskSchedule (TaskNameId) SELECT $1
    WHERE EXISTS (SELECT 1 FROM dbo.tbTask t WHERE t.TaskNameId = $1)
    ON CONFLICT (TaskNameId) DO NOTHING;
    UPDATE dbo.tbTaskSchedule s SET LastRunTime = now()::timestamp,
        NextStart = CASE WHEN coalesce(s.IntervalMinutes, 0) <= 0 OR s.NextStart IS NULL THEN NULL
            ELSE s.NextStart + make_interval(mins => s.IntervalMinutes
                * (greatest(floor(extract(epoch FROM now()::timestamp - s.NextStart) / 60 / s.IntervalMinutes)::int, 0) + 1)) END
    WHERE s.TaskNameId = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTask_CreateMonitorDefaults(source varchar, monitorname varchar,
    warningmaxthreshold int, errormaxthreshold int, warningrepeathours int, errorrepeathours int)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO dbo.tbMonitor (Source, MonitorName, WarningMaxThreshold, ErrorMaxThreshold, WarningRepeatHours, ErrorRepeatHours)
    VALUES (source, monitorname, warningmaxthreshold, errormaxthreshold, warningrepeathours, errorrepeathours)
    ON CONFLICT (Source, MonitorName) DO NOTHING;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECAuditLog_Insert(auditdate timestamp, category varchar, title varchar,
    message text, value1 int, value2 int, source varchar, username varchar, application varchar)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO dbo.tbAuditLog (AuditDate, Category, Title, Message, Value1, Value2, Source, UserName, Application)
    VALUES (auditdate, category, title, message, value1, value2, source, username, application);
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECPolledLog_Insert(entityid varchar, polldate varchar, polltime varchar,
    filename varchar, registerid varchar, postype varchar, status int, message varchar, username varchar,
    records int, errors int, detail text, page varchar, procname varchar, extra varchar)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO dbo.tbPolledLog (EntityID, PollDate, PollTime, FileName, RegisterID, POSType, Status, Message,
        UserName, Records, Errors, Detail, Page, ProcName, Extra)
    VALUES (entityid, polldate, polltime, filename, registerid, postype, status, message, username, records,
        errors, detail, page, procname, extra);
$$;

-- ============================================================================================
-- TaskMaintenance: trading weeks and the polled data they hold
-- ============================================================================================
CREATE TABLE IF NOT EXISTS dbo.tbWeek (
    WeekID serial PRIMARY KEY,
    EntityID int,
    StartDate timestamp NOT NULL,
    EndDate timestamp NOT NULL,
    Closed boolean NOT NULL DEFAULT false,
    ClosedBy varchar(100),
    ClosedDate timestamp
);

CREATE TABLE IF NOT EXISTS dbo.tbPolledData (
    PolledDataID bigserial PRIMARY KEY,
    EntityID int,
    TransactionDate timestamp NOT NULL,
    PollItem varchar(100),
    Quantity numeric(18, 4),
    Amount numeric(18, 4)
);

-- Closes every open week that ended more than numweeks weeks ago.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECSystem_AutoCloseWeeks(numweeks int, username varchar)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbWeek SET Closed = true, ClosedBy = username, ClosedDate = now()::timestamp
    WHERE NOT Closed AND EndDate < now()::timestamp - make_interval(weeks => numweeks);
$$;

-- Deletes at most maxrecords rows of polled data older than numweeks weeks that lie in a closed
-- week, and answers how many went.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECSystem_DeletePolledData(numweeks int, maxrecords int, username varchar)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    WITH gone AS (
        DELETE FROM dbo.tbPolledData WHERE PolledDataID IN (
            SELECT p.PolledDataID FROM dbo.tbPolledData p
            WHERE p.TransactionDate < now()::timestamp - make_interval(weeks => numweeks)
              AND EXISTS (SELECT 1 FROM dbo.tbWeek w WHERE w.Closed
                          AND (w.EntityID IS NULL OR w.EntityID = p.EntityID)
                          AND p.TransactionDate >= w.StartDate AND p.TransactionDate < w.EndDate + interval '1 day')
            ORDER BY p.TransactionDate LIMIT maxrecords)
        RETURNING 1)
    SELECT count(*)::int FROM gone;
$$;
