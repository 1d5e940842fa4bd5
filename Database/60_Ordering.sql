-- ============================================================================================
-- Ordering (TaskScheduledOrders, TaskScheduledOrdersPending, TaskAutoOrders,
-- TaskTransfers, TaskSyncOnOrderNumbers, TaskSyscoOrderAck): scheduled orders and deliveries as
-- action items, sales orders (what a store asks for) and the supply orders (purchase orders, one a
-- vendor) made from them, transfers between stores, vendors and their electronic interface.
-- ============================================================================================
CREATE TABLE IF NOT EXISTS dbo.tbEntity (EntityID serial PRIMARY KEY);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS Entity varchar(100);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS TimeZone varchar(64);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS FirstName varchar(50);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS LastName varchar(50);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS Telephone varchar(30);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS Fax varchar(30);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS Contact_Email varchar(255);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS RoutingCode varchar(10);   -- the vendor's distribution centre

-- A store's trading hours by weekday (0 Sunday .. 6 Saturday); a close at or before the open is the next day.
CREATE TABLE IF NOT EXISTS dbo.tbEntityTradingTime (EntityTradingTimeID serial PRIMARY KEY);
ALTER TABLE dbo.tbEntityTradingTime ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbEntityTradingTime ADD COLUMN IF NOT EXISTS DayOfWeek int;
ALTER TABLE dbo.tbEntityTradingTime ADD COLUMN IF NOT EXISTS OpenTime time;
ALTER TABLE dbo.tbEntityTradingTime ADD COLUMN IF NOT EXISTS CloseTime time;

CREATE TABLE IF NOT EXISTS dbo.tbVendor (VendorID serial PRIMARY KEY);
ALTER TABLE dbo.tbVendor ADD COLUMN IF NOT EXISTS VendorName varchar(100);
ALTER TABLE dbo.tbVendor ADD COLUMN IF NOT EXISTS VendorCode varchar(50);
ALTER TABLE dbo.tbVendor ADD COLUMN IF NOT EXISTS Email varchar(255);
ALTER TABLE dbo.tbVendor ADD COLUMN IF NOT EXISTS SendScheduledOrderNotification boolean NOT NULL DEFAULT false;
ALTER TABLE dbo.tbVendor ADD COLUMN IF NOT EXISTS ReceiveWithShippingNoticeOnly boolean NOT NULL DEFAULT false;
ALTER TABLE dbo.tbVendor ADD COLUMN IF NOT EXISTS ElecInterfacePath varchar(255);  -- folder its EDI files arrive in

CREATE TABLE IF NOT EXISTS dbo.tbVendorEntityItem (VendorEntityItemID serial PRIMARY KEY);
ALTER TABLE dbo.tbVendorEntityItem ADD COLUMN IF NOT EXISTS VendorID int;
ALTER TABLE dbo.tbVendorEntityItem ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbVendorEntityItem ADD COLUMN IF NOT EXISTS ItemID int;
ALTER TABLE dbo.tbVendorEntityItem ADD COLUMN IF NOT EXISTS VendorCode varchar(50);
ALTER TABLE dbo.tbVendorEntityItem ADD COLUMN IF NOT EXISTS PurchasePrice numeric(18, 4);

CREATE TABLE IF NOT EXISTS dbo.tbItem (ItemID serial PRIMARY KEY);
ALTER TABLE dbo.tbItem ADD COLUMN IF NOT EXISTS ItemCode varchar(50);
ALTER TABLE dbo.tbItem ADD COLUMN IF NOT EXISTS Description varchar(255);

CREATE TABLE IF NOT EXISTS dbo.tbEntityItem (EntityItemID serial PRIMARY KEY);
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS ItemID int;
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS OnHandQty numeric(18, 4) NOT NULL DEFAULT 0;
ALTER TABLE dbo.tbEntityItem ADD COLUMN IF NOT EXISTS OnOrderQty numeric(18, 4) NOT NULL DEFAULT 0;

CREATE TABLE IF NOT EXISTS dbo.tbTransactionReceiveLog (TransactionReceiveLogID serial PRIMARY KEY);
ALTER TABLE dbo.tbTransactionReceiveLog ADD COLUMN IF NOT EXISTS VendorID int;
ALTER TABLE dbo.tbTransactionReceiveLog ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbTransactionReceiveLog ADD COLUMN IF NOT EXISTS ItemID int;
ALTER TABLE dbo.tbTransactionReceiveLog ADD COLUMN IF NOT EXISTS ReceivedDate timestamp;
ALTER TABLE dbo.tbTransactionReceiveLog ADD COLUMN IF NOT EXISTS InventoryUnitCost numeric(18, 4);
ALTER TABLE dbo.tbTransactionReceiveLog ADD COLUMN IF NOT EXISTS InventoryAmt numeric(18, 4);

CREATE TABLE IF NOT EXISTS dbo.tbOrderClass (OrderClassID serial PRIMARY KEY, OrderClass varchar(50));

-- Action types: 1 scheduled order (of VendorID, placed by OrderCutoffMinutes after the day's
-- midnight; its delivery is DerivedActionItemID, DerivedItemOffset minutes after the order day),
-- 2 scheduled delivery, 5 report.
CREATE TABLE IF NOT EXISTS dbo.tbActionItem (ActionItemID serial PRIMARY KEY);
ALTER TABLE dbo.tbActionItem ADD COLUMN IF NOT EXISTS ActionTypeID int;
ALTER TABLE dbo.tbActionItem ADD COLUMN IF NOT EXISTS Title varchar(255);
ALTER TABLE dbo.tbActionItem ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbActionItem ADD COLUMN IF NOT EXISTS StartDate date;
ALTER TABLE dbo.tbActionItem ADD COLUMN IF NOT EXISTS EndDate date;
ALTER TABLE dbo.tbActionItem ADD COLUMN IF NOT EXISTS RecurDays int NOT NULL DEFAULT 0;
ALTER TABLE dbo.tbActionItem ADD COLUMN IF NOT EXISTS Active boolean NOT NULL DEFAULT true;
ALTER TABLE dbo.tbActionItem ADD COLUMN IF NOT EXISTS VendorID int;
ALTER TABLE dbo.tbActionItem ADD COLUMN IF NOT EXISTS OrderClassID int;
ALTER TABLE dbo.tbActionItem ADD COLUMN IF NOT EXISTS OrderCutoffMinutes int NOT NULL DEFAULT 0;
ALTER TABLE dbo.tbActionItem ADD COLUMN IF NOT EXISTS DerivedItemOffset int NOT NULL DEFAULT 0;
ALTER TABLE dbo.tbActionItem ADD COLUMN IF NOT EXISTS DerivedActionItemID int;

-- What happened to an action item on one day: its sales and supply order, its delivery, the flags.
CREATE TABLE IF NOT EXISTS dbo.tbActionItemInstance (ActionItemInstanceID serial PRIMARY KEY);
ALTER TABLE dbo.tbActionItemInstance ADD COLUMN IF NOT EXISTS ActionItemID int;
ALTER TABLE dbo.tbActionItemInstance ADD COLUMN IF NOT EXISTS ActionItemDate timestamp;
ALTER TABLE dbo.tbActionItemInstance ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbActionItemInstance ADD COLUMN IF NOT EXISTS TransactionSalesOrderID int;
ALTER TABLE dbo.tbActionItemInstance ADD COLUMN IF NOT EXISTS TransactionSupplyOrderID int;
ALTER TABLE dbo.tbActionItemInstance ADD COLUMN IF NOT EXISTS DerivedInstanceID int;
ALTER TABLE dbo.tbActionItemInstance ADD COLUMN IF NOT EXISTS NotRequired boolean NOT NULL DEFAULT false;
ALTER TABLE dbo.tbActionItemInstance ADD COLUMN IF NOT EXISTS EntityNotifiedOverdueOrder boolean NOT NULL DEFAULT false;
ALTER TABLE dbo.tbActionItemInstance ADD COLUMN IF NOT EXISTS VendorNotifiedPlaced boolean NOT NULL DEFAULT false;
ALTER TABLE dbo.tbActionItemInstance ADD COLUMN IF NOT EXISTS VendorNotifiedNotPlaced boolean NOT NULL DEFAULT false;
ALTER TABLE dbo.tbActionItemInstance ADD COLUMN IF NOT EXISTS VendorNotifiedNotRequired boolean NOT NULL DEFAULT false;
ALTER TABLE dbo.tbActionItemInstance ADD COLUMN IF NOT EXISTS ModifiedDate timestamp;

CREATE TABLE IF NOT EXISTS dbo.tbTransactionSalesOrder (TransactionSalesOrderID serial PRIMARY KEY);
ALTER TABLE dbo.tbTransactionSalesOrder ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbTransactionSalesOrder ADD COLUMN IF NOT EXISTS OrderDate timestamp DEFAULT now();
CREATE TABLE IF NOT EXISTS dbo.tbTransactionSalesOrderDetail (TransactionSalesOrderDetailID serial PRIMARY KEY);
ALTER TABLE dbo.tbTransactionSalesOrderDetail ADD COLUMN IF NOT EXISTS TransactionSalesOrderID int;
ALTER TABLE dbo.tbTransactionSalesOrderDetail ADD COLUMN IF NOT EXISTS VendorID int;
ALTER TABLE dbo.tbTransactionSalesOrderDetail ADD COLUMN IF NOT EXISTS ItemID int;
ALTER TABLE dbo.tbTransactionSalesOrderDetail ADD COLUMN IF NOT EXISTS Quantity numeric(18, 4) NOT NULL DEFAULT 0;
ALTER TABLE dbo.tbTransactionSalesOrderDetail ADD COLUMN IF NOT EXISTS UnitCost numeric(18, 4) NOT NULL DEFAULT 0;

-- A purchase order to one vendor; iTransaction_num is its number (the "Ref#" and EDI PO number).
CREATE TABLE IF NOT EXISTS dbo.tbTransactionSupplyOrder (iTransaction_num serial PRIMARY KEY);
ALTER TABLE dbo.tbTransactionSupplyOrder ADD COLUMN IF NOT EXISTS EntityID int;
ALTER TABLE dbo.tbTransactionSupplyOrder ADD COLUMN IF NOT EXISTS TransactionSalesOrderID int;
ALTER TABLE dbo.tbTransactionSupplyOrder ADD COLUMN IF NOT EXISTS VendorID int;
ALTER TABLE dbo.tbTransactionSupplyOrder ADD COLUMN IF NOT EXISTS sVendor_cd varchar(50);
ALTER TABLE dbo.tbTransactionSupplyOrder ADD COLUMN IF NOT EXISTS sVendor_nm varchar(100);
ALTER TABLE dbo.tbTransactionSupplyOrder ADD COLUMN IF NOT EXISTS sStatus varchar(20) NOT NULL DEFAULT 'Open';
ALTER TABLE dbo.tbTransactionSupplyOrder ADD COLUMN IF NOT EXISTS sYourReference varchar(50);
ALTER TABLE dbo.tbTransactionSupplyOrder ADD COLUMN IF NOT EXISTS iEntry_dt timestamp DEFAULT now();
ALTER TABLE dbo.tbTransactionSupplyOrder ADD COLUMN IF NOT EXISTS iRequired_dt timestamp;
ALTER TABLE dbo.tbTransactionSupplyOrder ADD COLUMN IF NOT EXISTS iReceived_dt timestamp;
ALTER TABLE dbo.tbTransactionSupplyOrder ADD COLUMN IF NOT EXISTS CreatedBy varchar(50);
ALTER TABLE dbo.tbTransactionSupplyOrder ADD COLUMN IF NOT EXISTS ReceivedBy varchar(50);
ALTER TABLE dbo.tbTransactionSupplyOrder ADD COLUMN IF NOT EXISTS RevenueCenter varchar(50);
ALTER TABLE dbo.tbTransactionSupplyOrder ADD COLUMN IF NOT EXISTS DistributionAuthorised int NOT NULL DEFAULT 0;
ALTER TABLE dbo.tbTransactionSupplyOrder ADD COLUMN IF NOT EXISTS DistributionGoodsDispatched int NOT NULL DEFAULT 0;
ALTER TABLE dbo.tbTransactionSupplyOrder ADD COLUMN IF NOT EXISTS ExtendScheduleReceiveDateByHour int NOT NULL DEFAULT 0;
CREATE TABLE IF NOT EXISTS dbo.tbTransactionSupplyOrderDetail (TransactionSupplyOrderDetailID serial PRIMARY KEY);
ALTER TABLE dbo.tbTransactionSupplyOrderDetail ADD COLUMN IF NOT EXISTS iTransaction_num int;
ALTER TABLE dbo.tbTransactionSupplyOrderDetail ADD COLUMN IF NOT EXISTS ItemID int;
ALTER TABLE dbo.tbTransactionSupplyOrderDetail ADD COLUMN IF NOT EXISTS Quantity numeric(18, 4) NOT NULL DEFAULT 0;
ALTER TABLE dbo.tbTransactionSupplyOrderDetail ADD COLUMN IF NOT EXISTS UnitCost numeric(18, 4) NOT NULL DEFAULT 0;

-- Status: Open (being made), Requested (asked for by the receiving store), Sent, Received, Cancelled.
CREATE TABLE IF NOT EXISTS dbo.tbTransactionTransfer (TransactionTransferID serial PRIMARY KEY);
ALTER TABLE dbo.tbTransactionTransfer ADD COLUMN IF NOT EXISTS TransferFromEntityID int;
ALTER TABLE dbo.tbTransactionTransfer ADD COLUMN IF NOT EXISTS TransferToEntityID int;
ALTER TABLE dbo.tbTransactionTransfer ADD COLUMN IF NOT EXISTS TransferStatus varchar(20) NOT NULL DEFAULT 'Open';
ALTER TABLE dbo.tbTransactionTransfer ADD COLUMN IF NOT EXISTS TransferDate timestamp;
ALTER TABLE dbo.tbTransactionTransfer ADD COLUMN IF NOT EXISTS CreateDate timestamp NOT NULL DEFAULT now();
ALTER TABLE dbo.tbTransactionTransfer ADD COLUMN IF NOT EXISTS NotifyDate timestamp;
ALTER TABLE dbo.tbTransactionTransfer ADD COLUMN IF NOT EXISTS CompletedDate timestamp;
ALTER TABLE dbo.tbTransactionTransfer ADD COLUMN IF NOT EXISTS CompletedBy varchar(100);
CREATE TABLE IF NOT EXISTS dbo.tbTransactionTransferDetail (TransactionTransferDetailID serial PRIMARY KEY);
ALTER TABLE dbo.tbTransactionTransferDetail ADD COLUMN IF NOT EXISTS TransactionTransferID int;
ALTER TABLE dbo.tbTransactionTransferDetail ADD COLUMN IF NOT EXISTS ItemID int;
ALTER TABLE dbo.tbTransactionTransferDetail ADD COLUMN IF NOT EXISTS Quantity numeric(18, 4) NOT NULL DEFAULT 0;

INSERT INTO dbo.tbReport VALUES ('/Service/Reports/MxReportSupplyOnlineOrderRS', 'Purchase Order', 'qryRENVATECReport_SupplyOnlineOrder')
ON CONFLICT DO NOTHING;
INSERT INTO dbo.tbReportParameter VALUES ('/Service/Reports/MxReportSupplyOnlineOrderRS', 'TransactionSupplyOrderID') ON CONFLICT DO NOTHING;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECReport_SupplyOnlineOrder(transactionsupplyorderid int)
RETURNS TABLE ("PO" int, "Vendor" varchar, "Required" timestamp, "ItemCode" varchar, "Description" varchar, "Quantity" numeric,
    "UnitCost" numeric) LANGUAGE sql AS $$
    SELECT o.iTransaction_num, o.sVendor_nm, o.iRequired_dt, i.ItemCode, i.Description, d.Quantity, d.UnitCost
    FROM dbo.tbTransactionSupplyOrder o JOIN dbo.tbTransactionSupplyOrderDetail d ON d.iTransaction_num = o.iTransaction_num
    LEFT JOIN dbo.tbItem i ON i.ItemID = d.ItemID WHERE o.iTransaction_num = $1 ORDER BY d.TransactionSupplyOrderDetailID;
$$;

-- ---------------------------------------------------------------------------------------------
-- Scheduled orders and deliveries
-- ---------------------------------------------------------------------------------------------
-- The instances of the scheduled orders (type 1) on each day from fromdate to todate, with what
-- was saved for that day (ActionItemInstanceID 0: nothing yet) and the state of its supply order.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECOrder_ListScheduledOrders(fromdate timestamp, todate timestamp)
RETURNS TABLE ("ActionItemID" int, "ActionItemInstanceID" int, "ActionItemDate" timestamp, "EntityID" int, "Title" varchar,
    "VendorID" int, "OrderClassID" int, "OrderCutoffMinutes" int, "DerivedItemOffset" int, "DerivedActionItemID" int,
    "TransactionSalesOrderID" int, "TransactionSupplyOrderID" int, "TransactionSupplyOrderStatus" varchar, "NotRequired" boolean,
    "EntityNotifiedOverdueOrder" boolean, "VendorNotifiedPlaced" boolean, "VendorNotifiedNotPlaced" boolean,
    "VendorNotifiedNotRequired" boolean, "DerivedInstanceID" int, "DerivedInstanceDate" timestamp) LANGUAGE sql AS $$
    SELECT a.ActionItemID, coalesce(i.ActionItemInstanceID, 0), d::timestamp, a.EntityID, a.Title, a.VendorID, a.OrderClassID,
        a.OrderCutoffMinutes, a.DerivedItemOffset, a.DerivedActionItemID, i.TransactionSalesOrderID, i.TransactionSupplyOrderID, s.sStatus,
        coalesce(i.NotRequired, false), coalesce(i.EntityNotifiedOverdueOrder, false), coalesce(i.VendorNotifiedPlaced, false),
        coalesce(i.VendorNotifiedNotPlaced, false), coalesce(i.VendorNotifiedNotRequired, false), i.DerivedInstanceID, di.ActionItemDate
    FROM dbo.tbActionItem a CROSS JOIN generate_series($1::date::timestamp, $2::date::timestamp, interval '1 day') d
    LEFT JOIN dbo.tbActionItemInstance i ON i.ActionItemID = a.ActionItemID AND i.ActionItemDate = d
    LEFT JOIN dbo.tbTransactionSupplyOrder s ON s.iTransaction_num = i.TransactionSupplyOrderID
    LEFT JOIN dbo.tbActionItemInstance di ON di.ActionItemInstanceID = i.DerivedInstanceID
    WHERE a.ActionTypeID = 1 AND a.Active AND d >= a.StartDate AND (a.EndDate IS NULL OR d <= a.EndDate)
      AND CASE WHEN a.RecurDays > 0 THEN (d::date - a.StartDate) % a.RecurDays = 0 ELSE d::date = a.StartDate END
    ORDER BY d, a.ActionItemID;
$$;

-- The saved deliveries (type 2) of supply orders due on the day.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECOrder_ListScheduledDeliveries(day timestamp)
RETURNS TABLE ("ActionItemID" int, "ActionItemInstanceID" int, "ActionItemDate" timestamp, "EntityID" int, "Title" varchar,
    "TransactionSupplyOrderID" int) LANGUAGE sql AS $$
    SELECT a.ActionItemID, i.ActionItemInstanceID, i.ActionItemDate, i.EntityID, a.Title, i.TransactionSupplyOrderID
    FROM dbo.tbActionItemInstance i JOIN dbo.tbActionItem a ON a.ActionItemID = i.ActionItemID
    WHERE a.ActionTypeID = 2 AND i.TransactionSupplyOrderID IS NOT NULL AND i.ActionItemDate::date = $1::date
    ORDER BY i.ActionItemDate, i.ActionItemInstanceID;
$$;

-- Saves an instance (new when actioniteminstanceid is 0) and gives its ID.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECActionItemInstance_Save(actioniteminstanceid bigint, actionitemid bigint, actionitemdate timestamp,
    entityid bigint, transactionsalesorderid bigint, transactionsupplyorderid bigint, derivedinstanceid bigint, notrequired boolean,
    entitynotifiedoverdueorder boolean, vendornotifiedplaced boolean, vendornotifiednotplaced boolean, vendornotifiednotrequired boolean,
    modifieddate timestamp)
RETURNS TABLE ("ActionItemInstanceID" int) LANGUAGE sql AS $$
    WITH u AS (UPDATE dbo.tbActionItemInstance SET ActionItemID = $2, ActionItemDate = $3, EntityID = $4, TransactionSalesOrderID = $5,
        TransactionSupplyOrderID = $6, DerivedInstanceID = $7, NotRequired = $8, EntityNotifiedOverdueOrder = $9,
        VendorNotifiedPlaced = $10, VendorNotifiedNotPlaced = $11, VendorNotifiedNotRequired = $12, ModifiedDate = $13
        WHERE ActionItemInstanceID = $1 RETURNING ActionItemInstanceID),
    n AS (INSERT INTO dbo.tbActionItemInstance (ActionItemID, ActionItemDate, EntityID, TransactionSalesOrderID, TransactionSupplyOrderID,
        DerivedInstanceID, NotRequired, EntityNotifiedOverdueOrder, VendorNotifiedPlaced, VendorNotifiedNotPlaced, VendorNotifiedNotRequired,
        ModifiedDate) SELECT $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13 WHERE NOT EXISTS (SELECT 1 FROM u)
        RETURNING ActionItemInstanceID)
    SELECT ActionItemInstanceID FROM u UNION ALL SELECT ActionItemInstanceID FROM n;
$$;

-- Deletes the saved instances dated fromdate..todate (of one item, entity or type when given).
CREATE OR REPLACE FUNCTION dbo.qryRENVATECActionItemInstance_Delete(actionitemid bigint, entityid bigint, actiontypeid bigint,
    fromdate timestamp, todate timestamp)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    WITH d AS (DELETE FROM dbo.tbActionItemInstance i USING dbo.tbActionItem a WHERE a.ActionItemID = i.ActionItemID
        AND ($1 = 0 OR i.ActionItemID = $1) AND ($2 = 0 OR i.EntityID = $2) AND ($3 = 0 OR a.ActionTypeID = $3)
        AND i.ActionItemDate BETWEEN $4 AND $5 RETURNING 1)
    SELECT count(*)::int FROM d;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECOrderClass_GetByID(orderclassid bigint)
RETURNS TABLE ("OrderClass" varchar) LANGUAGE sql AS $$
    SELECT c.OrderClass FROM dbo.tbOrderClass c WHERE c.OrderClassID = $1;
$$;

-- The store's trading close on the weekday of day, as a time on that day; with no trading hours
-- that day, the end of the day.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntity_GetTradingTimesByDay(entityid bigint, day timestamp)
RETURNS TABLE ("CloseTime" timestamp) LANGUAGE sql AS $$
    SELECT coalesce((SELECT $2::date + t.CloseTime + CASE WHEN t.CloseTime <= t.OpenTime THEN interval '1 day' ELSE interval '0' END
        FROM dbo.tbEntityTradingTime t WHERE t.EntityID = $1 AND t.DayOfWeek = extract(dow FROM $2)::int LIMIT 1),
        $2::date + interval '1 day');
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntity_GetContact(entityid bigint)
RETURNS TABLE ("FirstName" varchar, "LastName" varchar, "Telephone" varchar, "Fax" varchar, "Contact_Email" varchar) LANGUAGE sql AS $$
    SELECT e.FirstName, e.LastName, e.Telephone, e.Fax, e.Contact_Email FROM dbo.tbEntity e WHERE e.EntityID = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECVendor_GetOrderSettings(vendorid bigint)
RETURNS TABLE ("VendorCode" varchar, "Email" varchar, "SendScheduledOrderNotification" boolean) LANGUAGE sql AS $$
    SELECT v.VendorCode, v.Email, v.SendScheduledOrderNotification FROM dbo.tbVendor v WHERE v.VendorID = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECVendor_GetByVendorCode(vendorcode varchar)
RETURNS TABLE ("VendorID" int, "ReceiveWithShippingNoticeOnly" boolean) LANGUAGE sql AS $$
    SELECT v.VendorID, v.ReceiveWithShippingNoticeOnly FROM dbo.tbVendor v WHERE v.VendorCode = $1;
$$;

-- ---------------------------------------------------------------------------------------------
-- Sales and supply orders
-- ---------------------------------------------------------------------------------------------
CREATE OR REPLACE FUNCTION dbo.qryRENVATECTransactionSalesOrderDetail_GetTotalOrderQty(transactionsalesorderid bigint)
RETURNS TABLE ("TotalQty" numeric) LANGUAGE sql AS $$
    SELECT coalesce(sum(d.Quantity), 0) FROM dbo.tbTransactionSalesOrderDetail d WHERE d.TransactionSalesOrderID = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTransactionSupplyOrder_List(itransaction_num bigint, transactionsalesorderid bigint)
RETURNS TABLE ("iTransaction_num" int, "EntityID" int, "TransactionSalesOrderID" int, "VendorID" int, "sVendor_cd" varchar,
    "sVendor_nm" varchar, "sStatus" varchar, "sYourReference" varchar, "iEntry_dt" timestamp, "iRequired_dt" timestamp,
    "DistributionAuthorised" int, "DistributionGoodsDispatched" int, "ExtendScheduleReceiveDateByHour" int) LANGUAGE sql AS $$
    SELECT o.iTransaction_num, o.EntityID, o.TransactionSalesOrderID, o.VendorID, o.sVendor_cd, o.sVendor_nm, o.sStatus, o.sYourReference,
        o.iEntry_dt, o.iRequired_dt, o.DistributionAuthorised, o.DistributionGoodsDispatched, o.ExtendScheduleReceiveDateByHour
    FROM dbo.tbTransactionSupplyOrder o WHERE o.iTransaction_num = $1 OR o.TransactionSalesOrderID = $2 ORDER BY o.iTransaction_num;
$$;

-- The order of a PO number as the vendor quotes it (text).
CREATE OR REPLACE FUNCTION dbo.qryRENVATECTransactionSupplyOrder_ListAllByiTransaction_num(itransaction_num varchar)
RETURNS TABLE ("iTransaction_num" int, "EntityID" int, "iEntry_dt" timestamp, "sStatus" varchar) LANGUAGE sql AS $$
    SELECT o.iTransaction_num, o.EntityID, o.iEntry_dt, o.sStatus FROM dbo.tbTransactionSupplyOrder o WHERE o.iTransaction_num::text = trim($1);
$$;

-- One supply order (authorised, Open) for each vendor of the sales order that has none yet, with
-- that vendor's lines; gives the new order numbers.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECTransactionSupplyOrder_CreateFromSalesOrder(entityid bigint, transactionsalesorderid bigint,
    requireddate timestamp, createdby varchar)
RETURNS TABLE ("iTransaction_num" int) LANGUAGE sql AS $$
    WITH v AS (SELECT DISTINCT d.VendorID FROM dbo.tbTransactionSalesOrderDetail d WHERE d.TransactionSalesOrderID = $2 AND d.Quantity <> 0
        AND NOT EXISTS (SELECT 1 FROM dbo.tbTransactionSupplyOrder s WHERE s.TransactionSalesOrderID = $2 AND s.VendorID = d.VendorID)),
    o AS (INSERT INTO dbo.tbTransactionSupplyOrder (EntityID, TransactionSalesOrderID, VendorID, sVendor_cd, sVendor_nm, sStatus, iEntry_dt,
        iRequired_dt, CreatedBy, DistributionAuthorised) SELECT $1, $2, v.VendorID, vn.VendorCode, vn.VendorName, 'Open', now(), $3, $4, 1
        FROM v LEFT JOIN dbo.tbVendor vn ON vn.VendorID = v.VendorID RETURNING iTransaction_num, VendorID),
    l AS (INSERT INTO dbo.tbTransactionSupplyOrderDetail (iTransaction_num, ItemID, Quantity, UnitCost)
        SELECT o.iTransaction_num, d.ItemID, d.Quantity, d.UnitCost FROM o JOIN dbo.tbTransactionSalesOrderDetail d
        ON d.TransactionSalesOrderID = $2 AND d.VendorID = o.VendorID AND d.Quantity <> 0 RETURNING 1)
    SELECT o.iTransaction_num FROM o ORDER BY 1;
$$;

-- Receives an open order: status Received; with updateinventory its lines go on hand at the store
-- and into the receive log.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECInventory_ReceiveSupplyOrder(itransaction_num bigint, receivedate timestamp, username varchar,
    revenuecenter varchar, updateinventory boolean)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    WITH o AS (UPDATE dbo.tbTransactionSupplyOrder SET sStatus = 'Received', iReceived_dt = $2, ReceivedBy = $3, RevenueCenter = $4
        WHERE iTransaction_num = $1 AND sStatus = 'Open' RETURNING iTransaction_num, EntityID, VendorID),
    l AS (SELECT o.EntityID, o.VendorID, d.ItemID, sum(d.Quantity) AS Qty, max(d.UnitCost) AS Cost FROM o
        JOIN dbo.tbTransactionSupplyOrderDetail d ON d.iTransaction_num = o.iTransaction_num WHERE $5 GROUP BY o.EntityID, o.VendorID, d.ItemID),
    u AS (UPDATE dbo.tbEntityItem ei SET OnHandQty = ei.OnHandQty + l.Qty FROM l WHERE ei.EntityID = l.EntityID AND ei.ItemID = l.ItemID RETURNING ei.ItemID),
    n AS (INSERT INTO dbo.tbEntityItem (EntityID, ItemID, OnHandQty) SELECT l.EntityID, l.ItemID, l.Qty FROM l
        WHERE NOT EXISTS (SELECT 1 FROM dbo.tbEntityItem ei WHERE ei.EntityID = l.EntityID AND ei.ItemID = l.ItemID) RETURNING 1),
    r AS (INSERT INTO dbo.tbTransactionReceiveLog (VendorID, EntityID, ItemID, ReceivedDate, InventoryUnitCost, InventoryAmt)
        SELECT l.VendorID, l.EntityID, l.ItemID, $2, l.Cost, l.Qty * l.Cost FROM l RETURNING 1)
    SELECT count(*)::int FROM o;
$$;

-- The quantity on order of each store item: its lines on open supply orders (entityid 0: every store).
CREATE OR REPLACE FUNCTION dbo.qryRENVATECItemQty_UpdateFromSupplyOrderDetail(entityid bigint)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    WITH u AS (UPDATE dbo.tbEntityItem ei SET OnOrderQty = coalesce((SELECT sum(d.Quantity) FROM dbo.tbTransactionSupplyOrder o
        JOIN dbo.tbTransactionSupplyOrderDetail d ON d.iTransaction_num = o.iTransaction_num
        WHERE o.sStatus = 'Open' AND o.EntityID = ei.EntityID AND d.ItemID = ei.ItemID), 0)
        WHERE $1 = 0 OR ei.EntityID = $1 RETURNING 1)
    SELECT count(*)::int FROM u;
$$;

-- ---------------------------------------------------------------------------------------------
-- Transfers
-- ---------------------------------------------------------------------------------------------
-- The transfers of a status; 'Sent,Requested' (any list) gives those awaiting the other store.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECTransactionTransfer_ListByStatus(statuses varchar)
RETURNS TABLE ("TransactionTransferID" int, "TransferFromEntityID" int, "TransferToEntityID" int, "TransferStatus" varchar,
    "TransferDate" timestamp, "CreateDate" timestamp, "NotifyDate" timestamp, "FromStore" varchar, "ToStore" varchar) LANGUAGE sql AS $$
    SELECT t.TransactionTransferID, t.TransferFromEntityID, t.TransferToEntityID, t.TransferStatus, t.TransferDate, t.CreateDate, t.NotifyDate,
        f.Entity, o.Entity
    FROM dbo.tbTransactionTransfer t LEFT JOIN dbo.tbEntity f ON f.EntityID = t.TransferFromEntityID
    LEFT JOIN dbo.tbEntity o ON o.EntityID = t.TransferToEntityID
    WHERE t.TransferStatus = ANY (string_to_array($1, ',')) ORDER BY t.TransactionTransferID;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTransactionTransfer_Update(transactiontransferid bigint, transferstatus varchar, notifydate timestamp)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbTransactionTransfer SET TransferStatus = $2, NotifyDate = $3 WHERE TransactionTransferID = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECTransactionTransfer_Delete(transactiontransferid bigint)
RETURNS void LANGUAGE sql AS $$
    DELETE FROM dbo.tbTransactionTransferDetail WHERE TransactionTransferID = $1;
    DELETE FROM dbo.tbTransactionTransfer WHERE TransactionTransferID = $1;
$$;

-- Completes a transfer of the entity (0: any) that is in one of fromstatuses: Received puts its lines on
-- hand at the receiving store, Cancelled of a Sent transfer back at the sending store.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECTransactionTransfer_Complete(transactiontransferid bigint, entityid bigint, fromstatuses varchar,
    tostatus varchar, completeddate timestamp, completedby varchar)
RETURNS TABLE ("RowCount" int) LANGUAGE sql AS $$
    WITH t AS (SELECT * FROM dbo.tbTransactionTransfer WHERE TransactionTransferID = $1 AND ($2 = 0 OR $2 IN (TransferFromEntityID, TransferToEntityID))
        AND TransferStatus = ANY (string_to_array($3, ','))),
    u AS (UPDATE dbo.tbTransactionTransfer x SET TransferStatus = $4, CompletedDate = $5, CompletedBy = $6 FROM t
        WHERE x.TransactionTransferID = t.TransactionTransferID RETURNING t.TransferStatus AS OldStatus, t.TransferFromEntityID, t.TransferToEntityID),
    q AS (SELECT CASE WHEN $4 = 'Received' THEN u.TransferToEntityID ELSE u.TransferFromEntityID END AS EntityID, d.ItemID, sum(d.Quantity) AS Qty
        FROM u JOIN dbo.tbTransactionTransferDetail d ON d.TransactionTransferID = $1
        WHERE $4 = 'Received' OR u.OldStatus = 'Sent' GROUP BY 1, 2),
    s AS (UPDATE dbo.tbEntityItem ei SET OnHandQty = ei.OnHandQty + q.Qty FROM q WHERE ei.EntityID = q.EntityID AND ei.ItemID = q.ItemID RETURNING 1),
    n AS (INSERT INTO dbo.tbEntityItem (EntityID, ItemID, OnHandQty) SELECT q.EntityID, q.ItemID, q.Qty FROM q
        WHERE NOT EXISTS (SELECT 1 FROM dbo.tbEntityItem ei WHERE ei.EntityID = q.EntityID AND ei.ItemID = q.ItemID) RETURNING 1)
    SELECT count(*)::int FROM u;
$$;

-- ---------------------------------------------------------------------------------------------
-- The vendor's EDI files (TaskSyscoOrderAck); called as EXEC text, so the arguments come as text.
-- ---------------------------------------------------------------------------------------------
CREATE OR REPLACE FUNCTION dbo.qryRENVATECVendor_GetByElecInterfacePath(elecinterfacepath varchar)
RETURNS TABLE ("VendorID" int, "VendorName" varchar) LANGUAGE sql AS $$
    SELECT v.VendorID, v.VendorName FROM dbo.tbVendor v WHERE v.ElecInterfacePath = $1 ORDER BY v.VendorID;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECEntity_ListByRoutingCode(routingcode varchar)
RETURNS TABLE ("EntityID" int, "Entity" varchar) LANGUAGE sql AS $$
    SELECT e.EntityID, e.Entity FROM dbo.tbEntity e WHERE e.RoutingCode = $1 ORDER BY e.EntityID;
$$;

-- The vendor's item whose code starts with vendorcode, at a store of the routing code.
CREATE OR REPLACE FUNCTION dbo.qryRENVATECVendorEntityItem_GetByVendorIDVendorCodeStartsWith(vendorid int, vendorcode varchar, routingcode varchar)
RETURNS TABLE ("ItemID" int, "VendorCode" varchar, "PurchasePrice" numeric) LANGUAGE sql AS $$
    SELECT v.ItemID, v.VendorCode, v.PurchasePrice FROM dbo.tbVendorEntityItem v JOIN dbo.tbEntity e ON e.EntityID = v.EntityID
    WHERE v.VendorID = $1 AND v.VendorCode LIKE $2 || '%' AND e.RoutingCode = $3 ORDER BY v.VendorEntityItemID;
$$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATECVendorEntityItem_UpdatePriceByVendorIDItemIDRoutingCode(vendorid int, itemid int,
    routingcode varchar, price numeric)
RETURNS void LANGUAGE sql AS $$
    UPDATE dbo.tbVendorEntityItem v SET PurchasePrice = $4 FROM dbo.tbEntity e
    WHERE e.EntityID = v.EntityID AND v.VendorID = $1 AND v.ItemID = $2 AND e.RoutingCode = $3;
$$;
