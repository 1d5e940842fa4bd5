-- The product's database on PostgreSQL, served to the code by the SQL Server stand-in
-- (stubs/SqlServer). Run on the database named in the connection string (Initial Catalog):
--   psql -v ON_ERROR_STOP=1 -d RENVATEC -f Database/Create.sql
-- Safe to run again.
SET client_min_messages = warning;

-- Schema dbo first on the search path, so that dbo.tbX and tbX name the same table.
CREATE SCHEMA IF NOT EXISTS dbo;
DO $$ BEGIN
    EXECUTE format('ALTER DATABASE %I SET search_path = dbo, public', current_database());
END $$;
SET search_path = dbo, public;

-- T-SQL built-ins that statements and procedures call and PostgreSQL lacks.
CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp LANGUAGE sql STABLE AS $$ SELECT localtimestamp $$;
CREATE OR REPLACE FUNCTION getutcdate() RETURNS timestamp LANGUAGE sql STABLE AS $$ SELECT now() AT TIME ZONE 'UTC' $$;
CREATE OR REPLACE FUNCTION newid() RETURNS uuid LANGUAGE sql VOLATILE AS $$ SELECT gen_random_uuid() $$;
-- LEN ignores trailing blanks.
CREATE OR REPLACE FUNCTION len(s text) RETURNS integer LANGUAGE sql IMMUTABLE AS $$ SELECT length(rtrim(s, ' ')) $$;

-- The date part names and abbreviations of DATEADD / DATEDIFF / DATEPART, as one unit name.
CREATE OR REPLACE FUNCTION tsql_datepart_unit(part text) RETURNS text LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE lower(part)
        WHEN 'year' THEN 'year' WHEN 'yy' THEN 'year' WHEN 'yyyy' THEN 'year'
        WHEN 'quarter' THEN 'quarter' WHEN 'qq' THEN 'quarter' WHEN 'q' THEN 'quarter'
        WHEN 'month' THEN 'month' WHEN 'mm' THEN 'month' WHEN 'm' THEN 'month'
        WHEN 'dayofyear' THEN 'doy' WHEN 'dy' THEN 'doy' WHEN 'y' THEN 'doy'
        WHEN 'day' THEN 'day' WHEN 'dd' THEN 'day' WHEN 'd' THEN 'day'
        WHEN 'week' THEN 'week' WHEN 'wk' THEN 'week' WHEN 'ww' THEN 'week'
        WHEN 'weekday' THEN 'weekday' WHEN 'dw' THEN 'weekday'
        WHEN 'hour' THEN 'hour' WHEN 'hh' THEN 'hour'
        WHEN 'minute' THEN 'minute' WHEN 'mi' THEN 'minute' WHEN 'n' THEN 'minute'
        WHEN 'second' THEN 'second' WHEN 'ss' THEN 'second' WHEN 's' THEN 'second'
        WHEN 'millisecond' THEN 'millisecond' WHEN 'ms' THEN 'millisecond'
    END
$$;

CREATE OR REPLACE FUNCTION dateadd(part text, n integer, d timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$
    SELECT d + CASE tsql_datepart_unit(part)
        WHEN 'quarter' THEN make_interval(months => 3 * n)
        WHEN 'doy' THEN make_interval(days => n)
        WHEN 'weekday' THEN make_interval(days => n)
        WHEN 'millisecond' THEN n * interval '1 millisecond'
        ELSE n * ('1 ' || tsql_datepart_unit(part))::interval
    END
$$;

-- DATEDIFF counts the boundaries of the part crossed between a and b (weeks start on Sunday).
CREATE OR REPLACE FUNCTION datediff(part text, a timestamp, b timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
    SELECT (CASE tsql_datepart_unit(part)
        WHEN 'year' THEN extract(year FROM b) - extract(year FROM a)
        WHEN 'quarter' THEN (extract(year FROM b) - extract(year FROM a)) * 4 + extract(quarter FROM b) - extract(quarter FROM a)
        WHEN 'month' THEN (extract(year FROM b) - extract(year FROM a)) * 12 + extract(month FROM b) - extract(month FROM a)
        WHEN 'week' THEN ((b::date - extract(dow FROM b)::int) - (a::date - extract(dow FROM a)::int)) / 7
        WHEN 'hour' THEN extract(epoch FROM date_trunc('hour', b) - date_trunc('hour', a)) / 3600
        WHEN 'minute' THEN extract(epoch FROM date_trunc('minute', b) - date_trunc('minute', a)) / 60
        WHEN 'second' THEN extract(epoch FROM date_trunc('second', b) - date_trunc('second', a))
        WHEN 'millisecond' THEN extract(epoch FROM date_trunc('milliseconds', b) - date_trunc('milliseconds', a)) * 1000
        ELSE b::date - a::date
    END)::integer
$$;

CREATE OR REPLACE FUNCTION datepart(part text, d timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
    SELECT CASE tsql_datepart_unit(part)
        WHEN 'weekday' THEN extract(dow FROM d)::integer + 1
        WHEN 'week' THEN ((extract(doy FROM d)::integer + extract(dow FROM date_trunc('year', d))::integer - 1) / 7) + 1
        WHEN 'millisecond' THEN (extract(milliseconds FROM d)::integer % 1000)
        ELSE date_part(tsql_datepart_unit(part), d)::integer
    END
$$;

-- The stand-in gives a result column the spelling the statement used (PostgreSQL folds names to
-- lower case). For "SELECT * FROM tbX", as SqlBulkCopy sends, it looks at the DDL text kept here.
CREATE TABLE IF NOT EXISTS tds_ddl (sql text NOT NULL);
CREATE OR REPLACE FUNCTION tds_keep_ddl() RETURNS event_trigger LANGUAGE plpgsql AS $$
BEGIN
    INSERT INTO dbo.tds_ddl SELECT current_query() WHERE NOT EXISTS (SELECT 1 FROM dbo.tds_ddl WHERE sql = current_query());
END $$;
DROP EVENT TRIGGER IF EXISTS tds_keep_ddl;
CREATE EVENT TRIGGER tds_keep_ddl ON ddl_command_end WHEN TAG IN ('CREATE TABLE', 'ALTER TABLE', 'CREATE VIEW')
    EXECUTE FUNCTION dbo.tds_keep_ddl();

-- SQL Server's catalog as far as SqlClient reads it for GetSchema (NHibernate asks for the
-- reserved words and data types when it builds a session factory): no CLR or table types here.
CREATE SCHEMA IF NOT EXISTS sys;
CREATE TABLE IF NOT EXISTS sys.assemblies (name varchar(128), assembly_id int);
CREATE TABLE IF NOT EXISTS sys.assembly_types (assembly_class varchar(128), assembly_id int, is_nullable int, is_fixed_length int, max_length smallint);
CREATE TABLE IF NOT EXISTS sys.types (name varchar(128), is_nullable int, max_length smallint, is_table_type int);
CREATE OR REPLACE FUNCTION dbo.assemblyproperty(name varchar, property varchar) RETURNS text LANGUAGE sql AS $$ SELECT NULL::text $$;

-- Tables and procedures of the product follow.
