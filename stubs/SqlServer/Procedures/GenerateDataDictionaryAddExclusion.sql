-- PostgreSQL counterpart of dbo.GenerateDataDictionaryAddExclusion (src/Resources/Install.sql):
-- toggles the exclusion of an object, removed when present and added when absent.
CREATE PROCEDURE GenerateDataDictionaryAddExclusion(object_name text, object_type text) LANGUAGE plpgsql AS $$
BEGIN
    DELETE FROM GenerateDataDictionaryExclusions WHERE ObjectName = object_name AND ObjectType = object_type;
    IF NOT FOUND THEN
        INSERT INTO GenerateDataDictionaryExclusions (ObjectName, ObjectType) VALUES (object_name, object_type);
    END IF;
END
$$;
