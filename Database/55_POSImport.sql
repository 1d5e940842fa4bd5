-- ============================================================================================
-- POS file importers: the task definitions of the ARTS, POSixml, Service Point, STM,
-- Quest and Compris TLog tasks, and the look-ups of a store's POS and a register's store.
-- Each _Add makes (or replaces) the task's definition and returns its TaskNameId; _Update and
-- _Delete return the number of definitions changed.
-- ============================================================================================

-- ARTS POSLog importers (TaskARTSImport)
CREATE TABLE IF NOT EXISTS dbo.tbTaskARTS (
    TaskNameId int PRIMARY KEY REFERENCES dbo.tbTask (TaskNameId),
    DataDirectory varchar(255), FileMask varchar(100), MessageQueueNumber int, LogLevel int, LogEnabled int, RunAsync int, AutoMode int, ArchiveDays int, ErrorDays int, FilesPerProcess int, FileDelay int, TransactionDelay int, DBDelay int, CompressArchiveTLD boolean
);

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskARTS_Add(taskname varchar, description varchar, datadirectory varchar, filemask varchar, messagequeuenumber int, loglevel int, logenabled int, runasync int, automode int, archivedays int, errordays int, filesperprocess int, filedelay int, transactiondelay int, dbdelay int, compressarchivetld boolean)
RETURNS TABLE ("TaskNameId" int) LANGUAGE sql AS $$
    INSERT INTO dbo.tbTask (TaskName, TaskDescription) VALUES ($1, $2)
    ON CONFLICT (TaskName) DO UPDATE SET TaskDescription = EXCLUDED.TaskDescription;
    INSERT INTO dbo.tbTaskARTS (TaskNameId, DataDirectory, FileMask, MessageQueueNumber, LogLevel, LogEnabled, RunAsync, AutoMode, ArchiveDays, ErrorDays, FilesPerProcess, FileDelay, TransactionDelay, DBDelay, CompressArchiveTLD)
    SELECT t.TaskNameId, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16 FROM dbo.tbTask t WHERE t.TaskName = $1
    ON CONFLICT (TaskNameId) DO UPDATE SET DataDirectory = EXCLUDED.DataDirectory, FileMask = EXCLUDED.FileMask, MessageQueueNumber = EXCLUDED.MessageQueueNumber, LogLevel = EXCLUDED.LogLevel, LogEnabled = EXCLUDED.LogEnabled, RunAsync = EXCLUDED.RunAsync, AutoMode = EXCLUDED.AutoMode, ArchiveDays = EXCLUDED.ArchiveDays, ErrorDays = EXCLUDED.ErrorDays, FilesPerProcess = EXCLUDED.FilesPerProcess, FileDelay = EXCLUDED.FileDelay, TransactionDelay = EXCLUDED.TransactionDelay, DBDelay = EXCLUDED.DBDelay, CompressArchiveTLD = EXCLUDED.CompressArchiveTLD;
    SELECT t.TaskNameId FROM dbo.tbTask t WHERE t.TaskName = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskARTS_Update(tasknameid int, taskname varchar, description varchar, datadirectory varchar, filemask varchar, messagequeuenumber int, loglevel int, logenabled int, runasync int, automode int, archivedays int, errordays int, filesperprocess int, filedelay int, transactiondelay int, dbdelay int, compressarchivetld boolean)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    UPDATE dbo.tbTask t SET TaskName = $2, TaskDescription = $3 WHERE t.TaskNameId = $1;
    WITH changed AS (UPDATE dbo.tbTaskARTS x SET DataDirectory = $4, FileMask = $5, MessageQueueNumber = $6, LogLevel = $7, LogEnabled = $8, RunAsync = $9, AutoMode = $10, ArchiveDays = $11, ErrorDays = $12, FilesPerProcess = $13, FileDelay = $14, TransactionDelay = $15, DBDelay = $16, CompressArchiveTLD = $17
                     WHERE x.TaskNameId = $1 RETURNING 1)
    SELECT count(*)::int FROM changed;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskARTS_Delete(tasknameid int, taskname varchar)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    WITH gone AS (DELETE FROM dbo.tbTaskARTS x USING dbo.tbTask t
                  WHERE x.TaskNameId = $1 AND t.TaskNameId = x.TaskNameId AND t.TaskName = $2 RETURNING 1)
    SELECT count(*)::int FROM gone;
$$;

-- POSixml importers (TaskPOSixmlImport)
CREATE TABLE IF NOT EXISTS dbo.tbTaskPOSixml (
    TaskNameId int PRIMARY KEY REFERENCES dbo.tbTask (TaskNameId),
    DataDirectory varchar(255), FileMask varchar(100), MessageQueueNumber int, LogLevel int, LogEnabled int, RunAsync int, AutoMode int, ArchiveDays int, ErrorDays int, FilesPerProcess int, FileDelay int, TransactionDelay int, CompressArchiveTLD boolean, GiftCardSalePayType int, DeliveryChargePayType int
);

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskPOSixml_Add(taskname varchar, description varchar, datadirectory varchar, filemask varchar, messagequeuenumber int, loglevel int, logenabled int, runasync int, automode int, archivedays int, errordays int, filesperprocess int, filedelay int, transactiondelay int, compressarchivetld boolean, giftcardsalepaytype int, deliverychargepaytype int)
RETURNS TABLE ("TaskNameId" int) LANGUAGE sql AS $$
    INSERT INTO dbo.tbTask (TaskName, TaskDescription) VALUES ($1, $2)
    ON CONFLICT (TaskName) DO UPDATE SET TaskDescription = EXCLUDED.TaskDescription;
    INSERT INTO dbo.tbTaskPOSixml (TaskNameId, DataDirectory, FileMask, MessageQueueNumber, LogLevel, LogEnabled, RunAsync, AutoMode, ArchiveDays, ErrorDays, FilesPerProcess, FileDelay, TransactionDelay, CompressArchiveTLD, GiftCardSalePayType, DeliveryChargePayType)
    SELECT t.TaskNameId, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17 FROM dbo.tbTask t WHERE t.TaskName = $1
    ON CONFLICT (TaskNameId) DO UPDATE SET DataDirectory = EXCLUDED.DataDirectory, FileMask = EXCLUDED.FileMask, MessageQueueNumber = EXCLUDED.MessageQueueNumber, LogLevel = EXCLUDED.LogLevel, LogEnabled = EXCLUDED.LogEnabled, RunAsync = EXCLUDED.RunAsync, AutoMode = EXCLUDED.AutoMode, ArchiveDays = EXCLUDED.ArchiveDays, ErrorDays = EXCLUDED.ErrorDays, FilesPerProcess = EXCLUDED.FilesPerProcess, FileDelay = EXCLUDED.FileDelay, TransactionDelay = EXCLUDED.TransactionDelay, CompressArchiveTLD = EXCLUDED.CompressArchiveTLD, GiftCardSalePayType = EXCLUDED.GiftCardSalePayType, DeliveryChargePayType = EXCLUDED.DeliveryChargePayType;
    SELECT t.TaskNameId FROM dbo.tbTask t WHERE t.TaskName = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskPOSixml_Update(tasknameid int, taskname varchar, description varchar, datadirectory varchar, filemask varchar, messagequeuenumber int, loglevel int, logenabled int, runasync int, automode int, archivedays int, errordays int, filesperprocess int, filedelay int, transactiondelay int, compressarchivetld boolean, giftcardsalepaytype int, deliverychargepaytype int)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    UPDATE dbo.tbTask t SET TaskName = $2, TaskDescription = $3 WHERE t.TaskNameId = $1;
    WITH changed AS (UPDATE dbo.tbTaskPOSixml x SET DataDirectory = $4, FileMask = $5, MessageQueueNumber = $6, LogLevel = $7, LogEnabled = $8, RunAsync = $9, AutoMode = $10, ArchiveDays = $11, ErrorDays = $12, FilesPerProcess = $13, FileDelay = $14, TransactionDelay = $15, CompressArchiveTLD = $16, GiftCardSalePayType = $17, DeliveryChargePayType = $18
                     WHERE x.TaskNameId = $1 RETURNING 1)
    SELECT count(*)::int FROM changed;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskPOSixml_Delete(tasknameid int, taskname varchar)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    WITH gone AS (DELETE FROM dbo.tbTaskPOSixml x USING dbo.tbTask t
                  WHERE x.TaskNameId = $1 AND t.TaskNameId = x.TaskNameId AND t.TaskName = $2 RETURNING 1)
    SELECT count(*)::int FROM gone;
$$;

-- Service Point converters (TaskServicePointTLD)
CREATE TABLE IF NOT EXISTS dbo.tbTaskServicePoint (
    TaskNameId int PRIMARY KEY REFERENCES dbo.tbTask (TaskNameId),
    LogLevel int, LogEnabled int, AutoMode int, MaxInstances int, ThisInstance int
);

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskServicePoint_Add(taskname varchar, description varchar, loglevel int, logenabled int, automode int, maxinstances int, thisinstance int)
RETURNS TABLE ("TaskNameId" int) LANGUAGE sql AS $$
    INSERT INTO dbo.tbTask (TaskName, TaskDescription) VALUES ($1, $2)
    ON CONFLICT (TaskName) DO UPDATE SET TaskDescription = EXCLUDED.TaskDescription;
    INSERT INTO dbo.tbTaskServicePoint (TaskNameId, LogLevel, LogEnabled, AutoMode, MaxInstances, ThisInstance)
    SELECT t.TaskNameId, $3, $4, $5, $6, $7 FROM dbo.tbTask t WHERE t.TaskName = $1
    ON CONFLICT (TaskNameId) DO UPDATE SET LogLevel = EXCLUDED.LogLevel, LogEnabled = EXCLUDED.LogEnabled, AutoMode = EXCLUDED.AutoMode, MaxInstances = EXCLUDED.MaxInstances, ThisInstance = EXCLUDED.ThisInstance;
    SELECT t.TaskNameId FROM dbo.tbTask t WHERE t.TaskName = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskServicePoint_Update(tasknameid int, taskname varchar, description varchar, loglevel int, logenabled int, automode int, maxinstances int, thisinstance int)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    UPDATE dbo.tbTask t SET TaskName = $2, TaskDescription = $3 WHERE t.TaskNameId = $1;
    WITH changed AS (UPDATE dbo.tbTaskServicePoint x SET LogLevel = $4, LogEnabled = $5, AutoMode = $6, MaxInstances = $7, ThisInstance = $8
                     WHERE x.TaskNameId = $1 RETURNING 1)
    SELECT count(*)::int FROM changed;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskServicePoint_Delete(tasknameid int, taskname varchar)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    WITH gone AS (DELETE FROM dbo.tbTaskServicePoint x USING dbo.tbTask t
                  WHERE x.TaskNameId = $1 AND t.TaskNameId = x.TaskNameId AND t.TaskName = $2 RETURNING 1)
    SELECT count(*)::int FROM gone;
$$;

-- STM processors (TaskSTM)
CREATE TABLE IF NOT EXISTS dbo.tbTaskSTM (
    TaskNameId int PRIMARY KEY REFERENCES dbo.tbTask (TaskNameId),
    DataDirectory varchar(255), MessageQueueNumber int, LogLevel int, LogEnabled int, RunAsync int, AutoMode int, MaxInstances int, ThisInstance int
);

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskSTM_Add(taskname varchar, description varchar, datadirectory varchar, messagequeuenumber int, loglevel int, logenabled int, runasync int, automode int, maxinstances int, thisinstance int)
RETURNS TABLE ("TaskNameId" int) LANGUAGE sql AS $$
    INSERT INTO dbo.tbTask (TaskName, TaskDescription) VALUES ($1, $2)
    ON CONFLICT (TaskName) DO UPDATE SET TaskDescription = EXCLUDED.TaskDescription;
    INSERT INTO dbo.tbTaskSTM (TaskNameId, DataDirectory, MessageQueueNumber, LogLevel, LogEnabled, RunAsync, AutoMode, MaxInstances, ThisInstance)
    SELECT t.TaskNameId, $3, $4, $5, $6, $7, $8, $9, $10 FROM dbo.tbTask t WHERE t.TaskName = $1
    ON CONFLICT (TaskNameId) DO UPDATE SET DataDirectory = EXCLUDED.DataDirectory, MessageQueueNumber = EXCLUDED.MessageQueueNumber, LogLevel = EXCLUDED.LogLevel, LogEnabled = EXCLUDED.LogEnabled, RunAsync = EXCLUDED.RunAsync, AutoMode = EXCLUDED.AutoMode, MaxInstances = EXCLUDED.MaxInstances, ThisInstance = EXCLUDED.ThisInstance;
    SELECT t.TaskNameId FROM dbo.tbTask t WHERE t.TaskName = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskSTM_Update(tasknameid int, taskname varchar, description varchar, datadirectory varchar, messagequeuenumber int, loglevel int, logenabled int, runasync int, automode int, maxinstances int, thisinstance int)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    UPDATE dbo.tbTask t SET TaskName = $2, TaskDescription = $3 WHERE t.TaskNameId = $1;
    WITH changed AS (UPDATE dbo.tbTaskSTM x SET DataDirectory = $4, MessageQueueNumber = $5, LogLevel = $6, LogEnabled = $7, RunAsync = $8, AutoMode = $9, MaxInstances = $10, ThisInstance = $11
                     WHERE x.TaskNameId = $1 RETURNING 1)
    SELECT count(*)::int FROM changed;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskSTM_Delete(tasknameid int, taskname varchar)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    WITH gone AS (DELETE FROM dbo.tbTaskSTM x USING dbo.tbTask t
                  WHERE x.TaskNameId = $1 AND t.TaskNameId = x.TaskNameId AND t.TaskName = $2 RETURNING 1)
    SELECT count(*)::int FROM gone;
$$;

-- Quest pollers (TaskQuest)
CREATE TABLE IF NOT EXISTS dbo.tbTaskQuest (
    TaskNameId int PRIMARY KEY REFERENCES dbo.tbTask (TaskNameId),
    PollPOSID int, QuestDirectory varchar(255), MessageQueueNumber int, MaxFiles int, Attendance int, MaxRunTime int, LogLevel int, RunAsync int, AutoMode int, FileMask varchar(100)
);

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskQuest_Add(taskname varchar, description varchar, pollposid int, questdirectory varchar, messagequeuenumber int, maxfiles int, attendance int, maxruntime int, loglevel int, runasync int, automode int, filemask varchar)
RETURNS TABLE ("TaskNameId" int) LANGUAGE sql AS $$
    INSERT INTO dbo.tbTask (TaskName, TaskDescription) VALUES ($1, $2)
    ON CONFLICT (TaskName) DO UPDATE SET TaskDescription = EXCLUDED.TaskDescription;
    INSERT INTO dbo.tbTaskQuest (TaskNameId, PollPOSID, QuestDirectory, MessageQueueNumber, MaxFiles, Attendance, MaxRunTime, LogLevel, RunAsync, AutoMode, FileMask)
    SELECT t.TaskNameId, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12 FROM dbo.tbTask t WHERE t.TaskName = $1
    ON CONFLICT (TaskNameId) DO UPDATE SET PollPOSID = EXCLUDED.PollPOSID, QuestDirectory = EXCLUDED.QuestDirectory, MessageQueueNumber = EXCLUDED.MessageQueueNumber, MaxFiles = EXCLUDED.MaxFiles, Attendance = EXCLUDED.Attendance, MaxRunTime = EXCLUDED.MaxRunTime, LogLevel = EXCLUDED.LogLevel, RunAsync = EXCLUDED.RunAsync, AutoMode = EXCLUDED.AutoMode, FileMask = EXCLUDED.FileMask;
    SELECT t.TaskNameId FROM dbo.tbTask t WHERE t.TaskName = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskQuest_Update(tasknameid int, taskname varchar, description varchar, pollposid int, questdirectory varchar, messagequeuenumber int, maxfiles int, attendance int, maxruntime int, loglevel int, runasync int, automode int, filemask varchar)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    UPDATE dbo.tbTask t SET TaskName = $2, TaskDescription = $3 WHERE t.TaskNameId = $1;
    WITH changed AS (UPDATE dbo.tbTaskQuest x SET PollPOSID = $4, QuestDirectory = $5, MessageQueueNumber = $6, MaxFiles = $7, Attendance = $8, MaxRunTime = $9, LogLevel = $10, RunAsync = $11, AutoMode = $12, FileMask = $13
                     WHERE x.TaskNameId = $1 RETURNING 1)
    SELECT count(*)::int FROM changed;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskQuest_Delete(tasknameid int, taskname varchar)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    WITH gone AS (DELETE FROM dbo.tbTaskQuest x USING dbo.tbTask t
                  WHERE x.TaskNameId = $1 AND t.TaskNameId = x.TaskNameId AND t.TaskName = $2 RETURNING 1)
    SELECT count(*)::int FROM gone;
$$;

-- Compris TLog tasks: one task a row, made by the Server Manager from its definition.
CREATE TABLE IF NOT EXISTS dbo.tbTaskComprisTLog (
    TaskNameId int PRIMARY KEY REFERENCES dbo.tbTask (TaskNameId),
    PollingDirectory varchar(255), MaxFiles int, MessageQueueNumber int, RunAsync boolean, AutoStart boolean
);

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskComprisTLog_List()
RETURNS TABLE ("TaskName" varchar, "RunAsync" boolean, "AutoStart" boolean, "PollingDirectory" varchar, "MaxFiles" int, "MessageQueueNumber" int)
LANGUAGE sql AS $$
    SELECT t.TaskName, c.RunAsync, c.AutoStart, c.PollingDirectory, c.MaxFiles, c.MessageQueueNumber
    FROM dbo.tbTaskComprisTLog c JOIN dbo.tbTask t ON t.TaskNameId = c.TaskNameId ORDER BY t.TaskName;
$$;

-- The POS of that id when the store polls it.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECPollPOS_GetByPollPOSIDEntityID(pollposid int, entityid int)
RETURNS TABLE ("PollPOSID" int, "RegisterType" varchar) LANGUAGE sql AS $$
    SELECT p.PollPOSID, p.RegisterType FROM dbo.tbPollPOS p
    WHERE p.PollPOSID = $1 AND EXISTS (SELECT 1 FROM dbo.tbPollConfiguration c WHERE c.PollPOSID = $1 AND c.EntityID = $2);
$$;

-- The store of a POS's register.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECPollPOSRegister_GetEntityID(pollposid int, registerid int)
RETURNS TABLE ("EntityID" int) LANGUAGE sql AS $$
    SELECT r.EntityID FROM dbo.tbPollPOSRegister r WHERE r.PollPOSID = $1 AND r.RegisterID = $2 ORDER BY r.PollPOSRegisterID LIMIT 1;
$$;

-- The example Core.xml's Compris TLog task.
INSERT INTO dbo.tbTask (TaskName, TaskDescription) VALUES ('ComprisTLog', 'Compris TLog files') ON CONFLICT (TaskName) DO NOTHING;
INSERT INTO dbo.tbTaskComprisTLog (TaskNameId, PollingDirectory, MaxFiles, MessageQueueNumber, RunAsync, AutoStart)
SELECT t.TaskNameId, '/tmp/renvatec/compris', 100, 1, true, true FROM dbo.tbTask t WHERE t.TaskName = 'ComprisTLog'
ON CONFLICT (TaskNameId) DO NOTHING;
