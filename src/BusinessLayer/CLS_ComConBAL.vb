Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess

Namespace BusinessLayer
    ''' <summary>
    ''' The companies whose CFDI go to their own database (gCompCon): RFC and connection string.
    ''' </summary>
    Public Class CLS_ComConBAL
        ''' <summary>
        ''' Names the book whose table GetEntityObjects reads and that GetBookStructure defines.
        ''' </summary>
        Public Const m_BookName As String = "gCompCon"
        Public Const m_Version As String = "1.0.0.0"

        ''' <summary>
        ''' Every RFC with its connection string, read from the system database.
        ''' </summary>
        Public Function GetEntityObjects() As List(Of CLS_CompConInfo)
            ' Always uses the system database from the global configuration, not a settable
            ' property. CONFIG is dereferenced without a null check, so it must be loaded first.
            Dim ConnectionString As String = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString
            Dim TableName As String = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(m_BookName)
            ' Returns an empty list when the table name is null or empty, so callers see no
            ' companies rather than an error.
            If String.IsNullOrEmpty(TableName) Then Return New List(Of CLS_CompConInfo)
            ' There is no ORDER BY and no filter on RFC, so rows come in the database's order and
            ' a repeated RFC gives one entry per row. NUM_DOC > 0 drops rows with NUM_DOC of 0 or
            ' less.
            Dim Data As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT RFC, Conn FROM {0} WHERE NUM_DOC > 0", TableName), ConnectionString)
            ' ToString turns a null RFC or Conn into an empty string, so every entry holds
            ' non-null strings.
            Return Data.Rows.Cast(Of DataRow).Select(Function(Row) New CLS_CompConInfo With {.RFC = Row("RFC").ToString, .Conn = Row("Conn").ToString}).ToList
        End Function

        ''' <summary>
        ''' Two TEXTO fields: RFC with length 50 at Coord_Y 5, and Conn with length 1000 at Coord_Y
        ''' 25, named as the columns GetEntityObjects selects.
        ''' </summary>
        Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            Try
                Dim _Template_Fields As New CLS_Template_Field_Collection
                Dim _Template_Field As New CLS_Template_Fields

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "RFC"
                    .FieldName = "RFC"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 1
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 25
                    .Description = "Conn"
                    .FieldName = "Conn"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 1000
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 2
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                Return _Template_Fields
            Catch ex As Exception
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Wraps the gCompCon book info, the two fields and m_Version in one CLS_BookStructure
        ''' under AssemblyName. Failures are rethrown with the method name and the original as inner
        ''' exception.
        ''' </summary>
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Dim result As CLS_BookStructure = Nothing

            Try
                Dim BookInfo As New CLS_BookInfo

                BookInfo.Description = "Conexiones por compañía"
                BookInfo.IsForModule = True
                BookInfo.Name = m_BookName

                Dim template As New CLS_Template
                template.Description = m_BookName
                template.Fields = Me.GetTemplateFieldCollection
                template.Version = m_Version
                result = New CLS_BookStructure(AssemblyName, BookInfo, "Conexiones por compañía", template)

            Catch ex As Exception
                Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
            End Try
            Return result
        End Function

    End Class
End Namespace
