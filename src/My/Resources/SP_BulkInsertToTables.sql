CREATE PROCEDURE SP_BulkInsertToTables
    @Usuario NVARCHAR(50),
    @TableTemp NVARCHAR(128),
    @Book NVARCHAR(128),
    @Fields NVARCHAR(MAX),
    @FieldsKey NVARCHAR(MAX),
    @Overwrite BIT
AS
BEGIN
    DECLARE @Table NVARCHAR(128) = (SELECT M.TAB_ENC FROM dbMAESTRA M INNER JOIN dbCONF_BLOQ B ON B.CVE_BLOQ = M.CVE_BLOQ WHERE B.DES_BLOQ = @Book)
    IF @Table IS NULL BEGIN SELECT 'No existe el book ' + @Book AS Error RETURN END
    DECLARE @Key NVARCHAR(MAX) = (SELECT STUFF((SELECT ' AND T.' + LTRIM(RTRIM(value)) + ' = S.' + LTRIM(RTRIM(value)) FROM STRING_SPLIT(@FieldsKey, ',') FOR XML PATH('')), 1, 5, ''))
    DECLARE @Set NVARCHAR(MAX) = (SELECT STUFF((SELECT ', ' + LTRIM(RTRIM(value)) + ' = S.' + LTRIM(RTRIM(value)) FROM STRING_SPLIT(@Fields, ',') FOR XML PATH('')), 1, 2, ''))
    DECLARE @SQL NVARCHAR(MAX) = ''
    IF @Overwrite = 1 SET @SQL = 'UPDATE T SET ' + @Set + ' FROM ' + @Table + ' T INNER JOIN ' + @TableTemp + ' S ON ' + @Key + '; '
    SET @SQL = @SQL + 'INSERT INTO ' + @Table + ' (' + @Fields + ') SELECT ' + @Fields + ' FROM ' + @TableTemp + ' S WHERE NOT EXISTS (SELECT 1 FROM ' + @Table + ' T WHERE ' + @Key + ')'
    BEGIN TRY
        EXEC sp_executesql @SQL
        SELECT '' AS Error
    END TRY
    BEGIN CATCH
        SELECT ERROR_MESSAGE() AS Error
    END CATCH
END
