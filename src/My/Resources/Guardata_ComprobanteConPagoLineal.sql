SELECT M.NUM_DOC AS IdgMaestra, M.UUID, M.RFCEmisor, M.RazonSocialEmisor, M.RFCReceptor, M.RazonSocialReceptor, P.FechaPago, P.FormaDePagoP, P.MonedaP, P.Monto,
    D.IdDocumento, D.Serie, D.Folio, D.NumParcialidad, D.ImpSaldoAnt, D.ImpPagado, D.ImpSaldoInsoluto
FROM @TABLEMAESTRA M
INNER JOIN @TABLEPAGO P ON P.OperacionId = M.NUM_DOC
INNER JOIN @TABLEDOCTORELACIONADO D ON D.OperacionId = P.NUM_DOC
WHERE M.NUM_DOC > 0 AND P.NUM_DOC > 0 AND D.NUM_DOC > 0 AND YEAR(P.FechaPago) = @ANIO AND MONTH(P.FechaPago) = @MES
ORDER BY P.FechaPago, M.NUM_DOC
