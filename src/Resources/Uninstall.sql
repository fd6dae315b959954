DROP PROCEDURE IF EXISTS dbo.GenerateDataDictionary;
DROP PROCEDURE IF EXISTS dbo.GenerateDataDictionaryExclusionList;
DROP PROCEDURE IF EXISTS dbo.GenerateDataDictionaryAddExclusion;
DROP TABLE IF EXISTS dbo.GenerateDataDictionaryExclusions
