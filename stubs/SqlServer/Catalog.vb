' Per-database setup for the SQL Server stand-in: T-SQL habits PostgreSQL lacks (bit compared with
' and assigned from 0/1), SQL Server's sys.* catalog views over pg_catalog, and the procedures the
' translated DDL calls. Column comments hold 'Name|declared type|default name|default text'.
Public Module Catalog
    ''' <summary>
    ''' Unlike SQL Server, the catalog here lists only objects in PostgreSQL's public schema.
    ''' sys.schemas returns a single dbo row with schema_id 1, where SQL Server also lists sys,
    ''' guest, INFORMATION_SCHEMA and others. is_ms_shipped is fixed at false. sys.types is a fixed
    ''' list of 28 built-in types whose user_type_id equals system_type_id, so sysname and
    ''' user-defined types are absent. Names, declared types and defaults are read from the column
    ''' comments first. Only where a comment gives nothing are they inferred from the PostgreSQL
    ''' type.
    ''' </summary>
    Public Const InitSql As String = "
DROP SCHEMA IF EXISTS sys CASCADE;
CREATE SCHEMA sys;
CREATE COLLATION IF NOT EXISTS public.tsql_ci (provider = icu, locale = 'und-u-ks-level2', deterministic = false);
UPDATE pg_cast SET castcontext = 'a' WHERE castsource = 'integer'::regtype AND casttarget = 'boolean'::regtype;
CREATE OR REPLACE FUNCTION public.tsql_bool_eq(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 = ($2 <> 0)';
CREATE OR REPLACE FUNCTION public.tsql_bool_ne(boolean, integer) RETURNS boolean LANGUAGE sql IMMUTABLE AS 'SELECT $1 <> ($2 <> 0)';
DO $$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '=' AND oprleft = 'boolean'::regtype AND oprright = 'integer'::regtype) THEN
    CREATE OPERATOR = (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = public.tsql_bool_eq);
    CREATE OPERATOR <> (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = public.tsql_bool_ne);
  END IF;
END $$;
CREATE OR REPLACE FUNCTION sys.part(t text, i int) RETURNS text LANGUAGE sql IMMUTABLE AS $f$
  SELECT CASE WHEN i < 4 THEN NULLIF(split_part(t, '|', i), '') ELSE NULLIF(substring(t from '^(?:[^|]*\|){3}(.*)$'), '') END $f$;
CREATE OR REPLACE FUNCTION sys.pgtosql(t oid, m int) RETURNS text LANGUAGE sql STABLE AS $f$
  SELECT CASE t::regtype::text
    WHEN 'integer' THEN 'int' WHEN 'bigint' THEN 'bigint' WHEN 'smallint' THEN 'smallint' WHEN 'boolean' THEN 'bit'
    WHEN 'numeric' THEN CASE WHEN m > 0 THEN format('decimal(%s,%s)', ((m - 4) >> 16) & 65535, (m - 4) & 65535) ELSE 'decimal(38,10)' END
    WHEN 'double precision' THEN 'float' WHEN 'real' THEN 'real' WHEN 'uuid' THEN 'uniqueidentifier' WHEN 'date' THEN 'date'
    WHEN 'timestamp without time zone' THEN CASE WHEN m BETWEEN 0 AND 3 THEN 'datetime' ELSE 'datetime2(7)' END
    WHEN 'bytea' THEN 'varbinary(max)'
    WHEN 'character varying' THEN CASE WHEN m > 4 THEN format('nvarchar(%s)', m - 4) ELSE 'nvarchar(max)' END
    WHEN 'character' THEN format('nchar(%s)', m - 4)
    ELSE 'nvarchar(max)' END $f$;
CREATE OR REPLACE FUNCTION sys.typeinfo(st text, OUT tname text, OUT max_length smallint, OUT ""precision"" smallint, OUT scale smallint) LANGUAGE plpgsql IMMUTABLE AS $f$
DECLARE p1 text := lower(trim(substring(st from '\(\s*([^,)]+)'))); p2 text := trim(substring(st from ',\s*([^)]+)\)'));
BEGIN
  tname := lower(substring(st from '^\s*([A-Za-z0-9_]+)'));
  ""precision"" := CASE tname WHEN 'int' THEN 10 WHEN 'bigint' THEN 19 WHEN 'smallint' THEN 5 WHEN 'tinyint' THEN 3 WHEN 'bit' THEN 1
    WHEN 'money' THEN 19 WHEN 'smallmoney' THEN 10 WHEN 'float' THEN 53 WHEN 'real' THEN 24 WHEN 'datetime' THEN 23
    WHEN 'smalldatetime' THEN 16 WHEN 'datetime2' THEN 27 WHEN 'date' THEN 10 WHEN 'time' THEN 16
    WHEN 'decimal' THEN COALESCE(p1::int, 18) WHEN 'numeric' THEN COALESCE(p1::int, 18) ELSE 0 END;
  scale := CASE tname WHEN 'money' THEN 4 WHEN 'smallmoney' THEN 4 WHEN 'datetime' THEN 3 WHEN 'datetime2' THEN COALESCE(p1::int, 7)
    WHEN 'time' THEN COALESCE(p1::int, 7) WHEN 'decimal' THEN COALESCE(p2::int, 0) WHEN 'numeric' THEN COALESCE(p2::int, 0) ELSE 0 END;
  max_length := CASE tname WHEN 'int' THEN 4 WHEN 'bigint' THEN 8 WHEN 'smallint' THEN 2 WHEN 'tinyint' THEN 1 WHEN 'bit' THEN 1
    WHEN 'money' THEN 8 WHEN 'smallmoney' THEN 4 WHEN 'float' THEN 8 WHEN 'real' THEN 4 WHEN 'datetime' THEN 8 WHEN 'smalldatetime' THEN 4
    WHEN 'datetime2' THEN 8 WHEN 'date' THEN 3 WHEN 'time' THEN 5 WHEN 'uniqueidentifier' THEN 16 WHEN 'ntext' THEN 16 WHEN 'text' THEN 16
    WHEN 'image' THEN 16 WHEN 'xml' THEN -1
    WHEN 'decimal' THEN CASE WHEN ""precision"" <= 9 THEN 5 WHEN ""precision"" <= 19 THEN 9 WHEN ""precision"" <= 28 THEN 13 ELSE 17 END
    WHEN 'numeric' THEN CASE WHEN ""precision"" <= 9 THEN 5 WHEN ""precision"" <= 19 THEN 9 WHEN ""precision"" <= 28 THEN 13 ELSE 17 END
    ELSE CASE WHEN p1 = 'max' THEN -1 WHEN tname IN ('nvarchar', 'nchar') THEN 2 * COALESCE(p1::int, 1) ELSE COALESCE(p1::int, 1) END END;
END $f$;
CREATE OR REPLACE VIEW sys.types AS SELECT v.user_type_id, v.user_type_id AS system_type_id, v.name::varchar(128) COLLATE public.tsql_ci AS name FROM (VALUES
  (56, 'int'), (127, 'bigint'), (52, 'smallint'), (48, 'tinyint'), (104, 'bit'), (106, 'decimal'), (108, 'numeric'), (60, 'money'),
  (122, 'smallmoney'), (62, 'float'), (59, 'real'), (61, 'datetime'), (58, 'smalldatetime'), (42, 'datetime2'), (40, 'date'), (41, 'time'),
  (43, 'datetimeoffset'), (36, 'uniqueidentifier'), (231, 'nvarchar'), (167, 'varchar'), (239, 'nchar'), (175, 'char'), (99, 'ntext'),
  (35, 'text'), (165, 'varbinary'), (173, 'binary'), (34, 'image'), (241, 'xml')) v(user_type_id, name);
CREATE OR REPLACE VIEW sys.schemas AS SELECT 1 AS schema_id, 'dbo'::varchar(128) COLLATE public.tsql_ci AS name;
CREATE OR REPLACE VIEW sys.tables AS SELECT c.oid::int AS object_id, COALESCE(obj_description(c.oid, 'pg_class'), c.relname)::varchar(128) COLLATE public.tsql_ci AS name,
  1 AS schema_id, false AS is_ms_shipped, 'U'::varchar(2) AS type
  FROM pg_class c WHERE c.relkind IN ('r', 'p') AND c.relnamespace = 'public'::regnamespace;
CREATE OR REPLACE VIEW sys.views AS SELECT c.oid::int AS object_id, COALESCE(sys.part(obj_description(c.oid, 'pg_class'), 1), c.relname)::varchar(128) COLLATE public.tsql_ci AS name,
  1 AS schema_id, false AS is_ms_shipped, 'V'::varchar(2) AS type
  FROM pg_class c WHERE c.relkind = 'v' AND c.relnamespace = 'public'::regnamespace;
CREATE OR REPLACE VIEW sys.sql_modules AS SELECT c.oid::int AS object_id,
  COALESCE(substring(obj_description(c.oid, 'pg_class') from '^[^|]*\|(.*)$'), 'CREATE VIEW ' || c.relname || ' AS ' || pg_get_viewdef(c.oid)) AS definition
  FROM pg_class c WHERE c.relkind = 'v' AND c.relnamespace = 'public'::regnamespace;
CREATE OR REPLACE VIEW sys.columns AS SELECT a.attrelid::int AS object_id, a.attnum::int AS column_id,
  COALESCE(sys.part(d.description, 1), a.attname)::varchar(128) COLLATE public.tsql_ci AS name, ty.user_type_id, ty.system_type_id, ti.max_length, ti.""precision"", ti.scale,
  NOT a.attnotnull AS is_nullable, a.attidentity <> '' AS is_identity, COALESCE(ad.oid::int, 0) AS default_object_id
  FROM pg_attribute a JOIN pg_class c ON c.oid = a.attrelid
  LEFT JOIN pg_description d ON d.objoid = a.attrelid AND d.classoid = 'pg_class'::regclass AND d.objsubid = a.attnum
  LEFT JOIN pg_attrdef ad ON ad.adrelid = a.attrelid AND ad.adnum = a.attnum
  CROSS JOIN LATERAL sys.typeinfo(COALESCE(sys.part(d.description, 2), sys.pgtosql(a.atttypid, a.atttypmod))) ti
  LEFT JOIN sys.types ty ON ty.name = ti.tname
  WHERE a.attnum > 0 AND NOT a.attisdropped AND c.relkind IN ('r', 'v', 'p') AND c.relnamespace = 'public'::regnamespace;
CREATE OR REPLACE VIEW sys.default_constraints AS SELECT ad.oid::int AS object_id,
  COALESCE(sys.part(d.description, 3), 'DF__' || c.relname || '__' || a.attname)::varchar(128) COLLATE public.tsql_ci AS name, ad.adrelid::int AS parent_object_id,
  ad.adnum::int AS parent_column_id, COALESCE(sys.part(d.description, 4), '(' || pg_get_expr(ad.adbin, ad.adrelid) || ')') AS definition,
  1 AS schema_id, 'D'::varchar(2) AS type
  FROM pg_attrdef ad JOIN pg_class c ON c.oid = ad.adrelid JOIN pg_attribute a ON a.attrelid = ad.adrelid AND a.attnum = ad.adnum
  LEFT JOIN pg_description d ON d.objoid = ad.adrelid AND d.classoid = 'pg_class'::regclass AND d.objsubid = ad.adnum
  WHERE c.relnamespace = 'public'::regnamespace;
CREATE OR REPLACE VIEW sys.indexes AS SELECT i.indrelid::int AS object_id, i.indexrelid::int AS index_id,
  COALESCE(sys.part(obj_description(i.indexrelid, 'pg_class'), 1), ic.relname)::varchar(128) COLLATE public.tsql_ci AS name, i.indisunique AS is_unique,
  i.indisprimary AS is_primary_key, EXISTS (SELECT 1 FROM pg_constraint k WHERE k.conindid = i.indexrelid AND k.contype = 'u') AS is_unique_constraint,
  (CASE WHEN COALESCE(sys.part(obj_description(i.indexrelid, 'pg_class'), 2), CASE WHEN i.indisprimary THEN '1' END) = '1' THEN 1 ELSE 2 END)::smallint AS type
  FROM pg_index i JOIN pg_class ic ON ic.oid = i.indexrelid JOIN pg_class t ON t.oid = i.indrelid
  WHERE t.relnamespace = 'public'::regnamespace;
CREATE OR REPLACE VIEW sys.index_columns AS SELECT i.indrelid::int AS object_id, i.indexrelid::int AS index_id, k.attnum::int AS column_id,
  (CASE WHEN k.ord > i.indnkeyatts THEN 0 ELSE k.ord END)::smallint AS key_ordinal, k.ord > i.indnkeyatts AS is_included_column,
  (i.indoption[k.ord - 1] & 1) = 1 AS is_descending_key
  FROM pg_index i JOIN pg_class t ON t.oid = i.indrelid CROSS JOIN LATERAL unnest(i.indkey::int2[]) WITH ORDINALITY k(attnum, ord)
  WHERE t.relnamespace = 'public'::regnamespace AND k.attnum > 0;
CREATE OR REPLACE VIEW sys.foreign_keys AS SELECT k.oid::int AS object_id, COALESCE(obj_description(k.oid, 'pg_constraint'), k.conname)::varchar(128) COLLATE public.tsql_ci AS name,
  k.conrelid::int AS parent_object_id, k.confrelid::int AS referenced_object_id,
  (CASE k.confdeltype WHEN 'c' THEN 1 WHEN 'n' THEN 2 WHEN 'd' THEN 3 ELSE 0 END)::smallint AS delete_referential_action,
  (CASE k.confupdtype WHEN 'c' THEN 1 WHEN 'n' THEN 2 WHEN 'd' THEN 3 ELSE 0 END)::smallint AS update_referential_action,
  1 AS schema_id, 'F'::varchar(2) AS type
  FROM pg_constraint k WHERE k.contype = 'f' AND k.connamespace = 'public'::regnamespace;
CREATE OR REPLACE VIEW sys.foreign_key_columns AS SELECT k.oid::int AS constraint_object_id, x.ord::int AS constraint_column_id,
  k.conrelid::int AS parent_object_id, x.pc::int AS parent_column_id, k.confrelid::int AS referenced_object_id, x.rc::int AS referenced_column_id
  FROM pg_constraint k CROSS JOIN LATERAL unnest(k.conkey, k.confkey) WITH ORDINALITY x(pc, rc, ord)
  WHERE k.contype = 'f' AND k.connamespace = 'public'::regnamespace;
CREATE OR REPLACE PROCEDURE sys.colmeta(t text, col text, parts text[]) LANGUAGE plpgsql AS $f$
DECLARE cur text;
BEGIN
  SELECT d.description INTO cur FROM pg_description d JOIN pg_attribute a ON a.attrelid = d.objoid AND a.attnum = d.objsubid
    WHERE d.objoid = t::regclass AND d.classoid = 'pg_class'::regclass AND a.attname = col;
  EXECUTE format('COMMENT ON COLUMN %s.%I IS %L', t::regclass, col,
    COALESCE(parts[1], sys.part(cur, 1), col) || '|' || COALESCE(parts[2], sys.part(cur, 2), '') || '|' ||
    COALESCE(parts[3], sys.part(cur, 3), '') || '|' || COALESCE(parts[4], sys.part(cur, 4), ''));
END $f$;
CREATE OR REPLACE PROCEDURE sys.dropconstraint(t text, n text) LANGUAGE plpgsql AS $f$
DECLARE col text;
BEGIN
  SELECT a.attname INTO col FROM sys.default_constraints dc JOIN pg_attribute a ON a.attrelid = dc.parent_object_id AND a.attnum = dc.parent_column_id
    WHERE dc.parent_object_id = t::regclass::oid::int AND lower(dc.name) = lower(n);
  IF col IS NOT NULL THEN
    EXECUTE format('ALTER TABLE %s ALTER COLUMN %I DROP DEFAULT', t::regclass, col);
    CALL sys.colmeta(t, col, ARRAY[NULL, NULL, '', '']);
  ELSE
    EXECUTE format('ALTER TABLE %s DROP CONSTRAINT %I', t::regclass, COALESCE((SELECT conname FROM pg_constraint WHERE conrelid = t::regclass
      AND (lower(conname) = lower(n) OR lower(obj_description(oid, 'pg_constraint')) = lower(n)
        OR lower(sys.part(obj_description(conindid, 'pg_class'), 1)) = lower(n)) LIMIT 1), lower(n)));
  END IF;
END $f$;
CREATE SCHEMA IF NOT EXISTS tsql_state;
CREATE TABLE IF NOT EXISTS tsql_state.pending_views (name text PRIMARY KEY, def text, note text, lvl int);
CREATE OR REPLACE PROCEDURE sys.saveviews(t text) LANGUAGE plpgsql AS $f$
DECLARE r record;
BEGIN
  IF to_regclass(t) IS NULL THEN RETURN; END IF;
  FOR r IN WITH RECURSIVE deps(oid, lvl) AS (
      SELECT rw.ev_class, 1 FROM pg_depend d JOIN pg_rewrite rw ON rw.oid = d.objid
        WHERE d.classid = 'pg_rewrite'::regclass AND d.refobjid = to_regclass(t) AND rw.ev_class <> d.refobjid
      UNION
      SELECT rw.ev_class, deps.lvl + 1 FROM deps JOIN pg_depend d ON d.refobjid = deps.oid AND d.classid = 'pg_rewrite'::regclass
        JOIN pg_rewrite rw ON rw.oid = d.objid WHERE rw.ev_class <> deps.oid)
    SELECT c.relname::text AS name, pg_get_viewdef(c.oid) AS def, obj_description(c.oid, 'pg_class') AS note, max(deps.lvl) AS lvl
      FROM deps JOIN pg_class c ON c.oid = deps.oid GROUP BY c.oid, c.relname
  LOOP
    INSERT INTO tsql_state.pending_views VALUES (r.name, r.def, r.note, r.lvl)
      ON CONFLICT (name) DO UPDATE SET def = EXCLUDED.def, note = EXCLUDED.note, lvl = EXCLUDED.lvl;
  END LOOP;
  FOR r IN SELECT name FROM tsql_state.pending_views LOOP
    EXECUTE format('DROP VIEW IF EXISTS %I CASCADE', r.name);
  END LOOP;
END $f$;
CREATE OR REPLACE PROCEDURE sys.retryviews() LANGUAGE plpgsql AS $f$
DECLARE r record;
BEGIN
  DELETE FROM tsql_state.pending_views p WHERE to_regclass(quote_ident(p.name)) IS NOT NULL;
  FOR r IN SELECT * FROM tsql_state.pending_views ORDER BY lvl LOOP
    BEGIN
      EXECUTE format('CREATE VIEW %I AS %s', r.name, r.def);
      IF r.note IS NOT NULL THEN EXECUTE format('COMMENT ON VIEW %I IS %L', r.name, r.note); END IF;
      DELETE FROM tsql_state.pending_views WHERE name = r.name;
    EXCEPTION WHEN others THEN NULL;
    END;
  END LOOP;
END $f$;
CREATE OR REPLACE PROCEDURE sys.altercolumn(t text, col text, pg text, nn boolean) LANGUAGE plpgsql AS $f$
DECLARE d text;
BEGIN
  CALL sys.saveviews(t);
  SELECT pg_get_expr(ad.adbin, ad.adrelid) INTO d FROM pg_attrdef ad JOIN pg_attribute a ON a.attrelid = ad.adrelid AND a.attnum = ad.adnum
    WHERE ad.adrelid = t::regclass AND a.attname = col;
  IF d IS NOT NULL THEN EXECUTE format('ALTER TABLE %s ALTER COLUMN %I DROP DEFAULT', t::regclass, col); END IF;
  EXECUTE format('ALTER TABLE %s ALTER COLUMN %I TYPE %s%s USING %I::%s', t::regclass, col, pg,
    CASE WHEN pg ~ '^(text|varchar|char\()' THEN ' COLLATE public.tsql_ci' ELSE '' END, col, pg);
  IF d IS NOT NULL THEN
    BEGIN EXECUTE format('ALTER TABLE %s ALTER COLUMN %I SET DEFAULT %s', t::regclass, col, d); EXCEPTION WHEN others THEN NULL; END;
  END IF;
  EXECUTE format('ALTER TABLE %s ALTER COLUMN %I %s NOT NULL', t::regclass, col, CASE WHEN nn THEN 'SET' ELSE 'DROP' END);
END $f$;
CREATE OR REPLACE PROCEDURE sys.fixidentity(t text) LANGUAGE plpgsql AS $f$
DECLARE col text; mx bigint;
BEGIN
  SELECT attname INTO col FROM pg_attribute WHERE attrelid = t::regclass AND attidentity <> '' AND attnum > 0;
  IF col IS NOT NULL THEN
    EXECUTE format('SELECT max(%I) FROM %s', col, t::regclass) INTO mx;
    IF mx IS NOT NULL THEN PERFORM setval(pg_get_serial_sequence(t::regclass::text, col), mx); END IF;
  END IF;
END $f$;
CREATE OR REPLACE PROCEDURE sys.rename(o text, n text, k text) LANGUAGE plpgsql AS $f$
BEGIN
  IF upper(k) = 'COLUMN' THEN
    EXECUTE format('ALTER TABLE %I RENAME COLUMN %I TO %I', lower(split_part(o, '.', 1)), lower(split_part(o, '.', 2)), lower(n));
    CALL sys.colmeta(quote_ident(lower(split_part(o, '.', 1))), lower(n), ARRAY[n, NULL, NULL, NULL]);
  ELSIF upper(k) = 'INDEX' THEN
    EXECUTE format('ALTER INDEX %I RENAME TO %I', lower(split_part(o, '.', 2)), lower(n));
    EXECUTE format('COMMENT ON INDEX %I IS %L', lower(n), n || '|' || COALESCE(sys.part(obj_description(to_regclass(quote_ident(lower(n)))::oid, 'pg_class'), 2), '2'));
  ELSE
    EXECUTE format('ALTER TABLE %I RENAME TO %I', lower(o), lower(n));
    EXECUTE format('COMMENT ON TABLE %I IS %L', lower(n), n);
  END IF;
END $f$;
"
End Module
