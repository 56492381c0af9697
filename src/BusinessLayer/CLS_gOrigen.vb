Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Namespace BusinessLayer
    ''' <summary>
    ''' The origins of the CFDI (gOrigen) and their help list for the report prompts.
    ''' </summary>
    Public Class CLS_gOrigen
        Public Const m_BookName As String = "gOrigen"
        Public Const m_Version As String = "1.0.0.0"

        Public Property ConnectionString As String = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString

        Public Function GetOrCreateHelp() As Integer
            Return New CLS_gMaestraBAL().GetOrCreateReportHelp()
        End Function

        ''' <summary>
        ''' Adds the origins that are missing.
        ''' </summary>
        Public Sub FillDefaulDataBase()
            Dim TableName As String = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(m_BookName)
            Dim Data As New CoreFoundation.Common.DataLayer.CLS_BaseDataObject With {.ConnectionString = ConnectionString}
            For Each Origen In {"Clientes", "Proveedores", "Recibos de Nómina"}
                If Data.ExecuteDatatable($"SELECT NUM_DOC FROM {TableName} WHERE NUM_DOC > 0 AND Nombre = @Nombre", {"@Nombre"}, {Origen}).Rows.Count = 0 Then
                    Functions.InsertinBook(m_BookName, New List(Of CLS_FieldValues) From {
                        New CLS_FieldValues("Nombre", Origen), New CLS_FieldValues("Descripcion", Origen)}, Nothing, ConnectionString)
                End If
            Next
        End Sub

        Public Function GetBookStructure(AssemblyName As String) As CLS_BookStructure
            Return NewBookStructure(AssemblyName, m_BookName, "Origen de los comprobantes", m_Version,
                AddFields(New CLS_Template_Field_Collection, "Nombre:TEXTO:100", "Descripcion:TEXTO:255"))
        End Function
    End Class
End Namespace
