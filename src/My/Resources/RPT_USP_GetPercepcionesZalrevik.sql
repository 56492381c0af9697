CREATE PROCEDURE RPT_USP_GetPercepcionesZalrevik
    @CLAVENOMINA NVARCHAR(50)
AS
SELECT R.Clave, R.Concepto, ISNULL(R.ImporteGravado, 0) AS ImporteGravado, ISNULL(R.ImporteExento, 0) AS ImporteExento, ISNULL(R.ImporteGravado, 0) + ISNULL(R.ImporteExento, 0) AS Importe
FROM <GRECIBOS> R
WHERE R.NUM_DOC > 0 AND R.ClaveNomina = @CLAVENOMINA AND R.TipoPercepcion_Deduccion = 'P'
ORDER BY R.Clave, R.NUM_DOC
