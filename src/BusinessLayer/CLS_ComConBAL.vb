Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess

Namespace BusinessLayer
    ''' <summary>
    ''' The companies whose CFDI go to their own database (gCompCon): RFC and connection string.
    ''' </summary>
    Public Class CLS_ComConBAL
        Public Const m_BookName As String = "gCompCon"
        Public Const m_Version As String = "1.0.0.0"

        ''' <summary>
        ''' Every RFC with its connection string, read from the system database.
        ''' </summary>
        Public Function GetEntityObjects() As List(Of CLS_CompConInfo)
            Dim ConnectionString As String = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString
            Dim TableName As String = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(m_BookName)
            If String.IsNullOrEmpty(TableName) Then Return New List(Of CLS_CompConInfo)
            Dim Data As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT RFC, Conn FROM {0} WHERE NUM_DOC > 0", TableName), ConnectionString)
            Return Data.Rows.Cast(Of DataRow).Select(Function(Row) New CLS_CompConInfo With {.RFC = Row("RFC").ToString, .Conn = Row("Conn").ToString}).ToList
        End Function

        Public Function GetBookStructure(AssemblyName As String) As CLS_BookStructure
            Return NewBookStructure(AssemblyName, m_BookName, "Conexiones por compañía", m_Version,
                AddFields(New CLS_Template_Field_Collection, "RFC:TEXTO:50", "Conn:TEXTO:1000"))
        End Function

    End Class
End Namespace
