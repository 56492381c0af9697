Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer

Namespace BusinessLayer
    ''' <summary>
    ''' The CFDI of a group (gGruposComprobantes); its data access is CLS_GruposComprobantesDAL.
    ''' </summary>
    Public Class CLS_GruposComprobantesBAL
        ''' <summary>
        ''' This class declares only a version; the book name comes from
        ''' CLS_GruposComprobantesDAL.m_BookName in GetBookStructure.
        ''' </summary>
        Public Const m_Version As String = "1.0.0.0"

        ''' <summary>
        ''' Builds seven fields in order: gMaestraId, UUID, GruposNombreId, Mes, Año, RFC and Monto.
        ''' A new collection is returned on each call.
        ''' </summary>
        Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            Try
                Dim _Template_Fields As New CLS_Template_Field_Collection
                Dim _Template_Field As New CLS_Template_Fields

                ' Fields step down 20 units in column 5, so Coord_Y runs 5, 25, 45, 65, 85, 105,
                ' 125 while TabIndex runs 1 to 7. Adding a field in the middle means shifting both
                ' for every field after it.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "gMaestraId"
                    .FieldName = "gMaestraId"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 1
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' UUID is limited to 50 characters here, while the numeric fields of this book all
                ' use a length of 100.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 25
                    .Description = "UUID"
                    .FieldName = "UUID"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 50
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
                    .Description = "GruposNombreId"
                    .FieldName = "GruposNombreId"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 3
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' Mes is a "TEXTO" field of length 20, whereas Año right after it is "NUMERO".
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 65
                    .Description = "Mes"
                    .FieldName = "Mes"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 20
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
                    .Description = "Año"
                    .FieldName = "Año"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 5
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' RFC shares the 20-character length with Mes; these two are the shortest fields
                ' of the book.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 105
                    .Description = "RFC"
                    .FieldName = "RFC"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 20
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 6
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' Monto, the last field, is "NUMERO" with length 100 and TabIndex 7.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 125
                    .Description = "Monto"
                    .FieldName = "Monto"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 7
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' Returned only when all seven fields were added without error.
                Return _Template_Fields
            Catch ex As Exception
                ' Only the message of the caught exception is carried on, prefixed with this
                ' method's name.
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Builds the book from a BookInfo and a template and wraps both with the caller's assembly
        ''' name. The name is taken from the data-layer class rather than from a constant here.
        ''' </summary>
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Dim result As CLS_BookStructure = Nothing

            Try
                Dim BookInfo As New CLS_BookInfo

                ' This description is passed again as the third argument to the CLS_BookStructure
                ' constructor.
                BookInfo.Description = "Comprobantes de los grupos"
                BookInfo.IsForModule = True
                ' BookInfo.Name and the template description both read the same data-layer
                ' constant, so this book and its data access share one name.
                BookInfo.Name = CLS_GruposComprobantesDAL.m_BookName

                Dim template As New CLS_Template
                template.Description = CLS_GruposComprobantesDAL.m_BookName
                ' An error from GetTemplateFieldCollection reaches the handler below and is
                ' prefixed a second time.
                template.Fields = Me.GetTemplateFieldCollection
                template.Version = m_Version
                result = New CLS_BookStructure(AssemblyName, BookInfo, "Comprobantes de los grupos", template)

            Catch ex As Exception
                ' Keeps the caught exception as the inner exception while adding this method's
                ' name to the message.
                Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
            End Try
            ' Any failure was rethrown, so result here is always the newly constructed structure.
            Return result
        End Function
    End Class
End Namespace
