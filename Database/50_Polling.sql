-- ============================================================================================
-- Polling: POS types and store polling set-up, message-queue sessions and tokens, the
-- polling and Panasonic task definitions, and the polled data the queue task writes and
-- TaskPolling turns into sales.
-- ============================================================================================
CREATE TABLE IF NOT EXISTS dbo.tbPollPOS (
    PollPOSID serial PRIMARY KEY,
    RegisterType varchar(50) NOT NULL UNIQUE,
    Description varchar(100)
);

-- Which POS a store polls, under which store code.
CREATE TABLE IF NOT EXISTS dbo.tbPollConfiguration (
    PollConfigurationID serial PRIMARY KEY,
    EntityID int NOT NULL,
    PollPOSID int NOT NULL,
    POSStoreCode varchar(50)
);

CREATE TABLE IF NOT EXISTS dbo.tbPollPOSRegister (
    PollPOSRegisterID serial PRIMARY KEY,
    EntityID int NOT NULL,
    PollPOSID int NOT NULL,
    RegisterID int NOT NULL,
    RegisterPosition varchar(50)
);

CREATE TABLE IF NOT EXISTS dbo.tbEntity (EntityID serial PRIMARY KEY);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS StoreNumber varchar(20);

-- The message queue number a store's service (e.g. LiveLink) sends on.
CREATE TABLE IF NOT EXISTS dbo.tbSession (
    EntityID int NOT NULL,
    ServiceType varchar(50) NOT NULL,
    MessageQueueNumber int,
    PRIMARY KEY (EntityID, ServiceType)
);

-- Customisations and configuration values, by name, for a store or for all (EntityID 0).
CREATE TABLE IF NOT EXISTS dbo.tbCustomisation (
    CustomisationFunction varchar(100) NOT NULL,
    EntityID int NOT NULL DEFAULT 0,
    Value varchar(255),
    PRIMARY KEY (CustomisationFunction, EntityID)
);

CREATE TABLE IF NOT EXISTS dbo.tbConfiguration (
    ConfigurationKey varchar(100) NOT NULL,
    EntityID int NOT NULL DEFAULT 0,
    Value varchar(255),
    PRIMARY KEY (ConfigurationKey, EntityID)
);

-- The one reader of a queue: machine and instance that hold it, since when.
CREATE TABLE IF NOT EXISTS dbo.tbQueueToken (
    QueueName varchar(255) PRIMARY KEY,
    MachineName varchar(100) NOT NULL,
    InstanceNo smallint NOT NULL,
    TokenDate timestamp NOT NULL
);

CREATE TABLE IF NOT EXISTS dbo.tbTaskPolling (
    TaskNameId int PRIMARY KEY REFERENCES dbo.tbTask (TaskNameId),
    QueueName varchar(255), Timeout int, RunAsync int, AutoMode int, LogLevel int, InstanceNo smallint
);

CREATE TABLE IF NOT EXISTS dbo.tbTaskPanasonic (
    TaskNameId int PRIMARY KEY REFERENCES dbo.tbTask (TaskNameId),
    FilePath varchar(255), MessageQueueNumber int, CustomProcess boolean, LogLevel int,
    LogEnabled boolean, RunAsync boolean, AutoMode boolean
);

-- Polled data: the rows of each POS message (MessageID, RowNo) as they came off the queue.
ALTER TABLE dbo.tbPolledData ADD COLUMN IF NOT EXISTS PollPOSID int;
ALTER TABLE dbo.tbPolledData ADD COLUMN IF NOT EXISTS MessageID varchar(255);
ALTER TABLE dbo.tbPolledData ADD COLUMN IF NOT EXISTS RowNo int;
ALTER TABLE dbo.tbPolledData ADD COLUMN IF NOT EXISTS RecordType varchar(10);
ALTER TABLE dbo.tbPolledData ADD COLUMN IF NOT EXISTS RecordSubType varchar(50);
ALTER TABLE dbo.tbPolledData ADD COLUMN IF NOT EXISTS TransactionID bigint;
ALTER TABLE dbo.tbPolledData ADD COLUMN IF NOT EXISTS RegisterID int;
ALTER TABLE dbo.tbPolledData ADD COLUMN IF NOT EXISTS ClerkID int;
ALTER TABLE dbo.tbPolledData ADD COLUMN IF NOT EXISTS CustomerID varchar(50);
ALTER TABLE dbo.tbPolledData ADD COLUMN IF NOT EXISTS PLUCodeID bigint;
ALTER TABLE dbo.tbPolledData ADD COLUMN IF NOT EXISTS SequenceNo int;
ALTER TABLE dbo.tbPolledData ADD COLUMN IF NOT EXISTS Flag int;
ALTER TABLE dbo.tbPolledData ADD COLUMN IF NOT EXISTS ItemID int;
ALTER TABLE dbo.tbPolledData ADD COLUMN IF NOT EXISTS Processed boolean NOT NULL DEFAULT false;
CREATE UNIQUE INDEX IF NOT EXISTS ixPolledDataMessage ON dbo.tbPolledData (MessageID, RowNo);

-- A POS summary (its day's totals), restated by each summary message.
CREATE TABLE IF NOT EXISTS dbo.tbPolledSummary (
    EntityID int NOT NULL, PollPOSID int, SummaryDate date NOT NULL, RecordType varchar(10),
    RecordSubType varchar(50), PollItem varchar(100), Quantity numeric(18, 4), Amount numeric(18, 4)
);

CREATE TABLE IF NOT EXISTS dbo.tbInventorySales (
    EntityID int NOT NULL, PollPOSID int, TransactionDate timestamp, PLUCode varchar(100),
    Quantity numeric(18, 4), Amount numeric(18, 4)
);

CREATE TABLE IF NOT EXISTS dbo.tbAttendance (
    AttendanceID serial PRIMARY KEY, EntityID int, PollPOSID int, TransactionID bigint,
    AttendanceType varchar(10), ClerkID int, ClerkName varchar(100), PolledDate timestamp,
    PayRate numeric(18, 4), POSJobCode varchar(50), ExternalReference varchar(100),
    PunchAction varchar(50), PunchHours numeric(18, 4)
);

CREATE TABLE IF NOT EXISTS dbo.tbTimePunch (
    TimePunchID serial PRIMARY KEY, EntityID int, ClerkID int, ClerkName varchar(100),
    AttendanceType varchar(10), PunchTime timestamp, POSJobCode varchar(50), POSRoleID int,
    PayRate numeric(18, 4)
);

CREATE TABLE IF NOT EXISTS dbo.tbEmployeeTip (
    EmployeeTipID serial PRIMARY KEY, EntityID int, ClerkID int, ClerkName varchar(100),
    TipDate timestamp, POSJobCode varchar(50), Amount numeric(18, 4)
);

CREATE TABLE IF NOT EXISTS dbo.tbMonitorData (
    MonitorDataID serial PRIMARY KEY, EntityID int, ServiceType varchar(50),
    ServiceFunction varchar(50), RawValue varchar(255), Success boolean,
    LogDate timestamp NOT NULL DEFAULT now()
);

-- What TaskPolling makes of the polled data: the POS's PLU codes and the items they translate
-- to, daily sales, items per sale, and the rewards of customers.
CREATE TABLE IF NOT EXISTS dbo.tbPollPLU (
    PollPOSID int NOT NULL, PLUCode varchar(100) NOT NULL, ItemID int,
    PRIMARY KEY (PollPOSID, PLUCode)
);

CREATE TABLE IF NOT EXISTS dbo.tbSales (
    EntityID int NOT NULL, PollPOSID int NOT NULL, SalesDate date NOT NULL, RecordType varchar(10) NOT NULL,
    RecordSubType varchar(50) NOT NULL, PLUCode varchar(100) NOT NULL, ItemID int,
    Quantity numeric(18, 4), Amount numeric(18, 4),
    PRIMARY KEY (EntityID, PollPOSID, SalesDate, RecordType, RecordSubType, PLUCode)
);

CREATE TABLE IF NOT EXISTS dbo.tbItemsPerSale (
    EntityID int NOT NULL, SalesDate date NOT NULL, Transactions int, Items numeric(18, 4),
    PRIMARY KEY (EntityID, SalesDate)
);

CREATE TABLE IF NOT EXISTS dbo.tbNewRewardsData (
    NewRewardsDataID serial PRIMARY KEY, CustomerID varchar(50) NOT NULL, EntityID int,
    TransactionDate timestamp, Amount numeric(18, 4), Processed boolean NOT NULL DEFAULT false
);

CREATE TABLE IF NOT EXISTS dbo.tbRewardsCustomer (
    CustomerID varchar(50) PRIMARY KEY, Amount numeric(18, 4), Transactions int, LastActivity timestamp
);

-- --------------------------------------------------------------------------------------------
-- Look-ups
-- --------------------------------------------------------------------------------------------
CREATE OR REPLACE FUNCTION dbo.qryRENVATECPollPOS_ListAll()
RETURNS TABLE ("PollPOSID" int, "RegisterType" varchar, "Description" varchar) LANGUAGE sql AS $$
    SELECT p.PollPOSID, p.RegisterType, p.Description FROM dbo.tbPollPOS p ORDER BY p.PollPOSID;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECPollPOS_GetByRegisterType(registertype varchar)
RETURNS TABLE ("PollPOSID" int) LANGUAGE sql AS $$
    SELECT p.PollPOSID FROM dbo.tbPollPOS p WHERE p.RegisterType = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECPollPOS_GetByEntityID(entityid int)
RETURNS TABLE ("PollPOSID" int, "RegisterType" varchar) LANGUAGE sql AS $$
    SELECT p.PollPOSID, p.RegisterType FROM dbo.tbPollConfiguration c JOIN dbo.tbPollPOS p ON p.PollPOSID = c.PollPOSID
    WHERE c.EntityID = $1 ORDER BY c.PollConfigurationID LIMIT 1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECPollConfiguration_GetByPOSStoreCode(posstorecode varchar)
RETURNS TABLE ("EntityID" int, "PollPOSID" int, "POSStoreCode" varchar) LANGUAGE sql AS $$
    SELECT c.EntityID, c.PollPOSID, c.POSStoreCode FROM dbo.tbPollConfiguration c WHERE c.POSStoreCode = $1
    ORDER BY c.PollConfigurationID LIMIT 1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECPollPOSRegister_GetByEntityIDPollPOSID(entityid int, pollposid int)
RETURNS TABLE ("RegisterID" int, "RegisterPosition" varchar) LANGUAGE sql AS $$
    SELECT r.RegisterID, r.RegisterPosition FROM dbo.tbPollPOSRegister r WHERE r.EntityID = $1 AND r.PollPOSID = $2
    ORDER BY r.PollPOSRegisterID;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntity_GetByStoreNumber(storenumber varchar)
RETURNS TABLE ("EntityID" int) LANGUAGE sql AS $$
    SELECT e.EntityID FROM dbo.tbEntity e WHERE e.StoreNumber = $1 ORDER BY e.EntityID LIMIT 1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECSession_GetMessageQueueNumber(entityid int, servicetype varchar)
RETURNS TABLE ("MessageQueueNumber" int) LANGUAGE sql AS $$
    SELECT s.MessageQueueNumber FROM dbo.tbSession s WHERE s.EntityID = $1 AND s.ServiceType = $2;
$$;

-- The store's own value, else the value for all stores.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECCustomisation_Get(customisationfunction varchar, entityid int)
RETURNS TABLE ("Value" varchar) LANGUAGE sql AS $$
    SELECT c.Value FROM dbo.tbCustomisation c WHERE c.CustomisationFunction = $1 AND c.EntityID IN ($2, 0)
    ORDER BY c.EntityID DESC LIMIT 1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECConfiguration_Get(configurationkey varchar, entityid int)
RETURNS TABLE ("Value" varchar) LANGUAGE sql AS $$
    SELECT c.Value FROM dbo.tbConfiguration c WHERE c.ConfigurationKey = $1 AND c.EntityID IN ($2, 0)
    ORDER BY c.EntityID DESC LIMIT 1;
$$;

-- --------------------------------------------------------------------------------------------
-- Queue tokens: a queue's token goes to one machine and instance; the holder may take it again.
-- --------------------------------------------------------------------------------------------
CREATE OR REPLACE FUNCTION dbo.qryRENVATECQueueToken_Get(queuename varchar, machinename varchar, instanceno smallint)
RETURNS TABLE ("Acquired" int) LANGUAGE sql AS $$
    INSERT INTO dbo.tbQueueToken AS t (QueueName, MachineName, InstanceNo, TokenDate) VALUES ($1, $2, $3, now()::timestamp)
    ON CONFLICT (QueueName) DO UPDATE SET TokenDate = EXCLUDED.TokenDate
    WHERE t.MachineName = EXCLUDED.MachineName AND t.InstanceNo = EXCLUDED.InstanceNo
    RETURNING 1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECQueueToken_Release(queuename varchar)
RETURNS void LANGUAGE sql AS $$
    DELETE FROM dbo.tbQueueToken t WHERE t.QueueName = $1;
$$;

-- Tokens taken more than the given minutes ago: their holder has gone.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECQueueToken_Purge(minutes int)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    WITH gone AS (DELETE FROM dbo.tbQueueToken t WHERE t.TokenDate < now()::timestamp - make_interval(mins => $1) RETURNING 1)
    SELECT count(*)::int FROM gone;
$$;

-- --------------------------------------------------------------------------------------------
-- Task definitions: a polling-queue task and a Panasonic task, by task name (tbTask).
-- --------------------------------------------------------------------------------------------
CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskPolling_Add(taskname varchar, description varchar, queuename varchar,
    timeout int, runasync int, automode int, loglevel int, instanceno smallint)
RETURNS TABLE ("TaskNameId" int) LANGUAGE sql AS $$
    INSERT INTO dbo.tbTask (TaskName, TaskDescription) VALUES ($1, $2)
    ON CONFLICT (TaskName) DO UPDATE SET TaskDescription = EXCLUDED.TaskDescription;
    INSERT INTO dbo.tbTaskPolling (TaskNameId, QueueName, Timeout, RunAsync, AutoMode, LogLevel, InstanceNo)
    SELECT t.TaskNameId, $3, $4, $5, $6, $7, $8 FROM dbo.tbTask t WHERE t.TaskName = $1
    ON CONFLICT (TaskNameId) DO UPDATE SET QueueName = EXCLUDED.QueueName, Timeout = EXCLUDED.Timeout,
        RunAsync = EXCLUDED.RunAsync, AutoMode = EXCLUDED.AutoMode, LogLevel = EXCLUDED.LogLevel, InstanceNo = EXCLUDED.InstanceNo;
    SELECT t.TaskNameId FROM dbo.tbTask t WHERE t.TaskName = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskPolling_Update(tasknameid int, taskname varchar, description varchar,
    queuename varchar, timeout int, runasync int, automode int, loglevel int)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    UPDATE dbo.tbTask t SET TaskName = $2, TaskDescription = $3 WHERE t.TaskNameId = $1;
    WITH changed AS (UPDATE dbo.tbTaskPolling p SET QueueName = $4, Timeout = $5, RunAsync = $6, AutoMode = $7, LogLevel = $8
                     WHERE p.TaskNameId = $1 RETURNING 1)
    SELECT count(*)::int FROM changed;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskPolling_Delete(tasknameid int, taskname varchar)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    WITH gone AS (DELETE FROM dbo.tbTaskPolling p USING dbo.tbTask t
                  WHERE p.TaskNameId = $1 AND t.TaskNameId = p.TaskNameId AND t.TaskName = $2 RETURNING 1)
    SELECT count(*)::int FROM gone;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskPanasonic_Add(taskname varchar, description varchar, filepath varchar,
    messagequeuenumber int, customprocess boolean, loglevel int, logenabled boolean, runasync boolean, automode boolean)
RETURNS TABLE ("TaskNameId" int) LANGUAGE sql AS $$
    INSERT INTO dbo.tbTask (TaskName, TaskDescription) VALUES ($1, $2)
    ON CONFLICT (TaskName) DO UPDATE SET TaskDescription = EXCLUDED.TaskDescription;
    INSERT INTO dbo.tbTaskPanasonic (TaskNameId, FilePath, MessageQueueNumber, CustomProcess, LogLevel, LogEnabled, RunAsync, AutoMode)
    SELECT t.TaskNameId, $3, $4, $5, $6, $7, $8, $9 FROM dbo.tbTask t WHERE t.TaskName = $1
    ON CONFLICT (TaskNameId) DO UPDATE SET FilePath = EXCLUDED.FilePath, MessageQueueNumber = EXCLUDED.MessageQueueNumber,
        CustomProcess = EXCLUDED.CustomProcess, LogLevel = EXCLUDED.LogLevel, LogEnabled = EXCLUDED.LogEnabled,
        RunAsync = EXCLUDED.RunAsync, AutoMode = EXCLUDED.AutoMode;
    SELECT t.TaskNameId FROM dbo.tbTask t WHERE t.TaskName = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskPanasonic_Update(tasknameid int, taskname varchar, description varchar,
    filepath varchar, messagequeuenumber int, customprocess boolean, loglevel int, logenabled boolean, runasync boolean, automode boolean)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    UPDATE dbo.tbTask t SET TaskName = $2, TaskDescription = $3 WHERE t.TaskNameId = $1;
    WITH changed AS (UPDATE dbo.tbTaskPanasonic p SET FilePath = $4, MessageQueueNumber = $5, CustomProcess = $6, LogLevel = $7,
                         LogEnabled = $8, RunAsync = $9, AutoMode = $10 WHERE p.TaskNameId = $1 RETURNING 1)
    SELECT count(*)::int FROM changed;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskPanasonic_Delete(tasknameid int, taskname varchar)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    WITH gone AS (DELETE FROM dbo.tbTaskPanasonic p USING dbo.tbTask t
                  WHERE p.TaskNameId = $1 AND t.TaskNameId = p.TaskNameId AND t.TaskName = $2 RETURNING 1)
    SELECT count(*)::int FROM gone;
$$;

-- --------------------------------------------------------------------------------------------
-- What the queue task's processors write
-- --------------------------------------------------------------------------------------------
-- One row of a POS message; a row already written (same message and row) is left as it is.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECPolledData_Insert(entityid int, pollposid int, messageid varchar, rowno int,
    recordtype varchar, recordsubtype varchar, transactionid bigint, registerid int, clerkid int, customerid varchar,
    transactiondate timestamp, pollitem varchar, plucodeid bigint, quantity numeric, amount numeric, sequenceno int, flag int)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO dbo.tbPolledData (EntityID, PollPOSID, MessageID, RowNo, RecordType, RecordSubType, TransactionID, RegisterID,
        ClerkID, CustomerID, TransactionDate, PollItem, PLUCodeID, Quantity, Amount, SequenceNo, Flag)
    VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17)
    ON CONFLICT (MessageID, RowNo) DO NOTHING;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECPolledSummary_Clear(entityid int, pollposid int, summarydate date)
RETURNS void LANGUAGE sql AS $$
    DELETE FROM dbo.tbPolledSummary s WHERE s.EntityID = $1 AND s.PollPOSID IS NOT DISTINCT FROM $2 AND s.SummaryDate = $3;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECPolledSummary_Insert(entityid int, pollposid int, summarydate date,
    recordtype varchar, recordsubtype varchar, pollitem varchar, quantity numeric, amount numeric)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO dbo.tbPolledSummary (EntityID, PollPOSID, SummaryDate, RecordType, RecordSubType, PollItem, Quantity, Amount)
    VALUES ($1, $2, $3, $4, $5, $6, $7, $8);
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECInventorySales_Insert(entityid int, pollposid int, transactiondate timestamp,
    plucode varchar, quantity numeric, amount numeric)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO dbo.tbInventorySales (EntityID, PollPOSID, TransactionDate, PLUCode, Quantity, Amount) VALUES ($1, $2, $3, $4, $5, $6);
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECAttendance_Insert(entityid int, pollposid int, transactionid bigint,
    attendancetype varchar, clerkid int, clerkname varchar, polleddate timestamp, payrate numeric, posjobcode varchar,
    externalreference varchar, punchaction varchar, punchhours numeric)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO dbo.tbAttendance (EntityID, PollPOSID, TransactionID, AttendanceType, ClerkID, ClerkName, PolledDate, PayRate,
        POSJobCode, ExternalReference, PunchAction, PunchHours) VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12);
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTimePunch_Insert(entityid int, clerkid int, clerkname varchar, attendancetype varchar,
    punchtime timestamp, posjobcode varchar, posroleid int, payrate numeric)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO dbo.tbTimePunch (EntityID, ClerkID, ClerkName, AttendanceType, PunchTime, POSJobCode, POSRoleID, PayRate)
    VALUES ($1, $2, $3, $4, $5, $6, $7, $8);
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECEmployeeTip_Insert(entityid int, clerkid int, clerkname varchar, tipdate timestamp,
    posjobcode varchar, amount numeric)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO dbo.tbEmployeeTip (EntityID, ClerkID, ClerkName, TipDate, POSJobCode, Amount) VALUES ($1, $2, $3, $4, $5, $6);
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECMonitorData_Insert(entityid int, servicetype varchar, servicefunction varchar,
    rawvalue varchar, success boolean)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO dbo.tbMonitorData (EntityID, ServiceType, ServiceFunction, RawValue, Success) VALUES ($1, $2, $3, $4, $5);
$$;

-- --------------------------------------------------------------------------------------------
-- TaskPolling
-- --------------------------------------------------------------------------------------------
-- Works the oldest maxfiles polled messages of one POS that are not processed yet:
-- checkfordupes <> 0 drops the rows of a transaction (store, POS, register, number and time)
-- already processed; updateitem adds the item rows' new PLU codes to the POS's PLU list;
-- translate gives each row the item of its PLU code; transfer adds the rows to the daily sales
-- and the rows of a customer to the new rewards data; itemspersale adds the transactions and
-- items of each store and day; archive keeps the rows (marked processed), else they are deleted.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECPolledData_Process(pollposid int, translate boolean, transfer boolean,
    archive boolean, updateitem boolean, itemspersale boolean, checkfordupes int, maxfiles int)
RETURNS TABLE ("Files" int, "Records" int) LANGUAGE plpgsql AS $$
DECLARE
    batch varchar[];
    n int;
BEGIN
    SELECT coalesce(array_agg(b.MessageID), '{}') INTO batch FROM (
        SELECT d.MessageID FROM dbo.tbPolledData d WHERE d.PollPOSID = $1 AND NOT d.Processed
        GROUP BY d.MessageID ORDER BY min(d.PolledDataID) LIMIT greatest(maxfiles, 0)) b;
    IF checkfordupes <> 0 THEN
        DELETE FROM dbo.tbPolledData d WHERE d.MessageID = ANY (batch) AND EXISTS (
            SELECT 1 FROM dbo.tbPolledData o WHERE o.Processed AND o.EntityID = d.EntityID AND o.PollPOSID = d.PollPOSID
              AND o.RegisterID IS NOT DISTINCT FROM d.RegisterID AND o.TransactionID = d.TransactionID
              AND o.TransactionDate = d.TransactionDate);
    END IF;
    IF updateitem THEN
        INSERT INTO dbo.tbPollPLU (PollPOSID, PLUCode)
        SELECT DISTINCT $1, d.PollItem FROM dbo.tbPolledData d
        WHERE d.MessageID = ANY (batch) AND d.RecordType = 'I' AND coalesce(d.PollItem, '') <> ''
        ON CONFLICT DO NOTHING;
    END IF;
    IF translate THEN
        UPDATE dbo.tbPolledData d SET ItemID = u.ItemID FROM dbo.tbPollPLU u
        WHERE d.MessageID = ANY (batch) AND u.PollPOSID = d.PollPOSID AND u.PLUCode = d.PollItem;
    END IF;
    IF transfer THEN
        INSERT INTO dbo.tbSales AS s (EntityID, PollPOSID, SalesDate, RecordType, RecordSubType, PLUCode, ItemID, Quantity, Amount)
        SELECT d.EntityID, d.PollPOSID, d.TransactionDate::date, d.RecordType, coalesce(d.RecordSubType, ''), coalesce(d.PollItem, ''),
               max(d.ItemID), sum(d.Quantity), sum(d.Amount)
        FROM dbo.tbPolledData d WHERE d.MessageID = ANY (batch)
        GROUP BY d.EntityID, d.PollPOSID, d.TransactionDate::date, d.RecordType, coalesce(d.RecordSubType, ''), coalesce(d.PollItem, '')
        ON CONFLICT ON CONSTRAINT tbsales_pkey DO UPDATE
        SET Quantity = s.Quantity + EXCLUDED.Quantity, Amount = s.Amount + EXCLUDED.Amount, ItemID = coalesce(EXCLUDED.ItemID, s.ItemID);
        INSERT INTO dbo.tbNewRewardsData (CustomerID, EntityID, TransactionDate, Amount)
        SELECT d.CustomerID, d.EntityID, d.TransactionDate, sum(d.Amount) FROM dbo.tbPolledData d
        WHERE d.MessageID = ANY (batch) AND d.RecordType = 'I' AND coalesce(d.CustomerID, '') <> ''
        GROUP BY d.CustomerID, d.EntityID, d.TransactionID, d.TransactionDate;
    END IF;
    IF itemspersale THEN
        INSERT INTO dbo.tbItemsPerSale AS i (EntityID, SalesDate, Transactions, Items)
        SELECT d.EntityID, d.TransactionDate::date, count(DISTINCT d.TransactionID),
               coalesce(sum(d.Quantity) FILTER (WHERE d.RecordType = 'I'), 0)
        FROM dbo.tbPolledData d WHERE d.MessageID = ANY (batch) GROUP BY d.EntityID, d.TransactionDate::date
        ON CONFLICT ON CONSTRAINT tbitemspersale_pkey DO UPDATE
        SET Transactions = i.Transactions + EXCLUDED.Transactions, Items = i.Items + EXCLUDED.Items;
    END IF;
    IF archive THEN
        UPDATE dbo.tbPolledData d SET Processed = true WHERE d.MessageID = ANY (batch);
    ELSE
        DELETE FROM dbo.tbPolledData d WHERE d.MessageID = ANY (batch);
    END IF;
    GET DIAGNOSTICS n = ROW_COUNT;
    RETURN QUERY SELECT cardinality(batch), n;
END $$;

-- Adds the new rewards data not processed yet to each customer's spend and transactions.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECRewards_BatchProcess()
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    WITH fresh AS (UPDATE dbo.tbNewRewardsData r SET Processed = true WHERE NOT r.Processed
                   RETURNING r.CustomerID, r.Amount, r.TransactionDate),
    added AS (INSERT INTO dbo.tbRewardsCustomer AS c (CustomerID, Amount, Transactions, LastActivity)
              SELECT f.CustomerID, sum(f.Amount), count(*), max(f.TransactionDate) FROM fresh f GROUP BY f.CustomerID
              ON CONFLICT (CustomerID) DO UPDATE SET Amount = c.Amount + EXCLUDED.Amount,
                  Transactions = c.Transactions + EXCLUDED.Transactions, LastActivity = greatest(c.LastActivity, EXCLUDED.LastActivity)
              RETURNING 1)
    SELECT count(*)::int FROM added;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECRewards_CleanNewData()
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    WITH gone AS (DELETE FROM dbo.tbNewRewardsData r WHERE r.Processed RETURNING 1)
    SELECT count(*)::int FROM gone;
$$;
