-- Stand-in for what SQL Server itself provides to the T-SQL of this project: loaded into every
-- PostgreSQL database that stands for a SQL Server database (stubs/services.sh does it). The
-- stand-in (stubs/SqlServer) rewrites the rest of the T-SQL.
CREATE SCHEMA IF NOT EXISTS dbo;
CREATE SCHEMA IF NOT EXISTS cdn;
CREATE SCHEMA IF NOT EXISTS sys;
-- Names in the sys views compare without regard to case, as in SQL Server.
CREATE EXTENSION IF NOT EXISTS citext SCHEMA public;

-- 'a' + 'b' joins text; NULL + text gives NULL.
CREATE OPERATOR public.+ (LEFTARG = text, RIGHTARG = text, FUNCTION = textcat);

CREATE FUNCTION public.isnumeric(text) RETURNS int LANGUAGE sql IMMUTABLE AS
$$ SELECT CASE WHEN $1 ~ '^\s*[-+]?([0-9]+[.]?[0-9]*|[.][0-9]+)([eE][-+]?[0-9]+)?\s*$' THEN 1 ELSE 0 END $$;

CREATE FUNCTION public.stuff(text, int, int, text) RETURNS text LANGUAGE sql IMMUTABLE AS
$$ SELECT CASE WHEN $2 BETWEEN 1 AND length($1) THEN overlay($1 PLACING $4 FROM $2 FOR $3) END $$;

-- FORMAT(date, 'yyyy-MM-dd') and similar .NET date patterns.
CREATE FUNCTION public.format(timestamp, text) RETURNS text LANGUAGE sql IMMUTABLE AS
$$ SELECT to_char($1, replace(replace(replace(replace(replace($2, 'yyyy', 'YYYY'), 'dd', 'DD'), 'HH', 'HH24'), 'mm', 'MI'), 'ss', 'SS')) $$;

CREATE FUNCTION public.db_name() RETURNS text LANGUAGE sql STABLE AS $$ SELECT current_database()::text $$;

CREATE FUNCTION public.scope_identity() RETURNS numeric LANGUAGE sql VOLATILE AS $$ SELECT lastval()::numeric $$;

-- OBJECT_ID('[schema].[name]'): a table, view or function; without a schema dbo first, then cdn.
CREATE FUNCTION public.object_id(text) RETURNS int LANGUAGE plpgsql STABLE AS $$
DECLARE n text := translate($1, '[]', ''); s text; o oid;
BEGIN
  FOREACH s IN ARRAY CASE WHEN n LIKE '%.%' THEN ARRAY[''] ELSE ARRAY['dbo.', 'cdn.'] END LOOP
    o := coalesce(to_regclass(s || n)::oid, to_regproc(s || n)::oid);
    IF o IS NOT NULL THEN RETURN o::int; END IF;
  END LOOP;
  RETURN NULL;
END $$;

CREATE VIEW sys.objects AS
  SELECT c.oid::int AS object_id, c.relname::citext AS name, s.oid::int AS schema_id,
         (CASE c.relkind WHEN 'r' THEN 'U' ELSE 'V' END)::citext AS type
    FROM pg_class c JOIN pg_namespace s ON s.oid = c.relnamespace
   WHERE s.nspname IN ('dbo', 'cdn') AND c.relkind IN ('r', 'v')
  UNION ALL
  SELECT p.oid::int, p.proname::citext, s.oid::int, 'FN'::citext
    FROM pg_proc p JOIN pg_namespace s ON s.oid = p.pronamespace
   WHERE s.nspname IN ('dbo', 'cdn');

CREATE VIEW sys.views AS SELECT * FROM sys.objects WHERE type = 'V';

CREATE VIEW sys.indexes AS
  SELECT i.indrelid::int AS object_id, c.relname::citext AS name, i.indexrelid::int AS index_id
    FROM pg_index i JOIN pg_class c ON c.oid = i.indexrelid;

CREATE VIEW sys.columns AS
  SELECT a.attrelid::int AS object_id, a.attname::citext AS name, a.attnum::int AS column_id
    FROM pg_attribute a WHERE a.attnum > 0 AND NOT a.attisdropped;
