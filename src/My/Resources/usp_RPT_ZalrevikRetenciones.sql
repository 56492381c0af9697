CREATE PROCEDURE usp_RPT_ZalrevikRetenciones
    @ANIO INT
AS
SELECT R.RFC, MAX(R.NumEmpleado) AS NumEmpleado, MAX(R.RazonSocial) AS RazonSocial, R.Clave, R.Concepto, COUNT(DISTINCT R.ClaveNomina) AS Recibos, SUM(ISNULL(R.DeduccionImporte, 0)) AS Retenido
FROM <GRECIBOS> R
WHERE R.NUM_DOC > 0 AND ISNULL(R.IsCanceled, 0) = 0 AND R.TipoPercepcion_Deduccion = 'D' AND YEAR(R.FechaPago) = @ANIO
GROUP BY R.RFC, R.Clave, R.Concepto
ORDER BY R.RFC, R.Clave
