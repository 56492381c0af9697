Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer

Namespace BusinessLayer
    ''' <summary>
    ''' The CFDI of a group (gGruposComprobantes); its data access is CLS_GruposComprobantesDAL.
    ''' </summary>
    Public Class CLS_GruposComprobantesBAL
        Public Const m_Version As String = "1.0.0.0"

        Public Function GetBookStructure(AssemblyName As String) As CLS_BookStructure
            Return NewBookStructure(AssemblyName, CLS_GruposComprobantesDAL.m_BookName, "Comprobantes de los grupos", m_Version, AddFields(New CLS_Template_Field_Collection,
                "gMaestraId:NUMERO:100", "UUID:TEXTO:50", "GruposNombreId:NUMERO:100", "Mes:TEXTO:20", "Año:NUMERO:100", "RFC:TEXTO:20", "Monto:NUMERO:100"))
        End Function
    End Class

    ''' <summary>
    ''' The names of the CFDI groups (gGruposNombre).
    ''' </summary>
    Public Class CLS_GruposNombresBAL
        Public Const m_BookName As String = "gGruposNombre"
        Public Const m_Version As String = "1.0.0.0"

        Public Function GetBookStructure(AssemblyName As String) As CLS_BookStructure
            Return NewBookStructure(AssemblyName, m_BookName, "Grupos de comprobantes", m_Version, AddFields(New CLS_Template_Field_Collection,
                "Nombre:TEXTO:100", "Descripcion:TEXTO:250", "MesGrupo:NUMERO:100", "AnioGrupo:NUMERO:100"))
        End Function
    End Class
End Namespace
