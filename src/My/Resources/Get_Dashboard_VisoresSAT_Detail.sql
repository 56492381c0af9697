--VERSION: !v1.0.0
-- CFDI del modulo (gMaestra) de la direccion, tipo, regimen, ano y mes (nombre o numero) pedidos, como los lista {1}. Corte: {0}
SELECT M.UUID, M.FechaFacturacion AS FECHA, M.Serie AS SERIE, M.Folio AS FOLIO, CASE M.Origen WHEN 'Clientes' THEN M.RFCReceptor ELSE M.RFCEmisor END AS RFC,
 CASE M.Origen WHEN 'Clientes' THEN M.RazonSocialReceptor ELSE M.RazonSocialEmisor END AS RAZON_SOCIAL, M.MetodoDePago AS METODO_DE_PAGO, M.Version AS VERSION,
 CASE WHEN ISNULL(M.Cancelado, 0) = 0 THEN 'Vigente' ELSE 'Cancelado' END AS ESTATUS, M.Subtotal AS SUBTOTAL, M.Descuento AS DESCUENTO, M.Iva AS TRAS_IVA, M.Total AS TOTAL
FROM <GMAESTRA> M
WHERE M.NUM_DOC > 0 AND M.Origen = CASE @FACTURA_DIRECCION WHEN 'Emitidas' THEN 'Clientes' ELSE 'Proveedores' END AND M.TipoComprobante = @TIPO_CFDI
 AND YEAR(M.FechaFacturacion) = @ANIO AND dbo.FN_GETMONTH_NUMNAME(CAST(MONTH(M.FechaFacturacion) AS NVARCHAR(2))) = dbo.FN_GETMONTH_NUMNAME(@MES)
 AND (@REGIMEN = 'Todos' OR (@REGIMEN LIKE 'Sin%' AND M.Version < '4') OR (@REGIMEN NOT LIKE 'Sin%' AND M.Version >= '4'))
ORDER BY M.FechaFacturacion, M.UUID
