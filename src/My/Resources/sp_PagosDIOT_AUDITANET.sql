CREATE PROCEDURE usp_PAGOS_DIOT_AUDITANET
    @ANIO INT,
    @MES INT
AS
BEGIN
    SELECT NUM_DOC AS IdgMaestra, UUIDSAT AS UUID, RFCEmisorSAT AS RFCEmisor, RazonSocialEmisorSAT AS RazonSocialEmisor,
        FechaPagoSAT AS FechaPago, FormaDePagoSAT AS FormaDePagoP, MonedaSAT AS MonedaP, MontoPagoSAT AS Monto
    FROM GMAESTRASAT
    WHERE NUM_DOC > 0 AND TipoComprobanteSAT = 'P' AND YEAR(FechaPagoSAT) = @ANIO AND MONTH(FechaPagoSAT) = @MES
END
