-- ============================================================================================
-- XSLT exports (XSLTExport, TaskXSLT, TaskXSLTExport, TaskServer's Generate_XSLT_Exports):
-- export profiles (XSLT manager) with their procedure parameters and scripts, the export status
-- of each store's trading days, the export tasks' definitions, the export queue, and one example
-- profile procedure
-- ============================================================================================
CREATE TABLE IF NOT EXISTS dbo.tbEntity (EntityID serial PRIMARY KEY);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS StoreNumber varchar(20);
CREATE TABLE IF NOT EXISTS dbo.tbEntityZone (EntityZoneID serial PRIMARY KEY);
ALTER TABLE dbo.tbEntityZone ADD COLUMN IF NOT EXISTS ZoneID int;
ALTER TABLE dbo.tbEntityZone ADD COLUMN IF NOT EXISTS EntityID int;
CREATE TABLE IF NOT EXISTS dbo.tbMXDay (MXDayID serial PRIMARY KEY);
ALTER TABLE dbo.tbMXDay ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbMXDay ADD COLUMN IF NOT EXISTS CalendarDay date;
ALTER TABLE dbo.tbMXDay ADD COLUMN IF NOT EXISTS StartTime timestamp;
ALTER TABLE dbo.tbMXDay ADD COLUMN IF NOT EXISTS EndTime timestamp;

-- A profile: the procedure that gives its rows, the file name template (<storeNum>, <m>, <dd>),
-- its frequency (Daily, Weekly: the week ending Sunday, Monthly), and the zone whose stores the
-- pending exports (TaskXSLT, Generate_XSLT_Exports) cover.
CREATE TABLE IF NOT EXISTS dbo.tbXSLTManager (
    XSLTManagerID serial PRIMARY KEY,
    XSLTManager varchar(100) NOT NULL,
    StoredProcedure varchar(128) NOT NULL,
    FileName varchar(255) NOT NULL,
    Frequency varchar(20) NOT NULL DEFAULT 'Daily',
    ZoneID int,
    Active boolean NOT NULL DEFAULT true
);
-- The procedure's parameters in order (@EntityID, @startDate, @endDate, @currentDate).
CREATE TABLE IF NOT EXISTS dbo.tbXSLTManagerDetail (
    XSLTManagerDetailID serial PRIMARY KEY,
    XSLTManagerID int NOT NULL REFERENCES dbo.tbXSLTManager (XSLTManagerID),
    Name varchar(50) NOT NULL,
    SortOrder int NOT NULL DEFAULT 0
);
-- The stylesheets the rows go through, in order.
CREATE TABLE IF NOT EXISTS dbo.tbXSLTManagerScript (
    XSLTManagerScriptID serial PRIMARY KEY,
    XSLTManagerID int NOT NULL REFERENCES dbo.tbXSLTManager (XSLTManagerID),
    Script text NOT NULL,
    SortOrder int NOT NULL DEFAULT 0
);
-- Each export of a store's trading day by a profile: Status 0 Success, 1 Failed.
CREATE TABLE IF NOT EXISTS dbo.tbXSLTTradingDayExportStatus (
    XSLTTradingDayExportStatusID serial PRIMARY KEY,
    EntityID int NOT NULL,
    ExportDate date NOT NULL,
    XSLTManagerID int NOT NULL,
    Status int NOT NULL,
    StatusDate timestamp NOT NULL DEFAULT now()
);


-- An XSLT export task's definition (TaskXSLTExport), its profiles and zones.
CREATE TABLE IF NOT EXISTS dbo.tbTaskXSLTExport (
    TaskNameId int PRIMARY KEY REFERENCES dbo.tbTask (TaskNameId),
    ExportDestination varchar(255),
    ExportMissingDays boolean NOT NULL DEFAULT false,
    Concatenation boolean NOT NULL DEFAULT false,
    ConcatenationXSLTManagerID bigint NOT NULL DEFAULT 0,
    ConcatenationFileName varchar(255),
    Compression boolean NOT NULL DEFAULT false,
    CompressionFileName varchar(255),
    ConfirmationSuccess boolean NOT NULL DEFAULT false,
    ConfirmationSuccessFileName varchar(255),
    ConfirmationError boolean NOT NULL DEFAULT false,
    ConfirmationErrorFileName varchar(255),
    CreateEmptyFiles boolean NOT NULL DEFAULT false,
    ArchiveAfterSent boolean NOT NULL DEFAULT false,
    AutoStart boolean NOT NULL DEFAULT false,
    ConcatenateAll boolean NOT NULL DEFAULT false,
    ConcatenateAllXSLTManagerID bigint NOT NULL DEFAULT 0,
    ConcatenateAllFileName varchar(255),
    CompressAll boolean NOT NULL DEFAULT false,
    CompressAllFileName varchar(255),
    ExportCurrentDay boolean NOT NULL DEFAULT false,
    OverwriteExistingFiles boolean NOT NULL DEFAULT false,
    PeriodEndDateInFilename boolean NOT NULL DEFAULT false,
    QueueMessageType smallint NOT NULL DEFAULT 0,
    QueueMessageDelay int NOT NULL DEFAULT 0,
    QueueMessageRetry smallint NOT NULL DEFAULT 0,
    QueueMessageRetryInterval int NOT NULL DEFAULT 0,
    RunFromExportQueue boolean NOT NULL DEFAULT false,
    ExportDateRangeType smallint NOT NULL DEFAULT 0,
    ValidateExportRule boolean NOT NULL DEFAULT false,
    ExportRuleName varchar(255),
    OverwriteQueueMessage boolean NOT NULL DEFAULT false,
    ExportNonTradingDay boolean NOT NULL DEFAULT false,
    DontRunBeforeStoreClose boolean NOT NULL DEFAULT false,
    AvailableInMxConnect boolean NOT NULL DEFAULT false,
    CombineEntity boolean NOT NULL DEFAULT false,
    RunOnQueueNumber int NOT NULL DEFAULT 0,
    QueueMessagePriority int NOT NULL DEFAULT 0,
    PerformValidationBeforeQueueMessageCreated boolean NOT NULL DEFAULT false
);
CREATE TABLE IF NOT EXISTS dbo.tbTaskXSLTExportDetail (TaskNameId int NOT NULL, XSLTManagerID bigint NOT NULL);
CREATE TABLE IF NOT EXISTS dbo.tbTaskXSLTExportZone (TaskNameId int NOT NULL, ZoneID int NOT NULL);
-- The export queue: one message a task and store for the queue's reader, due after the delay.
CREATE TABLE IF NOT EXISTS dbo.tbExportQueue (
    ExportQueueID serial PRIMARY KEY,
    TaskNameId int NOT NULL,
    EntityID int NOT NULL,
    QueueNumber int NOT NULL DEFAULT 0,
    Priority int NOT NULL DEFAULT 0,
    MessageType smallint NOT NULL DEFAULT 0,
    RetriesLeft smallint NOT NULL DEFAULT 0,
    RetryInterval int NOT NULL DEFAULT 0,
    DueTime timestamp NOT NULL,
    QueuedDate timestamp NOT NULL DEFAULT now(),
    Status int NOT NULL DEFAULT 0
);

-- Saves a definition: TaskNameId 0 adds it under its name (or replaces the one of that name),
-- otherwise it renames and updates that task; the details and zones are comma-joined ids. Returns
-- the TaskNameId, 0 when there is no such task.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskXSLTExport_Save(tasknameid int, taskname varchar, taskdescription varchar, exportdestination varchar, exportmissingdays boolean, concatenation boolean, concatenationxsltmanagerid bigint, concatenationfilename varchar, compression boolean, compressionfilename varchar, confirmationsuccess boolean, confirmationsuccessfilename varchar, confirmationerror boolean, confirmationerrorfilename varchar, createemptyfiles boolean, archiveaftersent boolean, autostart boolean, concatenateall boolean, concatenateallxsltmanagerid bigint, concatenateallfilename varchar, compressall boolean, compressallfilename varchar, exportdetails varchar, exportzones varchar, exportcurrentday boolean, overwriteexistingfiles boolean, periodenddateinfilename boolean, queuemessagetype smallint, queuemessagedelay int, queuemessageretry smallint, queuemessageretryinterval int, runfromexportqueue boolean, exportdaterangetype smallint, validateexportrule boolean, exportrulename varchar, overwritequeuemessage boolean, exportnontradingday boolean, dontrunbeforestoreclose boolean, availableinmxconnect boolean, combineentity boolean, runonqueuenumber int, queuemessagepriority int, performvalidationbeforequeuemessagecreated boolean)
RETURNS TABLE ("TaskNameId" int) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE id int := $1;
BEGIN
    IF id = 0 THEN
        INSERT INTO dbo.tbTask AS t (TaskName, TaskDescription) VALUES ($2, $3)
        ON CONFLICT (TaskName) DO UPDATE SET TaskDescription = excluded.TaskDescription RETURNING t.TaskNameId INTO id;
    ELSE
        UPDATE dbo.tbTask t SET TaskName = $2, TaskDescription = $3 WHERE t.TaskNameId = id;
        IF NOT FOUND THEN RETURN QUERY SELECT 0; RETURN; END IF;
    END IF;
    INSERT INTO dbo.tbTaskXSLTExport (TaskNameId, ExportDestination, ExportMissingDays, Concatenation, ConcatenationXSLTManagerID, ConcatenationFileName, Compression, CompressionFileName, ConfirmationSuccess, ConfirmationSuccessFileName, ConfirmationError, ConfirmationErrorFileName, CreateEmptyFiles, ArchiveAfterSent, AutoStart, ConcatenateAll, ConcatenateAllXSLTManagerID, ConcatenateAllFileName, CompressAll, CompressAllFileName, ExportCurrentDay, OverwriteExistingFiles, PeriodEndDateInFilename, QueueMessageType, QueueMessageDelay, QueueMessageRetry, QueueMessageRetryInterval, RunFromExportQueue, ExportDateRangeType, ValidateExportRule, ExportRuleName, OverwriteQueueMessage, ExportNonTradingDay, DontRunBeforeStoreClose, AvailableInMxConnect, CombineEntity, RunOnQueueNumber, QueueMessagePriority, PerformValidationBeforeQueueMessageCreated)
    VALUES (id, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18, $19, $20, $21, $22, $25, $26, $27, $28, $29, $30, $31, $32, $33, $34, $35, $36, $37, $38, $39, $40, $41, $42, $43)
    ON CONFLICT (TaskNameId) DO UPDATE SET
        ExportDestination = excluded.ExportDestination,
        ExportMissingDays = excluded.ExportMissingDays,
        Concatenation = excluded.Concatenation,
        ConcatenationXSLTManagerID = excluded.ConcatenationXSLTManagerID,
        ConcatenationFileName = excluded.ConcatenationFileName,
        Compression = excluded.Compression,
        CompressionFileName = excluded.CompressionFileName,
        ConfirmationSuccess = excluded.ConfirmationSuccess,
        ConfirmationSuccessFileName = excluded.ConfirmationSuccessFileName,
        ConfirmationError = excluded.ConfirmationError,
        ConfirmationErrorFileName = excluded.ConfirmationErrorFileName,
        CreateEmptyFiles = excluded.CreateEmptyFiles,
        ArchiveAfterSent = excluded.ArchiveAfterSent,
        AutoStart = excluded.AutoStart,
        ConcatenateAll = excluded.ConcatenateAll,
        ConcatenateAllXSLTManagerID = excluded.ConcatenateAllXSLTManagerID,
        ConcatenateAllFileName = excluded.ConcatenateAllFileName,
        CompressAll = excluded.CompressAll,
        CompressAllFileName = excluded.CompressAllFileName,
        ExportCurrentDay = excluded.ExportCurrentDay,
        OverwriteExistingFiles = excluded.OverwriteExistingFiles,
        PeriodEndDateInFilename = excluded.PeriodEndDateInFilename,
        QueueMessageType = excluded.QueueMessageType,
        QueueMessageDelay = excluded.QueueMessageDelay,
        QueueMessageRetry = excluded.QueueMessageRetry,
        QueueMessageRetryInterval = excluded.QueueMessageRetryInterval,
        RunFromExportQueue = excluded.RunFromExportQueue,
        ExportDateRangeType = excluded.ExportDateRangeType,
        ValidateExportRule = excluded.ValidateExportRule,
        ExportRuleName = excluded.ExportRuleName,
        OverwriteQueueMessage = excluded.OverwriteQueueMessage,
        ExportNonTradingDay = excluded.ExportNonTradingDay,
        DontRunBeforeStoreClose = excluded.DontRunBeforeStoreClose,
        AvailableInMxConnect = excluded.AvailableInMxConnect,
        CombineEntity = excluded.CombineEntity,
        RunOnQueueNumber = excluded.RunOnQueueNumber,
        QueueMessagePriority = excluded.QueueMessagePriority,
        PerformValidationBeforeQueueMessageCreated = excluded.PerformValidationBeforeQueueMessageCreated;
    DELETE FROM dbo.tbTaskXSLTExportDetail d WHERE d.TaskNameId = id;
    INSERT INTO dbo.tbTaskXSLTExportDetail (TaskNameId, XSLTManagerID)
    SELECT id, x::bigint FROM unnest(string_to_array(nullif($23, ''), ',')) x;
    DELETE FROM dbo.tbTaskXSLTExportZone z WHERE z.TaskNameId = id;
    INSERT INTO dbo.tbTaskXSLTExportZone (TaskNameId, ZoneID)
    SELECT id, x::int FROM unnest(string_to_array(nullif($24, ''), ',')) x;
    RETURN QUERY SELECT id;
END $$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskXSLTExport_GetByName(taskname varchar)
RETURNS TABLE ("TaskNameId" int, "TaskName" varchar, "TaskDescription" varchar, "ExportDestination" varchar, "ExportMissingDays" boolean, "Concatenation" boolean, "ConcatenationXSLTManagerID" bigint, "ConcatenationFileName" varchar, "Compression" boolean, "CompressionFileName" varchar, "ConfirmationSuccess" boolean, "ConfirmationSuccessFileName" varchar, "ConfirmationError" boolean, "ConfirmationErrorFileName" varchar, "CreateEmptyFiles" boolean, "ArchiveAfterSent" boolean, "AutoStart" boolean, "ConcatenateAll" boolean, "ConcatenateAllXSLTManagerID" bigint, "ConcatenateAllFileName" varchar, "CompressAll" boolean, "CompressAllFileName" varchar, "ExportCurrentDay" boolean, "OverwriteExistingFiles" boolean, "PeriodEndDateInFilename" boolean, "QueueMessageType" smallint, "QueueMessageDelay" int, "QueueMessageRetry" smallint, "QueueMessageRetryInterval" int, "RunFromExportQueue" boolean, "ExportDateRangeType" smallint, "ValidateExportRule" boolean, "ExportRuleName" varchar, "OverwriteQueueMessage" boolean, "ExportNonTradingDay" boolean, "DontRunBeforeStoreClose" boolean, "AvailableInMxConnect" boolean, "CombineEntity" boolean, "RunOnQueueNumber" int, "QueueMessagePriority" int, "PerformValidationBeforeQueueMessageCreated" boolean) LANGUAGE sql AS $$
    SELECT t.TaskNameId, t.TaskName, t.TaskDescription, x.ExportDestination, x.ExportMissingDays, x.Concatenation, x.ConcatenationXSLTManagerID, x.ConcatenationFileName, x.Compression, x.CompressionFileName, x.ConfirmationSuccess, x.ConfirmationSuccessFileName, x.ConfirmationError, x.ConfirmationErrorFileName, x.CreateEmptyFiles, x.ArchiveAfterSent, x.AutoStart, x.ConcatenateAll, x.ConcatenateAllXSLTManagerID, x.ConcatenateAllFileName, x.CompressAll, x.CompressAllFileName, x.ExportCurrentDay, x.OverwriteExistingFiles, x.PeriodEndDateInFilename, x.QueueMessageType, x.QueueMessageDelay, x.QueueMessageRetry, x.QueueMessageRetryInterval, x.RunFromExportQueue, x.ExportDateRangeType, x.ValidateExportRule, x.ExportRuleName, x.OverwriteQueueMessage, x.ExportNonTradingDay, x.DontRunBeforeStoreClose, x.AvailableInMxConnect, x.CombineEntity, x.RunOnQueueNumber, x.QueueMessagePriority, x.PerformValidationBeforeQueueMessageCreated
    FROM dbo.tbTask t JOIN dbo.tbTaskXSLTExport x ON x.TaskNameId = t.TaskNameId WHERE t.TaskName = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskXSLTExport_Delete(tasknameid int, taskname varchar)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    DELETE FROM dbo.tbTaskXSLTExportDetail d USING dbo.tbTask t WHERE d.TaskNameId = t.TaskNameId AND t.TaskNameId = $1 AND t.TaskName = $2;
    DELETE FROM dbo.tbTaskXSLTExportZone z USING dbo.tbTask t WHERE z.TaskNameId = t.TaskNameId AND t.TaskNameId = $1 AND t.TaskName = $2;
    DELETE FROM dbo.tbTaskXSLTExport x USING dbo.tbTask t WHERE x.TaskNameId = t.TaskNameId AND t.TaskNameId = $1 AND t.TaskName = $2;
    DELETE FROM dbo.tbTaskSchedule s USING dbo.tbTask t WHERE s.TaskNameId = t.TaskNameId AND t.TaskNameId = $1 AND t.TaskName = $2;
    WITH d AS (DELETE FROM dbo.tbTask t WHERE t.TaskNameId = $1 AND t.TaskName = $2 RETURNING 1) SELECT count(*)::int FROM d;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskXSLTExportDetail_ListByTaskNameId(tasknameid int)
RETURNS TABLE ("XSLTManagerID" bigint) LANGUAGE sql AS $$
    SELECT d.XSLTManagerID FROM dbo.tbTaskXSLTExportDetail d WHERE d.TaskNameId = $1 ORDER BY d.XSLTManagerID;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskXSLTExportZone_ListByTaskNameId(tasknameid int)
RETURNS TABLE ("ZoneID" int) LANGUAGE sql AS $$
    SELECT z.ZoneID FROM dbo.tbTaskXSLTExportZone z WHERE z.TaskNameId = $1 ORDER BY z.ZoneID;
$$;

-- Queues the task for the store with the task's queue settings; OverwriteQueueMessage replaces a
-- pending message of the task and store, otherwise one already pending is kept.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECExportQueue_Add(tasknameid int, entityid int)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    DELETE FROM dbo.tbExportQueue q USING dbo.tbTaskXSLTExport x
    WHERE x.TaskNameId = $1 AND x.OverwriteQueueMessage AND q.TaskNameId = $1 AND q.EntityID = $2 AND q.Status = 0;
    WITH a AS (INSERT INTO dbo.tbExportQueue (TaskNameId, EntityID, QueueNumber, Priority, MessageType, RetriesLeft, RetryInterval, DueTime)
        SELECT $1, $2, x.RunOnQueueNumber, x.QueueMessagePriority, x.QueueMessageType, x.QueueMessageRetry, x.QueueMessageRetryInterval,
            now()::timestamp + make_interval(secs => x.QueueMessageDelay)
        FROM dbo.tbTaskXSLTExport x WHERE x.TaskNameId = $1
        AND NOT EXISTS (SELECT 1 FROM dbo.tbExportQueue q WHERE q.TaskNameId = $1 AND q.EntityID = $2 AND q.Status = 0) RETURNING 1)
    SELECT count(*)::int FROM a;
$$;

-- The trading days with no successful export: of each active profile for the stores of its zone,
-- or, given a store (and a profile), of that store. Days before today, with currentday today's too.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECXSLTManager_ListPendingExports(entityid int, xsltmanagerid int, currentday boolean)
RETURNS TABLE ("XSLTManagerID" int, "EntityID" int, "POSDayID" int, "StoredProcedure" varchar, "FileName" varchar,
    "StoreNumber" varchar, "Frequency" varchar, "CalendarDay" timestamp) LANGUAGE sql AS $$
    SELECT m.XSLTManagerID, e.EntityID, d.MXDayID, m.StoredProcedure, m.FileName, e.StoreNumber, m.Frequency, d.CalendarDay::timestamp
    FROM dbo.tbXSLTManager m JOIN dbo.tbEntity e ON CASE WHEN $1 IS NULL
            THEN m.Active AND EXISTS (SELECT 1 FROM dbo.tbEntityZone z WHERE z.ZoneID = m.ZoneID AND z.EntityID = e.EntityID)
            ELSE e.EntityID = $1 END
        JOIN dbo.tbMXDay d ON d.EntityID = e.EntityID AND (d.CalendarDay < current_date OR (coalesce($3, false) AND d.CalendarDay = current_date))
    WHERE ($2 IS NULL OR m.XSLTManagerID = $2)
    AND NOT EXISTS (SELECT 1 FROM dbo.tbXSLTTradingDayExportStatus s WHERE s.EntityID = e.EntityID
        AND s.XSLTManagerID = m.XSLTManagerID AND s.ExportDate = d.CalendarDay AND s.Status = 0)
    ORDER BY m.XSLTManagerID, e.EntityID, d.CalendarDay;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECXSLTManagerDetail_ListByXSLTManagerID(xsltmanagerid int)
RETURNS TABLE ("Name" varchar) LANGUAGE sql AS $$
    SELECT d.Name FROM dbo.tbXSLTManagerDetail d WHERE d.XSLTManagerID = $1 ORDER BY d.SortOrder, d.XSLTManagerDetailID;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECXSLTManagerScript_ListByXSLTManagerID(xsltmanagerid int)
RETURNS TABLE ("Script" text) LANGUAGE sql AS $$
    SELECT s.Script FROM dbo.tbXSLTManagerScript s WHERE s.XSLTManagerID = $1 ORDER BY s.SortOrder, s.XSLTManagerScriptID;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECXSLTTradingDayExportStatus_Add(entityid int, exportdate timestamp, xsltmanagerid int, status int)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    WITH a AS (INSERT INTO dbo.tbXSLTTradingDayExportStatus (EntityID, ExportDate, XSLTManagerID, Status)
        VALUES ($1, $2::date, $3, $4) RETURNING 1)
    SELECT count(*)::int FROM a;
$$;

-- The period a trading day closes for the frequency: Daily the day itself, Weekly the week when the
-- day is a Sunday, Monthly the month when it is the month's last day; no row otherwise.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECDay_GetPeriodByTradingDayFrequency(posdayid int, frequency varchar)
RETURNS TABLE ("StartDate" timestamp, "EndDate" timestamp, "CurrentDate" timestamp) LANGUAGE sql AS $$
    SELECT CASE upper(left($2, 1)) WHEN 'W' THEN d.CalendarDay - 6 WHEN 'M' THEN date_trunc('month', d.CalendarDay)::date ELSE d.CalendarDay END::timestamp,
        d.CalendarDay::timestamp, d.CalendarDay::timestamp
    FROM dbo.tbMXDay d WHERE d.MXDayID = $1 AND CASE upper(left($2, 1))
        WHEN 'W' THEN extract(isodow FROM d.CalendarDay) = 7
        WHEN 'M' THEN extract(day FROM d.CalendarDay + 1) = 1 ELSE true END;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECDay_GetForCalendarDay(entityid int, calendarday timestamp)
RETURNS TABLE ("StartTime" timestamp, "EndTime" timestamp) LANGUAGE sql AS $$
    SELECT d.StartTime, d.EndTime FROM dbo.tbMXDay d WHERE d.EntityID = $1 AND d.CalendarDay = $2::date AND d.EndTime IS NOT NULL LIMIT 1;
$$;

-- The example profile: a store's customers, net sales and tax of each day of the period.
CREATE TABLE IF NOT EXISTS dbo.tbTransactionCashDetail (TransactionCashDetailID bigserial PRIMARY KEY);
ALTER TABLE dbo.tbTransactionCashDetail ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbTransactionCashDetail ADD COLUMN IF NOT EXISTS TransactionDate timestamp;
ALTER TABLE dbo.tbTransactionCashDetail ADD COLUMN IF NOT EXISTS CustomerCount int;
ALTER TABLE dbo.tbTransactionCashDetail ADD COLUMN IF NOT EXISTS NetSales numeric(18, 4);
ALTER TABLE dbo.tbTransactionCashDetail ADD COLUMN IF NOT EXISTS Tax numeric(18, 4);

CREATE OR REPLACE FUNCTION dbo.qryRENVATECXSLTExport_DailySales(entityid int, startdate timestamp, enddate timestamp, currentdate timestamp)
RETURNS TABLE ("StoreNumber" varchar, "TradingDate" varchar, "Customers" int, "NetSales" numeric, "Tax" numeric) LANGUAGE sql AS $$
    SELECT e.StoreNumber, to_char(c.TransactionDate::date, 'YYYYMMDD'), sum(c.CustomerCount)::int, sum(c.NetSales), sum(c.Tax)
    FROM dbo.tbTransactionCashDetail c JOIN dbo.tbEntity e ON e.EntityID = c.EntityID
    WHERE c.EntityID = $1 AND c.TransactionDate >= $2::date AND c.TransactionDate < $3::date + 1
    GROUP BY e.StoreNumber, c.TransactionDate::date ORDER BY c.TransactionDate::date;
$$;

-- The example profile itself (no zone: it exports once a zone is set): one CSV line a day.
INSERT INTO dbo.tbXSLTManager (XSLTManager, StoredProcedure, FileName, Frequency)
SELECT 'Daily sales', 'qryRENVATECXSLTExport_DailySales', '<storeNum>DS.<m><dd>', 'Daily'
WHERE NOT EXISTS (SELECT 1 FROM dbo.tbXSLTManager WHERE XSLTManager = 'Daily sales');
INSERT INTO dbo.tbXSLTManagerDetail (XSLTManagerID, Name, SortOrder)
SELECT m.XSLTManagerID, p.Name, p.SortOrder FROM dbo.tbXSLTManager m,
    (VALUES ('@EntityID', 1), ('@startDate', 2), ('@endDate', 3), ('@currentDate', 4)) p (Name, SortOrder)
WHERE m.XSLTManager = 'Daily sales' AND NOT EXISTS (SELECT 1 FROM dbo.tbXSLTManagerDetail d WHERE d.XSLTManagerID = m.XSLTManagerID);
INSERT INTO dbo.tbXSLTManagerScript (XSLTManagerID, Script)
SELECT m.XSLTManagerID, '<xsl:stylesheet version="1.0" xmlns:xsl="http://www.w3.org/1999/XSL/Transform">
<xsl:output method="text"/>
<xsl:template match="/Root"><xsl:for-each select="tbResults"><xsl:value-of select="concat(StoreNumber, '','', TradingDate, '','', Customers, '','', NetSales, '','', Tax)"/><xsl:text>&#10;</xsl:text></xsl:for-each></xsl:template>
</xsl:stylesheet>'
FROM dbo.tbXSLTManager m WHERE m.XSLTManager = 'Daily sales' AND NOT EXISTS (SELECT 1 FROM dbo.tbXSLTManagerScript s WHERE s.XSLTManagerID = m.XSLTManagerID);
