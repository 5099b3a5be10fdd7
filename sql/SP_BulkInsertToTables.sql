-- Moves a staging table's @Fields into a book's header table; a row whose @FieldsKey matches a stored
-- one replaces it (@Overwrite 1) or is skipped (0). Returns the inserted NUM_DOCs; drops the staging table.
CREATE PROCEDURE [dbo].[SP_BulkInsertToTables]
    @Iniciales NVARCHAR(20),
    @TemporalTable NVARCHAR(128),
    @Book NVARCHAR(128),
    @Fields NVARCHAR(MAX),
    @FieldsKey NVARCHAR(MAX),
    @Overwrite BIT
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Table NVARCHAR(128) = (SELECT TABLA_ENC FROM MAESTRA WHERE BOOK = @Book)
    DECLARE @List NVARCHAR(MAX) = (SELECT STRING_AGG(QUOTENAME(TRIM(value)), ',') FROM STRING_SPLIT(@Fields, ',') WHERE TRIM(value) <> '')
    DECLARE @Key NVARCHAR(MAX) = (SELECT STRING_AGG('D.' + QUOTENAME(TRIM(value)) + ' = T.' + QUOTENAME(TRIM(value)), ' AND ') FROM STRING_SPLIT(@FieldsKey, ',') WHERE TRIM(value) <> '')
    DECLARE @Sql NVARCHAR(MAX) = ''
    IF @Key IS NOT NULL AND @Overwrite = 1
        SET @Sql = 'DELETE D FROM ' + QUOTENAME(@Table) + ' D INNER JOIN ' + QUOTENAME(@TemporalTable) + ' T ON ' + @Key + '; '
    IF @Key IS NOT NULL AND @Overwrite = 0
        SET @Sql = 'DELETE T FROM ' + QUOTENAME(@TemporalTable) + ' T INNER JOIN ' + QUOTENAME(@Table) + ' D ON ' + @Key + '; '
    SET @Sql = @Sql + 'INSERT INTO ' + QUOTENAME(@Table) + ' (' + @List + ') OUTPUT INSERTED.NUM_DOC SELECT ' + @List
        + ' FROM ' + QUOTENAME(@TemporalTable) + '; DROP TABLE ' + QUOTENAME(@TemporalTable)
    EXEC sp_executesql @Sql
END
