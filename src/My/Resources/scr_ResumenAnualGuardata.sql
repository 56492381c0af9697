DECLARE @T NVARCHAR(128) = (SELECT M.TAB_ENC FROM dbMAESTRA M INNER JOIN dbCONF_BLOQ B ON B.CVE_BLOQ = M.CVE_BLOQ WHERE B.DES_BLOQ = 'gMaestra')
DECLARE @SQL NVARCHAR(MAX) = N'SELECT Mes, Origen, TipoComprobante, COUNT(*) AS Comprobantes, SUM(Subtotal) AS Subtotal, SUM(Descuento) AS Descuento, SUM(Iva) AS Iva, SUM(Total) AS Total
FROM ' + @T + N' WHERE NUM_DOC > 0 AND ISNULL(Cancelado, 0) = 0 AND Anio = @ANIO AND CHARINDEX(Origen, @ORIGEN) > 0
GROUP BY Mes, Origen, TipoComprobante ORDER BY Mes, Origen, TipoComprobante'
EXEC sp_executesql @SQL, N'@ANIO INT, @ORIGEN NVARCHAR(MAX)', @ANIO, @ORIGEN
