Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Namespace BusinessLayer
    ''' <summary>
    ''' The import log of the files (gBitacoraImportacion) and its report.
    ''' </summary>
    Public Class CLS_BitacoraImportacion_BAL
        ''' <summary>
        ''' Book name used by GetBookStructure and to find the table that the report's SQL reads.
        ''' </summary>
        Public Const m_BookName As String = "gBitacoraImportacion"
        Public Const m_Version As String = "1.0.0.0"
        ''' <summary>
        ''' Serves as both the lookup key and the name of the report; renaming it would make
        ''' GetOrCreateReporteBitacora miss an existing report and create another.
        ''' </summary>
        Public Const ReportName As String = "Bitácora de Importación"

        ''' <summary>
        ''' The id of the report over the import log, made when missing.
        ''' </summary>
        Public Function GetOrCreateReporteBitacora() As Integer
            ' Looks the report up by ReportName and returns its id when positive. Only when the id
            ' is 0 or less is a new SQL-statement report saved, and the id Save returns is passed
            ' back.
            Dim ReportBAL As New CLS_ReportBAL
            Dim Id As Integer = ReportBAL.GetId(ReportName)
            If Id > 0 Then Return Id
            ' The table name is resolved once and written into the stored SQL, e.g. "SELECT * FROM
            ' <header table> WHERE NUM_DOC > 0". An existing report is returned as is, so its SQL
            ' is not rebuilt later.
            Return ReportBAL.Save(New CLS_ReportInfo With {.Name = ReportName, .Description = ReportName, .ReportType = CLS_ReportInfo.eReportType.SQLStatement,
                .SQLStatement = $"SELECT * FROM {New CLS_MAESTRA().GetHeaderTableName(m_BookName)} WHERE NUM_DOC > 0"}, Nothing)
        End Function

        ''' <summary>
        ''' Four fields in tab order 1 to 4 at Coord_X 5 and Coord_Y 5, 25, 45 and 65: Fecha as
        ''' FECHA, then Archivo (255), Usuario (50) and Mensaje (255) as TEXTO.
        ''' </summary>
        Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            Try
                Dim _Template_Fields As New CLS_Template_Field_Collection
                Dim _Template_Field As New CLS_Template_Fields

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "Fecha"
                    .FieldName = "Fecha"
                    .FieldType = "FECHA"
                    .Hide = False
                    .Length = 10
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
                    .Description = "Archivo"
                    .FieldName = "Archivo"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 255
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 2
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 45
                    .Description = "Usuario"
                    .FieldName = "Usuario"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 3
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 65
                    .Description = "Mensaje"
                    .FieldName = "Mensaje"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 255
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 4
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                Return _Template_Fields
            Catch ex As Exception
                ' Only the message survives, prefixed with the method name, so a failure reached
                ' through GetBookStructure reads "GetBookStructure: GetTemplateFieldCollection:
                ' ...".
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' The description text is the same as gBitacora's in CLS_BitacoraBAL. The two books differ
        ''' by m_BookName, which sets both the book's Name and the template's Description.
        ''' </summary>
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Dim result As CLS_BookStructure = Nothing

            Try
                Dim BookInfo As New CLS_BookInfo

                BookInfo.Description = "Bitácora de importación"
                BookInfo.IsForModule = True
                BookInfo.Name = m_BookName

                Dim template As New CLS_Template
                template.Description = m_BookName
                template.Fields = Me.GetTemplateFieldCollection
                template.Version = m_Version
                result = New CLS_BookStructure(AssemblyName, BookInfo, "Bitácora de importación", template)

            Catch ex As Exception
                Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
            End Try
            ' A built structure is returned, or the failure is rethrown with the original as inner
            ' exception.
            Return result
        End Function

    End Class
End Namespace
