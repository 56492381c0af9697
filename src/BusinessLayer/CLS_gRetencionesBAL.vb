Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

Namespace BusinessLayer
    ''' <summary>
    ''' The withheld taxes of the imported CFDI (gRetenciones).
    ''' </summary>
    Public Class CLS_gRetencionesBAL
        Public Const m_BookName As String = "gRetenciones"
        Public Const m_Version As String = "1.0.0.0"

        ''' <summary>
        ''' Inserts the withholding and returns its NUM_DOC.
        ''' </summary>
        Public Function Save(Retencion As CLS_gRetencionesInfo, ConnectionString As String) As Integer
            Dim FN As New CLS_gRetencionesInfo.FieldNames
            With Retencion
                Return Functions.InsertinBook(m_BookName, New List(Of CLS_FieldValues) From {
                    New CLS_FieldValues(FN.IdComprobante, .IdComprobante, ModEnums.FieldType.Entero),
                    New CLS_FieldValues(FN.Clave_Impuesto, .Clave_Impuesto),
                    New CLS_FieldValues(FN.impuesto, .impuesto),
                    New CLS_FieldValues(FN.importe, .importe, ModEnums.FieldType.Numeric),
                    New CLS_FieldValues(FN.Base, .Base, ModEnums.FieldType.Numeric),
                    New CLS_FieldValues(FN.TipoFactor, .TipoFactor, ModEnums.FieldType.Numeric),
                    New CLS_FieldValues(FN.TasaOCuota, .TasaOCuota, ModEnums.FieldType.Numeric)}, Nothing, ConnectionString)
            End With
        End Function

        Public Function GetBookStructure(AssemblyName As String) As CLS_BookStructure
            Return NewBookStructure(AssemblyName, m_BookName, "Impuestos retenidos", m_Version, AddFields(New CLS_Template_Field_Collection,
                "IdComprobante:NUMERO:100", "Clave_Impuesto:TEXTO:50", "impuesto:TEXTO:50", "importe:NUMERO:100", "Base:NUMERO:100", "TipoFactor:NUMERO:100", "TasaOCuota:NUMERO:100"))
        End Function

    End Class
End Namespace
