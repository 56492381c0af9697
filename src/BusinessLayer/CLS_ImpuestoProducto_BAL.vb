Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer

Namespace BusinessLayer
    ''' <summary>
    ''' The taxes of the CFDI lines (gImpuestoProducto); its data access is CLS_ImpuestoProducto_DAL.
    ''' </summary>
    Public Class CLS_ImpuestoProducto_BAL
        Public Const m_Version As String = "1.0.0.0"

        Public Function GetBookStructure(AssemblyName As String) As CLS_BookStructure
            Return NewBookStructure(AssemblyName, CLS_ImpuestoProducto_DAL.m_BookName, "Impuestos de los productos", m_Version, AddFields(New CLS_Template_Field_Collection,
                "IdDetalle:NUMERO:100", "Tipo:TEXTO:20", "Impuesto:TEXTO:20", "TipoFactor:TEXTO:20", "TasaOCuota:NUMERO:100", "Base:NUMERO:100", "Importe:NUMERO:100", "ClaveGuidDet:TEXTO:50"))
        End Function
    End Class
End Namespace
