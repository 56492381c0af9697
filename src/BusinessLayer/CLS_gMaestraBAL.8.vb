Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

Namespace BusinessLayer
    Partial Public Class CLS_gMaestraBAL

        ''' <summary>
        ''' The operations book (m_BookNameOperacion) with the gMaestra fields.
        ''' </summary>
        Public Function GetBookStructureOperaciones(ByVal AssemblyName As String) As CLS_BookStructure
            Return NewBookStructure(AssemblyName, m_BookNameOperacion, "Tabla maestra de operaciones", m_Version, GetTemplateFieldCollection())
        End Function

        ''' <summary>
        ''' The branch book (aud_sucursales): ImportFilePathCancel, and ImportFilePath, the folder of
        ''' TXT layouts that option GAV imports for a branch.
        ''' </summary>
        Public Function GetBookStructureAud_suc(ByVal AssemblyName As String) As CLS_BookStructure
            Return NewBookStructure(AssemblyName, "aud_sucursales", "Sucursales", m_Version, AddFields(GetTemplateFieldCollectionAud_Suc(), "ImportFilePath:TEXTO:300"))
        End Function

    End Class
End Namespace
