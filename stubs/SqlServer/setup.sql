-- Stand-in for SQL Server: the T-SQL built-ins, system views and types that the translated
-- statements use, created in template1 so that every database (each SQL Server database is one
-- PostgreSQL database) has them. The listener connects with search_path dbo, public.
CREATE SCHEMA dbo;
CREATE SCHEMA sys;
CREATE DOMAIN public.tsql_tinyint AS smallint;
CREATE OPERATOR public.+ (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
-- bit is boolean: compared with and assigned from 0/1 as T-SQL does.
UPDATE pg_catalog.pg_cast SET castcontext = 'a' WHERE castsource = 'integer'::regtype AND casttarget = 'boolean'::regtype;
CREATE FUNCTION public.tsql_bool_eq(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 = ($2 <> 0)';
CREATE FUNCTION public.tsql_bool_ne(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 <> ($2 <> 0)';
CREATE FUNCTION public.tsql_int_eq(integer, boolean) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $2 = ($1 <> 0)';
CREATE FUNCTION public.tsql_int_ne(integer, boolean) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $2 <> ($1 <> 0)';
CREATE OPERATOR public.= (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = tsql_bool_eq, COMMUTATOR = =);
CREATE OPERATOR public.<> (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = tsql_bool_ne, COMMUTATOR = <>);
CREATE OPERATOR public.= (LEFTARG = integer, RIGHTARG = boolean, FUNCTION = tsql_int_eq, COMMUTATOR = =);
CREATE OPERATOR public.<> (LEFTARG = integer, RIGHTARG = boolean, FUNCTION = tsql_int_ne, COMMUTATOR = <>);
-- Text columns compare as SQL Server's default collation does: without regard to case.
CREATE COLLATION public.tsql_ci (provider = icu, locale = 'und-u-ks-level2', deterministic = false);
-- datetime plus or minus a number of days.
CREATE FUNCTION public.tsql_add_days(timestamp, double precision) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$SELECT $1 + $2 * interval '1 day'$$;
CREATE FUNCTION public.tsql_sub_days(timestamp, double precision) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$SELECT $1 - $2 * interval '1 day'$$;
CREATE OPERATOR public.+ (LEFTARG = timestamp, RIGHTARG = double precision, FUNCTION = tsql_add_days);
CREATE OPERATOR public.- (LEFTARG = timestamp, RIGHTARG = double precision, FUNCTION = tsql_sub_days);
-- SUM keeps its argument's type as in T-SQL (SUM of int is int), where PostgreSQL widens it.
CREATE AGGREGATE public.tsql_sum(integer) (SFUNC = int4pl, STYPE = integer);
CREATE AGGREGATE public.tsql_sum(bigint) (SFUNC = int8pl, STYPE = bigint);
CREATE FUNCTION public.tsql_sum_int2(integer, smallint) RETURNS integer LANGUAGE sql IMMUTABLE AS
  'SELECT CASE WHEN $2 IS NULL THEN $1 ELSE coalesce($1, 0) + $2 END';
CREATE AGGREGATE public.tsql_sum(smallint) (SFUNC = tsql_sum_int2, STYPE = integer);
CREATE AGGREGATE public.tsql_sum(numeric) (SFUNC = numeric_add, STYPE = numeric);
CREATE AGGREGATE public.tsql_sum(double precision) (SFUNC = float8pl, STYPE = double precision);
CREATE AGGREGATE public.tsql_sum(real) (SFUNC = float4pl, STYPE = real);
-- Stored procedures and views are kept as their T-SQL text.
CREATE TABLE public.tsql_procedures (id serial PRIMARY KEY, name text NOT NULL UNIQUE, definition text NOT NULL);
CREATE TABLE public.tsql_views (name text PRIMARY KEY, definition text NOT NULL);

CREATE FUNCTION public.getdate() RETURNS timestamp LANGUAGE sql VOLATILE AS 'SELECT localtimestamp';
CREATE FUNCTION public.getutcdate() RETURNS timestamp LANGUAGE sql VOLATILE AS $$SELECT now() AT TIME ZONE 'UTC'$$;
CREATE FUNCTION public.sysdatetime() RETURNS timestamp LANGUAGE sql VOLATILE AS 'SELECT localtimestamp';
CREATE FUNCTION public.newid() RETURNS uuid LANGUAGE sql VOLATILE AS 'SELECT gen_random_uuid()';
CREATE FUNCTION public.scope_identity() RETURNS numeric LANGUAGE plpgsql VOLATILE AS
  $$BEGIN RETURN lastval(); EXCEPTION WHEN object_not_in_prerequisite_state THEN RETURN NULL; END$$;
CREATE FUNCTION public.len(text) RETURNS int LANGUAGE sql IMMUTABLE AS $$SELECT length(rtrim($1, ' '))$$;
CREATE FUNCTION public.datalength(text) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT octet_length($1) * 2';
CREATE FUNCTION public.charindex(text, text, int DEFAULT 1) RETURNS int LANGUAGE sql IMMUTABLE AS
  $$SELECT CASE WHEN $1 = '' THEN 0 WHEN strpos(lower(substr($2, greatest($3, 1))) COLLATE "C", lower($1)) = 0 THEN 0 ELSE strpos(lower(substr($2, greatest($3, 1))) COLLATE "C", lower($1)) + greatest($3, 1) - 1 END$$;
CREATE FUNCTION public.dateadd(text, double precision, timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS
  $$SELECT $3 + $2 * ('1 ' || CASE $1 WHEN 'dd' THEN 'day' WHEN 'd' THEN 'day' WHEN 'mm' THEN 'month' WHEN 'm' THEN 'month'
    WHEN 'yy' THEN 'year' WHEN 'yyyy' THEN 'year' WHEN 'hh' THEN 'hour' WHEN 'mi' THEN 'minute' WHEN 'n' THEN 'minute'
    WHEN 'ss' THEN 'second' WHEN 's' THEN 'second' WHEN 'wk' THEN 'week' WHEN 'ww' THEN 'week' ELSE $1 END)::interval$$;
CREATE FUNCTION public.datediff(text, timestamp, timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS
  $$SELECT CASE WHEN $1 IN ('day', 'dd', 'd') THEN ($3::date - $2::date)
    WHEN $1 IN ('month', 'mm', 'm') THEN ((extract(year FROM $3) - extract(year FROM $2)) * 12 + extract(month FROM $3) - extract(month FROM $2))::int
    WHEN $1 IN ('year', 'yy', 'yyyy') THEN (extract(year FROM $3) - extract(year FROM $2))::int
    WHEN $1 IN ('hour', 'hh') THEN floor(extract(epoch FROM date_trunc('hour', $3) - date_trunc('hour', $2)) / 3600)::int
    WHEN $1 IN ('minute', 'mi', 'n') THEN floor(extract(epoch FROM date_trunc('minute', $3) - date_trunc('minute', $2)) / 60)::int
    ELSE floor(extract(epoch FROM date_trunc('second', $3) - date_trunc('second', $2)))::int END$$;
CREATE FUNCTION public.datepart(text, timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS
  $$SELECT date_part(CASE $1 WHEN 'dd' THEN 'day' WHEN 'd' THEN 'day' WHEN 'mm' THEN 'month' WHEN 'm' THEN 'month'
    WHEN 'yy' THEN 'year' WHEN 'yyyy' THEN 'year' WHEN 'hh' THEN 'hour' WHEN 'mi' THEN 'minute' WHEN 'ss' THEN 'second'
    WHEN 'dw' THEN 'dow' WHEN 'weekday' THEN 'dow' ELSE $1 END, $2)::int$$;
CREATE FUNCTION public.db_name() RETURNS text LANGUAGE sql STABLE AS 'SELECT current_database()::text';
CREATE FUNCTION public.suser_sname() RETURNS text LANGUAGE sql STABLE AS 'SELECT current_user::text';
CREATE FUNCTION public.tsql_name(text) RETURNS text LANGUAGE sql IMMUTABLE AS
  $$SELECT lower(regexp_replace(regexp_replace($1, '^.*[.]', ''), '[][]', '', 'g'))$$;
CREATE FUNCTION public.object_id(text, text DEFAULT NULL) RETURNS int LANGUAGE sql STABLE AS $$
  SELECT coalesce(
    (SELECT c.oid::int FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace
      WHERE n.nspname IN ('dbo', 'public') AND c.relkind IN ('r', 'v', 'S') AND lower(c.relname) = tsql_name($1) LIMIT 1),
    (SELECT -p.id FROM public.tsql_procedures p WHERE lower(p.name) = tsql_name($1)),
    (SELECT k.oid::int FROM pg_constraint k JOIN pg_namespace n ON n.oid = k.connamespace
      WHERE n.nspname IN ('dbo', 'public') AND lower(k.conname) = tsql_name($1) LIMIT 1))$$;

CREATE VIEW dbo.sysobjects AS
  SELECT c.oid::int AS id, c.relname::text AS name, CASE c.relkind WHEN 'v' THEN 'V' ELSE 'U' END::char(2) AS xtype,
    CASE c.relkind WHEN 'v' THEN 'V' ELSE 'U' END::char(2) AS type, 0 AS parent_obj, 1 AS uid
    FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace
    WHERE n.nspname = 'dbo' AND c.relkind IN ('r', 'v')
  UNION ALL SELECT -p.id, p.name, 'P', 'P', 0, 1 FROM public.tsql_procedures p
  UNION ALL SELECT k.oid::int, k.conname::text, CASE k.contype WHEN 'f' THEN 'F' WHEN 'p' THEN 'PK' WHEN 'u' THEN 'UQ' ELSE 'C' END,
    CASE k.contype WHEN 'f' THEN 'F' WHEN 'p' THEN 'PK' WHEN 'u' THEN 'UQ' ELSE 'C' END, k.conrelid::int, 1
    FROM pg_constraint k JOIN pg_namespace n ON n.oid = k.connamespace WHERE n.nspname = 'dbo';
CREATE VIEW sys.objects AS
  SELECT id AS object_id, name, trim(type) AS type, parent_obj AS parent_object_id, 1 AS schema_id FROM dbo.sysobjects;
CREATE VIEW sys.tables AS SELECT object_id, name, type, schema_id FROM sys.objects WHERE type = 'U';
CREATE VIEW sys.views AS SELECT object_id, name, type, schema_id FROM sys.objects WHERE type = 'V';
CREATE VIEW sys.procedures AS SELECT object_id, name, type, schema_id FROM sys.objects WHERE type = 'P';
CREATE VIEW sys.foreign_keys AS SELECT object_id, name, type, parent_object_id, schema_id FROM sys.objects WHERE type = 'F';
CREATE VIEW sys.columns AS
  SELECT a.attrelid::int AS object_id, a.attname::text AS name, a.attnum::int AS column_id
    FROM pg_attribute a JOIN pg_class c ON c.oid = a.attrelid JOIN pg_namespace n ON n.oid = c.relnamespace
    WHERE n.nspname = 'dbo' AND a.attnum > 0 AND NOT a.attisdropped;
CREATE VIEW sys.schemas AS SELECT 1 AS schema_id, 'dbo'::text AS name;
CREATE VIEW dbo.syscolumns AS SELECT object_id AS id, name, column_id AS colid FROM sys.columns;
CREATE VIEW dbo.sysdatabases AS
  SELECT d.datname::text AS name, (d.oid::bigint % 32768)::smallint AS dbid,
    (pg_stat_file('base/' || d.oid || '/PG_VERSION')).modification::timestamp(3) AS crdate
    FROM pg_database d WHERE NOT d.datistemplate AND d.datname <> 'postgres';
CREATE VIEW sys.databases AS SELECT name, dbid::int AS database_id, crdate AS create_date FROM dbo.sysdatabases;
CREATE FUNCTION public.objectproperty(int, text) RETURNS int LANGUAGE sql STABLE AS $$
  SELECT CASE lower($2)
    WHEN 'isusertable' THEN (SELECT count(*)::int FROM dbo.sysobjects WHERE id = $1 AND xtype = 'U')
    WHEN 'isview' THEN (SELECT count(*)::int FROM dbo.sysobjects WHERE id = $1 AND xtype = 'V')
    WHEN 'isprocedure' THEN (SELECT count(*)::int FROM dbo.sysobjects WHERE id = $1 AND xtype = 'P')
    WHEN 'isforeignkey' THEN (SELECT count(*)::int FROM dbo.sysobjects WHERE id = $1 AND xtype = 'F')
    WHEN 'isprimarykey' THEN (SELECT count(*)::int FROM dbo.sysobjects WHERE id = $1 AND xtype = 'PK') END$$;
CREATE FUNCTION public.db_id(text DEFAULT NULL) RETURNS int LANGUAGE sql STABLE AS
  $$SELECT dbid::int FROM dbo.sysdatabases WHERE lower(name) = lower(coalesce($1, current_database()))$$;
