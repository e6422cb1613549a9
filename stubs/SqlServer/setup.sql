-- What the SQL Server stand-in (Program.cs) installs once in each PostgreSQL database it serves: SQL Server's functions
-- and operators that the program's SQL uses and PostgreSQL lacks, and the table of the columns' SQL Server names and types.
CREATE EXTENSION IF NOT EXISTS citext;
-- SOUNDEX (013 TSolicitudArticulo selects it beside its fuzzy score)
CREATE EXTENSION IF NOT EXISTS fuzzystrmatch;
CREATE TABLE sqlserver_columns (tbl text, col text, name text, type text, PRIMARY KEY (tbl, col));

-- bit columns are boolean: they take 1/0 and compare with 1/0
UPDATE pg_cast SET castcontext = 'a' WHERE castsource = 'integer'::regtype AND casttarget = 'boolean'::regtype;
CREATE FUNCTION sql_bool_eq(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 = ($2 <> 0)';
CREATE FUNCTION sql_bool_ne(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 <> ($2 <> 0)';
CREATE FUNCTION sql_int_eq(integer, boolean) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT ($1 <> 0) = $2';
CREATE FUNCTION sql_int_ne(integer, boolean) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT ($1 <> 0) <> $2';
CREATE OPERATOR = (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = sql_bool_eq);
CREATE OPERATOR <> (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = sql_bool_ne);
CREATE OPERATOR = (LEFTARG = integer, RIGHTARG = boolean, FUNCTION = sql_int_eq);
CREATE OPERATOR <> (LEFTARG = integer, RIGHTARG = boolean, FUNCTION = sql_int_ne);
CREATE FUNCTION sql_bool_and(boolean, boolean) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 AND $2';
CREATE OPERATOR & (LEFTARG = boolean, RIGHTARG = boolean, FUNCTION = sql_bool_and);

-- LIKE on a number column compares its text, as SQL Server converts it
CREATE FUNCTION sql_int_like(integer, text) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1::text LIKE $2';
CREATE OPERATOR ~~ (LEFTARG = integer, RIGHTARG = text, FUNCTION = sql_int_like);

-- a number column equal to a text column (a parameter's value): SQL Server converts the text
CREATE FUNCTION sql_int_eq_citext(integer, citext) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1::text = $2::text';
CREATE OPERATOR = (LEFTARG = integer, RIGHTARG = citext, FUNCTION = sql_int_eq_citext);

-- '+' between strings, and datetime + days
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
CREATE FUNCTION sql_add_days(timestamp, numeric) RETURNS timestamp LANGUAGE sql IMMUTABLE AS 'SELECT $1 + $2 * interval ''1 day''';
CREATE FUNCTION sql_subtract_days(timestamp, numeric) RETURNS timestamp LANGUAGE sql IMMUTABLE AS 'SELECT $1 - $2 * interval ''1 day''';
CREATE OPERATOR + (LEFTARG = timestamp, RIGHTARG = numeric, FUNCTION = sql_add_days);
CREATE OPERATOR - (LEFTARG = timestamp, RIGHTARG = numeric, FUNCTION = sql_subtract_days);

-- CONVERT(date, x, style) is to_timestamp(x, format): SQL Server applies a style to text only, a datetime keeps its value
CREATE FUNCTION to_timestamp(timestamp, text) RETURNS timestamp LANGUAGE sql IMMUTABLE AS 'SELECT $1';
-- CONVERT(datetime, text) is sql_datetime: a time alone (hh:mi:ss[:mmm], style 114) is that time of 1900-01-01;
-- a datetime compared with a text compares with the text's datetime ('yyyymmdd' is that day)
CREATE FUNCTION sql_datetime(timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS 'SELECT $1';
CREATE FUNCTION sql_datetime(text) RETURNS timestamp LANGUAGE sql IMMUTABLE
  AS $$SELECT CASE WHEN $1 ~ '^\s*\d+:' THEN ('1900-01-01 ' || regexp_replace($1, '^(\s*\d+:\d+:\d+):', '\1.'))::timestamp ELSE $1::timestamp END$$;
CREATE FUNCTION sql_timestamp_le_text(timestamp, text) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 <= sql_datetime($2)';
CREATE FUNCTION sql_timestamp_ge_text(timestamp, text) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 >= sql_datetime($2)';
CREATE OPERATOR <= (LEFTARG = timestamp, RIGHTARG = text, FUNCTION = sql_timestamp_le_text);
CREATE OPERATOR >= (LEFTARG = timestamp, RIGHTARG = text, FUNCTION = sql_timestamp_ge_text);
CREATE FUNCTION getdate() RETURNS timestamp LANGUAGE sql STABLE AS 'SELECT statement_timestamp()::timestamp(3)';  -- one value per statement, as SQL Server's
CREATE FUNCTION sql_isnull(anycompatible, anycompatible) RETURNS anycompatible LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2)';
CREATE FUNCTION sql_isnull(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2 <> 0)';
CREATE FUNCTION len(text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT length(rtrim($1))';
-- RIGHT of a number takes its text, as SQL Server converts it
CREATE FUNCTION "right"(integer, integer) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT right($1::text, $2)';
CREATE FUNCTION charindex(text, text) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT strpos($2, $1)';
CREATE FUNCTION charindex(text, text, integer) RETURNS integer LANGUAGE sql IMMUTABLE
  AS 'SELECT CASE WHEN strpos(substr($2, $3), $1) = 0 THEN 0 ELSE strpos(substr($2, $3), $1) + greatest($3, 1) - 1 END';
CREATE FUNCTION replicate(text, integer) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT repeat($1, $2)';
CREATE FUNCTION space(integer) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT repeat('' '', $1)';
CREATE FUNCTION newid() RETURNS uuid LANGUAGE sql VOLATILE AS 'SELECT gen_random_uuid()';
CREATE FUNCTION round(double precision, integer) RETURNS double precision LANGUAGE sql IMMUTABLE AS 'SELECT round($1::numeric, $2)::double precision';
CREATE FUNCTION round(numeric, integer, integer) RETURNS numeric LANGUAGE sql IMMUTABLE AS 'SELECT CASE WHEN $3 = 0 THEN round($1, $2) ELSE trunc($1, $2) END';
CREATE FUNCTION isnumeric(text) RETURNS integer LANGUAGE sql IMMUTABLE
  AS $$SELECT CASE WHEN $1 ~ '^\s*[-+]?(\d+\.?\d*|\.\d+)([eE][-+]?\d+)?\s*$' THEN 1 ELSE 0 END$$;
CREATE FUNCTION isnumeric(double precision) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT CASE WHEN $1 IS NULL THEN 0 ELSE 1 END';
CREATE FUNCTION iif(boolean, anycompatible, anycompatible) RETURNS anycompatible LANGUAGE sql IMMUTABLE AS 'SELECT CASE WHEN $1 THEN $2 ELSE $3 END';
CREATE FUNCTION year(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT extract(year FROM $1)::integer';
CREATE FUNCTION month(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT extract(month FROM $1)::integer';
CREATE FUNCTION day(timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS 'SELECT extract(day FROM $1)::integer';

-- DateAdd/DatePart/DateDiff: the stand-in passes the date part as a string
CREATE FUNCTION dateadd(text, numeric, timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE $1 WHEN 'year' THEN $3 + make_interval(years => trunc($2)::integer)
    WHEN 'quarter' THEN $3 + make_interval(months => 3 * trunc($2)::integer)
    WHEN 'month' THEN $3 + make_interval(months => trunc($2)::integer)
    WHEN 'week' THEN $3 + make_interval(weeks => trunc($2)::integer)
    WHEN 'hour' THEN $3 + trunc($2) * interval '1 hour'
    WHEN 'minute' THEN $3 + trunc($2) * interval '1 minute'
    WHEN 'second' THEN $3 + trunc($2) * interval '1 second'
    WHEN 'millisecond' THEN $3 + trunc($2) * interval '1 millisecond'
    ELSE $3 + trunc($2) * interval '1 day' END $$;
CREATE FUNCTION datepart(text, timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE $1 WHEN 'weekday' THEN extract(dow FROM $2)::integer + 1
    WHEN 'dayofyear' THEN extract(doy FROM $2)::integer
    WHEN 'week' THEN (extract(doy FROM $2)::integer + extract(dow FROM date_trunc('year', $2))::integer - 1) / 7 + 1
    WHEN 'isoweek' THEN extract(week FROM $2)::integer
    WHEN 'millisecond' THEN (extract(milliseconds FROM $2)::integer % 1000)
    WHEN 'second' THEN floor(extract(second FROM $2))::integer
    ELSE date_part($1, $2)::integer END $$;
CREATE FUNCTION datediff(text, timestamp, timestamp) RETURNS integer LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE $1 WHEN 'year' THEN extract(year FROM $3)::integer - extract(year FROM $2)::integer
    WHEN 'quarter' THEN (extract(year FROM $3)::integer * 4 + extract(quarter FROM $3)::integer) - (extract(year FROM $2)::integer * 4 + extract(quarter FROM $2)::integer)
    WHEN 'month' THEN (extract(year FROM $3)::integer * 12 + extract(month FROM $3)::integer) - (extract(year FROM $2)::integer * 12 + extract(month FROM $2)::integer)
    WHEN 'week' THEN (($3::date - extract(dow FROM $3)::integer) - ($2::date - extract(dow FROM $2)::integer)) / 7
    WHEN 'hour' THEN (extract(epoch FROM date_trunc('hour', $3) - date_trunc('hour', $2)) / 3600)::integer
    WHEN 'minute' THEN (extract(epoch FROM date_trunc('minute', $3) - date_trunc('minute', $2)) / 60)::integer
    WHEN 'second' THEN extract(epoch FROM date_trunc('second', $3) - date_trunc('second', $2))::integer
    WHEN 'millisecond' THEN (extract(epoch FROM $3 - $2) * 1000)::integer
    ELSE $3::date - $2::date END $$;

-- IDENT_CURRENT('T') and @@IDENTITY
CREATE FUNCTION ident_current(text) RETURNS numeric LANGUAGE plpgsql STABLE AS $$
DECLARE sequence text; value numeric;
BEGIN
  SELECT pg_get_serial_sequence(a.attrelid::regclass::text, a.attname) INTO sequence FROM pg_attribute a
   WHERE a.attrelid = to_regclass(lower(regexp_replace(replace(replace($1, '[', ''), ']', ''), '^.*\.', ''))) AND a.attidentity <> '';
  SELECT coalesce(s.last_value, s.start_value) INTO value FROM pg_sequences s WHERE s.schemaname || '.' || s.sequencename = sequence;
  RETURN value;
END $$;
CREATE FUNCTION sql_identity() RETURNS numeric LANGUAGE plpgsql VOLATILE AS $$
BEGIN RETURN lastval(); EXCEPTION WHEN others THEN RETURN NULL; END $$;

-- sys.objects, sys.columns and INFORMATION_SCHEMA.VIEWS/COLUMNS (the stand-in reads INFORMATION_SCHEMA as
-- sql_information_schema): the tables and views of the database, their columns with the names CREATE TABLE gave them
CREATE SCHEMA sys;
CREATE VIEW sys.objects AS SELECT c.oid::integer AS object_id, c.relname::citext AS name, (CASE c.relkind WHEN 'v' THEN 'V' ELSE 'U' END)::citext AS type
  FROM pg_class c WHERE c.relnamespace = 'public'::regnamespace AND c.relkind IN ('r', 'v') AND c.relname NOT IN ('sqlserver_columns', 'sqlserver_procedures');
CREATE VIEW sys.columns AS SELECT o.object_id, coalesce(s.name, a.attname)::citext AS name, a.attnum::integer AS column_id
  FROM sys.objects o JOIN pg_attribute a ON a.attrelid = o.object_id::oid AND a.attnum > 0 AND NOT a.attisdropped
  LEFT JOIN sqlserver_columns s ON s.tbl = o.name::text AND s.col = a.attname;
CREATE SCHEMA sql_information_schema;
CREATE VIEW sql_information_schema.views AS SELECT current_database()::citext AS table_catalog, 'dbo'::citext AS table_schema, name AS table_name
  FROM sys.objects WHERE type = 'V';
CREATE VIEW sql_information_schema.columns AS SELECT current_database()::citext AS table_catalog, 'dbo'::citext AS table_schema, o.name AS table_name,
  c.name AS column_name, c.column_id AS ordinal_position FROM sys.objects o JOIN sys.columns c ON c.object_id = o.object_id;

-- msdb.dbo.sysjobs, sysjobhistory, syscategories (the stand-in reads msdb.dbo.T as msdb.T): SQL Server Agent's jobs; the stand-in runs none
CREATE SCHEMA msdb;
CREATE TABLE msdb.syscategories (category_id integer, name citext);
CREATE TABLE msdb.sysjobs (job_id uuid, name citext, category_id integer);
CREATE TABLE msdb.sysjobhistory (instance_id integer, job_id uuid, step_id integer, step_name citext, run_status integer, run_date integer,
  run_time integer, run_duration integer, message citext, server citext);

-- CREATE PROCEDURE and CREATE FUNCTION keep their T-SQL text here (Procedures.cs)
CREATE TABLE sqlserver_procedures (name text PRIMARY KEY, kind text, definition text);
-- STRING_SPLIT(text, separator): its column value
CREATE FUNCTION string_split(text, text) RETURNS TABLE (value citext) LANGUAGE sql IMMUTABLE AS 'SELECT * FROM string_to_table($1, $2)';

-- a text column equal to a number (a list of codes written unquoted): SQL Server converts; bigint LIKE as integer LIKE
CREATE FUNCTION sql_citext_eq_int(citext, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1::text = $2::text';
CREATE OPERATOR = (LEFTARG = citext, RIGHTARG = integer, FUNCTION = sql_citext_eq_int);
CREATE FUNCTION sql_citext_eq_bigint(citext, bigint) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1::text = $2::text';
CREATE OPERATOR = (LEFTARG = citext, RIGHTARG = bigint, FUNCTION = sql_citext_eq_bigint);
CREATE FUNCTION sql_bigint_like(bigint, text) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1::text LIKE $2';
CREATE OPERATOR ~~ (LEFTARG = bigint, RIGHTARG = text, FUNCTION = sql_bigint_like);
-- STUFF(text, start, length, replacement)
CREATE FUNCTION stuff(text, integer, integer, text) RETURNS text LANGUAGE sql IMMUTABLE
  AS 'SELECT CASE WHEN $2 < 1 OR $2 > length($1) OR $3 < 0 THEN NULL ELSE overlay($1 placing $4 from $2 for $3) END';
-- FORMAT(value, format) (the stand-in calls it sql_format): .NET's custom formats of numbers ('0000', '#,#0.00') and dates
CREATE FUNCTION sql_format(numeric, text) RETURNS text LANGUAGE plpgsql IMMUTABLE AS $$
DECLARE pattern text := $2; whole text; decimals text;
BEGIN
  IF pattern ~ '^[Nn]\d*$' THEN pattern := '#,0' || CASE WHEN pattern ~ '\d' AND substr(pattern, 2)::integer = 0 THEN ''
    ELSE '.' || repeat('0', coalesce(nullif(substr(pattern, 2), '')::integer, 2)) END; END IF;
  whole := split_part(pattern, '.', 1); decimals := split_part(pattern, '.', 2);
  -- as many digits as the value has: .NET widens the whole part, to_char would print ###
  whole := CASE WHEN whole LIKE '%,%' THEN '999,999,999,999,99' || lpad('', length(replace(replace(whole, '#', ''), ',', '')), '0')
    ELSE '999999999999999' || replace(whole, '#', '') END;
  RETURN to_char($1, 'FM' || whole || CASE WHEN decimals = '' THEN '' ELSE '.' || replace(decimals, '#', '9') END);
END $$;
CREATE FUNCTION sql_format(double precision, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT sql_format($1::numeric, $2)';
CREATE FUNCTION sql_format(timestamp, text) RETURNS text LANGUAGE sql IMMUTABLE
  AS $$SELECT to_char($1, replace(replace(replace(replace(replace(replace(replace(replace($2, 'yyyy', 'YYYY'), 'yy', 'YY'),
    'dd', 'DD'), 'HH', 'HH24'), 'hh', 'HH12'), 'mm', 'MI'), 'ss', 'SS'), 'tt', 'AM'))$$;
-- QUOTENAME(name): the name in brackets, a ] doubled
CREATE FUNCTION quotename(text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT ''['' || replace($1, '']'', '']]'') || '']''';
