-- PostgreSQL counterpart of dbo.GenerateDataDictionaryExclusionList (src/Resources/Install.sql):
-- the database's own tables, views, routines and triggers, each with its exclusion.
CREATE FUNCTION GenerateDataDictionaryExclusionList()
RETURNS TABLE ("Object Name" text, "Object Type" text, "Is Excluded" boolean) LANGUAGE sql AS $$
SELECT o.name, o.type,
       EXISTS (SELECT 1 FROM GenerateDataDictionaryExclusions x WHERE x.ObjectName = o.name AND x.ObjectType = o.type)
FROM (
    SELECT c.relname::text AS name, CASE c.relkind WHEN 'v' THEN 'VIEW' ELSE 'USER_TABLE' END AS type
    FROM pg_class c
    WHERE c.relkind IN ('r', 'p', 'v') AND c.relpersistence <> 't' AND c.relnamespace NOT IN ('pg_catalog'::regnamespace, 'information_schema'::regnamespace)
    UNION ALL
    SELECT p.proname::text, CASE p.prokind WHEN 'p' THEN 'SQL_STORED_PROCEDURE' ELSE 'SQL_SCALAR_FUNCTION' END
    FROM pg_proc p
    WHERE p.prokind IN ('f', 'p') AND p.pronamespace NOT IN ('pg_catalog'::regnamespace, 'information_schema'::regnamespace)
    UNION ALL
    SELECT t.tgname::text, 'SQL_TRIGGER' FROM pg_trigger t WHERE NOT t.tgisinternal
) o
ORDER BY 2, 1
$$;
