-- Part of the SQL Server stand-in: SQL Server's functions and operators that the project's T-SQL uses,
-- created in each database when the stand-in opens a connection (idempotent). One definition a name.
SELECT pg_advisory_xact_lock(20261215);
CREATE OR REPLACE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2)';
-- Text mixed with a number: '' counts as 0, as SQL Server converts it to int. isnull takes the first argument's type.
CREATE OR REPLACE FUNCTION tonum(varchar) RETURNS numeric LANGUAGE sql IMMUTABLE AS $$SELECT CASE WHEN trim($1) = '' THEN 0 ELSE $1::numeric END$$;
CREATE OR REPLACE FUNCTION isnull(varchar, varchar) RETURNS varchar LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2)';
CREATE OR REPLACE FUNCTION isnull(varchar, numeric) RETURNS varchar LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2::varchar)';
CREATE OR REPLACE FUNCTION isnull(numeric, varchar) RETURNS numeric LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, tonum($2))';
CREATE OR REPLACE FUNCTION len(text) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT length(rtrim($1))';
-- An empty search string gives 0, as on SQL Server.
CREATE OR REPLACE FUNCTION charindex(text, text) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT CASE WHEN $1 = '''' THEN 0 ELSE strpos($2, $1) END';
CREATE OR REPLACE FUNCTION isnumeric(text) RETURNS int LANGUAGE sql IMMUTABLE
  AS $$SELECT CASE WHEN $1 ~ '^\s*[-+]?(\d+\.?\d*|\.\d+)([eE][-+]?\d+)?\s*$' THEN 1 ELSE 0 END$$;
CREATE OR REPLACE FUNCTION isnumeric(numeric) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT CASE WHEN $1 IS NULL THEN 0 ELSE 1 END';
-- datepart(weekday, 'yyyy/MM/dd') with DATEFIRST 7: Sunday = 1.
CREATE OR REPLACE FUNCTION datepart(text, text) RETURNS int LANGUAGE sql IMMUTABLE AS $$
  SELECT CASE $1 WHEN 'weekday' THEN extract(dow FROM $2::timestamp)::int + 1
                 WHEN 'dw' THEN extract(dow FROM $2::timestamp)::int + 1
                 ELSE date_part(CASE $1 WHEN 'yy' THEN 'year' WHEN 'mm' THEN 'month' WHEN 'dd' THEN 'day' ELSE $1 END, $2::timestamp)::int END$$;
CREATE OR REPLACE FUNCTION space(int) RETURNS text LANGUAGE sql IMMUTABLE AS $$SELECT repeat(' ', $1)$$;
CREATE OR REPLACE FUNCTION str(float8, int DEFAULT 10, int DEFAULT 0) RETURNS text LANGUAGE sql IMMUTABLE
  AS $$SELECT lpad(round($1::numeric, $3)::text, $2)$$;
CREATE OR REPLACE FUNCTION datalength(bytea) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT octet_length($1)';
CREATE OR REPLACE FUNCTION datalength(text) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT octet_length($1)';
CREATE OR REPLACE FUNCTION round(float8, int) RETURNS float8 LANGUAGE sql IMMUTABLE AS 'SELECT round($1::numeric, $2)::float8';
-- + joins strings; varchar joined to varchar (or a literal) stays varchar, as on SQL Server, so the result still
-- compares by the = and <> below (a code padded with spaces matches the code). With a number on either side it adds,
-- the text converted to the number.
CREATE OR REPLACE FUNCTION vc_cat(varchar, varchar) RETURNS varchar LANGUAGE sql IMMUTABLE AS 'SELECT ($1::text || $2::text)::varchar';
CREATE OR REPLACE FUNCTION tn_add(varchar, numeric) RETURNS numeric LANGUAGE sql IMMUTABLE AS 'SELECT tonum($1) + $2';
CREATE OR REPLACE FUNCTION nt_add(numeric, varchar) RETURNS numeric LANGUAGE sql IMMUTABLE AS 'SELECT $1 + tonum($2)';
DO $$ BEGIN
  CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
EXCEPTION WHEN duplicate_function THEN NULL; END $$;
DO $$ BEGIN
  CREATE OPERATOR + (LEFTARG = varchar, RIGHTARG = varchar, FUNCTION = vc_cat);
EXCEPTION WHEN duplicate_function THEN NULL; END $$;
DO $$ BEGIN
  CREATE OPERATOR + (LEFTARG = varchar, RIGHTARG = numeric, FUNCTION = tn_add);
EXCEPTION WHEN duplicate_function THEN NULL; END $$;
DO $$ BEGIN
  CREATE OPERATOR + (LEFTARG = numeric, RIGHTARG = varchar, FUNCTION = nt_add);
EXCEPTION WHEN duplicate_function THEN NULL; END $$;
-- = and <> on text as SQL Server's usual collation compares: case and trailing spaces do not count.
CREATE OR REPLACE FUNCTION ci_eq(varchar, varchar) RETURNS bool LANGUAGE sql IMMUTABLE AS 'SELECT lower(rtrim($1)) = lower(rtrim($2))';
CREATE OR REPLACE FUNCTION ci_ne(varchar, varchar) RETURNS bool LANGUAGE sql IMMUTABLE AS 'SELECT lower(rtrim($1)) <> lower(rtrim($2))';
DO $$ BEGIN
  CREATE OPERATOR = (LEFTARG = varchar, RIGHTARG = varchar, FUNCTION = ci_eq, COMMUTATOR = =, NEGATOR = <>);
  CREATE OPERATOR <> (LEFTARG = varchar, RIGHTARG = varchar, FUNCTION = ci_ne, COMMUTATOR = <>, NEGATOR = =);
EXCEPTION WHEN duplicate_function THEN NULL; END $$;
-- < > <= >= on text (also between) as that collation orders: case and trailing spaces do not count. Without them a
-- quoted literal next to a text column would be taken for a number by the text/number operators below.
DO $$ DECLARE o text; n text; BEGIN
  FOREACH o IN ARRAY ARRAY['<', '>', '<=', '>='] LOOP
    n := CASE o WHEN '<' THEN 'lt' WHEN '>' THEN 'gt' WHEN '<=' THEN 'le' ELSE 'ge' END;
    EXECUTE format('CREATE OR REPLACE FUNCTION ci_%s(varchar, varchar) RETURNS bool LANGUAGE sql IMMUTABLE AS ''SELECT lower(rtrim($1)) %s lower(rtrim($2))''', n, o);
    BEGIN
      EXECUTE format('CREATE OPERATOR %s (LEFTARG = varchar, RIGHTARG = varchar, FUNCTION = ci_%s)', o, n);
    EXCEPTION WHEN duplicate_function THEN NULL; END;
  END LOOP;
END $$;
-- Text compared with a number: the text is converted to the number, as SQL Server does.
DO $$ DECLARE o text; n text; BEGIN
  FOREACH o IN ARRAY ARRAY['=', '<>', '<', '>', '<=', '>='] LOOP
    n := CASE o WHEN '=' THEN 'eq' WHEN '<>' THEN 'ne' WHEN '<' THEN 'lt' WHEN '>' THEN 'gt' WHEN '<=' THEN 'le' ELSE 'ge' END;
    EXECUTE format('CREATE OR REPLACE FUNCTION tn_%s(varchar, numeric) RETURNS bool LANGUAGE sql IMMUTABLE AS ''SELECT tonum($1) %s $2''', n, o);
    EXECUTE format('CREATE OR REPLACE FUNCTION nt_%s(numeric, varchar) RETURNS bool LANGUAGE sql IMMUTABLE AS ''SELECT $1 %s tonum($2)''', n, o);
    BEGIN
      EXECUTE format('CREATE OPERATOR %s (LEFTARG = varchar, RIGHTARG = numeric, FUNCTION = tn_%s)', o, n);
      EXECUTE format('CREATE OPERATOR %s (LEFTARG = numeric, RIGHTARG = varchar, FUNCTION = nt_%s)', o, n);
    EXCEPTION WHEN duplicate_function THEN NULL; END;
  END LOOP;
END $$;
