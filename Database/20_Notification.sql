-- ============================================================================================
-- Monitoring and notification: entities, site identity, monitors, auto-notification recipients,
-- alerts, work restrictions, leases and contracts
-- ============================================================================================
CREATE TABLE IF NOT EXISTS dbo.tbEntity (EntityID serial PRIMARY KEY);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS Entity varchar(100);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS EntityTypeID int;
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS Online boolean NOT NULL DEFAULT true;
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS GroupName varchar(100);
-- The store's clock: minutes ahead of UTC (NULL: the server's clock); its labour day starts at
-- LabourDayStartHour.
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS LabourDayStartHour int NOT NULL DEFAULT 0;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntity_GetByID(entityid bigint)
RETURNS TABLE ("EntityID" int, "Entity" varchar, "EntityTypeID" int) LANGUAGE sql AS $$
    SELECT e.EntityID, e.Entity, e.EntityTypeID FROM dbo.tbEntity e WHERE e.EntityID = $1;
$$;

-- entitytypeid 0 lists every entity; onlineonly leaves out the entities that are offline.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntity_List(entitytypeid bigint, onlineonly boolean)
RETURNS TABLE ("EntityID" int, "Entity" varchar, "EntityTypeID" int) LANGUAGE sql AS $$
    SELECT e.EntityID, e.Entity, e.EntityTypeID FROM dbo.tbEntity e
    WHERE ($1 = 0 OR e.EntityTypeID = $1) AND (NOT $2 OR e.Online) ORDER BY e.EntityID;
$$;


-- The site's name for an entity: the entity's own row, else the row for every entity (NULL).
CREATE TABLE IF NOT EXISTS dbo.tbSiteIdentity (
    SiteIdentityID serial PRIMARY KEY,
    EntityID int,
    SiteName varchar(100) NOT NULL,
    SiteShortName varchar(20) NOT NULL
);

CREATE OR REPLACE FUNCTION dbo.qryRENVATECSiteIdentity_GetByEntityID(entityid bigint)
RETURNS TABLE ("SiteName" varchar, "SiteShortName" varchar) LANGUAGE sql AS $$
    SELECT s.SiteName, s.SiteShortName FROM dbo.tbSiteIdentity s
    WHERE s.EntityID = $1 OR s.EntityID IS NULL ORDER BY s.EntityID NULLS LAST LIMIT 1;
$$;

-- ---------------------------------------------------------------------------------------------
-- Monitors: tbMonitor (10_ServerManager.sql) holds the thresholds (minutes) and repeat hours of a
-- service type (Source) and function (MonitorName); tbEntityMonitor the state of one entity's
-- monitor; tbMonitorRawData the events logged since the last processing.
-- ---------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS dbo.tbEntityMonitor (
    EntityMonitorID serial PRIMARY KEY,
    EntityID int NOT NULL,
    ServiceType varchar(100) NOT NULL,
    ServiceFunction varchar(200) NOT NULL,
    InUse boolean NOT NULL DEFAULT true,
    AlarmActive int NOT NULL DEFAULT 2,     -- 0 no alarm, 1 errors, 2 warnings and errors
    ReactivateAlarm timestamp,              -- set: the alarm is silenced
    AlertLastSent timestamp,                -- UTC
    Status int NOT NULL DEFAULT 0,          -- 0 ok, 1 warning, 2 error
    RawValue varchar(100),
    LastValueDate timestamp,
    UNIQUE (EntityID, ServiceType, ServiceFunction)
);

CREATE TABLE IF NOT EXISTS dbo.tbMonitorRawData (
    MonitorRawDataID bigserial PRIMARY KEY,
    EntityID int NOT NULL,
    ServiceType varchar(100) NOT NULL,
    ServiceFunction varchar(200) NOT NULL,
    RawValue varchar(100),
    LogDate timestamp NOT NULL DEFAULT localtimestamp
);

CREATE OR REPLACE FUNCTION dbo.qryRENVATECMonitor_LogData(entityid bigint, servicetype varchar, servicefunction varchar, rawvalue varchar)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO dbo.tbMonitorRawData (EntityID, ServiceType, ServiceFunction, RawValue) VALUES ($1, $2, $3, $4);
$$;

-- Moves the latest logged event of each monitor into its state, then sets each monitor's status
-- from the minutes since its last event against the thresholds of its type.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECMonitor_ProcessRawData()
RETURNS void LANGUAGE sql AS $$
    WITH raw AS (DELETE FROM dbo.tbMonitorRawData RETURNING *)
    INSERT INTO dbo.tbEntityMonitor (EntityID, ServiceType, ServiceFunction, RawValue, LastValueDate)
    SELECT DISTINCT ON (r.EntityID, r.ServiceType, r.ServiceFunction) r.EntityID, r.ServiceType, r.ServiceFunction, r.RawValue, r.LogDate
    FROM raw r ORDER BY r.EntityID, r.ServiceType, r.ServiceFunction, r.LogDate DESC, r.MonitorRawDataID DESC
    ON CONFLICT (EntityID, ServiceType, ServiceFunction) DO UPDATE SET RawValue = EXCLUDED.RawValue, LastValueDate = EXCLUDED.LastValueDate
    WHERE tbEntityMonitor.LastValueDate IS NULL OR tbEntityMonitor.LastValueDate <= EXCLUDED.LastValueDate;
    UPDATE dbo.tbEntityMonitor e SET Status = CASE
        WHEN extract(epoch FROM localtimestamp - e.LastValueDate) / 60 >= m.ErrorMaxThreshold THEN 2
        WHEN extract(epoch FROM localtimestamp - e.LastValueDate) / 60 >= m.WarningMaxThreshold THEN 1 ELSE 0 END
    FROM dbo.tbMonitor m WHERE m.Source = e.ServiceType AND m.MonitorName = e.ServiceFunction AND e.LastValueDate IS NOT NULL;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECMonitor_ListWarningOrError()
RETURNS TABLE ("EntityID" int, "Entity" varchar, "ServiceType" varchar, "ServiceFunction" varchar, "InUse" boolean,
    "AlarmActive" int, "ReactivateAlarm" timestamp, "AlertLastSent" timestamp, "Status" int, "RawValue" varchar,
    "AlarmWarningRepeatHours" int, "AlarmErrorRepeatHours" int) LANGUAGE sql AS $$
    SELECT e.EntityID, n.Entity, e.ServiceType, e.ServiceFunction, e.InUse, e.AlarmActive, e.ReactivateAlarm, e.AlertLastSent,
           e.Status, e.RawValue, m.WarningRepeatHours, m.ErrorRepeatHours
    FROM dbo.tbEntityMonitor e
    LEFT JOIN dbo.tbEntity n ON n.EntityID = e.EntityID
    LEFT JOIN dbo.tbMonitor m ON m.Source = e.ServiceType AND m.MonitorName = e.ServiceFunction
    WHERE e.Status IN (1, 2) ORDER BY e.EntityID, e.ServiceType, e.ServiceFunction;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECMonitor_UpdateAlertLastSent(entityid bigint, servicetype varchar, servicefunction varchar)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbEntityMonitor e SET AlertLastSent = now() AT TIME ZONE 'UTC'
    WHERE e.EntityID = $1 AND e.ServiceType = $2 AND e.ServiceFunction = $3;
$$;

-- ---------------------------------------------------------------------------------------------
-- Auto notification: who gets the mail of a notice type (AutoNotification.AutoNotificationType),
-- for one entity or (EntityID NULL) for every entity.
-- ---------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS dbo.tbAutoNotification (
    AutoNotificationID serial PRIMARY KEY,
    NoticeTypeID int NOT NULL,
    EntityID int,
    EmailAddress varchar(255) NOT NULL
);

CREATE OR REPLACE FUNCTION dbo.qryRENVATECAutoNotification_ListByNoticeType(noticetypeid bigint)
RETURNS TABLE ("AutoNotificationID" int, "NoticeTypeID" int, "EntityID" int, "EmailAddress" varchar) LANGUAGE sql AS $$
    SELECT a.AutoNotificationID, a.NoticeTypeID, a.EntityID, a.EmailAddress FROM dbo.tbAutoNotification a
    WHERE a.NoticeTypeID = $1 ORDER BY a.AutoNotificationID;
$$;

-- The recipients of the type for one entity: its own and those for every entity.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECAutoNotification_ListForEntity(noticetypeid bigint, entityid bigint)
RETURNS TABLE ("EmailAddress" varchar) LANGUAGE sql AS $$
    SELECT DISTINCT a.EmailAddress FROM dbo.tbAutoNotification a
    WHERE a.NoticeTypeID = $1 AND (a.EntityID IS NULL OR a.EntityID = $2) ORDER BY 1;
$$;

-- ---------------------------------------------------------------------------------------------
-- Alerts shown to a store's users (tbAlertUser: who is alerted for an entity).
-- ---------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS dbo.tbAlert (
    AlertID serial PRIMARY KEY,
    EntityID int,
    AlertTypeID int NOT NULL,
    Target int NOT NULL,
    Subject varchar(255),
    Description text,
    StartDate timestamp,
    EndDate timestamp,
    AutoOpen boolean NOT NULL DEFAULT false,
    NotifyWho varchar(50),
    CreatedByUser bigint,
    DateCreated timestamp NOT NULL DEFAULT localtimestamp,
    Acknowledged boolean NOT NULL DEFAULT false
);

CREATE TABLE IF NOT EXISTS dbo.tbAlertRecipient (
    AlertID int NOT NULL REFERENCES dbo.tbAlert (AlertID) ON DELETE CASCADE,
    UserName varchar(100) NOT NULL
);

CREATE TABLE IF NOT EXISTS dbo.tbAlertUser (
    EntityID int NOT NULL,
    UserName varchar(100) NOT NULL
);

CREATE OR REPLACE FUNCTION dbo.qryRENVATECAlert_ListUsersByEntityID(entityid bigint)
RETURNS TABLE ("UserName" varchar) LANGUAGE sql AS $$
    SELECT DISTINCT u.UserName FROM dbo.tbAlertUser u WHERE u.EntityID = $1 ORDER BY 1;
$$;

-- The latest alert of the type for the entity that nobody acknowledged (0: none).
CREATE OR REPLACE FUNCTION dbo.qryRENVATECAlert_GetNotAcknowledged(entityid bigint, alerttypeid bigint)
RETURNS TABLE ("AlertID" int) LANGUAGE sql AS $$
    SELECT coalesce(max(a.AlertID), 0) FROM dbo.tbAlert a WHERE a.EntityID = $1 AND a.AlertTypeID = $2 AND NOT a.Acknowledged;
$$;

-- Removes that alert and the earlier unacknowledged alerts of its entity and type.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECAlert_RemoveNotAcknowledged(alertid bigint)
RETURNS void LANGUAGE sql AS $$
    DELETE FROM dbo.tbAlert a USING dbo.tbAlert p
    WHERE p.AlertID = $1 AND a.EntityID = p.EntityID AND a.AlertTypeID = p.AlertTypeID AND NOT a.Acknowledged AND a.AlertID <= p.AlertID;
$$;

-- usernames: the recipients, separated by line feeds.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECAlert_Insert(entityid bigint, alerttypeid bigint, target bigint, subject varchar,
    description text, startdate timestamp, enddate timestamp, autoopen boolean, notifywho varchar, createdbyuser bigint,
    datecreated timestamp, usernames text)
RETURNS TABLE ("AlertID" int) LANGUAGE sql AS $$
    WITH a AS (
        INSERT INTO dbo.tbAlert (EntityID, AlertTypeID, Target, Subject, Description, StartDate, EndDate, AutoOpen, NotifyWho, CreatedByUser, DateCreated)
        VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11) RETURNING AlertID),
    r AS (INSERT INTO dbo.tbAlertRecipient (AlertID, UserName)
          SELECT a.AlertID, u FROM a, unnest(string_to_array($12, E'\n')) u WHERE u <> '')
    SELECT a.AlertID FROM a;
$$;

-- ---------------------------------------------------------------------------------------------
-- Labour: attended shifts and a store's work restrictions (Criteria: ViolationCriteria; hours).
-- ---------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS dbo.tbEmployee (EmployeeID serial PRIMARY KEY);
ALTER TABLE dbo.tbEmployee ADD COLUMN IF NOT EXISTS FirstName varchar(50);
ALTER TABLE dbo.tbEmployee ADD COLUMN IF NOT EXISTS LastName varchar(50);

CREATE TABLE IF NOT EXISTS dbo.tbWorkedShift (WorkedShiftID serial PRIMARY KEY);
ALTER TABLE dbo.tbWorkedShift ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbWorkedShift ADD COLUMN IF NOT EXISTS SystemEmployeeID int;
ALTER TABLE dbo.tbWorkedShift ADD COLUMN IF NOT EXISTS LabourDay date;
ALTER TABLE dbo.tbWorkedShift ADD COLUMN IF NOT EXISTS StartTime timestamp;
ALTER TABLE dbo.tbWorkedShift ADD COLUMN IF NOT EXISTS EndTime timestamp;

CREATE TABLE IF NOT EXISTS dbo.tbWorkRestrictionRule (
    WorkRestrictionRuleID serial PRIMARY KEY,
    EntityID int NOT NULL,
    Criteria int NOT NULL,
    MaxValue numeric(9, 2) NOT NULL,
    Threshold numeric(9, 2)
);

CREATE OR REPLACE FUNCTION dbo.qryRENVATECLabourDay_GetForCalendarDay(entityid bigint, calendartime timestamp)
RETURNS TABLE ("LabourDay" timestamp) LANGUAGE sql AS $$
    SELECT ($2 - make_interval(hours => coalesce((SELECT e.LabourDayStartHour FROM dbo.tbEntity e WHERE e.EntityID = $1), 0)))::date::timestamp;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECWorkedShift_GetAttendanceForDay(entityid bigint, labourday timestamp)
RETURNS TABLE ("WorkedShiftID" int, "EntityID" int, "SystemEmployeeID" int, "EmployeeName" text, "LabourDay" timestamp,
    "StartTime" timestamp, "EndTime" timestamp) LANGUAGE sql AS $$
    SELECT s.WorkedShiftID, s.EntityID, s.SystemEmployeeID, trim(coalesce(p.FirstName, '') || ' ' || coalesce(p.LastName, '')),
           s.LabourDay::timestamp, s.StartTime, s.EndTime
    FROM dbo.tbWorkedShift s LEFT JOIN dbo.tbEmployee p ON p.EmployeeID = s.SystemEmployeeID
    WHERE s.EntityID = $1 AND s.LabourDay = $2::date AND s.StartTime IS NOT NULL ORDER BY s.StartTime;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECWorkRestrictionRule_ListByEntityID(entityid bigint)
RETURNS TABLE ("Criteria" int, "MaxValue" numeric, "Threshold" numeric) LANGUAGE sql AS $$
    SELECT r.Criteria, r.MaxValue, r.Threshold FROM dbo.tbWorkRestrictionRule r WHERE r.EntityID = $1 ORDER BY r.WorkRestrictionRuleID;
$$;

-- ---------------------------------------------------------------------------------------------
-- Leases and contracts, their contacts, the reminders sent (tbNotificationLog) and every attempt
-- (tbNotificationAuditLog). Reminder: 'No Reminder' or 'N Days Prior'; parties: 'All Parties',
-- 'Lessor', 'Manager', 'Lessee', 'Sub-Lessee' / 'Party 1'..'Party 4'.
-- ---------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS dbo.tbContact (
    ContactID serial PRIMARY KEY,
    ContactName varchar(100),
    User_EMail varchar(255)
);

CREATE TABLE IF NOT EXISTS dbo.tbLease (
    LeaseID serial PRIMARY KEY,
    LeaseName varchar(100) NOT NULL,
    EntityID int,
    Active boolean NOT NULL DEFAULT true,
    ReviewDate date, ReviewRemindParties varchar(20), ReviewReminder varchar(20),
    SubLeaseReviewDate date, SubLeaseReviewRemindParties varchar(20), SubLeaseReviewReminder varchar(20),
    LeaseOptionDate date, OptionRemindParties varchar(20), OptionReminder varchar(20),
    SubLeaseOptionDate date, SubLeaseOptionRemindParties varchar(20), SubLeaseOptionReminder varchar(20),
    LessorContactID int, ManagerContactID int, LesseeContactID int, SubLesseeContactID int
);

CREATE TABLE IF NOT EXISTS dbo.tbContract (
    ContractID serial PRIMARY KEY,
    ContractTitle varchar(100) NOT NULL,
    ContractType varchar(50),
    EntityID int,
    Active boolean NOT NULL DEFAULT true,
    ReviewDate date, ReviewRemindParties varchar(20), ReviewReminder varchar(20),
    ContractOptionDate date, OptionRemindParties varchar(20), OptionReminder varchar(20),
    BetweenContactID int, And1ContactID int, And2ContactID int, And3ContactID int
);

CREATE TABLE IF NOT EXISTS dbo.tbNotificationLog (
    NotificationLogID serial PRIMARY KEY,
    ModuleID int NOT NULL,
    ModuleDate varchar(30) NOT NULL,
    Notification int,
    NotificationDate varchar(30),
    ModuleDateType varchar(50) NOT NULL,
    ModuleName varchar(50) NOT NULL
);

CREATE TABLE IF NOT EXISTS dbo.tbNotificationAuditLog (
    NotificationAuditLogID serial PRIMARY KEY,
    LogDate timestamp NOT NULL DEFAULT localtimestamp,
    ModuleName varchar(50), ModuleID int, ModuleDateType varchar(50), ModuleDate varchar(30),
    ContactID int, EMailAddress varchar(255), EMail text, LogStatus int, LogMessage text
);

CREATE OR REPLACE FUNCTION dbo.qryRENVATECLease_ListActive()
RETURNS TABLE ("LeaseID" int, "LeaseName" varchar, "EntityID" int, "Entity" varchar, "GroupName" varchar,
    "ReviewDate" date, "ReviewRemindParties" varchar, "ReviewReminder" varchar,
    "SubLeaseReviewDate" date, "SubLeaseReviewRemindParties" varchar, "SubLeaseReviewReminder" varchar,
    "LeaseOptionDate" date, "OptionRemindParties" varchar, "OptionReminder" varchar,
    "SubLeaseOptionDate" date, "SubLeaseOptionRemindParties" varchar, "SubLeaseOptionReminder" varchar,
    "LessorContactID" int, "ManagerContactID" int, "LesseeContactID" int, "SubLesseeContactID" int) LANGUAGE sql AS $$
    SELECT l.LeaseID, l.LeaseName, l.EntityID, e.Entity, e.GroupName, l.ReviewDate, l.ReviewRemindParties, l.ReviewReminder,
           l.SubLeaseReviewDate, l.SubLeaseReviewRemindParties, l.SubLeaseReviewReminder, l.LeaseOptionDate, l.OptionRemindParties,
           l.OptionReminder, l.SubLeaseOptionDate, l.SubLeaseOptionRemindParties, l.SubLeaseOptionReminder,
           l.LessorContactID, l.ManagerContactID, l.LesseeContactID, l.SubLesseeContactID
    FROM dbo.tbLease l LEFT JOIN dbo.tbEntity e ON e.EntityID = l.EntityID WHERE l.Active ORDER BY l.LeaseID;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECContract_ListActive()
RETURNS TABLE ("ContractID" int, "ContractTitle" varchar, "ContractType" varchar, "EntityID" int, "Entity" varchar,
    "GroupName" varchar, "ReviewDate" date, "ReviewRemindParties" varchar, "ReviewReminder" varchar,
    "ContractOptionDate" date, "OptionRemindParties" varchar, "OptionReminder" varchar,
    "BetweenContactID" int, "And1ContactID" int, "And2ContactID" int, "And3ContactID" int) LANGUAGE sql AS $$
    SELECT c.ContractID, c.ContractTitle, c.ContractType, c.EntityID, e.Entity, e.GroupName, c.ReviewDate, c.ReviewRemindParties,
           c.ReviewReminder, c.ContractOptionDate, c.OptionRemindParties, c.OptionReminder,
           c.BetweenContactID, c.And1ContactID, c.And2ContactID, c.And3ContactID
    FROM dbo.tbContract c LEFT JOIN dbo.tbEntity e ON e.EntityID = c.EntityID WHERE c.Active ORDER BY c.ContractID;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECContact_GetByID(contactid int)
RETURNS TABLE ("ContactID" int, "ContactName" varchar, "User_EMail" varchar) LANGUAGE sql AS $$
    SELECT c.ContactID, c.ContactName, c.User_EMail FROM dbo.tbContact c WHERE c.ContactID = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECNotificationLog_GetNotification(moduleid int, moduledate varchar, moduledatetype varchar, modulename varchar)
RETURNS TABLE ("NotificationLogID" int) LANGUAGE sql AS $$
    SELECT n.NotificationLogID FROM dbo.tbNotificationLog n
    WHERE n.ModuleID = $1 AND n.ModuleDate = $2 AND n.ModuleDateType = $3 AND n.ModuleName = $4;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECNotificationLog_Insert(moduleid int, moduledate varchar, notification int,
    notificationdate varchar, moduledatetype varchar, modulename varchar)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO dbo.tbNotificationLog (ModuleID, ModuleDate, Notification, NotificationDate, ModuleDateType, ModuleName)
    VALUES ($1, $2, $3, $4, $5, $6);
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECNotificationAuditLog_Insert(modulename varchar, moduleid int, moduledatetype varchar,
    moduledate varchar, contactid int, emailaddress varchar, email text, logstatus int, logmessage text)
RETURNS TABLE ("NotificationAuditLogID" int) LANGUAGE sql AS $$
    INSERT INTO dbo.tbNotificationAuditLog (ModuleName, ModuleID, ModuleDateType, ModuleDate, ContactID, EMailAddress, EMail, LogStatus, LogMessage)
    VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9) RETURNING NotificationAuditLogID;
$$;

-- The failures (LogStatus 0) logged after the given audit row.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECNotificationAuditLog_GetErrorCount(notificationauditlogid int)
RETURNS TABLE ("ErrorCount" int) LANGUAGE sql AS $$
    SELECT count(*)::int FROM dbo.tbNotificationAuditLog a WHERE a.NotificationAuditLogID > $1 AND a.LogStatus = 0;
$$;
