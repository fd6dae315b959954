CREATE TABLE dbo.GenerateDataDictionaryExclusions (
    ObjectName varchar(256) NOT NULL,
    ObjectType varchar(60) NOT NULL,
    PRIMARY KEY (ObjectName, ObjectType)
);
CREATE PROCEDURE dbo.GenerateDataDictionaryExclusionList
AS
-- The database's own tables, views, procedures and triggers, as the dictionary lists them.
SET NOCOUNT ON
SELECT o.name AS [Object Name], o.type_desc AS [Object Type],
       CAST(CASE WHEN x.ObjectName IS NULL THEN 0 ELSE 1 END AS bit) AS [Is Excluded]
FROM sys.objects o
LEFT JOIN dbo.GenerateDataDictionaryExclusions x ON x.ObjectName = o.name AND x.ObjectType = o.type_desc
WHERE o.is_ms_shipped = 0 AND o.type IN ('U', 'V', 'P', 'TR')
ORDER BY o.type_desc, o.name
;
CREATE PROCEDURE dbo.GenerateDataDictionaryAddExclusion
    @ObjectName varchar(256),
    @ObjectType varchar(60)
AS
-- Toggles the exclusion: removed when present, added when absent.
SET NOCOUNT ON
IF EXISTS (SELECT 1 FROM dbo.GenerateDataDictionaryExclusions WHERE ObjectName = @ObjectName AND ObjectType = @ObjectType)
    DELETE FROM dbo.GenerateDataDictionaryExclusions WHERE ObjectName = @ObjectName AND ObjectType = @ObjectType
ELSE
    INSERT INTO dbo.GenerateDataDictionaryExclusions (ObjectName, ObjectType) VALUES (@ObjectName, @ObjectType)
;
CREATE PROCEDURE dbo.GenerateDataDictionary
AS
-- Seven result sets, one for each sheet of the workbook, without the excluded objects.
SET NOCOUNT ON
DECLARE @Objects TABLE (object_id int PRIMARY KEY)
INSERT INTO @Objects (object_id)
SELECT o.object_id FROM sys.objects o
WHERE o.is_ms_shipped = 0 AND o.type IN ('U', 'V', 'P', 'TR')
  AND NOT EXISTS (SELECT 1 FROM dbo.GenerateDataDictionaryExclusions x WHERE x.ObjectName = o.name AND x.ObjectType = o.type_desc)

-- Tables
SELECT o.name AS [Table Name], CAST(ep.value AS nvarchar(4000)) AS [Description], o.type_desc AS [Type]
FROM sys.objects o
JOIN @Objects k ON k.object_id = o.object_id
LEFT JOIN sys.extended_properties ep ON ep.class = 1 AND ep.major_id = o.object_id AND ep.minor_id = 0 AND ep.name = 'MS_Description'
WHERE o.type IN ('U', 'V')
ORDER BY o.name

-- Columns
SELECT c.name AS [Column], o.name AS [Table], c.column_id AS [Column Position],
       TYPE_NAME(c.user_type_id) + CASE WHEN TYPE_NAME(c.user_type_id) IN ('char', 'varchar', 'binary', 'varbinary', 'nchar', 'nvarchar')
           THEN '(' + CASE WHEN c.max_length = -1 THEN 'max'
                           WHEN TYPE_NAME(c.user_type_id) LIKE 'n%' THEN CAST(c.max_length / 2 AS varchar(10))
                           ELSE CAST(c.max_length AS varchar(10)) END + ')'
           ELSE '' END AS [Data Type],
       dc.definition AS [Default Value], c.is_nullable AS [Nullable], CAST(ep.value AS nvarchar(4000)) AS [Description]
FROM sys.columns c
JOIN sys.objects o ON o.object_id = c.object_id
JOIN @Objects k ON k.object_id = o.object_id
LEFT JOIN sys.default_constraints dc ON dc.object_id = c.default_object_id
LEFT JOIN sys.extended_properties ep ON ep.class = 1 AND ep.major_id = c.object_id AND ep.minor_id = c.column_id AND ep.name = 'MS_Description'
WHERE o.type IN ('U', 'V')
ORDER BY o.name, c.column_id

-- Relationships: foreign keys with the table they reference, then primary keys and unique constraints
SELECT fk.name AS [Constraint], fk.type_desc AS [Type], OBJECT_NAME(fk.parent_object_id) AS [Table],
       COL_NAME(fkc.parent_object_id, fkc.parent_column_id) AS [Column], OBJECT_NAME(fk.referenced_object_id) AS [Constrained By],
       CAST(ep.value AS nvarchar(4000)) AS [Description],
       fk.delete_referential_action_desc AS [Delete Action], fk.update_referential_action_desc AS [Update Action]
FROM sys.foreign_keys fk
JOIN sys.foreign_key_columns fkc ON fkc.constraint_object_id = fk.object_id
JOIN @Objects k ON k.object_id = fk.parent_object_id
LEFT JOIN sys.extended_properties ep ON ep.class = 1 AND ep.major_id = fk.object_id AND ep.minor_id = 0 AND ep.name = 'MS_Description'
UNION ALL
SELECT kc.name, kc.type_desc, OBJECT_NAME(kc.parent_object_id), COL_NAME(ic.object_id, ic.column_id), NULL,
       CAST(ep.value AS nvarchar(4000)), NULL, NULL
FROM sys.key_constraints kc
JOIN sys.index_columns ic ON ic.object_id = kc.parent_object_id AND ic.index_id = kc.unique_index_id
JOIN @Objects k ON k.object_id = kc.parent_object_id
LEFT JOIN sys.extended_properties ep ON ep.class = 1 AND ep.major_id = kc.object_id AND ep.minor_id = 0 AND ep.name = 'MS_Description'
ORDER BY 3, 1

-- Procedures
SELECT p.name AS [Procedure Name]
FROM sys.procedures p
JOIN @Objects k ON k.object_id = p.object_id
ORDER BY p.name

-- Proc Object XRef: what each procedure uses
SELECT p.name AS [SProc Name], d.referenced_entity_name AS [Object Name], o.type_desc AS [Object Type]
FROM sys.sql_expression_dependencies d
JOIN sys.procedures p ON p.object_id = d.referencing_id
JOIN @Objects k ON k.object_id = p.object_id
LEFT JOIN sys.objects o ON o.object_id = d.referenced_id
WHERE NOT EXISTS (SELECT 1 FROM dbo.GenerateDataDictionaryExclusions x WHERE x.ObjectName = d.referenced_entity_name AND x.ObjectType = o.type_desc)
ORDER BY p.name, d.referenced_entity_name

-- Triggers
SELECT t.name AS [Trigger Name],
       CASE WHEN t.is_instead_of_trigger = 1 THEN 'INSTEAD OF ' ELSE 'AFTER ' END
           + (SELECT STRING_AGG(te.type_desc, ', ') FROM sys.trigger_events te WHERE te.object_id = t.object_id) AS [Type],
       OBJECT_NAME(t.parent_id) AS [Parent Name]
FROM sys.triggers t
JOIN @Objects k ON k.object_id = t.object_id
JOIN @Objects kp ON kp.object_id = t.parent_id
ORDER BY t.name

-- Parameters
SELECT OBJECT_NAME(pa.object_id) AS [Parent Name], pa.name AS [Param Name],
       CASE WHEN pa.is_output = 1 THEN 'OUTPUT' ELSE 'INPUT' END AS [Direction],
       pa.parameter_id AS [Position], TYPE_NAME(pa.user_type_id) AS [Type]
FROM sys.parameters pa
JOIN @Objects k ON k.object_id = pa.object_id
ORDER BY 1, 4
