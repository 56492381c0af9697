SELECT G.Clave, G.PatenteAduanal, G.NumeroPedimento, G.SeccionAduanera, G.ClaveTipoOperacion, G.ClaveDocumento, G.RFC, G.FechaPagoReal,
 P.Fraccion, P.SecuenciaFraccion, P.DescripcionMercancia, P.PaisOrigenDestino, P.ValorAduana, P.ValorComercial, P.ValorDolares
FROM gAduana_DatosGenerales G
INNER JOIN gAduana_Partidas P ON P.Clave = G.Clave AND P.NUM_DOC > 0
WHERE G.NUM_DOC > 0 AND YEAR(G.FechaPagoReal) = @ANIO AND MONTH(G.FechaPagoReal) = @MES AND G.ClaveTipoOperacion = @TIPO
ORDER BY G.Clave, P.SecuenciaFraccion
