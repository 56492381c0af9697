Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.Complementos

Namespace BusinessLayer.Complementos
    ''' <summary>
    ''' The food-voucher complement (ValesDeDespensa, its vouchers in the detail); its data access is CLS_ValesDeDespensa_DAL.
    ''' </summary>
    Public Class CLS_ValesDeDespensa_BAL
        Public Const m_Version As String = "1.0.0.0"

        Public Function GetBookStructure(AssemblyName As String) As CLS_BookStructure
            Dim Fields As CLS_Template_Field_Collection = AddFields(New CLS_Template_Field_Collection,
                "version:NUMERO:100", "tipoOperacion:TEXTO:50", "registroPatronal:TEXTO:50", "numeroDeCuenta:TEXTO:50", "total:NUMERO:100", "UUID:TEXTO:50")
            For Each Field In AddFields(New CLS_Template_Field_Collection, "identificador:TEXTO:50", "fecha:FECHA:0", "rfc:TEXTO:20", "curp:TEXTO:20", "nombre:TEXTO:100", "numSeguridadSocial:TEXTO:20", "importe:NUMERO:100")
                Field.SectionType = "D"
                Fields.Add(Field)
            Next
            Return NewBookStructure(AssemblyName, CLS_ValesDeDespensa_DAL.BookName, "Complemento vales de despensa", m_Version, Fields)
        End Function
    End Class
End Namespace
