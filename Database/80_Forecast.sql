-- ============================================================================================
-- Forecasts, the forecasting cache, day and shift markers, loyalty and rewards cards, service
-- methods, web-service tasks and the SAP export
-- ============================================================================================

-- Entities (stores), their customisations and configuration: tables other parts share.
CREATE TABLE IF NOT EXISTS dbo.tbEntity (EntityID serial PRIMARY KEY);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS Entity varchar(100);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS EntityTypeID int;
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS CloseDate timestamp;
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS TimeZone varchar(64);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS SAPCostCentre varchar(20);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS MannedBPOS boolean DEFAULT false;

CREATE TABLE IF NOT EXISTS dbo.tbCustomisation (CustomisationID serial PRIMARY KEY);
ALTER TABLE dbo.tbCustomisation ADD COLUMN IF NOT EXISTS CustomisationFunction varchar(100);
ALTER TABLE dbo.tbCustomisation ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbCustomisation ADD COLUMN IF NOT EXISTS Value varchar(255);

CREATE TABLE IF NOT EXISTS dbo.tbConfiguration (ConfigurationID serial PRIMARY KEY);
ALTER TABLE dbo.tbConfiguration ADD COLUMN IF NOT EXISTS ConfigurationKey varchar(100);
ALTER TABLE dbo.tbConfiguration ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbConfiguration ADD COLUMN IF NOT EXISTS Value varchar(255);


CREATE OR REPLACE FUNCTION dbo.qryRENVATECConfiguration_GetValue(configurationkey varchar, entityid int)
RETURNS TABLE ("Value" varchar) LANGUAGE sql AS $$
    SELECT c.Value FROM dbo.tbConfiguration c WHERE c.ConfigurationKey = $1 AND c.EntityID IN ($2, 0)
    ORDER BY c.EntityID DESC LIMIT 1;
$$;

-- Stores (entity type 4) not closed by now.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntity_ListOpenStores()
RETURNS TABLE ("EntityID" int, "Entity" varchar) LANGUAGE sql AS $$
    SELECT e.EntityID, e.Entity FROM dbo.tbEntity e
    WHERE e.EntityTypeID = 4 AND (e.CloseDate IS NULL OR e.CloseDate > localtimestamp) ORDER BY e.EntityID;
$$;

-- The time now in the entity's time zone; NULL when the entity names none.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntity_GetLocalTime(entityid int)
RETURNS TABLE ("LocalTime" timestamp) LANGUAGE sql AS $$
    SELECT now() AT TIME ZONE e.TimeZone FROM dbo.tbEntity e WHERE e.EntityID = $1 AND e.TimeZone IS NOT NULL;
$$;

-- ---------------------------------------------------------------------------------------------
-- Forecasts: each entry forecasts an entity's polled amounts (of one poll item, or all) by the
-- average of the same weekday over the rule's weeks of history, adjusted by its percentage.
-- ---------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS dbo.tbForecastRule (
    ForecastRuleID serial PRIMARY KEY,
    Name varchar(100) NOT NULL,
    PollItem varchar(100),
    WeeksOfHistory int NOT NULL DEFAULT 4,
    AdjustmentPercent numeric(9, 2) NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS dbo.tbForecastEntry (
    ForecastEntryID serial PRIMARY KEY,
    EntityID int NOT NULL,
    Name varchar(100) NOT NULL,
    ForecastRuleID int NOT NULL REFERENCES dbo.tbForecastRule (ForecastRuleID),
    Active boolean NOT NULL DEFAULT true
);

CREATE TABLE IF NOT EXISTS dbo.tbForecast (
    ForecastEntryID int NOT NULL REFERENCES dbo.tbForecastEntry (ForecastEntryID),
    ForecastDate date NOT NULL,
    Amount numeric(18, 4) NOT NULL,
    GeneratedDate timestamp NOT NULL,
    PRIMARY KEY (ForecastEntryID, ForecastDate)
);

CREATE TABLE IF NOT EXISTS dbo.tbForecastingCache (
    EntityID int NOT NULL,
    ForecastDate date NOT NULL,
    Amount numeric(18, 4) NOT NULL,
    UpdatedDate timestamp NOT NULL,
    PRIMARY KEY (EntityID, ForecastDate)
);

CREATE OR REPLACE FUNCTION dbo.qryRENVATECForecast_ListEntriesForGeneration()
RETURNS TABLE ("ForecastEntryID" int, "EntityID" int, "Name" varchar, "ForecastRuleName" varchar) LANGUAGE sql AS $$
    SELECT e.ForecastEntryID, e.EntityID, e.Name, r.Name FROM dbo.tbForecastEntry e
    JOIN dbo.tbForecastRule r ON r.ForecastRuleID = e.ForecastRuleID WHERE e.Active ORDER BY e.ForecastEntryID;
$$;

-- Forecasts the days fromdate .. fromdate + days - 1. History for a day: its weekday in the
-- WeeksOfHistory weeks before fromdate; days with nothing polled count as 0.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECForecast_GenerateAdjusted(forecastentryid int, fromdate date, days int)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO dbo.tbForecast (ForecastEntryID, ForecastDate, Amount, GeneratedDate)
    SELECT e.ForecastEntryID, d.day,
        round(coalesce((SELECT sum(p.Amount) FROM dbo.tbPolledData p
            WHERE p.EntityID = e.EntityID AND (r.PollItem IS NULL OR p.PollItem = r.PollItem)
              AND p.TransactionDate::date IN (SELECT d.day - 7 * ((d.day - $2) / 7 + k) FROM generate_series(1, r.WeeksOfHistory) k)), 0)
            / r.WeeksOfHistory * (1 + r.AdjustmentPercent / 100), 4),
        localtimestamp
    FROM dbo.tbForecastEntry e JOIN dbo.tbForecastRule r ON r.ForecastRuleID = e.ForecastRuleID
    CROSS JOIN (SELECT $2 + i AS day FROM generate_series(0, $3 - 1) i) d
    WHERE e.ForecastEntryID = $1
    ON CONFLICT (ForecastEntryID, ForecastDate) DO UPDATE SET Amount = excluded.Amount, GeneratedDate = excluded.GeneratedDate;
$$;

-- Forecasts for days already gone.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECForecast_Purge()
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    WITH gone AS (DELETE FROM dbo.tbForecast f WHERE f.ForecastDate < current_date RETURNING 1)
    SELECT count(*)::int FROM gone;
$$;

-- The entity's cache: the forecasts of its active entries summed by day, from today on.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECForecastingCache_CleanUpAndUpdate(entityid int)
RETURNS void LANGUAGE sql AS $$
    DELETE FROM dbo.tbForecastingCache c WHERE c.EntityID = $1;
    INSERT INTO dbo.tbForecastingCache (EntityID, ForecastDate, Amount, UpdatedDate)
    SELECT e.EntityID, f.ForecastDate, sum(f.Amount), localtimestamp
    FROM dbo.tbForecast f JOIN dbo.tbForecastEntry e ON e.ForecastEntryID = f.ForecastEntryID
    WHERE e.EntityID = $1 AND e.Active AND f.ForecastDate >= current_date
    GROUP BY e.EntityID, f.ForecastDate;
$$;

-- ---------------------------------------------------------------------------------------------
-- Day rules and the day and shift markers made from them: a business day starts at DayStartTime
-- and is split into ShiftsPerDay equal shifts (marker ShiftNo 0 is the whole day).
-- ---------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS dbo.tbMxDayRule (
    MxDayRuleID serial PRIMARY KEY,
    EntityID int NOT NULL,
    RuleType varchar(20) NOT NULL,
    DayStartTime time NOT NULL DEFAULT '00:00',
    ShiftsPerDay int NOT NULL DEFAULT 1,
    HoursDelayToPopulate smallint NOT NULL DEFAULT 0,
    DaysToPregenerate int NOT NULL DEFAULT 7
);

CREATE TABLE IF NOT EXISTS dbo.tbDayShiftMarker (
    DayShiftMarkerID serial PRIMARY KEY,
    EntityID int NOT NULL,
    DayType varchar(20) NOT NULL,
    BusinessDate date NOT NULL,
    ShiftNo int NOT NULL,
    StartTime timestamp NOT NULL,
    EndTime timestamp NOT NULL,
    CreatedTime timestamp NOT NULL,
    UNIQUE (EntityID, DayType, BusinessDate, ShiftNo)
);

CREATE OR REPLACE FUNCTION dbo.qryRENVATECMxDayRule_ListByRuleType(ruletype varchar)
RETURNS TABLE ("EntityID" int, "DayStartTime" time, "HoursDelayToPopulate" smallint) LANGUAGE sql AS $$
    SELECT r.EntityID, r.DayStartTime, r.HoursDelayToPopulate FROM dbo.tbMxDayRule r WHERE r.RuleType = $1 ORDER BY r.MxDayRuleID;
$$;

-- Makes the missing markers of fromdate .. todate (todate NULL: the rule's DaysToPregenerate days).
CREATE OR REPLACE FUNCTION dbo.qryRENVATECDayShiftMarker_Generate(entityid int, daytype varchar, fromdate date, todate date, createdtime timestamp)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO dbo.tbDayShiftMarker (EntityID, DayType, BusinessDate, ShiftNo, StartTime, EndTime, CreatedTime)
    SELECT r.EntityID, r.RuleType, d.day::date, s.no,
        d.day + r.DayStartTime + CASE WHEN s.no = 0 THEN interval '0' ELSE (s.no - 1) * interval '1 day' / r.ShiftsPerDay END,
        d.day + r.DayStartTime + CASE WHEN s.no = 0 THEN interval '1 day' ELSE s.no * interval '1 day' / r.ShiftsPerDay END,
        $5
    FROM dbo.tbMxDayRule r
    CROSS JOIN LATERAL generate_series($3::timestamp, coalesce($4, $3 + r.DaysToPregenerate - 1)::timestamp, interval '1 day') d(day)
    CROSS JOIN LATERAL generate_series(0, r.ShiftsPerDay) s(no)
    WHERE r.EntityID = $1 AND r.RuleType = $2
    ON CONFLICT (EntityID, DayType, BusinessDate, ShiftNo) DO NOTHING;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECDayShiftMarker_Delete(entityid int, daytype varchar, fromdate date, todate date)
RETURNS void LANGUAGE sql AS $$
    DELETE FROM dbo.tbDayShiftMarker m WHERE m.EntityID = $1 AND m.DayType = $2 AND m.BusinessDate BETWEEN $3 AND $4;
$$;

-- The markers of the days after the entity's last marked day of that type, up to exportdate
-- (only exportdate when it has none).
CREATE OR REPLACE FUNCTION dbo.qryRENVATECDayShiftMarker_PopulateMissing(entityid int, daytype varchar, exportdate date, entitytime timestamp)
RETURNS void LANGUAGE sql AS $$
    SELECT dbo.qryRENVATECDayShiftMarker_Generate($1, $2,
        coalesce((SELECT max(m.BusinessDate) + 1 FROM dbo.tbDayShiftMarker m WHERE m.EntityID = $1 AND m.DayType = $2), $3), $3, $4);
$$;

-- ---------------------------------------------------------------------------------------------
-- Loyalty and rewards cards: points from loyalty transactions buy benefits; a replaced card hands
-- its benefits on; cards expire; customers are mailed about their new benefits.
-- ---------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS dbo.tbLoyaltyCard (
    LoyaltyCardID serial PRIMARY KEY,
    CardNumber varchar(30) NOT NULL UNIQUE,
    CustomerName varchar(100),
    Email varchar(255),
    Status varchar(10) NOT NULL DEFAULT 'New',
    Points int NOT NULL DEFAULT 0,
    ActivatedDate timestamp,
    ExpiryDate date,
    ReplacedByCardID int REFERENCES dbo.tbLoyaltyCard (LoyaltyCardID)
);

CREATE TABLE IF NOT EXISTS dbo.tbLoyaltyTransaction (
    LoyaltyTransactionID serial PRIMARY KEY,
    LoyaltyCardID int NOT NULL REFERENCES dbo.tbLoyaltyCard (LoyaltyCardID),
    TransactionDate timestamp NOT NULL,
    Points int NOT NULL,
    Processed boolean NOT NULL DEFAULT false
);

CREATE TABLE IF NOT EXISTS dbo.tbBenefit (
    BenefitID serial PRIMARY KEY,
    Name varchar(100) NOT NULL,
    PointsRequired int NOT NULL,
    ValidDays int NOT NULL
);

CREATE TABLE IF NOT EXISTS dbo.tbCustomerBenefit (
    CustomerBenefitID serial PRIMARY KEY,
    LoyaltyCardID int NOT NULL REFERENCES dbo.tbLoyaltyCard (LoyaltyCardID),
    BenefitID int NOT NULL REFERENCES dbo.tbBenefit (BenefitID),
    IssuedDate date NOT NULL,
    ExpiryDate date NOT NULL,
    Redeemed boolean NOT NULL DEFAULT false,
    Emailed boolean NOT NULL DEFAULT false
);

-- New cards become active from now.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECLoyaltyCard_InitialiseNew()
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    WITH done AS (UPDATE dbo.tbLoyaltyCard c SET Status = 'Active', ActivatedDate = localtimestamp WHERE c.Status = 'New' RETURNING 1)
    SELECT count(*)::int FROM done;
$$;

-- The points of the unprocessed transactions up to the day go onto their active cards.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECLoyalty_ProcessTransactions(currentdate date)
RETURNS void LANGUAGE sql AS $$
    WITH t AS (
        UPDATE dbo.tbLoyaltyTransaction t SET Processed = true
        FROM dbo.tbLoyaltyCard c
        WHERE c.LoyaltyCardID = t.LoyaltyCardID AND c.Status = 'Active' AND NOT t.Processed AND t.TransactionDate::date <= $1
        RETURNING t.LoyaltyCardID, t.Points)
    UPDATE dbo.tbLoyaltyCard c SET Points = c.Points + s.points
    FROM (SELECT LoyaltyCardID, sum(Points) AS points FROM t GROUP BY LoyaltyCardID) s WHERE c.LoyaltyCardID = s.LoyaltyCardID;
$$;

-- Each active card gets the dearest benefit its points pay for.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECLoyalty_IssueBenefits(currentdate date)
RETURNS void LANGUAGE sql AS $$
    WITH pick AS (
        SELECT c.LoyaltyCardID, b.BenefitID, b.PointsRequired, b.ValidDays FROM dbo.tbLoyaltyCard c
        CROSS JOIN LATERAL (SELECT * FROM dbo.tbBenefit b WHERE b.PointsRequired <= c.Points ORDER BY b.PointsRequired DESC LIMIT 1) b
        WHERE c.Status = 'Active'),
    issued AS (
        INSERT INTO dbo.tbCustomerBenefit (LoyaltyCardID, BenefitID, IssuedDate, ExpiryDate)
        SELECT p.LoyaltyCardID, p.BenefitID, $1, $1 + p.ValidDays FROM pick p RETURNING 1)
    UPDATE dbo.tbLoyaltyCard c SET Points = c.Points - p.PointsRequired FROM pick p WHERE c.LoyaltyCardID = p.LoyaltyCardID;
$$;

-- Benefits still usable on a replaced card move to the card that replaced it.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECLoyalty_TransferBenefits(currentdate date)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbCustomerBenefit b SET LoyaltyCardID = c.ReplacedByCardID FROM dbo.tbLoyaltyCard c
    WHERE c.LoyaltyCardID = b.LoyaltyCardID AND c.ReplacedByCardID IS NOT NULL AND NOT b.Redeemed AND b.ExpiryDate >= $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECLoyalty_ExpireCards(currentdate date)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbLoyaltyCard c SET Status = 'Expired' WHERE c.Status = 'Active' AND c.ExpiryDate < $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECLoyalty_ListBenefitsToEmail()
RETURNS TABLE ("CustomerBenefitID" int, "Email" varchar, "CustomerName" varchar, "CardNumber" varchar, "Benefit" varchar, "ExpiryDate" date)
LANGUAGE sql AS $$
    SELECT cb.CustomerBenefitID, c.Email, c.CustomerName, c.CardNumber, b.Name, cb.ExpiryDate
    FROM dbo.tbCustomerBenefit cb JOIN dbo.tbLoyaltyCard c ON c.LoyaltyCardID = cb.LoyaltyCardID
    JOIN dbo.tbBenefit b ON b.BenefitID = cb.BenefitID
    WHERE NOT cb.Emailed AND NOT cb.Redeemed AND coalesce(c.Email, '') <> '' ORDER BY cb.CustomerBenefitID;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECLoyalty_SetBenefitEmailed(customerbenefitid int)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbCustomerBenefit b SET Emailed = true WHERE b.CustomerBenefitID = $1;
$$;

-- ---------------------------------------------------------------------------------------------
-- Service methods: a name for a public shared method of a type the program has loaded.
-- ---------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS dbo.tbServiceMethod (
    ServiceMethodName varchar(100) PRIMARY KEY,
    TypeName varchar(255) NOT NULL,
    MethodName varchar(100) NOT NULL
);

-- The method the example Core.xml's service-method task runs.
INSERT INTO dbo.tbServiceMethod VALUES ('InitialiseNewCards', 'Brinofen.Services.RewardsCustomerCardsService', 'InitialiseNewCards')
ON CONFLICT (ServiceMethodName) DO NOTHING;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECServiceMethod_Get(servicemethodname varchar)
RETURNS TABLE ("ServiceMethodName" varchar, "TypeName" varchar, "MethodName" varchar) LANGUAGE sql AS $$
    SELECT m.ServiceMethodName, m.TypeName, m.MethodName FROM dbo.tbServiceMethod m WHERE m.ServiceMethodName = $1;
$$;

-- ---------------------------------------------------------------------------------------------
-- The settings of web-service and service-method tasks, one row a task (tbTask).
-- ---------------------------------------------------------------------------------------------
CREATE TABLE IF NOT EXISTS dbo.tbTaskWebService (
    TaskNameId int PRIMARY KEY REFERENCES dbo.tbTask (TaskNameId),
    LogLevel int, LogEnabled int, AutoStart int,
    Url varchar(500), ChildUrl varchar(500), AccessToken varchar(255), SecretKey varchar(255), Region varchar(50),
    UserName varchar(100), Password varchar(100), WebServiceImplementation varchar(100), ZoneId int,
    TargetFolder varchar(500), FileName varchar(255), ForecastingNumOfDays int, ForecastingOffsetDays int
);

CREATE TABLE IF NOT EXISTS dbo.tbTaskServiceMethod (
    TaskNameId int PRIMARY KEY REFERENCES dbo.tbTask (TaskNameId),
    LogLevel int, LogEnabled int, AutoStart int, ServiceMethod varchar(100), EventDriven boolean,
    DelaySeconds int, Retries int, RetryIntervalSeconds int, QueueNumber int, EventList varchar(1000), ZoneList varchar(1000)
);

-- Adds the task (or takes the row it has) and sets its settings; answers its TaskNameId.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECTask_AddWebService(name varchar, description varchar, loglevel int, logenabled int,
    autostart int, url varchar, childurl varchar, accesstoken varchar, secretkey varchar, region varchar, username varchar,
    password varchar, webserviceimplementation varchar, zoneid int, targetfolder varchar, filename varchar,
    forecastingnumofdays int, forecastingoffsetdays int)
RETURNS TABLE ("TaskNameId" int) LANGUAGE sql AS $$
    INSERT INTO dbo.tbTask (TaskName, TaskDescription) VALUES ($1, $2) ON CONFLICT (TaskName) DO UPDATE SET TaskDescription = excluded.TaskDescription;
    INSERT INTO dbo.tbTaskWebService SELECT t.TaskNameId, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18
        FROM dbo.tbTask t WHERE t.TaskName = $1
    ON CONFLICT (TaskNameId) DO UPDATE SET LogLevel = excluded.LogLevel, LogEnabled = excluded.LogEnabled, AutoStart = excluded.AutoStart,
        Url = excluded.Url, ChildUrl = excluded.ChildUrl, AccessToken = excluded.AccessToken, SecretKey = excluded.SecretKey,
        Region = excluded.Region, UserName = excluded.UserName, Password = excluded.Password,
        WebServiceImplementation = excluded.WebServiceImplementation, ZoneId = excluded.ZoneId, TargetFolder = excluded.TargetFolder,
        FileName = excluded.FileName, ForecastingNumOfDays = excluded.ForecastingNumOfDays, ForecastingOffsetDays = excluded.ForecastingOffsetDays;
    SELECT t.TaskNameId FROM dbo.tbTask t WHERE t.TaskName = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTask_UpdateWebService(tasknameid int, name varchar, description varchar, loglevel int,
    logenabled int, autostart int, url varchar, childurl varchar, accesstoken varchar, secretkey varchar, region varchar,
    username varchar, password varchar, webserviceimplementation varchar, zoneid int, targetfolder varchar, filename varchar,
    forecastingnumofdays int, forecastingoffsetdays int)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    UPDATE dbo.tbTask t SET TaskName = $2, TaskDescription = $3 WHERE t.TaskNameId = $1;
    WITH done AS (
        UPDATE dbo.tbTaskWebService w SET LogLevel = $4, LogEnabled = $5, AutoStart = $6, Url = $7, ChildUrl = $8, AccessToken = $9,
            SecretKey = $10, Region = $11, UserName = $12, Password = $13, WebServiceImplementation = $14, ZoneId = $15,
            TargetFolder = $16, FileName = $17, ForecastingNumOfDays = $18, ForecastingOffsetDays = $19
        WHERE w.TaskNameId = $1 RETURNING 1)
    SELECT count(*)::int FROM done;
$$;

-- Deletes the task's settings, schedule and row.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECTask_DeleteWebService(tasknameid int, name varchar)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    DELETE FROM dbo.tbTaskWebService w USING dbo.tbTask t WHERE w.TaskNameId = t.TaskNameId AND t.TaskNameId = $1 AND t.TaskName = $2;
    DELETE FROM dbo.tbTaskSchedule s USING dbo.tbTask t WHERE s.TaskNameId = t.TaskNameId AND t.TaskNameId = $1 AND t.TaskName = $2;
    WITH gone AS (DELETE FROM dbo.tbTask t WHERE t.TaskNameId = $1 AND t.TaskName = $2 RETURNING 1)
    SELECT count(*)::int FROM gone;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTask_AddServiceMethod(name varchar, description varchar, loglevel int, logenabled int,
    autostart int, servicemethod varchar, eventdriven boolean, delayseconds int, retries int, retryintervalseconds int,
    queuenumber int, eventlist varchar, zonelist varchar)
RETURNS TABLE ("TaskNameId" int) LANGUAGE sql AS $$
    INSERT INTO dbo.tbTask (TaskName, TaskDescription) VALUES ($1, $2) ON CONFLICT (TaskName) DO UPDATE SET TaskDescription = excluded.TaskDescription;
    INSERT INTO dbo.tbTaskServiceMethod SELECT t.TaskNameId, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13
        FROM dbo.tbTask t WHERE t.TaskName = $1
    ON CONFLICT (TaskNameId) DO UPDATE SET LogLevel = excluded.LogLevel, LogEnabled = excluded.LogEnabled, AutoStart = excluded.AutoStart,
        ServiceMethod = excluded.ServiceMethod, EventDriven = excluded.EventDriven, DelaySeconds = excluded.DelaySeconds,
        Retries = excluded.Retries, RetryIntervalSeconds = excluded.RetryIntervalSeconds, QueueNumber = excluded.QueueNumber,
        EventList = excluded.EventList, ZoneList = excluded.ZoneList;
    SELECT t.TaskNameId FROM dbo.tbTask t WHERE t.TaskName = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTask_UpdateServiceMethod(tasknameid int, name varchar, description varchar, loglevel int,
    logenabled int, autostart int, servicemethod varchar, eventdriven boolean, delayseconds int, retries int,
    retryintervalseconds int, queuenumber int, eventlist varchar, zonelist varchar)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    UPDATE dbo.tbTask t SET TaskName = $2, TaskDescription = $3 WHERE t.TaskNameId = $1;
    WITH done AS (
        UPDATE dbo.tbTaskServiceMethod m SET LogLevel = $4, LogEnabled = $5, AutoStart = $6, ServiceMethod = $7, EventDriven = $8,
            DelaySeconds = $9, Retries = $10, RetryIntervalSeconds = $11, QueueNumber = $12, EventList = $13, ZoneList = $14
        WHERE m.TaskNameId = $1 RETURNING 1)
    SELECT count(*)::int FROM done;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTask_DeleteServiceMethod(tasknameid int, name varchar)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    DELETE FROM dbo.tbTaskServiceMethod m USING dbo.tbTask t WHERE m.TaskNameId = t.TaskNameId AND t.TaskNameId = $1 AND t.TaskName = $2;
    DELETE FROM dbo.tbTaskSchedule s USING dbo.tbTask t WHERE s.TaskNameId = t.TaskNameId AND t.TaskNameId = $1 AND t.TaskName = $2;
    WITH gone AS (DELETE FROM dbo.tbTask t WHERE t.TaskNameId = $1 AND t.TaskName = $2 RETURNING 1)
    SELECT count(*)::int FROM gone;
$$;

-- ---------------------------------------------------------------------------------------------
-- SAP export: polled amounts and quantities by cost centre and poll item, per day or over the
-- whole range, of every entity or of the manned BPOS sites.
-- ---------------------------------------------------------------------------------------------
CREATE OR REPLACE FUNCTION dbo.qryRENVATECSAPExport_ListSales(startdate date, enddate date, byday boolean, mannedbposonly boolean)
RETURNS TABLE ("CostCentre" varchar, "BusinessDate" date, "PollItem" varchar, "Quantity" numeric, "Amount" numeric) LANGUAGE sql AS $$
    SELECT coalesce(e.SAPCostCentre, e.EntityID::text)::varchar, CASE WHEN $3 THEN p.TransactionDate::date END, p.PollItem,
        sum(coalesce(p.Quantity, 0)), sum(coalesce(p.Amount, 0))
    FROM dbo.tbPolledData p JOIN dbo.tbEntity e ON e.EntityID = p.EntityID
    WHERE p.TransactionDate >= $1 AND p.TransactionDate < $2 + 1 AND (NOT $4 OR e.MannedBPOS)
    GROUP BY 1, 2, 3 ORDER BY 1, 2, 3;
$$;
