-- ============================================================================================
-- Brinofen.Common: purge settings of the aggregate tables (NHibernate entity TablePurgeInfo),
-- the aggregation purge procedures, the database version record DbInstaller reads, and the
-- tbEntity column DataHelper probes for the character type.
-- ============================================================================================
CREATE TABLE IF NOT EXISTS dbo.tbTablePurgeInfo (
    TablePurgeInfoId bigserial PRIMARY KEY,
    Section varchar(50) NOT NULL,
    TableName varchar(128) NOT NULL,
    PurgeTableName varchar(128),
    WeeksToRetain int NOT NULL DEFAULT 0,
    MonthsToRetain int NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS dbo.tbDatabaseVersion (
    DatabaseName varchar(128) NOT NULL,
    Version varchar(50) NOT NULL,
    InstalledDate timestamp NOT NULL DEFAULT now(),
    PRIMARY KEY (DatabaseName, Version)
);

CREATE TABLE IF NOT EXISTS dbo.tbEntity (EntityID serial PRIMARY KEY);
ALTER TABLE dbo.tbEntity ADD COLUMN IF NOT EXISTS Entity varchar(100);

-- On SQL Server the aggregate tables are partitioned by AggregateDate and old partitions are
-- switched out into the purge table and truncated. PostgreSQL's tables here are not
-- partitioned, so the schemes have nothing to rebuild and a purge deletes the old rows.
CREATE OR REPLACE FUNCTION dbo.qryRENVATEC_Forecasting_UpdateAggregationPartitionScheme()
RETURNS void LANGUAGE sql AS $$ SELECT $$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATEC_Reporting_UpdateMonthlyAggregationPartitionScheme()
RETURNS void LANGUAGE sql AS $$ SELECT $$;

CREATE OR REPLACE FUNCTION dbo.qryRENVATEC_PurgeAggregateRows(tablename varchar, purgetablename varchar, cutoff timestamp)
RETURNS void LANGUAGE plpgsql AS $$
BEGIN
    EXECUTE format('DELETE FROM dbo.%I WHERE AggregateDate < $1', lower(tablename)) USING cutoff;
    IF purgetablename IS NOT NULL THEN
        EXECUTE format('TRUNCATE dbo.%I', lower(purgetablename));
    END IF;
END $$;

-- Keeps the weeks to retain, counted back from the start of this week (Monday).
CREATE OR REPLACE FUNCTION dbo.qryRENVATEC_Forecasting_PurgeAggregateTable(tablename varchar, purgetablename varchar, weekstoretain int)
RETURNS void LANGUAGE sql AS $$
    SELECT dbo.qryRENVATEC_PurgeAggregateRows($1, $2, date_trunc('week', now())::timestamp - make_interval(weeks => $3));
$$;

-- Keeps the months to retain, counted back from the start of this month.
CREATE OR REPLACE FUNCTION dbo.qryRENVATEC_Reporting_PurgeMonthlyAggregateTable(tablename varchar, purgetablename varchar, monthstoretain int)
RETURNS void LANGUAGE sql AS $$
    SELECT dbo.qryRENVATEC_PurgeAggregateRows($1, $2, date_trunc('month', now())::timestamp - make_interval(months => $3));
$$;
