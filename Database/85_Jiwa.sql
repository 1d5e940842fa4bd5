-- ============================================================================================
-- Jiwa accounting (TaskJiwaSales, TaskJiwaInventory): trading days and their accounts export
-- marks, periods, sales, speed of service; items, vendors and their entity rows
-- ============================================================================================
CREATE TABLE IF NOT EXISTS dbo.tbEntity (EntityID serial PRIMARY KEY);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS StoreNumber varchar(20);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS EntityTypeID int;
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS Country varchar(50);

-- A trading day of an entity: its calendar day, the times it starts and ends, and when its
-- sales were last exported to the accounts (daily sales; for the day that ends a week, the
-- weekly sales and transactions).
CREATE TABLE IF NOT EXISTS dbo.tbMXDay (MXDayID serial PRIMARY KEY);
ALTER TABLE dbo.tbMXDay ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbMXDay ADD COLUMN IF NOT EXISTS CalendarDay date;
ALTER TABLE dbo.tbMXDay ADD COLUMN IF NOT EXISTS StartTime timestamp;
ALTER TABLE dbo.tbMXDay ADD COLUMN IF NOT EXISTS EndTime timestamp;
ALTER TABLE dbo.tbMXDay ADD COLUMN IF NOT EXISTS DailySalesExported timestamp;
ALTER TABLE dbo.tbMXDay ADD COLUMN IF NOT EXISTS WeeklySalesExported timestamp;
ALTER TABLE dbo.tbMXDay ADD COLUMN IF NOT EXISTS WeeklyTransactionsExported timestamp;

CREATE TABLE IF NOT EXISTS dbo.tbPeriodDetail (iPeriod_id serial PRIMARY KEY, iPeriodBegin_dt date NOT NULL, iPeriodEnd_dt date NOT NULL);

CREATE TABLE IF NOT EXISTS dbo.tbTransactionCashDetail (TransactionCashDetailID bigserial PRIMARY KEY);
ALTER TABLE dbo.tbTransactionCashDetail ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbTransactionCashDetail ADD COLUMN IF NOT EXISTS TransactionDate timestamp;
ALTER TABLE dbo.tbTransactionCashDetail ADD COLUMN IF NOT EXISTS CustomerCount int;
ALTER TABLE dbo.tbTransactionCashDetail ADD COLUMN IF NOT EXISTS NetSales numeric(18, 4);
ALTER TABLE dbo.tbTransactionCashDetail ADD COLUMN IF NOT EXISTS Tax numeric(18, 4);

CREATE TABLE IF NOT EXISTS dbo.tbTransactionSalesItem (TransactionSalesItemID bigserial PRIMARY KEY);
ALTER TABLE dbo.tbTransactionSalesItem ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbTransactionSalesItem ADD COLUMN IF NOT EXISTS TransactionDate timestamp;
ALTER TABLE dbo.tbTransactionSalesItem ADD COLUMN IF NOT EXISTS SalesItemGroup varchar(50);
ALTER TABLE dbo.tbTransactionSalesItem ADD COLUMN IF NOT EXISTS Quantity numeric(18, 4);
ALTER TABLE dbo.tbTransactionSalesItem ADD COLUMN IF NOT EXISTS NetSales numeric(18, 4);

-- One served order: when, and its delivery time in seconds.
CREATE TABLE IF NOT EXISTS dbo.tbSpeedOfService (SpeedOfServiceID bigserial PRIMARY KEY);
ALTER TABLE dbo.tbSpeedOfService ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbSpeedOfService ADD COLUMN IF NOT EXISTS ServiceDate timestamp;
ALTER TABLE dbo.tbSpeedOfService ADD COLUMN IF NOT EXISTS DeliveryTime int;

CREATE TABLE IF NOT EXISTS dbo.tbItem (ItemID serial PRIMARY KEY);
ALTER TABLE dbo.tbItem ADD COLUMN IF NOT EXISTS ItemCode varchar(50);
ALTER TABLE dbo.tbItem ADD COLUMN IF NOT EXISTS Description varchar(255);
ALTER TABLE dbo.tbItem ADD COLUMN IF NOT EXISTS InventoryUnit varchar(50);
ALTER TABLE dbo.tbItem ADD COLUMN IF NOT EXISTS PurchaseUnit varchar(50);
ALTER TABLE dbo.tbItem ADD COLUMN IF NOT EXISTS SalesUnit varchar(50);
ALTER TABLE dbo.tbItem ADD COLUMN IF NOT EXISTS StocktakeUnit1 varchar(50);
ALTER TABLE dbo.tbItem ADD COLUMN IF NOT EXISTS InventoryUnitCost numeric(18, 4);
ALTER TABLE dbo.tbItem ADD COLUMN IF NOT EXISTS TaxableFlag int;
ALTER TABLE dbo.tbItem ADD COLUMN IF NOT EXISTS GroupID int;

CREATE TABLE IF NOT EXISTS dbo.tbEntityItem (EntityItemID serial PRIMARY KEY);
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS ItemID int;
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS InUse boolean DEFAULT true;
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS InventoryUnitCost numeric(18, 4);

-- What an entity sells: an item sold as it is (ItemID), and the items its recipes use.
CREATE TABLE IF NOT EXISTS dbo.tbEntitySalesItem (EntitySalesItemID serial PRIMARY KEY);
ALTER TABLE dbo.tbEntitySalesItem ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbEntitySalesItem ADD COLUMN IF NOT EXISTS Cost numeric(18, 4);


CREATE TABLE IF NOT EXISTS dbo.tbVendor (VendorID serial PRIMARY KEY);
ALTER TABLE dbo.tbVendor ADD COLUMN IF NOT EXISTS VendorName varchar(100);

CREATE TABLE IF NOT EXISTS dbo.tbVendorItem (VendorItemID serial PRIMARY KEY);
ALTER TABLE dbo.tbVendorItem ADD COLUMN IF NOT EXISTS VendorID int;
ALTER TABLE dbo.tbVendorItem ADD COLUMN IF NOT EXISTS ItemID int;
ALTER TABLE dbo.tbVendorItem ADD COLUMN IF NOT EXISTS VendorCode varchar(50);
ALTER TABLE dbo.tbVendorItem ADD COLUMN IF NOT EXISTS PurchasePrice numeric(18, 4);

CREATE TABLE IF NOT EXISTS dbo.tbVendorEntityItem (VendorEntityItemID serial PRIMARY KEY);
ALTER TABLE dbo.tbVendorEntityItem ADD COLUMN IF NOT EXISTS VendorID int;
ALTER TABLE dbo.tbVendorEntityItem ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbVendorEntityItem ADD COLUMN IF NOT EXISTS ItemID int;
ALTER TABLE dbo.tbVendorEntityItem ADD COLUMN IF NOT EXISTS VendorCode varchar(50);
ALTER TABLE dbo.tbVendorEntityItem ADD COLUMN IF NOT EXISTS PurchasePrice numeric(18, 4);
ALTER TABLE dbo.tbVendorEntityItem ADD COLUMN IF NOT EXISTS PurchaseUnit varchar(50);

-- Entities ------------------------------------------------------------------------------------
DROP FUNCTION IF EXISTS dbo.qryMxEntity_GetByEntityID(int);
CREATE OR REPLACE FUNCTION dbo.qryMxEntity_GetByEntityID(entityid int)
RETURNS TABLE ("EntityID" int, "StoreNumber" varchar, "EntityTypeID" int, "Country" varchar, "Entity" varchar) LANGUAGE sql AS $$
    SELECT e.EntityID, e.StoreNumber, e.EntityTypeID, e.Country, e.Entity FROM dbo.tbEntity e WHERE e.EntityID = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryMxEntity_ListByEntityTypeID(entitytypeid int)
RETURNS TABLE ("EntityID" int, "StoreNumber" varchar, "EntityTypeID" int, "Country" varchar) LANGUAGE sql AS $$
    SELECT e.EntityID, e.StoreNumber, e.EntityTypeID, e.Country FROM dbo.tbEntity e WHERE e.EntityTypeID = $1 ORDER BY e.EntityID;
$$;

CREATE OR REPLACE FUNCTION dbo.qryMxEntity_ListByCountry(country varchar)
RETURNS TABLE ("EntityID" int, "StoreNumber" varchar, "EntityTypeID" int, "Country" varchar) LANGUAGE sql AS $$
    SELECT e.EntityID, e.StoreNumber, e.EntityTypeID, e.Country FROM dbo.tbEntity e WHERE e.Country = $1 ORDER BY e.EntityID;
$$;

-- Trading days and the accounts export ----------------------------------------------------------
CREATE OR REPLACE FUNCTION dbo.qryMxDay_ListByEntityDateRange(entityid int, startdate date, enddate date)
RETURNS TABLE ("MXDayID" int, "EntityID" int, "CalendarDay" date, "StartTime" timestamp, "EndTime" timestamp) LANGUAGE sql AS $$
    SELECT d.MXDayID, d.EntityID, d.CalendarDay, d.StartTime, d.EndTime FROM dbo.tbMXDay d
    WHERE d.EntityID = $1 AND d.CalendarDay BETWEEN $2 AND $3 ORDER BY d.CalendarDay;
$$;

-- Past days whose daily sales are not exported yet, by entity.
CREATE OR REPLACE FUNCTION dbo.qryMxDay_ListPendingDailySales()
RETURNS TABLE ("MXDayID" int, "EntityID" int, "CalendarDay" date) LANGUAGE sql AS $$
    SELECT d.MXDayID, d.EntityID, d.CalendarDay FROM dbo.tbMXDay d
    WHERE d.DailySalesExported IS NULL AND d.CalendarDay < current_date ORDER BY d.EntityID, d.CalendarDay;
$$;

-- Ended trading weeks (tbWeek) whose last day is not yet marked for the export type (2: weekly
-- sales, 3: weekly transactions), by entity; MXDayID is the week's last day.
CREATE OR REPLACE FUNCTION dbo.qryMxDay_ListPendingWeeks(exporttype int)
RETURNS TABLE ("MXDayID" int, "EntityID" int, "StartDate" date, "EndDate" date) LANGUAGE sql AS $$
    SELECT d.MXDayID, w.EntityID, w.StartDate::date, w.EndDate::date FROM dbo.tbWeek w
    JOIN dbo.tbMXDay d ON d.EntityID = w.EntityID AND d.CalendarDay = w.EndDate::date
    WHERE w.EndDate::date < current_date
      AND CASE $1 WHEN 2 THEN d.WeeklySalesExported ELSE d.WeeklyTransactionsExported END IS NULL
    ORDER BY w.EntityID, w.EndDate;
$$;

-- The trading times from the start of the first day to the end of the last; a calendar day
-- with no trading-day row counts from midnight to midnight.
CREATE OR REPLACE FUNCTION dbo.qryMxDay_GetForCalendarDayRange(entityid int, startdate date, enddate date)
RETURNS TABLE ("StartTime" timestamp, "EndTime" timestamp) LANGUAGE sql AS $$
    SELECT coalesce((SELECT d.StartTime FROM dbo.tbMXDay d WHERE d.EntityID = $1 AND d.CalendarDay = $2), $2::timestamp),
           coalesce((SELECT d.EndTime FROM dbo.tbMXDay d WHERE d.EntityID = $1 AND d.CalendarDay = $3), $3 + 1);
$$;

CREATE OR REPLACE FUNCTION dbo.qryMxDay_UpdateAccountsExport(mxdayid int, exporttype int)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbMXDay SET
        DailySalesExported = CASE WHEN $2 = 1 THEN now()::timestamp ELSE DailySalesExported END,
        WeeklySalesExported = CASE WHEN $2 = 2 THEN now()::timestamp ELSE WeeklySalesExported END,
        WeeklyTransactionsExported = CASE WHEN $2 = 3 THEN now()::timestamp ELSE WeeklyTransactionsExported END
    WHERE MXDayID = $1;
$$;

-- The periods (weeks) that overlap the last two weeks up to today.
CREATE OR REPLACE FUNCTION dbo.qryMxPeriodDetail_GetPreviousTwoWeeks()
RETURNS TABLE ("iPeriod_id" int, "iPeriodBegin_dt" date, "iPeriodEnd_dt" date) LANGUAGE sql AS $$
    SELECT p.iPeriod_id, p.iPeriodBegin_dt, p.iPeriodEnd_dt FROM dbo.tbPeriodDetail p
    WHERE p.iPeriodEnd_dt >= current_date - 14 AND p.iPeriodBegin_dt <= current_date ORDER BY p.iPeriodBegin_dt;
$$;

-- Sales ---------------------------------------------------------------------------------------
CREATE OR REPLACE FUNCTION dbo.qryMxTransactionCashDetail_GetNetSalesByEntityStartDate(entityid int, startdate date)
RETURNS TABLE ("Sales_Excl_GST" numeric) LANGUAGE sql AS $$
    SELECT coalesce(sum(c.NetSales), 0) FROM dbo.tbTransactionCashDetail c, dbo.qryMxDay_GetForCalendarDayRange($1, $2, $2) r
    WHERE c.EntityID = $1 AND c.TransactionDate >= r."StartTime" AND c.TransactionDate < r."EndTime";
$$;

CREATE OR REPLACE FUNCTION dbo.qryMxTransactionCashDetail_GetSalesByEntityDateRange(entityid int, starttime timestamp, endtime timestamp)
RETURNS TABLE ("CustomerCount" int, "NetSales" numeric, "Tax" numeric, "GrossSales" numeric, "AvgSpeedOfService" float8) LANGUAGE sql AS $$
    SELECT coalesce(sum(c.CustomerCount), 0)::int, coalesce(sum(c.NetSales), 0), coalesce(sum(c.Tax), 0),
           coalesce(sum(c.NetSales + c.Tax), 0), 0::float8
    FROM dbo.tbTransactionCashDetail c WHERE c.EntityID = $1 AND c.TransactionDate >= $2 AND c.TransactionDate < $3;
$$;

CREATE OR REPLACE FUNCTION dbo.qryMxTransactionSalesItem_GetGroupSalesByEntityDateRange(entityid int, starttime timestamp, endtime timestamp)
RETURNS TABLE ("SalesItemGroup" varchar, "NetSales" numeric, "Quantity" numeric) LANGUAGE sql AS $$
    SELECT s.SalesItemGroup, sum(s.NetSales), sum(s.Quantity) FROM dbo.tbTransactionSalesItem s
    WHERE s.EntityID = $1 AND s.TransactionDate >= $2 AND s.TransactionDate < $3
    GROUP BY s.SalesItemGroup ORDER BY s.SalesItemGroup;
$$;

-- The day's served orders by hour: how many, and their delivery times added up.
CREATE OR REPLACE FUNCTION dbo.qryMxReportData_GetSpeedOfServiceByDate(entityid int, servicedate date)
RETURNS TABLE ("Hour" int, "TransactionCount" int, "DeliveryTime" int) LANGUAGE sql AS $$
    SELECT extract(hour FROM s.ServiceDate)::int, count(*)::int, sum(s.DeliveryTime)::int FROM dbo.tbSpeedOfService s
    WHERE s.EntityID = $1 AND s.ServiceDate >= $2 AND s.ServiceDate < $2 + 1
    GROUP BY 1 ORDER BY 1;
$$;

-- Items ---------------------------------------------------------------------------------------
CREATE OR REPLACE FUNCTION dbo.qryMxItem_GetByItemCode(itemcode varchar)
RETURNS TABLE ("ItemID" int, "ItemCode" varchar) LANGUAGE sql AS $$
    SELECT i.ItemID, i.ItemCode FROM dbo.tbItem i WHERE i.ItemCode = $1 ORDER BY i.ItemID LIMIT 1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryMxItem_Insert(itemcode varchar)
RETURNS TABLE ("ItemID" int) LANGUAGE sql AS $$
    INSERT INTO dbo.tbItem (ItemCode, Description) VALUES ($1, $1) RETURNING ItemID;
$$;

CREATE OR REPLACE FUNCTION dbo.qryMxItem_GetByItemID(itemid int)
RETURNS TABLE ("ItemID" int, "ItemCode" varchar, "Description" varchar, "InventoryUnit" varchar, "PurchaseUnit" varchar,
    "SalesUnit" varchar, "StocktakeUnit1" varchar, "InventoryUnitCost" numeric, "TaxableFlag" int, "GroupID" int) LANGUAGE sql AS $$
    SELECT i.ItemID, i.ItemCode, i.Description, i.InventoryUnit, i.PurchaseUnit, i.SalesUnit, i.StocktakeUnit1,
           i.InventoryUnitCost, i.TaxableFlag, i.GroupID FROM dbo.tbItem i WHERE i.ItemID = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryMxItem_Update(itemid int, description varchar, inventoryunit varchar, purchaseunit varchar,
    salesunit varchar, stocktakeunit1 varchar, inventoryunitcost numeric, taxableflag int, groupid int)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbItem SET Description = $2, InventoryUnit = $3, PurchaseUnit = $4, SalesUnit = $5, StocktakeUnit1 = $6,
        InventoryUnitCost = $7, TaxableFlag = $8, GroupID = $9 WHERE ItemID = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryMxEntityItem_GetByEntityIDItemID(entityid int, itemid int)
RETURNS TABLE ("EntityItemID" int, "EntityID" int, "ItemID" int, "InUse" int, "InventoryUnitCost" numeric) LANGUAGE sql AS $$
    SELECT e.EntityItemID, e.EntityID, e.ItemID, e.InUse::int, e.InventoryUnitCost FROM dbo.tbEntityItem e
    WHERE e.EntityID = $1 AND e.ItemID = $2;
$$;

CREATE OR REPLACE FUNCTION dbo.qryMxEntityItem_UpdateByEntityIDItemID(entityid int, itemid int, inuse int, inventoryunitcost numeric)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbEntityItem SET InUse = $3 <> 0, InventoryUnitCost = $4 WHERE EntityID = $1 AND ItemID = $2;
$$;

-- Vendors -------------------------------------------------------------------------------------
CREATE OR REPLACE FUNCTION dbo.qryMxVendor_GetByName(vendorname varchar)
RETURNS TABLE ("VendorID" int, "VendorName" varchar) LANGUAGE sql AS $$
    SELECT v.VendorID, v.VendorName FROM dbo.tbVendor v WHERE v.VendorName = $1 ORDER BY v.VendorID LIMIT 1;
$$;

-- The vendor's items whose item code starts with the filter ("" for all).
CREATE OR REPLACE FUNCTION dbo.qryMxVendorItem_ListByVendorID(vendorid int, filter varchar)
RETURNS TABLE ("VendorItemID" int, "ItemID" int, "ItemCodeOnly" varchar, "VendorCode" varchar, "PurchasePrice" numeric) LANGUAGE sql AS $$
    SELECT vi.VendorItemID, vi.ItemID, i.ItemCode, vi.VendorCode, vi.PurchasePrice
    FROM dbo.tbVendorItem vi JOIN dbo.tbItem i ON i.ItemID = vi.ItemID
    WHERE vi.VendorID = $1 AND i.ItemCode LIKE coalesce($2, '') || '%' ORDER BY i.ItemCode;
$$;

CREATE OR REPLACE FUNCTION dbo.qryMxVendorItem_Count(vendorid int, itemid int)
RETURNS TABLE ("Count" int) LANGUAGE sql AS $$
    SELECT count(*)::int FROM dbo.tbVendorItem vi WHERE vi.VendorID = $1 AND vi.ItemID = $2;
$$;

CREATE OR REPLACE FUNCTION dbo.qryMxVendorItem_Insert(vendorid int, itemid int)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO dbo.tbVendorItem (VendorID, ItemID) VALUES ($1, $2);
$$;

CREATE OR REPLACE FUNCTION dbo.qryMxVendorItem_UpdatePriceCode(vendorid int, itemid int, purchaseprice numeric, vendorcode varchar)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbVendorItem SET PurchasePrice = $3, VendorCode = $4 WHERE VendorID = $1 AND ItemID = $2;
$$;

CREATE OR REPLACE FUNCTION dbo.qryMxVendorItem_Delete(vendorid int, itemid int)
RETURNS void LANGUAGE sql AS $$
    DELETE FROM dbo.tbVendorItem WHERE VendorID = $1 AND ItemID = $2;
$$;

CREATE OR REPLACE FUNCTION dbo.qryMxVendorEntityItem_Count(vendorid int, entityid int, itemid int)
RETURNS TABLE ("Count" int) LANGUAGE sql AS $$
    SELECT count(*)::int FROM dbo.tbVendorEntityItem v WHERE v.VendorID = $1 AND v.EntityID = $2 AND v.ItemID = $3;
$$;

CREATE OR REPLACE FUNCTION dbo.qryMxVendorEntityItem_Insert(vendorid int, entityid int, itemid int)
RETURNS void LANGUAGE sql AS $$
    INSERT INTO dbo.tbVendorEntityItem (VendorID, EntityID, ItemID) VALUES ($1, $2, $3);
$$;

-- Price, unit and code of the vendor's item at every entity of the country.
CREATE OR REPLACE FUNCTION dbo.qryMxVendorEntityItem_UpdateDetailsByCountry(vendorid int, itemid int, country varchar,
    purchaseprice numeric, purchaseunit varchar, vendorcode varchar)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbVendorEntityItem v SET PurchasePrice = $4, PurchaseUnit = $5, VendorCode = $6 FROM dbo.tbEntity e
    WHERE v.VendorID = $1 AND v.ItemID = $2 AND e.EntityID = v.EntityID AND e.Country = $3;
$$;

CREATE OR REPLACE FUNCTION dbo.qryMxVendorEntityItem_Delete(vendorid int, itemid int)
RETURNS void LANGUAGE sql AS $$
    DELETE FROM dbo.tbVendorEntityItem WHERE VendorID = $1 AND ItemID = $2;
$$;
