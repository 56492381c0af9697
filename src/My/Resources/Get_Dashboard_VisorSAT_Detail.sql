--VERSION: !v1.0.0
-- CFDI del modulo (gMaestra) del origen, tipo, ano y mes (nombre o numero) pedidos, como los lista {0}
SELECT M.UUID, M.FechaFacturacion AS FECHA, M.Serie AS SERIE, M.Folio AS FOLIO, CASE M.Origen WHEN 'Clientes' THEN M.RFCReceptor ELSE M.RFCEmisor END AS RFC,
 CASE M.Origen WHEN 'Clientes' THEN M.RazonSocialReceptor ELSE M.RazonSocialEmisor END AS RAZON_SOCIAL,
 CASE WHEN ISNULL(M.Cancelado, 0) = 0 THEN 'Vigente' ELSE 'Cancelado' END AS ESTATUS, M.Subtotal AS SUBTOTAL, M.Descuento AS DESCUENTO, M.Iva AS TRAS_IVA, M.Total AS TOTAL
FROM <GMAESTRA> M
WHERE M.NUM_DOC > 0 AND M.Origen = @ORIGEN AND M.TipoComprobante = @TIPO AND YEAR(M.FechaFacturacion) = @ANIO
 AND dbo.FN_GETMONTH_NUMNAME(CAST(MONTH(M.FechaFacturacion) AS NVARCHAR(2))) = dbo.FN_GETMONTH_NUMNAME(@MES)
ORDER BY M.FechaFacturacion, M.UUID
