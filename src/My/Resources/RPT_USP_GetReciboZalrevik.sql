CREATE PROCEDURE RPT_USP_GetReciboZalrevik
    @CLAVENOMINA NVARCHAR(50)
AS
SELECT R.ClaveNomina, MAX(R.Serie) AS Serie, MAX(R.Folio) AS Folio, MAX(R.RFC) AS RFC, MAX(R.RazonSocial) AS RazonSocial, MAX(R.NumEmpleado) AS NumEmpleado, MAX(R.Curp) AS Curp,
 MAX(R.Puesto) AS Puesto, MAX(R.Departamento) AS Departamento, MAX(R.TipoNomina) AS TipoNomina, MAX(R.PeriodicidadPago) AS PeriodicidadPago, MAX(R.FechaPago) AS FechaPago,
 MAX(R.FechaInicialPago) AS FechaInicialPago, MAX(R.FechaFinalPago) AS FechaFinalPago, MAX(R.NumDiasPagados) AS NumDiasPagados, MAX(R.Moneda) AS Moneda,
 SUM(CASE WHEN R.TipoPercepcion_Deduccion = 'P' THEN ISNULL(R.ImporteGravado, 0) + ISNULL(R.ImporteExento, 0) ELSE 0 END) AS TotalPercepciones,
 SUM(CASE WHEN R.TipoPercepcion_Deduccion = 'D' THEN ISNULL(R.DeduccionImporte, 0) ELSE 0 END) AS TotalDeducciones,
 SUM(CASE WHEN R.TipoPercepcion_Deduccion = 'P' THEN ISNULL(R.ImporteGravado, 0) + ISNULL(R.ImporteExento, 0) WHEN R.TipoPercepcion_Deduccion = 'D' THEN -ISNULL(R.DeduccionImporte, 0) ELSE 0 END) AS NetoPagado
FROM <GRECIBOS> R
WHERE R.NUM_DOC > 0 AND R.ClaveNomina = @CLAVENOMINA
GROUP BY R.ClaveNomina
