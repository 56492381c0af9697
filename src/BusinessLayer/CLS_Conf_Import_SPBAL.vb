Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer

Namespace BusinessLayer
    ''' <summary>
    ''' The SQL import settings (Conf_Import_SP); its data access is CLS_Conf_Import_SPDAL.
    ''' </summary>
    Public Class CLS_Conf_Import_SPBAL
        Public Const m_Version As String = "1.0.0.0"

        Public Function GetBookStructure(AssemblyName As String) As CLS_BookStructure
            Return NewBookStructure(AssemblyName, CLS_Conf_Import_SPDAL.BookName, "Configuración de importación SQL", m_Version, AddFields(New CLS_Template_Field_Collection,
                "Servidor:TEXTO:100", "USR:TEXTO:50", "Password:TEXTO:100", "DataBase:TEXTO:100", "Service_Name:TEXTO:100", "Puerto:TEXTO:10", "Protocolo:TEXTO:20",
                "Origen:TEXTO:50", "Paquete:TEXTO:100", "Funcion:TEXTO:100", "Procedimiento:TEXTO:100", "MultiEmpresa:NUMERO:100", "Id_Proyecto:NUMERO:100",
                "LicenciaM:TEXTO:100", "TipoAccion:NUMERO:100", "TablaCancelaciones:TEXTO:100"))
        End Function
    End Class
End Namespace
