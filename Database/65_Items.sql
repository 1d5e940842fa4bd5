-- ============================================================================================
-- Items and inventory: stores, items, vendor codes, stock counts and adjustments, closing stock,
-- sales items and their costs, price templates, travel paths, UPT, customisations and settings
-- (TaskRemoveUnusedItems, TaskStockTake, TaskResync(Generic)SalesItems,
-- TaskSortInventoryItemImportItems, TaskEndOfDayInventory, TaskClosingStock,
-- TaskProcessPriceTemplates, TaskAutoUpdateUPT, TaskUpdateNewItemFlagForEntityItem)
-- ============================================================================================
CREATE TABLE IF NOT EXISTS dbo.tbEntity (EntityID serial PRIMARY KEY);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS Entity varchar(100);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS EntityTypeID int;            -- 4: store
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS Online boolean DEFAULT true;
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS StoreNumber varchar(20);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS TimeZone varchar(64);     -- empty: the server's
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS Culture varchar(20);         -- empty: the server's

CREATE TABLE IF NOT EXISTS dbo.tbItem (ItemID serial PRIMARY KEY);
ALTER TABLE dbo.tbItem ADD COLUMN IF NOT EXISTS ItemCode varchar(50);
ALTER TABLE dbo.tbItem ADD COLUMN IF NOT EXISTS Description varchar(255);
ALTER TABLE dbo.tbItem ADD COLUMN IF NOT EXISTS Barcode varchar(50);

CREATE TABLE IF NOT EXISTS dbo.tbVendor (VendorID serial PRIMARY KEY);
ALTER TABLE dbo.tbVendor ADD COLUMN IF NOT EXISTS VendorName varchar(100);

-- An item as a store keeps it. The last dates are NULL when there has been no such activity.
CREATE TABLE IF NOT EXISTS dbo.tbEntityItem (EntityItemID serial PRIMARY KEY);
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS ItemID int;
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS InUse boolean DEFAULT true;
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS IntroductionDate timestamp;
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS LastPurchaseDate timestamp;
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS LastSalesDate timestamp;
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS LastTransferDate timestamp;
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS LastStockAdjustDate timestamp;
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS LastStockCountDate timestamp;
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS InventoryUnitCost numeric(18, 4);
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS CostChanged boolean DEFAULT false;
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS NewItem boolean DEFAULT true;
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS UPT numeric(18, 4);

CREATE TABLE IF NOT EXISTS dbo.tbVendorEntityItem (VendorEntityItemID serial PRIMARY KEY);
ALTER TABLE dbo.tbVendorEntityItem ADD COLUMN IF NOT EXISTS VendorID int;
ALTER TABLE dbo.tbVendorEntityItem ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbVendorEntityItem ADD COLUMN IF NOT EXISTS ItemID int;
ALTER TABLE dbo.tbVendorEntityItem ADD COLUMN IF NOT EXISTS VendorCode varchar(50);
ALTER TABLE dbo.tbVendorEntityItem ADD COLUMN IF NOT EXISTS VendorDescription varchar(255);
ALTER TABLE dbo.tbVendorEntityItem ADD COLUMN IF NOT EXISTS IntroductionDate timestamp;
ALTER TABLE dbo.tbVendorEntityItem ADD COLUMN IF NOT EXISTS DiscontinueDate timestamp;
ALTER TABLE dbo.tbVendorEntityItem ADD COLUMN IF NOT EXISTS LastPurchaseDate timestamp;
ALTER TABLE dbo.tbVendorEntityItem ADD COLUMN IF NOT EXISTS LastPurchaseCost numeric(18, 4);
ALTER TABLE dbo.tbVendorEntityItem ADD COLUMN IF NOT EXISTS LastPurchaseAmount numeric(18, 4);

CREATE TABLE IF NOT EXISTS dbo.tbTransactionReceiveLog (TransactionReceiveLogID serial PRIMARY KEY);
ALTER TABLE dbo.tbTransactionReceiveLog ADD COLUMN IF NOT EXISTS VendorID int;
ALTER TABLE dbo.tbTransactionReceiveLog ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbTransactionReceiveLog ADD COLUMN IF NOT EXISTS ItemID int;
ALTER TABLE dbo.tbTransactionReceiveLog ADD COLUMN IF NOT EXISTS VendorCode varchar(50);
ALTER TABLE dbo.tbTransactionReceiveLog ADD COLUMN IF NOT EXISTS ReceivedDate timestamp;
ALTER TABLE dbo.tbTransactionReceiveLog ADD COLUMN IF NOT EXISTS InventoryUnitCost numeric(18, 4);
ALTER TABLE dbo.tbTransactionReceiveLog ADD COLUMN IF NOT EXISTS InventoryAmt numeric(18, 4);

-- Stock: a count sets the quantity on hand; adjustments (+/-) move it after the count.
CREATE TABLE IF NOT EXISTS dbo.tbTransactionStockCount (
    TransactionStockCountID serial PRIMARY KEY,
    EntityID int NOT NULL,
    ItemID int NOT NULL,
    CountDate timestamp NOT NULL,
    Quantity numeric(18, 4) NOT NULL,
    DeviceID varchar(50),
    FileName varchar(255)
);

CREATE TABLE IF NOT EXISTS dbo.tbTransactionStockAdjust (
    TransactionStockAdjustID serial PRIMARY KEY,
    EntityID int NOT NULL,
    ItemID int NOT NULL,
    AdjustDate timestamp NOT NULL,
    Quantity numeric(18, 4) NOT NULL,
    Reason varchar(50)
);

-- Items a store made to a bill of materials; the end-of-day task clears them.
CREATE TABLE IF NOT EXISTS dbo.tbBOMProduction (
    BOMProductionID serial PRIMARY KEY,
    EntityID int NOT NULL,
    ItemID int NOT NULL,
    ProductionDate timestamp NOT NULL DEFAULT now(),
    Quantity numeric(18, 4),
    Cleared boolean NOT NULL DEFAULT false
);

CREATE TABLE IF NOT EXISTS dbo.tbClosingStock (
    ClosingStockID serial PRIMARY KEY,
    EntityID int NOT NULL,
    ItemID int NOT NULL,
    StockDate date NOT NULL,
    Quantity numeric(18, 4) NOT NULL,
    Value numeric(18, 4) NOT NULL
);

-- Sales items: one sold as an inventory item is (ItemID), or one made to a recipe.
CREATE TABLE IF NOT EXISTS dbo.tbSalesItem (SalesItemID serial PRIMARY KEY);
ALTER TABLE dbo.tbSalesItem ADD COLUMN IF NOT EXISTS SalesItemCode varchar(50);
ALTER TABLE dbo.tbSalesItem ADD COLUMN IF NOT EXISTS Description varchar(255);
ALTER TABLE dbo.tbSalesItem ADD COLUMN IF NOT EXISTS ItemID int;

CREATE TABLE IF NOT EXISTS dbo.tbSalesItemRecipe (
    SalesItemRecipeID serial PRIMARY KEY,
    SalesItemID int NOT NULL,
    ItemID int NOT NULL,
    Quantity numeric(18, 4) NOT NULL
);

-- A sales item at a store: its cost, its price, and its till (POS) price and whether that went.
CREATE TABLE IF NOT EXISTS dbo.tbEntitySalesItem (EntitySalesItemID serial PRIMARY KEY);
ALTER TABLE dbo.tbEntitySalesItem ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbEntitySalesItem ADD COLUMN IF NOT EXISTS SalesItemID int;
ALTER TABLE dbo.tbEntitySalesItem ADD COLUMN IF NOT EXISTS Cost numeric(18, 4);
ALTER TABLE dbo.tbEntitySalesItem ADD COLUMN IF NOT EXISTS Price numeric(18, 4);
ALTER TABLE dbo.tbEntitySalesItem ADD COLUMN IF NOT EXISTS PosPrice numeric(18, 4);
ALTER TABLE dbo.tbEntitySalesItem ADD COLUMN IF NOT EXISTS PosPriceSent boolean DEFAULT true;

CREATE TABLE IF NOT EXISTS dbo.tbPriceTemplate (
    PriceTemplateID serial PRIMARY KEY,
    Name varchar(100),
    EntityID int,                                   -- NULL or 0: every store
    StartDate timestamp NOT NULL,
    EndDate timestamp
);

CREATE TABLE IF NOT EXISTS dbo.tbPriceTemplateItem (
    PriceTemplateItemID serial PRIMARY KEY,
    PriceTemplateID int NOT NULL REFERENCES dbo.tbPriceTemplate (PriceTemplateID) ON DELETE CASCADE,
    SalesItemID int NOT NULL,
    Price numeric(18, 4) NOT NULL
);

-- Till prices waiting for the stores' tills to take them.
CREATE TABLE IF NOT EXISTS dbo.tbPosPriceUpdate (
    PosPriceUpdateID serial PRIMARY KEY,
    EntityID int NOT NULL,
    SalesItemID int NOT NULL,
    Price numeric(18, 4),
    QueuedDate timestamp NOT NULL DEFAULT now()
);

-- How price templates reach the stores and tills: one row.
CREATE TABLE IF NOT EXISTS dbo.tbPosUpdateSetting (
    PosUpdateSettingID int PRIMARY KEY DEFAULT 1 CHECK (PosUpdateSettingID = 1),
    AutoUpdate boolean NOT NULL DEFAULT false,
    AutoUpdateStorePrice boolean NOT NULL DEFAULT false,
    AutoUpdatePosPrice boolean NOT NULL DEFAULT false,
    AutoSendToPos boolean NOT NULL DEFAULT false
);

CREATE TABLE IF NOT EXISTS dbo.tbEntityLocation (
    EntityLocationID serial PRIMARY KEY,
    EntityID int NOT NULL,
    Location varchar(100)
);

-- An item in a location, at its place on the counting walk (TravelPath) since ImportDate.
CREATE TABLE IF NOT EXISTS dbo.tbEntityLocationItem (
    EntityLocationItemID serial PRIMARY KEY,
    EntityLocationID int NOT NULL,
    ItemID int NOT NULL,
    TravelPath int,
    ImportDate timestamp NOT NULL DEFAULT now()
);

CREATE TABLE IF NOT EXISTS dbo.tbEntityItemUPTTemp (
    EntityID int NOT NULL,
    ItemID int NOT NULL,
    BusinessDate date NOT NULL,
    UPT numeric(18, 4)
);

-- Settings by name, per store or for all stores (EntityID 0).
CREATE TABLE IF NOT EXISTS dbo.tbCustomisation (
    CustomisationID serial PRIMARY KEY,
    CustomisationFunction varchar(100) NOT NULL,
    EntityID int NOT NULL DEFAULT 0,
    Value varchar(255)
);

CREATE TABLE IF NOT EXISTS dbo.tbConfiguration (
    ConfigurationID serial PRIMARY KEY,
    ConfigurationKey varchar(100) NOT NULL,
    EntityID int NOT NULL DEFAULT 0,
    Value varchar(255)
);

-- Stores, items, vendors, settings ------------------------------------------------------------
CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntity_ListByEntityTypeID(entitytypeid int, onlineonly boolean)
RETURNS TABLE ("EntityID" int, "Entity" varchar) LANGUAGE sql AS $$
    SELECT e.EntityID, e.Entity FROM dbo.tbEntity e
    WHERE e.EntityTypeID = $1 AND (NOT $2 OR coalesce(e.Online, true)) ORDER BY e.EntityID;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntity_GetByEntityID(entityid int)
RETURNS TABLE ("Entity" varchar, "TimeZoneID" varchar, "Culture" varchar) LANGUAGE sql AS $$
    SELECT e.Entity, e.TimeZone, e.Culture FROM dbo.tbEntity e WHERE e.EntityID = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECItem_GetByItemID(itemid int)
RETURNS TABLE ("ItemCode" varchar, "Description" varchar) LANGUAGE sql AS $$
    SELECT i.ItemCode, i.Description FROM dbo.tbItem i WHERE i.ItemID = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECVendor_GetByVendorID(vendorid int)
RETURNS TABLE ("VendorName" varchar) LANGUAGE sql AS $$
    SELECT v.VendorName FROM dbo.tbVendor v WHERE v.VendorID = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECCustomisation_Get(customisationfunction varchar, entityid int)
RETURNS TABLE ("Value" varchar) LANGUAGE sql AS $$
    SELECT c.Value FROM dbo.tbCustomisation c
    WHERE c.CustomisationFunction = $1 AND c.EntityID IN ($2, 0) ORDER BY c.EntityID DESC LIMIT 1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECConfiguration_Get(configurationkey varchar, entityid int)
RETURNS TABLE ("Value" varchar) LANGUAGE sql AS $$
    SELECT c.Value FROM dbo.tbConfiguration c
    WHERE c.ConfigurationKey = $1 AND c.EntityID IN ($2, 0) ORDER BY c.EntityID DESC LIMIT 1;
$$;


-- Unused items ------------------------------------------------------------------------------
CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntityItem_ListInUseByIntroDate(entityid int, introdate timestamp)
RETURNS TABLE ("EntityID" int, "ItemID" int, "InUse" boolean, "LastPurchaseDate" timestamp, "LastSalesDate" timestamp,
    "LastTransferDate" timestamp, "LastStockAdjustDate" timestamp, "LastStockCountDate" timestamp) LANGUAGE sql AS $$
    SELECT ei.EntityID, ei.ItemID, ei.InUse, ei.LastPurchaseDate, ei.LastSalesDate, ei.LastTransferDate, ei.LastStockAdjustDate, ei.LastStockCountDate
    FROM dbo.tbEntityItem ei
    WHERE ei.EntityID = $1 AND ei.InUse AND (ei.IntroductionDate IS NULL OR ei.IntroductionDate < $2) ORDER BY ei.ItemID;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntityItem_UpdateByItemIDEntityID(entityid int, itemid int, inuse boolean)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbEntityItem SET InUse = $3 WHERE EntityID = $1 AND ItemID = $2;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECVendorEntityItem_ListByEntityItemID(entityid int, itemid int)
RETURNS TABLE ("VendorEntityItemID" int, "VendorID" int, "EntityID" int, "ItemID" int, "VendorCode" varchar, "VendorDescription" varchar,
    "IntroductionDate" timestamp, "DiscontinueDate" timestamp, "LastPurchaseDate" timestamp) LANGUAGE sql AS $$
    SELECT v.VendorEntityItemID, v.VendorID, v.EntityID, v.ItemID, v.VendorCode, v.VendorDescription, v.IntroductionDate, v.DiscontinueDate, v.LastPurchaseDate
    FROM dbo.tbVendorEntityItem v WHERE v.EntityID = $1 AND v.ItemID = $2 ORDER BY v.VendorEntityItemID;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECVendorEntityItem_Discontinue(vendorentityitemid int, discontinuedate timestamp)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbVendorEntityItem SET DiscontinueDate = $2 WHERE VendorEntityItemID = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECVendorEntityItem_UpdatePurchaseInfo(vendorid int, entityid int, itemid int, vendorcode varchar,
    lastpurchasedate timestamp, unitcost numeric, amount numeric)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbVendorEntityItem SET LastPurchaseDate = $5, LastPurchaseCost = $6, LastPurchaseAmount = $7
    WHERE VendorID = $1 AND EntityID = $2 AND ItemID = $3 AND VendorCode = $4;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTransactionReceiveLog_GetLatestByVendorEntityItem(vendorid int, entityid int, itemid int, vendorcode varchar)
RETURNS TABLE ("ReceivedDate" timestamp, "InventoryUnitCost" numeric, "InventoryAmt" numeric) LANGUAGE sql AS $$
    SELECT r.ReceivedDate, coalesce(r.InventoryUnitCost, 0), coalesce(r.InventoryAmt, 0) FROM dbo.tbTransactionReceiveLog r
    WHERE r.VendorID = $1 AND r.EntityID = $2 AND r.ItemID = $3 AND r.VendorCode = $4 ORDER BY r.ReceivedDate DESC LIMIT 1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTransactionStockCount_CountsSince(entityid int, itemid int, countdate timestamp)
RETURNS TABLE ("NonZeroCounts" int, "ZeroCounts" int) LANGUAGE sql AS $$
    SELECT count(*) FILTER (WHERE c.Quantity <> 0)::int, count(*) FILTER (WHERE c.Quantity = 0)::int FROM dbo.tbTransactionStockCount c
    WHERE c.EntityID = $1 AND c.ItemID = $2 AND c.CountDate >= $3;
$$;

-- Stock on hand, counts, adjustments, closing stock -------------------------------------------
-- On hand just before the time: the last count before it plus the adjustments after that count.
CREATE OR REPLACE FUNCTION dbo.fnStockOnHand(entityid int, itemid int, attime timestamp)
RETURNS numeric LANGUAGE sql STABLE AS $$
    SELECT coalesce(c.Quantity, 0) + coalesce((SELECT sum(a.Quantity) FROM dbo.tbTransactionStockAdjust a
        WHERE a.EntityID = $1 AND a.ItemID = $2 AND a.AdjustDate < $3 AND (c.CountDate IS NULL OR a.AdjustDate > c.CountDate)), 0)
    FROM (SELECT 1) one LEFT JOIN LATERAL (SELECT s.Quantity, s.CountDate FROM dbo.tbTransactionStockCount s
        WHERE s.EntityID = $1 AND s.ItemID = $2 AND s.CountDate < $3 ORDER BY s.CountDate DESC, s.TransactionStockCountID DESC LIMIT 1) c ON true;
$$;

-- A count of the store (by number) of the item with the barcode; no row when either is unknown.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECTransactionStockCount_InsertByBarcode(storenumber varchar, barcode varchar, quantity numeric,
    countdate timestamp, deviceid varchar, filename varchar)
RETURNS TABLE ("ItemID" int) LANGUAGE sql AS $$
    WITH counted AS (
        INSERT INTO dbo.tbTransactionStockCount (EntityID, ItemID, CountDate, Quantity, DeviceID, FileName)
        SELECT e.EntityID, i.ItemID, $4, $3, $5, $6 FROM dbo.tbEntity e, dbo.tbItem i
        WHERE e.StoreNumber = $1 AND i.Barcode = $2 ORDER BY e.EntityID, i.ItemID LIMIT 1
        RETURNING EntityID, ItemID, CountDate),
    seen AS (UPDATE dbo.tbEntityItem ei SET LastStockCountDate = c.CountDate FROM counted c WHERE ei.EntityID = c.EntityID AND ei.ItemID = c.ItemID)
    SELECT c.ItemID FROM counted c;
$$;

-- Writes off what is on hand at the time (reason EOD) and answers the quantity adjusted.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECTransactionStockAdjust_EODAdjust(entityid int, itemid int, adjustdate timestamp)
RETURNS TABLE ("Quantity" numeric) LANGUAGE sql AS $$
    WITH adjusted AS (
        INSERT INTO dbo.tbTransactionStockAdjust (EntityID, ItemID, AdjustDate, Quantity, Reason)
        SELECT $1, $2, $3, -s.q, 'EOD' FROM (SELECT dbo.fnStockOnHand($1, $2, $3) q) s WHERE s.q <> 0
        RETURNING Quantity),
    seen AS (UPDATE dbo.tbEntityItem SET LastStockAdjustDate = $3 WHERE EntityID = $1 AND ItemID = $2 AND EXISTS (SELECT 1 FROM adjusted))
    SELECT coalesce((SELECT sum(a.Quantity) FROM adjusted a), 0);
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntityItem_ClearBOMProduction()
RETURNS TABLE ("EntityID" int, "ItemID" int) LANGUAGE sql AS $$
    WITH cleared AS (UPDATE dbo.tbBOMProduction SET Cleared = true WHERE NOT Cleared RETURNING EntityID, ItemID)
    SELECT DISTINCT c.EntityID, c.ItemID FROM cleared c ORDER BY 1, 2;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECClosingStock_GenerateForDateRange(entityid int, fromdate timestamp, todate timestamp)
RETURNS void LANGUAGE sql AS $$
    DELETE FROM dbo.tbClosingStock WHERE EntityID = $1 AND StockDate BETWEEN $2::date AND $3::date;
    INSERT INTO dbo.tbClosingStock (EntityID, ItemID, StockDate, Quantity, Value)
    SELECT ei.EntityID, ei.ItemID, d::date, s.q, s.q * coalesce(ei.InventoryUnitCost, 0)
    FROM dbo.tbEntityItem ei CROSS JOIN generate_series($2::date, $3::date, interval '1 day') d
    CROSS JOIN LATERAL (SELECT dbo.fnStockOnHand(ei.EntityID, ei.ItemID, d::timestamp + interval '1 day') q) s
    WHERE ei.EntityID = $1;
$$;

-- Sales item costs ----------------------------------------------------------------------------
CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntityItem_ListAllCostChanged()
RETURNS TABLE ("EntityID" int, "ItemID" int, "InventoryUnitCost" numeric) LANGUAGE sql AS $$
    SELECT ei.EntityID, ei.ItemID, coalesce(ei.InventoryUnitCost, 0) FROM dbo.tbEntityItem ei WHERE ei.CostChanged ORDER BY 1, 2;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntityItem_UpdateCostChanged(entityid int, itemid int, costchanged boolean)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbEntityItem SET CostChanged = $3 WHERE EntityID = $1 AND ItemID = $2;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntitySalesItem_UpdateCost(entityid int, itemid int, cost numeric)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbEntitySalesItem es SET Cost = $3
    WHERE es.EntityID = $1 AND es.SalesItemID IN (SELECT s.SalesItemID FROM dbo.tbSalesItem s WHERE s.ItemID = $2);
$$;

-- A recipe's cost at a store: its quantities times the store's unit costs.
CREATE OR REPLACE FUNCTION dbo.fnRecipeCost(entityid int, salesitemid int)
RETURNS numeric LANGUAGE sql STABLE AS $$
    SELECT sum(r.Quantity * coalesce(ei.InventoryUnitCost, 0)) FROM dbo.tbSalesItemRecipe r
    LEFT JOIN dbo.tbEntityItem ei ON ei.EntityID = $1 AND ei.ItemID = r.ItemID WHERE r.SalesItemID = $2;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntitySalesItem_UpdateRecipeCost(entityid int, itemid int)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbEntitySalesItem es SET Cost = dbo.fnRecipeCost(es.EntityID, es.SalesItemID)
    WHERE es.EntityID = $1 AND es.SalesItemID IN (SELECT r.SalesItemID FROM dbo.tbSalesItemRecipe r WHERE r.ItemID = $2);
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntitySalesItem_ProcessItemCosting()
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbEntitySalesItem es SET Cost = coalesce(
        (SELECT ei.InventoryUnitCost FROM dbo.tbSalesItem s JOIN dbo.tbEntityItem ei ON ei.ItemID = s.ItemID AND ei.EntityID = es.EntityID
         WHERE s.SalesItemID = es.SalesItemID), dbo.fnRecipeCost(es.EntityID, es.SalesItemID), es.Cost);
$$;

-- Price templates -----------------------------------------------------------------------------
-- The current template price of each store sales item: of the templates running now for the
-- store or for all stores, the one that started last.
CREATE OR REPLACE VIEW dbo.vwPriceTemplateCurrentPrice AS
    SELECT DISTINCT ON (es.EntitySalesItemID) es.EntitySalesItemID, ti.Price
    FROM dbo.tbEntitySalesItem es
    JOIN dbo.tbPriceTemplateItem ti ON ti.SalesItemID = es.SalesItemID
    JOIN dbo.tbPriceTemplate t ON t.PriceTemplateID = ti.PriceTemplateID
    WHERE coalesce(t.EntityID, 0) IN (0, es.EntityID) AND t.StartDate <= localtimestamp AND (t.EndDate IS NULL OR t.EndDate >= localtimestamp)
    ORDER BY es.EntitySalesItemID, t.StartDate DESC, t.PriceTemplateID DESC;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECPosUpdateSetting_Get()
RETURNS TABLE ("AutoUpdate" boolean, "AutoUpdateStorePrice" boolean, "AutoUpdatePosPrice" boolean, "AutoSendToPos" boolean) LANGUAGE sql AS $$
    SELECT s.AutoUpdate, s.AutoUpdateStorePrice, s.AutoUpdatePosPrice, s.AutoSendToPos FROM dbo.tbPosUpdateSetting s;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECPriceTemplate_SetAllStoresPrice()
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbEntitySalesItem es SET Price = p.Price FROM dbo.vwPriceTemplateCurrentPrice p
    WHERE es.EntitySalesItemID = p.EntitySalesItemID AND es.Price IS DISTINCT FROM p.Price;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECPriceTemplate_SetAllPosPrice()
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbEntitySalesItem es SET PosPrice = p.Price, PosPriceSent = false FROM dbo.vwPriceTemplateCurrentPrice p
    WHERE es.EntitySalesItemID = p.EntitySalesItemID AND es.PosPrice IS DISTINCT FROM p.Price;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECPriceTemplate_SendAllToPos()
RETURNS void LANGUAGE sql AS $$
    WITH sent AS (UPDATE dbo.tbEntitySalesItem SET PosPriceSent = true WHERE NOT PosPriceSent RETURNING EntityID, SalesItemID, PosPrice)
    INSERT INTO dbo.tbPosPriceUpdate (EntityID, SalesItemID, Price) SELECT s.EntityID, s.SalesItemID, s.PosPrice FROM sent s;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECPriceTemplate_RemoveExpired()
RETURNS void LANGUAGE sql AS $$
    DELETE FROM dbo.tbPriceTemplate WHERE EndDate < current_date;
$$;

-- Travel paths, UPT, new items ----------------------------------------------------------------
CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntityLocation_ListByEntity(entityid int)
RETURNS TABLE ("EntityLocationID" int, "Location" varchar) LANGUAGE sql AS $$
    SELECT l.EntityLocationID, l.Location FROM dbo.tbEntityLocation l WHERE l.EntityID = $1 ORDER BY 1;
$$;

-- Numbers the location's path from 1: items imported within the last days go last, by description.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntityLocationItem_UpdateTravelPathSort(entityid int, entitylocationid int, days int)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbEntityLocationItem li SET TravelPath = s.n
    FROM (SELECT x.EntityLocationItemID, row_number() OVER (ORDER BY x.ImportDate >= localtimestamp - make_interval(days => $3),
                 CASE WHEN x.ImportDate < localtimestamp - make_interval(days => $3) THEN x.TravelPath END, i.Description, x.EntityLocationItemID) n
          FROM dbo.tbEntityLocationItem x JOIN dbo.tbEntityLocation l ON l.EntityLocationID = x.EntityLocationID
          LEFT JOIN dbo.tbItem i ON i.ItemID = x.ItemID
          WHERE l.EntityID = $1 AND x.EntityLocationID = $2) s
    WHERE li.EntityLocationItemID = s.EntityLocationItemID;
$$;

-- Units used per thousand of sales on the day before the date: the polled sales (tbPolledData:
-- PollItem = sales item code, Quantity sold, Amount) through the sales items (as they are, or
-- their recipes).
CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntityItem_ListCalculatedUPT(businessdate timestamp)
RETURNS TABLE ("EntityID" int, "ItemID" int, "BusinessDate" date, "UPT" numeric) LANGUAGE sql AS $$
    WITH day AS (SELECT p.* FROM dbo.tbPolledData p WHERE p.TransactionDate >= $1::date - 1 AND p.TransactionDate < $1::date),
    sales AS (SELECT d.EntityID, sum(d.Amount) amount FROM day d GROUP BY d.EntityID),
    used AS (SELECT d.EntityID, u.ItemID, sum(d.Quantity * u.Quantity) qty FROM day d
             JOIN dbo.tbSalesItem si ON si.SalesItemCode = d.PollItem
             CROSS JOIN LATERAL (SELECT r.ItemID, r.Quantity FROM dbo.tbSalesItemRecipe r WHERE r.SalesItemID = si.SalesItemID
                                 UNION ALL SELECT si.ItemID, 1 WHERE si.ItemID IS NOT NULL) u
             GROUP BY d.EntityID, u.ItemID)
    SELECT u.EntityID, u.ItemID, $1::date - 1, round(u.qty * 1000 / s.amount, 4)
    FROM used u JOIN sales s ON s.EntityID = u.EntityID WHERE s.amount > 0 ORDER BY 1, 2;
$$;

-- Moves the values of tbEntityItemUPTTemp onto the store items and empties it.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntityItem_UpdateUPTFromTemp()
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbEntityItem ei SET UPT = t.UPT FROM dbo.tbEntityItemUPTTemp t WHERE ei.EntityID = t.EntityID AND ei.ItemID = t.ItemID;
    DELETE FROM dbo.tbEntityItemUPTTemp;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntityItem_SetNewItemFlagByDays(noofdays int, newitem boolean)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbEntityItem SET NewItem = $2
    WHERE NewItem IS DISTINCT FROM $2 AND IntroductionDate < localtimestamp - make_interval(days => $1);
$$;
