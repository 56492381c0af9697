SELECT X.RFCEmisor, X.RazonSocialEmisor, CASE WHEN X.RFCEmisor = 'XEXX010101000' THEN '05' ELSE '04' END AS TipoTercero, '85' AS TipoOperacion,
 X.UUID, X.FechaPago, X.MetodoPago, X.Pagado, X.Pagado * X.Subtotal / X.Total AS Base, X.Pagado * X.Iva / X.Total AS Iva
FROM (SELECT M.RFCEmisor, M.RazonSocialEmisor, M.UUID, M.FechaFacturacion AS FechaPago, M.MetodoDePago AS MetodoPago, M.Total AS Pagado, M.Subtotal, M.Iva, M.Total
  FROM <GMAESTRA> M
  WHERE M.NUM_DOC > 0 AND M.Origen = 'Proveedores' AND M.TipoComprobante = 'ingreso' AND ISNULL(M.Cancelado, 0) = 0 AND M.MetodoDePago = 'PUE'
   AND YEAR(M.FechaFacturacion) = @ANIO AND MONTH(M.FechaFacturacion) = @MES
 UNION ALL
 SELECT M.RFCEmisor, M.RazonSocialEmisor, M.UUID, P.FechaPago, M.MetodoDePago, CAST(D.ImpPagado AS DECIMAL(18, 6)), M.Subtotal, M.Iva, M.Total
  FROM <COMPLEMENTOSPAGOSPAGO> P
  INNER JOIN <COMPLEMENTOSPAGOSDOCTORELACIONADO> D ON D.OperacionId = P.NUM_DOC AND D.NUM_DOC > 0
  INNER JOIN <GMAESTRA> M ON M.UUID = D.IdDocumento AND M.NUM_DOC > 0 AND M.Origen = 'Proveedores' AND M.TipoComprobante = 'ingreso' AND ISNULL(M.Cancelado, 0) = 0 AND M.MetodoDePago <> 'PUE'
  WHERE P.NUM_DOC > 0 AND YEAR(P.FechaPago) = @ANIO AND MONTH(P.FechaPago) = @MES) X
WHERE X.Total <> 0
ORDER BY X.RFCEmisor, X.FechaPago, X.UUID
