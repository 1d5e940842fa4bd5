-- ============================================================================================
-- Data imports (TaskDataImport): each import task's settings and XSLTs, the tables the
-- import types write, vendor invoices and their reconciliation with purchase orders and credit memos
-- ============================================================================================
CREATE TABLE IF NOT EXISTS dbo.tbTaskDataImport (
    TaskNameId int PRIMARY KEY REFERENCES dbo.tbTask (TaskNameId),
    ImportType int, ImportSourceType int, SourceFolder varchar(500), SourceFileName varchar(255),
    AuditLogFolder varchar(500), AuditLogFileName varchar(255), AuditLogLevel int, AutoStart boolean,
    DelimitedIncludesHeader boolean, DelimitedDelimiter varchar(10), EdiMapping int,
    ImportMapSourceSystemID bigint, ImportEntityID bigint,
    ImportMapEntity boolean, ImportMapEmployee boolean, ImportMapJob boolean, ImportMapSalesItem boolean,
    ImportMapSalesItemGroup boolean, ImportMapSalesItemDepartment boolean, ImportMapSalesItemCategory boolean,
    ImportMapItem boolean, ImportMapItemGroup boolean, ImportMapItemSubGroup boolean,
    ValidationMode boolean, PreprocessWithXSLT boolean, CSVFileSource boolean, Header varchar(2000)
);

-- The stylesheets an XML source goes through, in Sequence order.
CREATE TABLE IF NOT EXISTS dbo.tbTaskDataImportXSLT (
    TaskNameId int REFERENCES dbo.tbTask (TaskNameId),
    Sequence int,
    XSLT text
);

CREATE OR REPLACE VIEW dbo.vwTaskDataImport AS
    SELECT t.TaskName, t.TaskDescription, d.* FROM dbo.tbTask t JOIN dbo.tbTaskDataImport d ON d.TaskNameId = t.TaskNameId;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskDataImport_Get(taskname varchar)
RETURNS SETOF dbo.vwTaskDataImport LANGUAGE sql AS $$
    SELECT * FROM dbo.vwTaskDataImport v WHERE v.TaskName = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskDataImportXSLT_List(tasknameid int)
RETURNS TABLE ("TaskNameId" int, "Sequence" int, "XSLT" text) LANGUAGE sql AS $$
    SELECT x.TaskNameId, x.Sequence, x.XSLT FROM dbo.tbTaskDataImportXSLT x WHERE x.TaskNameId = $1 ORDER BY x.Sequence;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskDataImportXSLT_Add(tasknameid int, sequence int, xslt text)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO dbo.tbTaskDataImportXSLT (TaskNameId, Sequence, XSLT) VALUES ($1, $2, $3);
$$;

-- Makes the task (or finds it by name) and replaces its settings and XSLTs; returns its TaskNameId.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskDataImport_Add(taskname varchar, taskdescription varchar, importtype int,
    importsourcetype int, sourcefolder varchar, sourcefilename varchar, auditlogfolder varchar, auditlogfilename varchar,
    auditloglevel int, autostart boolean, delimitedincludesheader boolean, delimiteddelimiter varchar, edimapping int,
    importmapsourcesystemid bigint, importentityid bigint, importmapentity boolean, importmapemployee boolean,
    importmapjob boolean, importmapsalesitem boolean, importmapsalesitemgroup boolean, importmapsalesitemdepartment boolean,
    importmapsalesitemcategory boolean, importmapitem boolean, importmapitemgroup boolean, importmapitemsubgroup boolean,
    validationmode boolean, preprocesswithxslt boolean, csvfilesource boolean, header varchar)
RETURNS TABLE ("TaskNameId" int) LANGUAGE sql AS $$
    INSERT INTO dbo.tbTask (TaskName, TaskDescription) VALUES ($1, $2)
    ON CONFLICT (TaskName) DO UPDATE SET TaskDescription = excluded.TaskDescription;
    DELETE FROM dbo.tbTaskDataImport d USING dbo.tbTask t WHERE d.TaskNameId = t.TaskNameId AND t.TaskName = $1;
    DELETE FROM dbo.tbTaskDataImportXSLT d USING dbo.tbTask t WHERE d.TaskNameId = t.TaskNameId AND t.TaskName = $1;
    INSERT INTO dbo.tbTaskDataImport SELECT t.TaskNameId, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17,
        $18, $19, $20, $21, $22, $23, $24, $25, $26, $27, $28, $29
    FROM dbo.tbTask t WHERE t.TaskName = $1;
    SELECT t.TaskNameId FROM dbo.tbTask t WHERE t.TaskName = $1;
$$;

-- Renames the task and replaces its settings and XSLTs; returns the rows changed (0: no such import task).
CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskDataImport_Update(tasknameid int, taskname varchar, taskdescription varchar,
    importtype int, importsourcetype int, sourcefolder varchar, sourcefilename varchar, auditlogfolder varchar,
    auditlogfilename varchar, auditloglevel int, autostart boolean, delimitedincludesheader boolean, delimiteddelimiter varchar,
    edimapping int, importmapsourcesystemid bigint, importentityid bigint, importmapentity boolean, importmapemployee boolean,
    importmapjob boolean, importmapsalesitem boolean, importmapsalesitemgroup boolean, importmapsalesitemdepartment boolean,
    importmapsalesitemcategory boolean, importmapitem boolean, importmapitemgroup boolean, importmapitemsubgroup boolean,
    validationmode boolean, preprocesswithxslt boolean, csvfilesource boolean, header varchar)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    UPDATE dbo.tbTask t SET TaskName = $2, TaskDescription = $3 WHERE t.TaskNameId = $1;
    DELETE FROM dbo.tbTaskDataImportXSLT x WHERE x.TaskNameId = $1;
    WITH u AS (UPDATE dbo.tbTaskDataImport d SET (ImportType, ImportSourceType, SourceFolder, SourceFileName, AuditLogFolder,
        AuditLogFileName, AuditLogLevel, AutoStart, DelimitedIncludesHeader, DelimitedDelimiter, EdiMapping, ImportMapSourceSystemID,
        ImportEntityID, ImportMapEntity, ImportMapEmployee, ImportMapJob, ImportMapSalesItem, ImportMapSalesItemGroup,
        ImportMapSalesItemDepartment, ImportMapSalesItemCategory, ImportMapItem, ImportMapItemGroup, ImportMapItemSubGroup,
        ValidationMode, PreprocessWithXSLT, CSVFileSource, Header) = ($4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16,
        $17, $18, $19, $20, $21, $22, $23, $24, $25, $26, $27, $28, $29, $30)
        WHERE d.TaskNameId = $1 RETURNING 1)
    SELECT count(*)::int FROM u;
$$;

-- Deletes the task of that id and name with its settings, XSLTs and schedule; returns the tasks deleted.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECTaskDataImport_Delete(tasknameid int, taskname varchar)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    DELETE FROM dbo.tbTaskDataImport d USING dbo.tbTask t WHERE d.TaskNameId = t.TaskNameId AND t.TaskNameId = $1 AND t.TaskName = $2;
    DELETE FROM dbo.tbTaskDataImportXSLT d USING dbo.tbTask t WHERE d.TaskNameId = t.TaskNameId AND t.TaskNameId = $1 AND t.TaskName = $2;
    DELETE FROM dbo.tbTaskSchedule s USING dbo.tbTask t WHERE s.TaskNameId = t.TaskNameId AND t.TaskNameId = $1 AND t.TaskName = $2;
    WITH d AS (DELETE FROM dbo.tbTask t WHERE t.TaskNameId = $1 AND t.TaskName = $2 RETURNING 1) SELECT count(*)::int FROM d;
$$;

-- The rows of each mapped import type, as read from the source file (ImportService.Columns).
CREATE TABLE IF NOT EXISTS dbo.tbImportEmployees (ImportID serial PRIMARY KEY, FileName varchar(255), ImportDate timestamp DEFAULT now(),
    EntityID int, EmployeeNumber varchar(50), FirstName varchar(100), LastName varchar(100), JobCode varchar(50));
CREATE TABLE IF NOT EXISTS dbo.tbImportLabourHours (ImportID serial PRIMARY KEY, FileName varchar(255), ImportDate timestamp DEFAULT now(),
    EntityID int, EmployeeNumber varchar(50), WorkDate timestamp, JobCode varchar(50), Hours numeric(18, 4));
CREATE TABLE IF NOT EXISTS dbo.tbImportCustomer_SalesItem (ImportID serial PRIMARY KEY, FileName varchar(255), ImportDate timestamp DEFAULT now(),
    EntityID int, Code varchar(50), Description varchar(255), GroupCode varchar(50), Price numeric(18, 4));
CREATE TABLE IF NOT EXISTS dbo.tbImportCustomer_SalesItemGroup (ImportID serial PRIMARY KEY, FileName varchar(255), ImportDate timestamp DEFAULT now(),
    Code varchar(50), Description varchar(255));
CREATE TABLE IF NOT EXISTS dbo.tbImportCustomer_SalesItemDepartment (ImportID serial PRIMARY KEY, FileName varchar(255), ImportDate timestamp DEFAULT now(),
    Code varchar(50), Description varchar(255));
CREATE TABLE IF NOT EXISTS dbo.tbImportCustomer_SalesItemCategory (ImportID serial PRIMARY KEY, FileName varchar(255), ImportDate timestamp DEFAULT now(),
    Code varchar(50), Description varchar(255));
CREATE TABLE IF NOT EXISTS dbo.tbImportCustomer_Item (ImportID serial PRIMARY KEY, FileName varchar(255), ImportDate timestamp DEFAULT now(),
    EntityID int, Code varchar(50), Description varchar(255), GroupCode varchar(50), UnitCost numeric(18, 4));
CREATE TABLE IF NOT EXISTS dbo.tbImportCustomer_ItemGroup (ImportID serial PRIMARY KEY, FileName varchar(255), ImportDate timestamp DEFAULT now(),
    Code varchar(50), Description varchar(255));
CREATE TABLE IF NOT EXISTS dbo.tbImportCustomer_ItemSubGroup (ImportID serial PRIMARY KEY, FileName varchar(255), ImportDate timestamp DEFAULT now(),
    Code varchar(50), Description varchar(255));
CREATE TABLE IF NOT EXISTS dbo.tbImportExternalItemSummary (ImportID serial PRIMARY KEY, FileName varchar(255), ImportDate timestamp DEFAULT now(),
    EntityID int, Code varchar(50), SummaryDate timestamp, Quantity numeric(18, 4), Amount numeric(18, 4));
CREATE TABLE IF NOT EXISTS dbo.tbImportItemTransfer (ImportID serial PRIMARY KEY, FileName varchar(255), ImportDate timestamp DEFAULT now(),
    FromEntityID int, ToEntityID int, Code varchar(50), TransferDate timestamp, Quantity numeric(18, 4));

-- Vendor invoices (import type Invoices) waiting to be reconciled with a purchase order.
CREATE TABLE IF NOT EXISTS dbo.tbInvoiceReconciliation (
    InvoiceReconciliationID serial PRIMARY KEY, EntityID int, VendorID int, InvoiceNumber varchar(50), InvoiceDate timestamp,
    TotalAmountGross numeric(18, 4), ImportDate timestamp DEFAULT now(), ReconciledDate timestamp, TransactionSupplyOrderID int
);
CREATE TABLE IF NOT EXISTS dbo.tbInvoiceReconciliationDetail (
    InvoiceReconciliationDetailID serial PRIMARY KEY, InvoiceReconciliationID int REFERENCES dbo.tbInvoiceReconciliation,
    ItemID int, Quantity numeric(18, 4), UnitPrice numeric(18, 4), TaxAmount numeric(18, 4)
);

-- Purchase (supply) orders (tbTransactionSupplyOrder, keyed by iTransaction_num) and their lines,
-- as the ordering tasks keep them, with what the reconciliation records on them.
ALTER TABLE dbo.tbTransactionSupplyOrder ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbTransactionSupplyOrder ADD COLUMN IF NOT EXISTS VendorID int;
ALTER TABLE dbo.tbTransactionSupplyOrder ADD COLUMN IF NOT EXISTS InvoiceNumber varchar(50);
ALTER TABLE dbo.tbTransactionSupplyOrder ADD COLUMN IF NOT EXISTS InvoiceReconciliationID int;
ALTER TABLE dbo.tbTransactionSupplyOrder ADD COLUMN IF NOT EXISTS TransactionCreditMemoID int;
ALTER TABLE dbo.tbTransactionSupplyOrder ADD COLUMN IF NOT EXISTS ReconciledDate timestamp;
ALTER TABLE dbo.tbTransactionSupplyOrder ADD COLUMN IF NOT EXISTS ReconcileComment text;
ALTER TABLE dbo.tbTransactionSupplyOrderDetail ADD COLUMN IF NOT EXISTS ItemID int;
ALTER TABLE dbo.tbTransactionSupplyOrderDetail ADD COLUMN IF NOT EXISTS IsTaxable boolean DEFAULT false;
ALTER TABLE dbo.tbTransactionSupplyOrderDetail ADD COLUMN IF NOT EXISTS AmountTax numeric(18, 4) DEFAULT 0;

CREATE TABLE IF NOT EXISTS dbo.tbTransactionCreditMemo (
    TransactionCreditMemoID serial PRIMARY KEY, EntityID int, VendorID int, InvoiceNumber varchar(50), CreditMemoDate timestamp,
    ClaimAmount numeric(18, 4) DEFAULT 0, ClaimTaxAmount numeric(18, 4) DEFAULT 0, Closed boolean DEFAULT false
);
CREATE TABLE IF NOT EXISTS dbo.tbTransactionCreditMemoDetails (
    TransactionCreditMemoDetailsID serial PRIMARY KEY, TransactionCreditMemoID int REFERENCES dbo.tbTransactionCreditMemo,
    ItemID int, InvoicedQty numeric(18, 4), ClaimQty numeric(18, 4)
);

-- One invoice line: adds the line to the open invoice of that store, vendor and number, making
-- the invoice first when there is none ("New" 1). A line without an item is the invoice alone.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECInvoiceReconciliation_Import(entityid int, vendorid int, invoicenumber varchar,
    invoicedate timestamp, totalamountgross numeric, itemid int, quantity numeric, unitprice numeric, taxamount numeric)
RETURNS TABLE ("New" int) LANGUAGE plpgsql AS $$
DECLARE id int; created int := 0;
BEGIN
    SELECT r.InvoiceReconciliationID INTO id FROM dbo.tbInvoiceReconciliation r
    WHERE r.EntityID = $1 AND r.VendorID = $2 AND r.InvoiceNumber = $3 AND r.ReconciledDate IS NULL;
    IF id IS NULL THEN
        INSERT INTO dbo.tbInvoiceReconciliation (EntityID, VendorID, InvoiceNumber, InvoiceDate, TotalAmountGross)
        VALUES ($1, $2, $3, $4, $5) RETURNING InvoiceReconciliationID INTO id;
        created := 1;
    END IF;
    IF $6 IS NOT NULL THEN
        INSERT INTO dbo.tbInvoiceReconciliationDetail (InvoiceReconciliationID, ItemID, Quantity, UnitPrice, TaxAmount)
        VALUES (id, $6, $7, coalesce($8, 0), coalesce($9, 0));
    END IF;
    RETURN QUERY SELECT created;
END $$;

-- Open invoices of the store (0: all) dated in the range, one row a line (item NULL: no lines).
CREATE OR REPLACE FUNCTION dbo.qryRENVATECInvoiceReconciliation_ListUnReconciled(entityid int, startdate timestamp, enddate timestamp)
RETURNS TABLE ("InvoiceReconciliationID" int, "EntityID" int, "VendorID" int, "InvoiceNumber" varchar, "InvoiceDate" timestamp,
    "TotalAmountGross" numeric, "ItemID" int, "Quantity" numeric, "UnitPrice" numeric, "TaxAmount" numeric) LANGUAGE sql AS $$
    SELECT r.InvoiceReconciliationID, r.EntityID, r.VendorID, r.InvoiceNumber, r.InvoiceDate, coalesce(r.TotalAmountGross, 0),
        d.ItemID, coalesce(d.Quantity, 0), coalesce(d.UnitPrice, 0), coalesce(d.TaxAmount, 0)
    FROM dbo.tbInvoiceReconciliation r LEFT JOIN dbo.tbInvoiceReconciliationDetail d ON d.InvoiceReconciliationID = r.InvoiceReconciliationID
    WHERE r.ReconciledDate IS NULL AND $1 IN (0, r.EntityID) AND coalesce(r.InvoiceDate, r.ImportDate) BETWEEN $2 AND $3
    ORDER BY r.InvoiceReconciliationID, d.InvoiceReconciliationDetailID;
$$;

-- Orders with no invoice or credit memo matched, of the store, vendor and order (0: all) dated in
-- the range, one row a line; ExpectedAmountGross is the sum of the lines with their tax.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECTransactionSupplyOrder_ListUnReconciled(entityid int, vendorid int,
    transactionsupplyorderid int, startdate timestamp, enddate timestamp)
RETURNS TABLE ("TransactionSupplyOrderID" int, "EntityID" int, "VendorID" int, "OrderNumber" varchar, "OrderDate" timestamp,
    "InvoiceNumber" varchar, "ExpectedAmountGross" numeric, "ItemID" int, "OrderedQuantity" numeric, "PurchaseUnitPrice" numeric,
    "IsTaxable" boolean, "AmountTax" numeric) LANGUAGE sql AS $$
    SELECT o.iTransaction_num, o.EntityID, o.VendorID, o.iTransaction_num::varchar, o.iEntry_dt, coalesce(o.InvoiceNumber, ''),
        (SELECT coalesce(sum(x.Quantity * x.UnitCost + coalesce(x.AmountTax, 0)), 0) FROM dbo.tbTransactionSupplyOrderDetail x
         WHERE x.iTransaction_num = o.iTransaction_num),
        d.ItemID, coalesce(d.Quantity, 0), coalesce(d.UnitCost, 0), coalesce(d.IsTaxable, false), coalesce(d.AmountTax, 0)
    FROM dbo.tbTransactionSupplyOrder o LEFT JOIN dbo.tbTransactionSupplyOrderDetail d ON d.iTransaction_num = o.iTransaction_num
    WHERE o.InvoiceReconciliationID IS NULL AND o.TransactionCreditMemoID IS NULL AND $1 IN (0, o.EntityID) AND $2 IN (0, o.VendorID)
      AND $3 IN (0, o.iTransaction_num) AND o.iEntry_dt BETWEEN $4 AND $5
    ORDER BY o.iTransaction_num, d.TransactionSupplyOrderDetailID;
$$;

-- Credit memos of the vendor for the stores (comma-separated ids) dated in the range, open only
-- unless includeclosed, one row a line.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECTransactionCreditMemo_ListForInvoiceReconciliation(includeclosed boolean, vendorid int,
    entityids varchar, startdate timestamp, enddate timestamp)
RETURNS TABLE ("TransactionCreditMemoID" int, "EntityID" int, "VendorID" int, "InvoiceNumber" varchar, "ClaimAmount" numeric,
    "ClaimTaxAmount" numeric, "ItemID" int, "InvoicedQty" numeric, "ClaimQty" numeric) LANGUAGE sql AS $$
    SELECT c.TransactionCreditMemoID, c.EntityID, c.VendorID, c.InvoiceNumber, coalesce(c.ClaimAmount, 0), coalesce(c.ClaimTaxAmount, 0),
        d.ItemID, coalesce(d.InvoicedQty, 0), coalesce(d.ClaimQty, 0)
    FROM dbo.tbTransactionCreditMemo c LEFT JOIN dbo.tbTransactionCreditMemoDetails d ON d.TransactionCreditMemoID = c.TransactionCreditMemoID
    WHERE ($1 OR NOT c.Closed) AND c.VendorID = $2 AND c.EntityID = ANY (string_to_array($3, ',')::int[])
      AND c.CreditMemoDate BETWEEN $4 AND $5
    ORDER BY c.TransactionCreditMemoID, d.TransactionCreditMemoDetailsID;
$$;

-- Matches the order with the invoice and/or credit memo: -1 the order already has an invoice,
-- -2 it already has a credit memo; else marks all three and answers the order's id.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECInvoiceReconciliation_Reconcile(transactionsupplyorderid int, invoicereconciliationid int,
    transactioncreditmemoid int, reconcileddate timestamp, reconcilecomment text)
RETURNS TABLE ("Result" int) LANGUAGE plpgsql AS $$
BEGIN
    IF EXISTS (SELECT 1 FROM dbo.tbTransactionSupplyOrder o WHERE o.iTransaction_num = $1 AND o.InvoiceReconciliationID IS NOT NULL) THEN
        RETURN QUERY SELECT -1; RETURN;
    END IF;
    IF EXISTS (SELECT 1 FROM dbo.tbTransactionSupplyOrder o WHERE o.iTransaction_num = $1 AND o.TransactionCreditMemoID IS NOT NULL) THEN
        RETURN QUERY SELECT -2; RETURN;
    END IF;
    UPDATE dbo.tbTransactionSupplyOrder o SET InvoiceReconciliationID = $2, TransactionCreditMemoID = $3, ReconciledDate = $4,
        ReconcileComment = $5 WHERE o.iTransaction_num = $1;
    UPDATE dbo.tbInvoiceReconciliation r SET ReconciledDate = $4, TransactionSupplyOrderID = $1 WHERE r.InvoiceReconciliationID = $2;
    UPDATE dbo.tbTransactionCreditMemo c SET Closed = true WHERE c.TransactionCreditMemoID = $3;
    RETURN QUERY SELECT $1;
END $$;

-- The data import the Server Manager's Core.xml names: employees from CSV files with a header line
-- in /tmp/renvatec/import, logged (Summary) to /tmp/renvatec/log/DataImport_<yyyy><mm><dd>.log.
DO $$ BEGIN
    IF NOT EXISTS (SELECT 1 FROM dbo.vwTaskDataImport v WHERE v.TaskName = 'DataImport') THEN
        PERFORM dbo.qryRENVATECTaskDataImport_Add('DataImport', 'Employees from CSV files', 0, 0, '/tmp/renvatec/import', '*.csv',
            '/tmp/renvatec/log', 'DataImport_<yyyy><mm><dd>.log', 1, true, true, ',', 0, 0, 0, false, false, false, false, false, false,
            false, false, false, false, false, false, true, '');
    END IF;
END $$;
