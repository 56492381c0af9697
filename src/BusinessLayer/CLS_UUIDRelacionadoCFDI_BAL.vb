Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer

Namespace BusinessLayer
    ''' <summary>
    ''' The related UUIDs of the CFDI (UUIDRelacionadoCFDI); its data access is CLS_UUIDRelacionadoCFDI_DAL.
    ''' </summary>
    Public Class CLS_UUIDRelacionadoCFDI_BAL
        ''' <summary>
        ''' Copied into template.Version by GetBookStructure. It is the only version value this
        ''' class hands to the book layer.
        ''' </summary>
        Public Const m_Version As String = "1.0.0.0"

        Public Sub New(ConnectionString As String)
        End Sub

        ''' <summary>
        ''' Builds the five field definitions of the book in tab order and stacks them in one
        ''' column. X stays 5 and Y grows by 20 per field, so the fifth field, UUIDRelacionado, sits
        ''' at 5 + 4 × 20 = 85. Each call returns a new collection.
        ''' </summary>
        Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            Try
                Dim _Template_Fields As New CLS_Template_Field_Collection
                Dim _Template_Field As New CLS_Template_Fields

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "IdTipo"
                    .FieldName = "IdTipo"
                    ' IdTipo and IdOperacion are the only NUMERO fields. TipoRelacion and the two
                    ' UUID fields are TEXTO.
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 255
                    .Letter = ""
                    .Read_Only = False
                    ' Every field in this book uses section type "E", length 255 and width 112.
                    .SectionType = "E"
                    .TabIndex = 1
                    .Width = 112
                End With
                ' Add order sets the collection order, and here it matches TabIndex 1 to 5. A
                ' field inserted in the middle needs the later TabIndex and Coord_Y values
                ' renumbered to keep the two sequences in step.
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 25
                    .Description = "TipoRelacion"
                    .FieldName = "TipoRelacion"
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
                    .Description = "UUIDMaestra"
                    .FieldName = "UUIDMaestra"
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 65
                    .Description = "IdOperacion"
                    .FieldName = "IdOperacion"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 255
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 4
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 85
                    .Description = "UUIDRelacionado"
                    .FieldName = "UUIDRelacionado"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 255
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 5
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                Return _Template_Fields
            Catch ex As Exception
                ' The rethrown exception carries only the method name and the original message.
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Assembles the book descriptor from a CLS_BookInfo that names the book and a CLS_Template
        ''' that holds the fields from GetTemplateFieldCollection. The caller's assembly name is
        ''' passed straight to CLS_BookStructure.
        ''' </summary>
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Dim result As CLS_BookStructure = Nothing

            Try
                Dim BookInfo As New CLS_BookInfo

                BookInfo.Description = "UUID relacionados de los CFDI"
                BookInfo.IsForModule = True
                ' The book name comes from CLS_UUIDRelacionadoCFDI_DAL.m_BookName. The template
                ' description below uses the same constant, so both follow the data layer's name.
                BookInfo.Name = CLS_UUIDRelacionadoCFDI_DAL.m_BookName

                Dim template As New CLS_Template
                template.Description = CLS_UUIDRelacionadoCFDI_DAL.m_BookName
                template.Fields = Me.GetTemplateFieldCollection
                template.Version = m_Version
                ' The description text is a separate literal from BookInfo.Description. A change
                ' to one is not picked up by the other.
                result = New CLS_BookStructure(AssemblyName, BookInfo, "UUID relacionados de los CFDI", template)

            Catch ex As Exception
                ' Unlike the wrapper in GetTemplateFieldCollection, this one keeps the original
                ' exception as InnerException.
                Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
            End Try
            ' On the normal path result always holds the new CLS_BookStructure. Any failure leaves
            ' by the throw above, so this line never returns Nothing.
            Return result
        End Function

    End Class
End Namespace
