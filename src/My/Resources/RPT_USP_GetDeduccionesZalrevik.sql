CREATE PROCEDURE RPT_USP_GetDeduccionesZalrevik
    @CLAVENOMINA NVARCHAR(50)
AS
SELECT R.Clave, R.Concepto, ISNULL(R.DeduccionImporte, 0) AS Importe
FROM <GRECIBOS> R
WHERE R.NUM_DOC > 0 AND R.ClaveNomina = @CLAVENOMINA AND R.TipoPercepcion_Deduccion = 'D'
ORDER BY R.Clave, R.NUM_DOC
