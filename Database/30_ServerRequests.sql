-- ============================================================================================
-- Server requests (TaskServer), report definitions, exceptions and the report tasks
-- ============================================================================================

-- The requests the web site leaves for the Server Manager; Status 0 pending, 1 complete, 2 failed.
CREATE TABLE IF NOT EXISTS dbo.tbServerRequest (
    ServerRequestID serial PRIMARY KEY,
    RequestID varchar(50) NOT NULL,
    Parameter1 varchar(255), Parameter2 varchar(255), Parameter3 varchar(255), Parameter4 varchar(255),
    Parameter5 varchar(255), Parameter6 varchar(255), Parameter7 varchar(255), Parameter8 varchar(255),
    Parameter9 varchar(255), Parameter10 varchar(255),
    EntityID int,
    SessionUserID int,
    SessionUserName varchar(100),
    Status int NOT NULL DEFAULT 0,
    RequestDate timestamp NOT NULL DEFAULT now(),
    StatusDate timestamp
);

CREATE OR REPLACE FUNCTION dbo.qryRENVATECServerRequest_ListByServerRequest(status int)
RETURNS TABLE ("ServerRequestID" int, "RequestID" varchar, "Parameter1" varchar, "Parameter2" varchar,
    "Parameter3" varchar, "Parameter4" varchar, "Parameter5" varchar, "Parameter6" varchar, "Parameter7" varchar,
    "Parameter8" varchar, "Parameter9" varchar, "Parameter10" varchar, "EntityID" int, "SessionUserID" int,
    "SessionUserName" varchar) LANGUAGE sql AS $$
    SELECT r.ServerRequestID, r.RequestID, r.Parameter1, r.Parameter2, r.Parameter3, r.Parameter4, r.Parameter5,
        r.Parameter6, r.Parameter7, r.Parameter8, r.Parameter9, r.Parameter10, r.EntityID, r.SessionUserID, r.SessionUserName
    FROM dbo.tbServerRequest r WHERE r.Status = $1 ORDER BY r.ServerRequestID;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECServerRequest_UpdateStatus(serverrequestid int, status int)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbServerRequest SET Status = $2, StatusDate = now()::timestamp WHERE ServerRequestID = $1;
$$;

-- Head-office billing: one row a store, fiscal year and period, made when the store submits its
-- weekly return and invoiced for each fee (tbFee, rates in percent of the week's sales).
CREATE TABLE IF NOT EXISTS dbo.tbTransactionHOBilling (
    TransactionHOBillingID serial PRIMARY KEY,
    EntityID int NOT NULL,
    FiscalYear varchar(10) NOT NULL,
    PeriodNo int NOT NULL,
    StartDate timestamp,
    EndDate timestamp,
    SalesAmount numeric(18, 4) NOT NULL DEFAULT 0,
    SubmittedDate timestamp,
    InvoiceStatus int NOT NULL DEFAULT 0,
    UNIQUE (EntityID, FiscalYear, PeriodNo)
);

CREATE TABLE IF NOT EXISTS dbo.tbFee (
    FeeID int PRIMARY KEY,
    Fee varchar(100) NOT NULL,
    Rate numeric(9, 4) NOT NULL DEFAULT 0,
    TaxRate numeric(9, 4) NOT NULL DEFAULT 0
);
INSERT INTO dbo.tbFee (FeeID, Fee) VALUES (1, 'Management Fee'), (2, 'Marketing Fee') ON CONFLICT DO NOTHING;

-- The store's sales of the week (its item sale lines in tbPolledData, RecordType 'I') become its
-- billing row for the period.
ALTER TABLE dbo.tbPolledData ADD COLUMN IF NOT EXISTS RecordType varchar(10);
CREATE OR REPLACE FUNCTION dbo.qryRENVATECTransactionHOBilling_Submit(entityid int, fiscalyear varchar,
    startdate timestamp, enddate timestamp, periodno int)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO dbo.tbTransactionHOBilling AS b (EntityID, FiscalYear, PeriodNo, StartDate, EndDate, SalesAmount, SubmittedDate)
    SELECT $1, $2, $5, $3, $4, coalesce(sum(p.Amount), 0), now()::timestamp FROM dbo.tbPolledData p
    WHERE p.EntityID = $1 AND p.RecordType = 'I' AND p.TransactionDate >= $3 AND p.TransactionDate < $4 + interval '1 day'
    ON CONFLICT (EntityID, FiscalYear, PeriodNo) DO UPDATE SET StartDate = excluded.StartDate, EndDate = excluded.EndDate,
        SalesAmount = excluded.SalesAmount, SubmittedDate = excluded.SubmittedDate;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTransactionHOBilling_UpdateInvoiceStatus(transactionhobillingid int, invoicestatus int)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbTransactionHOBilling SET InvoiceStatus = $2 WHERE TransactionHOBillingID = $1;
$$;

-- Stores, zones and the addresses the auto-notifications go to (shared with other parts).
CREATE TABLE IF NOT EXISTS dbo.tbEntity (EntityID serial PRIMARY KEY);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS Entity varchar(100);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS Contact_Email varchar(255);
CREATE TABLE IF NOT EXISTS dbo.tbEntityZone (EntityZoneID serial PRIMARY KEY);
ALTER TABLE dbo.tbEntityZone ADD COLUMN IF NOT EXISTS ZoneID int;
ALTER TABLE dbo.tbEntityZone ADD COLUMN IF NOT EXISTS EntityID int;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntity_ListAll()
RETURNS TABLE ("EntityID" int, "Entity" varchar, "Contact_Email" varchar) LANGUAGE sql AS $$
    SELECT e.EntityID, e.Entity, e.Contact_Email FROM dbo.tbEntity e ORDER BY e.EntityID;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntityZone_ListEntityByZoneID(zoneid int)
RETURNS TABLE ("EntityID" int, "Entity" varchar) LANGUAGE sql AS $$
    SELECT e.EntityID, e.Entity FROM dbo.tbEntityZone z JOIN dbo.tbEntity e ON e.EntityID = z.EntityID
    WHERE z.ZoneID = $1 ORDER BY e.EntityID;
$$;

-- Clearing a store's on-hand values keeps what each item held in tbInventoryAdjustment.
CREATE TABLE IF NOT EXISTS dbo.tbEntityItem (EntityItemID serial PRIMARY KEY);
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS ItemID int;
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS OnHandQty numeric(18, 4) NOT NULL DEFAULT 0;
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS OnHandValue numeric(18, 4) NOT NULL DEFAULT 0;
CREATE TABLE IF NOT EXISTS dbo.tbInventoryAdjustment (
    InventoryAdjustmentID serial PRIMARY KEY,
    EntityID int NOT NULL,
    ItemID int,
    AdjustmentDate timestamp NOT NULL,
    OnHandQtyBefore numeric(18, 4),
    OnHandValueBefore numeric(18, 4),
    UserID int,
    UserName varchar(100),
    Comment varchar(255),
    ReasonID int
);

CREATE OR REPLACE FUNCTION dbo.qryRENVATECInventory_ClearOnHandValuesForAStore(entityid int, cleardate timestamp,
    userid int, username varchar, comment varchar, reasonid int)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    WITH held AS (
        SELECT ei.EntityItemID, ei.ItemID, ei.OnHandQty, ei.OnHandValue FROM dbo.tbEntityItem ei
        WHERE ei.EntityID = $1 AND (ei.OnHandQty <> 0 OR ei.OnHandValue <> 0) FOR UPDATE),
    cleared AS (
        UPDATE dbo.tbEntityItem ei SET OnHandQty = 0, OnHandValue = 0 FROM held WHERE ei.EntityItemID = held.EntityItemID),
    logged AS (
        INSERT INTO dbo.tbInventoryAdjustment (EntityID, ItemID, AdjustmentDate, OnHandQtyBefore, OnHandValueBefore,
            UserID, UserName, Comment, ReasonID)
        SELECT $1, held.ItemID, $2, held.OnHandQty, held.OnHandValue, $3, $4, $5, $6 FROM held RETURNING 1)
    SELECT count(*)::int FROM logged;
$$;

-- Head-office monthly orders imported from a file.
CREATE TABLE IF NOT EXISTS dbo.tbHOOrder (
    HOOrderID serial PRIMARY KEY,
    FileName varchar(255),
    ImportDate timestamp NOT NULL DEFAULT now()
);
CREATE TABLE IF NOT EXISTS dbo.tbHOOrderDetail (
    HOOrderDetailID serial PRIMARY KEY,
    HOOrderID int NOT NULL REFERENCES dbo.tbHOOrder (HOOrderID),
    EntityID int NOT NULL,
    ItemID int NOT NULL,
    Quantity numeric(18, 4) NOT NULL
);

CREATE OR REPLACE FUNCTION dbo.qryRENVATECHOOrder_Insert(filename varchar)
RETURNS TABLE ("HOOrderID" int) LANGUAGE sql AS $$
    INSERT INTO dbo.tbHOOrder (FileName) VALUES ($1) RETURNING HOOrderID;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECHOOrderDetail_Insert(hoorderid int, entityid int, itemid int, quantity numeric)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO dbo.tbHOOrderDetail (HOOrderID, EntityID, ItemID, Quantity) VALUES ($1, $2, $3, $4);
$$;

-- Report definitions: what a report (by its file name) shows, the procedure that gives its rows
-- and the parameters it takes (ReportParameter.ParameterType names, passed as @Name).
CREATE TABLE IF NOT EXISTS dbo.tbReport (
    ReportName varchar(255) PRIMARY KEY,
    Title varchar(255) NOT NULL,
    DataProcedure varchar(128) NOT NULL
);
CREATE TABLE IF NOT EXISTS dbo.tbReportParameter (
    ReportName varchar(255) NOT NULL REFERENCES dbo.tbReport (ReportName) ON DELETE CASCADE,
    ParameterType varchar(50) NOT NULL,
    PRIMARY KEY (ReportName, ParameterType)
);

CREATE OR REPLACE FUNCTION dbo.qryRENVATECReport_GetByName(reportname varchar)
RETURNS TABLE ("Title" varchar, "DataProcedure" varchar, "ParameterType" varchar) LANGUAGE sql AS $$
    SELECT r.Title, r.DataProcedure, p.ParameterType FROM dbo.tbReport r
    LEFT JOIN dbo.tbReportParameter p ON p.ReportName = r.ReportName WHERE r.ReportName = $1;
$$;

-- The tax invoice of one fee for a store's billed period.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECReport_TaxInvoice(entityid int, fiscalyear varchar, periodno int, feeid int)
RETURNS TABLE ("Store" varchar, "Fee" varchar, "WeekEnding" date, "Sales" numeric, "FeeAmount" numeric,
    "Tax" numeric, "Total" numeric) LANGUAGE sql AS $$
    SELECT e.Entity, f.Fee, b.EndDate::date, round(b.SalesAmount, 2), round(b.SalesAmount * f.Rate / 100, 2),
        round(b.SalesAmount * f.Rate / 100 * f.TaxRate / 100, 2),
        round(b.SalesAmount * f.Rate / 100, 2) + round(b.SalesAmount * f.Rate / 100 * f.TaxRate / 100, 2)
    FROM dbo.tbTransactionHOBilling b JOIN dbo.tbFee f ON f.FeeID = $4
    LEFT JOIN dbo.tbEntity e ON e.EntityID = b.EntityID
    WHERE b.EntityID = $1 AND b.FiscalYear = $2 AND b.PeriodNo = $3;
$$;

INSERT INTO dbo.tbReport VALUES ('RENVATEC_Report_TaxInvoice.rpt', 'Tax Invoice', 'qryRENVATECReport_TaxInvoice')
ON CONFLICT DO NOTHING;
INSERT INTO dbo.tbReportParameter VALUES ('RENVATEC_Report_TaxInvoice.rpt', 'EntityID'), ('RENVATEC_Report_TaxInvoice.rpt', 'FiscalYear'),
    ('RENVATEC_Report_TaxInvoice.rpt', 'PeriodNo'), ('RENVATEC_Report_TaxInvoice.rpt', 'FeeID') ON CONFLICT DO NOTHING;

-- ============================================================================================
-- TaskExceptions: the exception definitions, and the polled rows (tbPolledData) each code finds
-- in a window: PollItem names the exception; entity 0 means every store.
-- ============================================================================================
CREATE TABLE IF NOT EXISTS dbo.tbAutoManager (
    ProcessID int PRIMARY KEY,
    ProcessName varchar(100),
    LastRunTime timestamp
);
INSERT INTO dbo.tbAutoManager (ProcessID, ProcessName) VALUES (3, 'Exceptions') ON CONFLICT DO NOTHING;
CREATE TABLE IF NOT EXISTS dbo.tbAutoManagerRequest (
    Request varchar(50) PRIMARY KEY,
    RequestDate timestamp NOT NULL DEFAULT now()
);

CREATE OR REPLACE FUNCTION dbo.qryRENVATECAutoManagerRequest_ClearRequest(request varchar)
RETURNS void LANGUAGE sql AS $$
    DELETE FROM dbo.tbAutoManagerRequest WHERE Request = $1;
$$;

CREATE TABLE IF NOT EXISTS dbo.tbException (
    ExceptionID serial PRIMARY KEY,
    ExceptionCode varchar(50) NOT NULL,
    ExceptionReport varchar(255),
    PreviousDay int,
    Criteria int,
    ExceptionAmount numeric(18, 4),
    NotifyHO boolean NOT NULL DEFAULT false,
    EMail varchar(255),
    NotifyStores boolean NOT NULL DEFAULT false
);

CREATE OR REPLACE FUNCTION dbo.qryRENVATECException_ListForReportGeneration()
RETURNS TABLE ("ExceptionCode" varchar, "ExceptionReport" varchar, "PreviousDay" int, "Criteria" int,
    "ExceptionAmount" numeric, "NotifyHO" boolean, "EMail" varchar, "NotifyStores" boolean) LANGUAGE sql AS $$
    SELECT x.ExceptionCode, x.ExceptionReport, x.PreviousDay, x.Criteria, x.ExceptionAmount, x.NotifyHO, x.EMail, x.NotifyStores
    FROM dbo.tbException x WHERE x.NotifyHO OR x.NotifyStores ORDER BY x.ExceptionID;
$$;

-- Polled rows of one exception kind whose amount reaches the exception amount. A report that sets
-- no amount or store gets the defaults: 0, and store 0 means every store.
CREATE OR REPLACE FUNCTION dbo.exception_polleddata(pollitem varchar, begindate timestamp, enddate timestamp,
    exceptionamount numeric, storeid int)
RETURNS TABLE ("EntityID" int, "TransactionDate" timestamp, "PollItem" varchar, "Amount" numeric) LANGUAGE sql AS $$
    SELECT p.EntityID, p.TransactionDate, p.PollItem, p.Amount FROM dbo.tbPolledData p
    WHERE p.PollItem = $1 AND p.TransactionDate >= $2 AND p.TransactionDate < $3 + interval '1 day'
      AND abs(coalesce(p.Amount, 0)) >= $4 AND ($5 = 0 OR p.EntityID = $5)
    ORDER BY p.EntityID, p.TransactionDate;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECExceptionRefund_ListByPolledDate(begindate timestamp, enddate timestamp, exceptionamount numeric DEFAULT 0, storeid int DEFAULT 0)
RETURNS TABLE ("EntityID" int, "TransactionDate" timestamp, "PollItem" varchar, "Amount" numeric) LANGUAGE sql AS $$
    SELECT * FROM dbo.exception_polleddata('Refunds', $1, $2, $3, $4);
$$;
CREATE OR REPLACE FUNCTION dbo.qryRENVATECExceptionTrainingMode_ListByPolledDate(begindate timestamp, enddate timestamp, exceptionamount numeric DEFAULT 0, storeid int DEFAULT 0)
RETURNS TABLE ("EntityID" int, "TransactionDate" timestamp, "PollItem" varchar, "Amount" numeric) LANGUAGE sql AS $$
    SELECT * FROM dbo.exception_polleddata('Training Mode', $1, $2, $3, $4);
$$;
CREATE OR REPLACE FUNCTION dbo.qryRENVATECExceptionDeletionBefore_ListByPolledDate(begindate timestamp, enddate timestamp, exceptionamount numeric DEFAULT 0, storeid int DEFAULT 0)
RETURNS TABLE ("EntityID" int, "TransactionDate" timestamp, "PollItem" varchar, "Amount" numeric) LANGUAGE sql AS $$
    SELECT * FROM dbo.exception_polleddata('Deletion Before', $1, $2, $3, $4);
$$;
CREATE OR REPLACE FUNCTION dbo.qryRENVATECExceptionDeletionAfter_ListByPolledDate(begindate timestamp, enddate timestamp, exceptionamount numeric DEFAULT 0, storeid int DEFAULT 0)
RETURNS TABLE ("EntityID" int, "TransactionDate" timestamp, "PollItem" varchar, "Amount" numeric) LANGUAGE sql AS $$
    SELECT * FROM dbo.exception_polleddata('Deletion After', $1, $2, $3, $4);
$$;
CREATE OR REPLACE FUNCTION dbo.qryRENVATECExceptionUndefinedSalesItem_ListByPolledDate(begindate timestamp, enddate timestamp, exceptionamount numeric DEFAULT 0, storeid int DEFAULT 0)
RETURNS TABLE ("EntityID" int, "TransactionDate" timestamp, "PollItem" varchar, "Amount" numeric) LANGUAGE sql AS $$
    SELECT * FROM dbo.exception_polleddata('Undefined Sales', $1, $2, $3, $4);
$$;

-- An opening reading that differs from the store's previous closing reading by the amount or more.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECExceptionClosingOpening_ListDifference(begindate timestamp, enddate timestamp, exceptionamount numeric DEFAULT 0, storeid int DEFAULT 0)
RETURNS TABLE ("EntityID" int, "TransactionDate" timestamp, "PollItem" varchar, "Amount" numeric) LANGUAGE sql AS $$
    SELECT r.EntityID, r.TransactionDate, r.PollItem, r.Amount - r.PreviousClosing FROM (
        SELECT p.EntityID, p.TransactionDate, p.PollItem, p.Amount,
            lag(p.Amount) OVER (PARTITION BY p.EntityID ORDER BY p.TransactionDate) AS PreviousClosing,
            lag(p.PollItem) OVER (PARTITION BY p.EntityID ORDER BY p.TransactionDate) AS PreviousItem
        FROM dbo.tbPolledData p
        WHERE p.PollItem IN ('Closing Reading', 'Opening Reading') AND ($4 = 0 OR p.EntityID = $4)
          AND p.TransactionDate < $2 + interval '1 day') r
    WHERE r.PollItem = 'Opening Reading' AND r.PreviousItem = 'Closing Reading' AND r.TransactionDate >= $1
      AND abs(r.Amount - r.PreviousClosing) >= $3
    ORDER BY r.EntityID, r.TransactionDate;
$$;

-- A gap of the amount in hours or more between two polled transactions of a store.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECExceptionTime_ListByPolledDate(begindate timestamp, enddate timestamp, exceptionamount numeric DEFAULT 0, storeid int DEFAULT 0)
RETURNS TABLE ("EntityID" int, "TransactionDate" timestamp, "PollItem" varchar, "Amount" numeric) LANGUAGE sql AS $$
    SELECT g.EntityID, g.TransactionDate, g.PollItem, g.Hours FROM (
        SELECT p.EntityID, p.TransactionDate, p.PollItem, (extract(epoch FROM p.TransactionDate
            - lag(p.TransactionDate) OVER (PARTITION BY p.EntityID ORDER BY p.TransactionDate)) / 3600)::numeric AS Hours
        FROM dbo.tbPolledData p
        WHERE p.TransactionDate >= $1 AND p.TransactionDate < $2 + interval '1 day' AND ($4 = 0 OR p.EntityID = $4)) g
    WHERE g.Hours >= $3 ORDER BY g.EntityID, g.TransactionDate;
$$;

-- One report definition an exception code: the report lists the rows its procedure finds.
INSERT INTO dbo.tbReport
SELECT 'RENVATEC_Report_Exception' || n || '.rpt', t || ' Exceptions', p FROM (VALUES
    ('Refunds', 'Refund', 'qryRENVATECExceptionRefund_ListByPolledDate'),
    ('TrainingMode', 'Training Mode', 'qryRENVATECExceptionTrainingMode_ListByPolledDate'),
    ('DeletionBefore', 'Deletion Before', 'qryRENVATECExceptionDeletionBefore_ListByPolledDate'),
    ('DeletionAfter', 'Deletion After', 'qryRENVATECExceptionDeletionAfter_ListByPolledDate'),
    ('ClosingOpening', 'Closing/Opening Reading', 'qryRENVATECExceptionClosingOpening_ListDifference'),
    ('UndefinedSales', 'Undefined Sales', 'qryRENVATECExceptionUndefinedSalesItem_ListByPolledDate'),
    ('HourlyGap', 'Hourly Gap', 'qryRENVATECExceptionTime_ListByPolledDate')) AS d (n, t, p)
ON CONFLICT DO NOTHING;
INSERT INTO dbo.tbReportParameter
SELECT r.ReportName, t FROM dbo.tbReport r, unnest(ARRAY['StoreId', 'BeginDate', 'EndDate', 'ExceptionAmount']) t
WHERE r.ReportName LIKE 'RENVATEC\_Report\_Exception%' ON CONFLICT DO NOTHING;

-- ============================================================================================
-- TaskReports: advanced (Excel) reports the server regenerates
-- ============================================================================================
CREATE TABLE IF NOT EXISTS dbo.tbReportAdvanced (
    ReportAdvancedID serial PRIMARY KEY,
    Title varchar(255),
    ReportFileName varchar(255) NOT NULL,
    ServerReGen boolean NOT NULL DEFAULT false,
    GenDate timestamp,
    InProgressCode varchar(50)
);

CREATE OR REPLACE FUNCTION dbo.qryRENVATECReportAdvanced_GetServerReGenReports()
RETURNS TABLE ("ReportAdvancedID" int, "Title" varchar, "ReportFileName" varchar) LANGUAGE sql AS $$
    SELECT r.ReportAdvancedID, r.Title, r.ReportFileName FROM dbo.tbReportAdvanced r WHERE r.ServerReGen ORDER BY r.ReportAdvancedID;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECReportAdvanced_UpdateGenDate(reportadvancedid int)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbReportAdvanced SET GenDate = now()::timestamp WHERE ReportAdvancedID = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECReportAdvanced_ClearInProgress(reportadvancedid int)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbReportAdvanced SET InProgressCode = NULL WHERE ReportAdvancedID = $1;
$$;

-- ============================================================================================
-- TaskScheduledReports: action items (shared with ordering); a report item (ActionTypeID 5)
-- mails its report on each day it falls on: from StartDate every RecurDays days (0: once) up to
-- EndDate.
-- ============================================================================================
CREATE TABLE IF NOT EXISTS dbo.tbActionItem (ActionItemID serial PRIMARY KEY);
ALTER TABLE dbo.tbActionItem ADD COLUMN IF NOT EXISTS ActionTypeID int;
ALTER TABLE dbo.tbActionItem ADD COLUMN IF NOT EXISTS Title varchar(255);
ALTER TABLE dbo.tbActionItem ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbActionItem ADD COLUMN IF NOT EXISTS StartDate date;
ALTER TABLE dbo.tbActionItem ADD COLUMN IF NOT EXISTS EndDate date;
ALTER TABLE dbo.tbActionItem ADD COLUMN IF NOT EXISTS RecurDays int NOT NULL DEFAULT 0;
ALTER TABLE dbo.tbActionItem ADD COLUMN IF NOT EXISTS Active boolean NOT NULL DEFAULT true;
ALTER TABLE dbo.tbActionItem ADD COLUMN IF NOT EXISTS ReportFileName varchar(255);
ALTER TABLE dbo.tbActionItem ADD COLUMN IF NOT EXISTS ReportTiming varchar(50) NOT NULL DEFAULT 'Yesterday';
ALTER TABLE dbo.tbActionItem ADD COLUMN IF NOT EXISTS EMail varchar(255);

CREATE OR REPLACE FUNCTION dbo.qryRENVATECActionItem_ListInstances(startdate date, enddate date, actiontypeid int, activeonly boolean)
RETURNS TABLE ("ActionItemID" int, "ActionItemDate" timestamp, "ActionTypeID" int, "Title" varchar, "EntityID" int,
    "ReportFileName" varchar, "ReportTiming" varchar, "EMail" varchar) LANGUAGE sql AS $$
    SELECT a.ActionItemID, d::timestamp, a.ActionTypeID, a.Title, a.EntityID, a.ReportFileName, a.ReportTiming, a.EMail
    FROM dbo.tbActionItem a, generate_series($1::timestamp, $2::timestamp, interval '1 day') d
    WHERE a.ActionTypeID = $3 AND (a.Active OR NOT $4) AND d >= a.StartDate AND (a.EndDate IS NULL OR d <= a.EndDate)
      AND CASE WHEN a.RecurDays > 0 THEN (d::date - a.StartDate) % a.RecurDays = 0 ELSE d::date = a.StartDate END
    ORDER BY d, a.ActionItemID;
$$;
