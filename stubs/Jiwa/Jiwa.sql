-- Stand-in for the Jiwa accounting database that TaskJiwaSales (RenletecConnectionString) and
-- TaskJiwaInventory (JirehConnectionString) reach: debtors, the sales the tasks send, the
-- supplier's product list, and the usp_..._Mx procedures the tasks call, as PostgreSQL functions
-- for the SQL Server stand-in. A procedure's return status is its "RETURN_VALUE" column (0: done,
-- 1: no such debtor); an OUTPUT parameter is the column of its name. Run by create.sh.
CREATE TABLE IF NOT EXISTS dbo.Debtors (
    DebtorID varchar(20) PRIMARY KEY,
    StoreNo varchar(20) NOT NULL UNIQUE
);

CREATE TABLE IF NOT EXISTS dbo.DailySales (
    DebtorID varchar(20) REFERENCES dbo.Debtors, DailyDate date, Actual numeric(18, 2),
    PRIMARY KEY (DebtorID, DailyDate)
);

CREATE TABLE IF NOT EXISTS dbo.WeeklySales (
    DebtorID varchar(20) REFERENCES dbo.Debtors, CategoryNo int, WeekendDate date, NetSales numeric(18, 2),
    PRIMARY KEY (DebtorID, CategoryNo, WeekendDate)
);

CREATE TABLE IF NOT EXISTS dbo.WebTrans (
    DebtorID varchar(20) REFERENCES dbo.Debtors, WeekendDate date, Num int, NetSales numeric(18, 2),
    GST numeric(18, 2), GrossSales numeric(18, 2), ServiceSpeed float8,
    PRIMARY KEY (DebtorID, WeekendDate)
);

CREATE TABLE IF NOT EXISTS dbo.Products (
    PartNo varchar(50) PRIMARY KEY, PartDescription varchar(255), PurchaseUnit varchar(50),
    PurchaseUnitPriceExGST numeric(18, 4), TaxCode int, Category varchar(10)
);

CREATE OR REPLACE FUNCTION dbo.usp_Mx_GetDebtorFromStoreNo(storeno varchar, OUT "DebtorID" varchar) LANGUAGE sql AS $$
    SELECT d.DebtorID FROM dbo.Debtors d WHERE d.StoreNo = $1;
$$;

CREATE OR REPLACE FUNCTION dbo.usp_GetDaily_Mx(debtorid varchar, dailydate date)
RETURNS TABLE ("DebtorID" varchar, "DailyDate" date, "Actual" numeric) LANGUAGE sql AS $$
    SELECT s.DebtorID, s.DailyDate, s.Actual FROM dbo.DailySales s WHERE s.DebtorID = $1 AND s.DailyDate = $2;
$$;

-- Adds the day's sales, or replaces them when the day is sent again.
CREATE OR REPLACE FUNCTION dbo.usp_AddToDaily_Mx(debtorid varchar, dailydate date, netsales numeric, OUT "RETURN_VALUE" int) LANGUAGE sql AS $$
    INSERT INTO dbo.DailySales SELECT $1, $2, $3 WHERE EXISTS (SELECT 1 FROM dbo.Debtors d WHERE d.DebtorID = $1)
    ON CONFLICT (DebtorID, DailyDate) DO UPDATE SET Actual = excluded.Actual;
    SELECT CASE WHEN EXISTS (SELECT 1 FROM dbo.Debtors d WHERE d.DebtorID = $1) THEN 0 ELSE 1 END;
$$;

CREATE OR REPLACE FUNCTION dbo.usp_AddToWeekly_Mx(debtorid varchar, categoryno int, weekenddate date, weektotalnetsales numeric,
    OUT "RETURN_VALUE" int) LANGUAGE sql AS $$
    INSERT INTO dbo.WeeklySales SELECT $1, $2, $3, $4 WHERE EXISTS (SELECT 1 FROM dbo.Debtors d WHERE d.DebtorID = $1)
    ON CONFLICT (DebtorID, CategoryNo, WeekendDate) DO UPDATE SET NetSales = excluded.NetSales;
    SELECT CASE WHEN EXISTS (SELECT 1 FROM dbo.Debtors d WHERE d.DebtorID = $1) THEN 0 ELSE 1 END;
$$;

CREATE OR REPLACE FUNCTION dbo.usp_AddToWebTrans_Mx(debtorid varchar, weekenddate date, num int, weektotalnetsales numeric,
    gst numeric, grosssales numeric, servicespeed float8, OUT "RETURN_VALUE" int) LANGUAGE sql AS $$
    INSERT INTO dbo.WebTrans SELECT $1, $2, $3, $4, $5, $6, $7 WHERE EXISTS (SELECT 1 FROM dbo.Debtors d WHERE d.DebtorID = $1)
    ON CONFLICT (DebtorID, WeekendDate) DO UPDATE SET Num = excluded.Num, NetSales = excluded.NetSales, GST = excluded.GST,
        GrossSales = excluded.GrossSales, ServiceSpeed = excluded.ServiceSpeed;
    SELECT CASE WHEN EXISTS (SELECT 1 FROM dbo.Debtors d WHERE d.DebtorID = $1) THEN 0 ELSE 1 END;
$$;

CREATE OR REPLACE FUNCTION dbo.usp_ProductList_Mx()
RETURNS TABLE ("PartNo" varchar, "PartDescription" varchar, "PurchaseUnit" varchar, "PurchaseUnitPriceExGST" numeric,
    "TaxCode" int, "Category" varchar) LANGUAGE sql AS $$
    SELECT p.PartNo, p.PartDescription, p.PurchaseUnit, p.PurchaseUnitPriceExGST, p.TaxCode, p.Category
    FROM dbo.Products p ORDER BY p.PartNo;
$$;
