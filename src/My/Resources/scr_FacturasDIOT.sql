SELECT 0 AS Aplica, 0 AS ID, M.NUM_DOC AS IdgMaestra, M.UUID, M.RFCEmisor, M.RazonSocialEmisor, M.FechaFacturacion, M.Subtotal, M.Iva, M.Total,
 M.MetodoDePago AS MetodoPago, M.FormaDePago, CASE WHEN M.MetodoDePago = 'PUE' THEN M.Total ELSE ISNULL(D.Pagado, 0) END AS ImportePagado,
 CASE WHEN M.MetodoDePago = 'PUE' THEN 'PAGADO' WHEN ISNULL(D.Pagado, 0) = 0 THEN 'NO PAGADO' WHEN D.Pagado < M.Total THEN 'PARCIAL' ELSE 'PAGADO' END AS Pagado
FROM <GMAESTRA> M
LEFT OUTER JOIN (SELECT IdDocumento, SUM(CAST(ImpPagado AS DECIMAL(18, 6))) AS Pagado FROM <COMPLEMENTOSPAGOSDOCTORELACIONADO> WHERE NUM_DOC > 0 GROUP BY IdDocumento) D ON D.IdDocumento = M.UUID
WHERE M.NUM_DOC > 0 AND M.Origen = 'Proveedores' AND M.TipoComprobante IN ('ingreso', 'egreso') AND YEAR(M.FechaFacturacion) = @ANIO AND MONTH(M.FechaFacturacion) = @MES
ORDER BY M.FechaFacturacion, M.NUM_DOC
