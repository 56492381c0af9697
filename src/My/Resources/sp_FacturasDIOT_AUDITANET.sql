CREATE PROCEDURE usp_FACTURAS_DIOT_AUDITANET
    @ANIO INT,
    @MES INT
AS
BEGIN
    SELECT 0 AS Aplica, 0 AS ID, NUM_DOC AS IdgMaestra, UUIDSAT AS UUID, RFCEmisorSAT AS RFCEmisor, RazonSocialEmisorSAT AS RazonSocialEmisor,
        FechaFacturacionSAT AS FechaFacturacion, SubtotalSAT AS Subtotal, IvaSAT AS Iva, TotalSAT AS Total,
        MetodoDePagoSAT AS MetodoPago, FormaDePagoSAT AS FormaDePago, 'PAGADO' AS Pagado
    FROM GMAESTRASAT
    WHERE NUM_DOC > 0 AND TipoComprobanteSAT <> 'P' AND YEAR(FechaFacturacionSAT) = @ANIO AND MONTH(FechaFacturacionSAT) = @MES
END
