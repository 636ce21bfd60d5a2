-- Stands in for the SQL Server database: PostgreSQL dialect, loaded first into a fresh
-- database by stubs/SqlServer/start. The group files (g1-*.sql, g2-*.sql, ...) follow in name order.
-- Here: the schemas, and the T-SQL helper functions that the code's SQL text names.
--
-- How the stand-in calls a procedure [schema].[Proc] @A = .., @B = ..:
--   SELECT * FROM schema.proc(a => '..', b => '..') with each value as an untyped literal, so
--   PostgreSQL converts it to the parameter's declared type. Declare parameters unquoted, named
--   as the caller's SqlParameters without '@', each with DEFAULT NULL; a parameter the function
--   doesn't declare is an error, except output ones, which are then left out.
--   One result set: RETURNS TABLE / SETOF. Several: RETURNS SETOF refcursor (opened in order).
--   An output parameter @X takes column x of the last row of the first result set.
--   A table-valued parameter arrives as jsonb: [{"c0": .., "c1": ..}, ...], keys by column position.

CREATE SCHEMA IF NOT EXISTS dbo;
CREATE SCHEMA IF NOT EXISTS prk;
CREATE SCHEMA IF NOT EXISTS val;
CREATE SCHEMA IF NOT EXISTS syst;
CREATE SCHEMA IF NOT EXISTS htl;
CREATE SCHEMA IF NOT EXISTS icd;
CREATE SCHEMA IF NOT EXISTS res;
CREATE SCHEMA IF NOT EXISTS rpt;
CREATE SCHEMA IF NOT EXISTS vp;
CREATE SCHEMA IF NOT EXISTS ov;
CREATE SCHEMA IF NOT EXISTS sys;

-- getdate(): the local date and time, as a timestamp without time zone.
CREATE OR REPLACE FUNCTION public.getdate() RETURNS timestamp
    LANGUAGE sql STABLE AS $$ SELECT localtimestamp::timestamp $$;
CREATE OR REPLACE FUNCTION dbo.getdate() RETURNS timestamp
    LANGUAGE sql STABLE AS $$ SELECT localtimestamp::timestamp $$;

-- The offset in hours that dbo.fn_GetDateTimeOffSetHours adds (0 unless a test changes it).
CREATE TABLE IF NOT EXISTS dbo.standin_settings (name text PRIMARY KEY, value text);
INSERT INTO dbo.standin_settings VALUES ('DateTimeOffSetHours', '0') ON CONFLICT DO NOTHING;

-- dbo.fn_GetDateTimeOffSetHours(date): the date shifted by the offset-hours setting.
CREATE OR REPLACE FUNCTION dbo.fn_GetDateTimeOffSetHours(d timestamp) RETURNS timestamp
    LANGUAGE sql STABLE AS $$
    SELECT d + make_interval(hours => coalesce((SELECT value::int FROM dbo.standin_settings
                                               WHERE name = 'DateTimeOffSetHours'), 0))
$$;

-- What SqlCommandBuilder.DeriveParameters asks for: one row per parameter of a function
-- (@RETURN_VALUE first), in SqlClient's terms (MANAGED_DATA_TYPE is the SqlDbType number).
CREATE OR REPLACE FUNCTION sys.sp_procedure_params_100_managed(
    procedure_name text, group_number int DEFAULT NULL, procedure_schema text DEFAULT NULL)
RETURNS TABLE(PARAMETER_NAME text, PARAMETER_TYPE smallint, MANAGED_DATA_TYPE smallint,
              CHARACTER_MAXIMUM_LENGTH int, NUMERIC_PRECISION smallint, NUMERIC_SCALE smallint,
              TYPE_CATALOG_NAME text, TYPE_SCHEMA_NAME text, TYPE_NAME text,
              XML_CATALOGNAME text, XML_SCHEMANAME text, XML_SCHEMACOLLECTIONNAME text)
LANGUAGE sql STABLE AS $$
    SELECT '@RETURN_VALUE', 4::smallint, 8::smallint, NULL::int, 10::smallint, 0::smallint,
           NULL, NULL, NULL, NULL, NULL, NULL
    WHERE EXISTS (SELECT 1 FROM information_schema.routines r
                  WHERE r.routine_schema = lower(coalesce(procedure_schema, 'dbo'))
                    AND r.routine_name = lower(procedure_name))
    UNION ALL
    SELECT * FROM (
        SELECT '@' || p.parameter_name, 1::smallint,
               (CASE p.data_type WHEN 'bigint' THEN 0 WHEN 'boolean' THEN 2 WHEN 'numeric' THEN 5
                    WHEN 'double precision' THEN 6 WHEN 'integer' THEN 8 WHEN 'real' THEN 13
                    WHEN 'uuid' THEN 14 WHEN 'smallint' THEN 16 WHEN 'bytea' THEN 21 WHEN 'date' THEN 31
                    WHEN 'time without time zone' THEN 32 WHEN 'timestamp without time zone' THEN 4
                    WHEN 'timestamp with time zone' THEN 34 ELSE 12 END)::smallint,
               (CASE WHEN p.data_type IN ('text', 'character varying', 'character', 'jsonb', 'json', 'bytea')
                     THEN 0 END)::int,
               (CASE p.data_type WHEN 'numeric' THEN 38 END)::smallint,
               (CASE p.data_type WHEN 'numeric' THEN 6 END)::smallint,
               NULL, NULL, NULL, NULL, NULL, NULL
        FROM information_schema.routines r
        JOIN information_schema.parameters p USING (specific_schema, specific_name)
        WHERE r.routine_schema = lower(coalesce(procedure_schema, 'dbo'))
          AND r.routine_name = lower(procedure_name) AND p.parameter_mode IN ('IN', 'INOUT')
        ORDER BY p.ordinal_position) params
$$;
