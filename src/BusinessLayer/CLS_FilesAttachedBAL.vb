Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Namespace BusinessLayer
    ''' <summary>
    ''' The files attached to the CFDI (gFilesAttached).
    ''' </summary>
    Public Class CLS_FilesAttachedBAL
        ''' <summary>
        ''' Book name assigned to BookInfo.Name and to the template description in GetBookStructure.
        ''' </summary>
        Public Const m_BookName As String = "gFilesAttached"
        ''' <summary>
        ''' Version set on the template.
        ''' </summary>
        Public Const m_Version As String = "1.0.0.0"

        ''' <summary>
        ''' Builds three fields in order: ComprobanteId, FileName and Descripcion. Each call returns
        ''' a new collection.
        ''' </summary>
        Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            Try
                Dim _Template_Fields As New CLS_Template_Field_Collection
                Dim _Template_Field As New CLS_Template_Fields

                ' ComprobanteId is the only "NUMERO" field, with a length of 10 rather than the
                ' 255 given to the two text fields.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "ComprobanteId"
                    .FieldName = "ComprobanteId"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 10
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 1
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' Coord_Y moves down 20 per field (5, 25, 45) in column 5, and TabIndex counts 1
                ' to 3 in the same order.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 25
                    .Description = "FileName"
                    .FieldName = "FileName"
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
                    .Description = "Descripcion"
                    .FieldName = "Descripcion"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 255
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 3
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' Reached only after all three fields were added.
                Return _Template_Fields
            Catch ex As Exception
                ' The method name is put in front of the caught message, and only that text is
                ' passed on.
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Wraps a BookInfo and a template (fields from GetTemplateFieldCollection plus m_Version)
        ''' into a CLS_BookStructure for the given assembly name.
        ''' </summary>
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Dim result As CLS_BookStructure = Nothing

            Try
                Dim BookInfo As New CLS_BookInfo

                ' The same description text is repeated as the constructor's third argument below.
                BookInfo.Description = "Archivos anexos de los comprobantes"
                BookInfo.IsForModule = True
                BookInfo.Name = m_BookName

                Dim template As New CLS_Template
                template.Description = m_BookName
                template.Fields = Me.GetTemplateFieldCollection
                template.Version = m_Version
                result = New CLS_BookStructure(AssemblyName, BookInfo, "Archivos anexos de los comprobantes", template)

            Catch ex As Exception
                ' The caught exception is kept as the inner one, with the method name added to the
                ' message.
                Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
            End Try
            ' Failures are rethrown, so this only ever returns the structure built above.
            Return result
        End Function

    End Class
End Namespace
