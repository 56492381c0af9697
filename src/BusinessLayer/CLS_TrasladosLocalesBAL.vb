Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Namespace BusinessLayer
    ''' <summary>
    ''' The local transferred taxes of the complement (ImpuestosTrasladosLocales).
    ''' </summary>
    Public Class CLS_TrasladosLocalesBAL
        ''' <summary>
        ''' Book name used as both the BookInfo Name and the template Description in
        ''' GetBookStructure; other code can refer to this public constant.
        ''' </summary>
        Public Const m_BookName As String = "ImpuestosTrasladosLocales"
        ''' <summary>
        ''' Version written onto the template in GetBookStructure.
        ''' </summary>
        Public Const m_Version As String = "1.0.0.0"

        ''' <summary>
        ''' Produces the six template fields that GetBookStructure attaches to the template, with
        ''' the same layout as the local retention book. All fields are at X = 5, 112 wide, 255
        ''' long, section "E", visible and editable. They are ordered by TabIndex 1 to 6, each
        ''' placed 20 units below the previous one.
        ''' </summary>
        Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            Try
                Dim _Template_Fields As New CLS_Template_Field_Collection
                Dim _Template_Field As New CLS_Template_Fields

                ' A fresh instance per field keeps each added entry a separate object.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    ' Y = 5 + 20 × (TabIndex − 1): tab 1 is at 5, tab 4 at 65 and tab 6 at 105.
                    .Coord_Y = 5
                    .Description = "IdgMaestra"
                    .FieldName = "IdgMaestra"
                    ' Only IdgMaestra and IdImpuestoLocal are NUMERO; the tax name, rate, amount
                    ' and alias are TEXTO.
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 255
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
                    .Description = "IdImpuestoLocal"
                    .FieldName = "IdImpuestoLocal"
                    .FieldType = "NUMERO"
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
                    .Description = "ImpLocTrasladado"
                    .FieldName = "ImpLocTrasladado"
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
                    .Description = "TasadeTraslado"
                    .FieldName = "TasadeTraslado"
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 85
                    .Description = "Importe"
                    .FieldName = "Importe"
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 105
                    .Description = "TextAlias"
                    .FieldName = "TextAlias"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 255
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    ' Last field in tab order; a new one would follow at TabIndex 7 and Y 125.
                    .TabIndex = 6
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                Return _Template_Fields
            Catch ex As Exception
                ' The new exception carries the method name and message, but not the caught
                ' exception itself.
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Builds the book descriptor: BookInfo and template both use m_BookName, and the template
        ''' takes its fields from GetTemplateFieldCollection and its version from m_Version. The
        ''' result is created for the given AssemblyName.
        ''' </summary>
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Dim result As CLS_BookStructure = Nothing

            Try
                Dim BookInfo As New CLS_BookInfo

                BookInfo.Description = "Traslados locales"
                BookInfo.IsForModule = True
                BookInfo.Name = m_BookName

                Dim template As New CLS_Template
                template.Description = m_BookName
                template.Fields = Me.GetTemplateFieldCollection
                template.Version = m_Version
                result = New CLS_BookStructure(AssemblyName, BookInfo, "Traslados locales", template)

            Catch ex As Exception
                ' If GetTemplateFieldCollection fails, its already prefixed message gains a second
                ' prefix, "GetBookStructure: GetTemplateFieldCollection: ...", and the caught
                ' exception is kept as InnerException.
                Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
            End Try
            ' Because all caught errors are rethrown, execution reaches this line only with a
            ' constructed structure in result.
            Return result
        End Function

    End Class
End Namespace
