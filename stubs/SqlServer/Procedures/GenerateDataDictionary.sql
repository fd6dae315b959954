-- PostgreSQL counterpart of dbo.GenerateDataDictionary (src/Resources/Install.sql): seven cursors,
-- one for each sheet of the workbook, from PostgreSQL's catalog without the excluded objects.
-- COMMENT ON gives the descriptions.
CREATE FUNCTION GenerateDataDictionary() RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE
    tables refcursor;
    columns refcursor;
    relationships refcursor;
    procedures refcursor;
    xref refcursor;
    triggers refcursor;
    parameters refcursor;
BEGIN
    DROP TABLE IF EXISTS pg_temp.gdd_objects, pg_temp.gdd_relations, pg_temp.gdd_routines;
    CREATE TEMP TABLE gdd_objects ON COMMIT DROP AS
        SELECT "Object Name" AS name, "Object Type" AS type FROM GenerateDataDictionaryExclusionList() WHERE NOT "Is Excluded";
    CREATE TEMP TABLE gdd_relations ON COMMIT DROP AS
        SELECT c.oid, o.name, o.type FROM pg_class c JOIN gdd_objects o ON o.name = c.relname AND o.type IN ('USER_TABLE', 'VIEW')
        WHERE c.relkind IN ('r', 'p', 'v') AND c.relnamespace NOT IN ('pg_catalog'::regnamespace, 'information_schema'::regnamespace);
    CREATE TEMP TABLE gdd_routines ON COMMIT DROP AS
        SELECT p.oid, o.name FROM pg_proc p JOIN gdd_objects o ON o.name = p.proname AND o.type IN ('SQL_STORED_PROCEDURE', 'SQL_SCALAR_FUNCTION')
        WHERE p.pronamespace NOT IN ('pg_catalog'::regnamespace, 'information_schema'::regnamespace);

    OPEN tables FOR
        SELECT r.name AS "Table Name", obj_description(r.oid, 'pg_class') AS "Description", r.type AS "Type"
        FROM gdd_relations r ORDER BY 1;
    RETURN NEXT tables;

    OPEN columns FOR
        SELECT a.attname::text AS "Column", r.name AS "Table", a.attnum::int AS "Column Position",
               format_type(a.atttypid, a.atttypmod) AS "Data Type", pg_get_expr(d.adbin, d.adrelid) AS "Default Value",
               NOT a.attnotnull AS "Nullable", col_description(r.oid, a.attnum) AS "Description"
        FROM gdd_relations r
        JOIN pg_attribute a ON a.attrelid = r.oid AND a.attnum > 0 AND NOT a.attisdropped
        LEFT JOIN pg_attrdef d ON d.adrelid = a.attrelid AND d.adnum = a.attnum
        ORDER BY 2, 3;
    RETURN NEXT columns;

    OPEN relationships FOR
        SELECT con.conname::text AS "Constraint",
               CASE con.contype WHEN 'f' THEN 'FOREIGN_KEY_CONSTRAINT' WHEN 'p' THEN 'PRIMARY_KEY_CONSTRAINT' ELSE 'UNIQUE_CONSTRAINT' END AS "Type",
               r.name AS "Table", a.attname::text AS "Column",
               CASE WHEN con.contype = 'f' THEN (SELECT relname::text FROM pg_class WHERE oid = con.confrelid) END AS "Constrained By",
               obj_description(con.oid, 'pg_constraint') AS "Description",
               CASE con.confdeltype WHEN 'c' THEN 'CASCADE' WHEN 'n' THEN 'SET_NULL' WHEN 'd' THEN 'SET_DEFAULT' WHEN 'a' THEN 'NO_ACTION' WHEN 'r' THEN 'NO_ACTION' END AS "Delete Action",
               CASE con.confupdtype WHEN 'c' THEN 'CASCADE' WHEN 'n' THEN 'SET_NULL' WHEN 'd' THEN 'SET_DEFAULT' WHEN 'a' THEN 'NO_ACTION' WHEN 'r' THEN 'NO_ACTION' END AS "Update Action"
        FROM gdd_relations r
        JOIN pg_constraint con ON con.conrelid = r.oid AND con.contype IN ('f', 'p', 'u')
        CROSS JOIN LATERAL unnest(con.conkey) AS k(attnum)
        JOIN pg_attribute a ON a.attrelid = r.oid AND a.attnum = k.attnum
        ORDER BY 3, 1;
    RETURN NEXT relationships;

    OPEN procedures FOR
        SELECT p.name AS "Procedure Name" FROM gdd_routines p ORDER BY 1;
    RETURN NEXT procedures;

    -- What each SQL-bodied routine uses: the objects its body names.
    OPEN xref FOR
        SELECT p.name AS "SProc Name", o.name AS "Object Name", o.type AS "Object Type"
        FROM gdd_routines p
        JOIN pg_proc s ON s.oid = p.oid
        JOIN pg_language l ON l.oid = s.prolang AND l.lanname IN ('sql', 'plpgsql')
        JOIN gdd_objects o ON o.name <> p.name AND s.prosrc ~* ('\m' || o.name || '\M')
        ORDER BY 1, 2;
    RETURN NEXT xref;

    OPEN triggers FOR
        SELECT t.tgname::text AS "Trigger Name",
               CASE WHEN t.tgtype & 2 <> 0 THEN 'BEFORE ' WHEN t.tgtype & 64 <> 0 THEN 'INSTEAD OF ' ELSE 'AFTER ' END
                   || concat_ws(', ', CASE WHEN t.tgtype & 4 <> 0 THEN 'INSERT' END, CASE WHEN t.tgtype & 16 <> 0 THEN 'UPDATE' END,
                                      CASE WHEN t.tgtype & 8 <> 0 THEN 'DELETE' END) AS "Type",
               r.name AS "Parent Name"
        FROM pg_trigger t
        JOIN gdd_relations r ON r.oid = t.tgrelid
        JOIN gdd_objects o ON o.name = t.tgname AND o.type = 'SQL_TRIGGER'
        ORDER BY 1;
    RETURN NEXT triggers;

    OPEN parameters FOR
        SELECT p.name AS "Parent Name", a.name AS "Param Name",
               CASE WHEN a.mode IN ('o', 'b') THEN 'OUTPUT' ELSE 'INPUT' END AS "Direction",
               a.position::int AS "Position", format_type(a.type, NULL) AS "Type"
        FROM gdd_routines p
        JOIN pg_proc s ON s.oid = p.oid
        CROSS JOIN LATERAL unnest(coalesce(s.proallargtypes, s.proargtypes::oid[]), s.proargnames, s.proargmodes::text[]) WITH ORDINALITY AS a(type, name, mode, position)
        WHERE a.mode IS DISTINCT FROM 't'
        ORDER BY 1, 4;
    RETURN NEXT parameters;
END
$$;
