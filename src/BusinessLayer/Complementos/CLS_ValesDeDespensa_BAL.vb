Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.Complementos

Namespace BusinessLayer.Complementos
    ''' <summary>
    ''' The food-voucher complement (ValesDeDespensa, its vouchers in the detail); its data access is CLS_ValesDeDespensa_DAL.
    ''' </summary>
    Public Class CLS_ValesDeDespensa_BAL
        ''' <summary>
        ''' Copied into template.Version by GetBookStructure, so this is the version every template
        ''' built here carries.
        ''' </summary>
        Public Const m_Version As String = "1.0.0.0"

        ''' <summary>
        ''' Builds a new list on each call: six fields in section "E", then seven in section "D",
        ''' which the class summary places as the voucher detail. Within each section TabIndex
        ''' counts up from 1 and Coord_Y follows 5 + 20 × (TabIndex − 1). So rfc, TabIndex 3 in "D",
        ''' lands at Y 45, the same spot as registroPatronal, TabIndex 3 in "E".
        ''' </summary>
        Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            Try
                Dim _Template_Fields As New CLS_Template_Field_Collection
                Dim _Template_Field As New CLS_Template_Fields

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    ' Coord_X is 5 for all thirteen fields, so only Coord_Y separates them within
                    ' a section.
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "version"
                    .FieldName = "version"
                    ' version and total are the only NUMERO fields in section "E"; the other four
                    ' header fields are TEXTO.
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    ' Section "E" holds the first six fields, TabIndex 1 to 6.
                    .SectionType = "E"
                    .TabIndex = 1
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 25
                    .Description = "tipoOperacion"
                    .FieldName = "tipoOperacion"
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
                    .Description = "registroPatronal"
                    .FieldName = "registroPatronal"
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
                    .Description = "numeroDeCuenta"
                    .FieldName = "numeroDeCuenta"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 50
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
                    .Description = "total"
                    .FieldName = "total"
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 105
                    ' UUID is the last section "E" field: TabIndex 6 gives Y = 5 + 20 × 5 = 105.
                    .Description = "UUID"
                    .FieldName = "UUID"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 6
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' The detail section starts here, and TabIndex and Coord_Y restart at 1 and 5. A
                ' position is therefore unique only together with SectionType.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "identificador"
                    .FieldName = "identificador"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "D"
                    .TabIndex = 1
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 25
                    .Description = "fecha"
                    .FieldName = "fecha"
                    ' fecha is the only FECHA field in the list.
                    .FieldType = "FECHA"
                    .Hide = False
                    ' It is also the only field with Length 0; every other field has 20, 50 or
                    ' 100.
                    .Length = 0
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "D"
                    .TabIndex = 2
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 45
                    .Description = "rfc"
                    .FieldName = "rfc"
                    .FieldType = "TEXTO"
                    .Hide = False
                    ' rfc, curp and numSeguridadSocial share Length 20, the shortest limit in the
                    ' list.
                    .Length = 20
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "D"
                    .TabIndex = 3
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 65
                    .Description = "curp"
                    .FieldName = "curp"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 20
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "D"
                    .TabIndex = 4
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 85
                    .Description = "nombre"
                    .FieldName = "nombre"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "D"
                    .TabIndex = 5
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 105
                    .Description = "numSeguridadSocial"
                    .FieldName = "numSeguridadSocial"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 20
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "D"
                    .TabIndex = 6
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 125
                    .Description = "importe"
                    .FieldName = "importe"
                    ' importe is the only NUMERO field in the detail. It comes last: TabIndex 7
                    ' gives Y = 5 + 20 × 6 = 125.
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "D"
                    .TabIndex = 7
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' The list is in insertion order: all section "E" fields, then all section "D"
                ' fields.
                Return _Template_Fields
            Catch ex As Exception
                ' The method name is put in front of the message, e.g.
                ' "GetTemplateFieldCollection: <message>", so the caller can tell which builder
                ' failed.
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Combines the fixed description text, the DAL's BookName and a fresh field list into one
        ''' structure. AssemblyName is passed unchanged to CLS_BookStructure.
        ''' </summary>
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            ' This stays Nothing only when a step throws, and the Catch then rethrows. So the
            ' final Return always yields a built structure.
            Dim result As CLS_BookStructure = Nothing

            Try
                Dim BookInfo As New CLS_BookInfo

                BookInfo.Description = "Complemento vales de despensa"
                BookInfo.IsForModule = True
                ' BookInfo.Name and template.Description both take
                ' CLS_ValesDeDespensa_DAL.BookName, so the book and its template share one name.
                ' Unlike the customs books' base class, this code sets no HeaderTableName.
                BookInfo.Name = CLS_ValesDeDespensa_DAL.BookName

                Dim template As New CLS_Template
                template.Description = CLS_ValesDeDespensa_DAL.BookName
                ' Errors from the field builder arrive here already prefixed and get a second
                ' prefix, e.g. "GetBookStructure: GetTemplateFieldCollection: <message>".
                template.Fields = Me.GetTemplateFieldCollection
                template.Version = m_Version
                ' The description literal repeats BookInfo.Description. If you edit one, edit the
                ' other, or the two texts will differ.
                result = New CLS_BookStructure(AssemblyName, BookInfo, "Complemento vales de despensa", template)

            Catch ex As Exception
                ' This wrap keeps the caught exception as InnerException as well as copying its
                ' message.
                Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
            End Try
            Return result
        End Function
    End Class
End Namespace
