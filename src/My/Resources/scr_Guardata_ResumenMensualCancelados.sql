DECLARE @T NVARCHAR(128) = (SELECT M.TAB_ENC FROM dbMAESTRA M INNER JOIN dbCONF_BLOQ B ON B.CVE_BLOQ = M.CVE_BLOQ WHERE B.DES_BLOQ = 'gMaestra')
DECLARE @SQL NVARCHAR(MAX) = N'SELECT Origen, TipoComprobante, UUID, Serie, Folio, RFCEmisor, RazonSocialEmisor, RFCReceptor, RazonSocialReceptor, FechaCancelacion, Total
FROM ' + @T + N' WHERE NUM_DOC > 0 AND Cancelado = 1 AND Anio = @ANIO AND Mes = @MES AND CHARINDEX(Origen, @ORIGEN) > 0 ORDER BY Origen, FechaCancelacion'
EXEC sp_executesql @SQL, N'@ANIO INT, @MES INT, @ORIGEN NVARCHAR(MAX)', @ANIO, @MES, @ORIGEN
