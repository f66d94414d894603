-- Stand-in for SQL Server: the T-SQL names that the SQL of src/Syncer/clsIRD_Nepal.vb uses, made on
-- PostgreSQL. clsDataOperation rewrites CONVERT(TYPE(n), into CONVERT('TYPE(n)', so that the
-- convert functions here take the type as text.
CREATE SCHEMA dbo;
DO $$ BEGIN EXECUTE format('ALTER DATABASE %I SET search_path = dbo, public', current_database()); END $$;
SET search_path = dbo, public;

CREATE DOMAIN datetime AS timestamp;

-- CONVERT(VARCHAR(4), x)
CREATE FUNCTION convert(text, anyelement) RETURNS text
    AS $$ SELECT $2::text $$ LANGUAGE sql IMMUTABLE;
-- CONVERT(CHAR(8), date, 112): style 112 is yyyyMMdd, the one style the SQL uses.
CREATE FUNCTION convert(text, timestamp, integer) RETURNS text
    AS $$ SELECT CASE $3 WHEN 112 THEN to_char($2, 'YYYYMMDD') END $$ LANGUAGE sql IMMUTABLE;

CREATE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible
    AS $$ SELECT COALESCE($1, $2) $$ LANGUAGE sql IMMUTABLE;
CREATE FUNCTION isnull(text, text) RETURNS text
    AS $$ SELECT COALESCE($1, $2) $$ LANGUAGE sql IMMUTABLE;

CREATE FUNCTION getdate() RETURNS timestamp
    AS $$ SELECT localtimestamp $$ LANGUAGE sql STABLE;

-- Dates sent as text ('MM/dd/yyyy') are read with the session's DateStyle, month first.
CREATE FUNCTION year(timestamp) RETURNS integer
    AS $$ SELECT extract(year FROM $1)::integer $$ LANGUAGE sql IMMUTABLE;
CREATE FUNCTION year(text) RETURNS integer
    AS $$ SELECT extract(year FROM $1::timestamp)::integer $$ LANGUAGE sql STABLE;
CREATE FUNCTION month(timestamp) RETURNS integer
    AS $$ SELECT extract(month FROM $1)::integer $$ LANGUAGE sql IMMUTABLE;
CREATE FUNCTION month(text) RETURNS integer
    AS $$ SELECT extract(month FROM $1::timestamp)::integer $$ LANGUAGE sql STABLE;

-- String concatenation with +
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);
