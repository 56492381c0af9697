Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Namespace BusinessLayer.DIOT
    ''' <summary>
    ''' A customs book (gAduana_*): each book's class lists its template fields, which are also the
    ''' columns of its .asc layout file, and reads and saves its entity.
    ''' </summary>
    Public MustInherit Class CLS_Aduana_BAL
        Public Const m_Version As String = "1.0.0.0"
        Public ReadOnly BookName As String
        Public ReadOnly Description As String

        Protected Sub New(ByVal BookName As String, ByVal Description As String)
            Me.BookName = BookName
            Me.Description = Description
        End Sub

        Public MustOverride Function GetTemplateFieldCollection() As CLS_Template_Field_Collection

        ''' <summary>
        ''' The header table bears the book's name, so report scripts can name it.
        ''' </summary>
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Dim result As CLS_BookStructure = Nothing

            Try
                Dim BookInfo As New CLS_BookInfo

                BookInfo.Description = Description
                BookInfo.IsForModule = True
                BookInfo.Name = BookName
                BookInfo.HeaderTableName = BookName

                Dim template As New CLS_Template
                template.Description = BookName
                template.Fields = Me.GetTemplateFieldCollection
                template.Version = m_Version
                result = New CLS_BookStructure(AssemblyName, BookInfo, Description, template)

            Catch ex As Exception
                Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' True when the row has the column and its value is neither null nor blank.
        ''' </summary>
        Protected Function HasValue(ByVal Row As DataRow, ByVal FieldName As String) As Boolean
            Return Row.Table.Columns.Contains(FieldName) AndAlso Not IsDBNull(Row(FieldName)) AndAlso CStr(Row(FieldName)).Trim <> ""
        End Function
    End Class
End Namespace
