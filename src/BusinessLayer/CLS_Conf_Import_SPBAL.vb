Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer

Namespace BusinessLayer
    ''' <summary>
    ''' The SQL import settings (Conf_Import_SP); its data access is CLS_Conf_Import_SPDAL.
    ''' </summary>
    Public Class CLS_Conf_Import_SPBAL
        ''' <summary>
        ''' The class keeps only a version. The book name comes from CLS_Conf_Import_SPDAL.BookName,
        ''' so the structure built here and that data access class share one name.
        ''' </summary>
        Public Const m_Version As String = "1.0.0.0"

        ''' <summary>
        ''' Returns a new collection of sixteen fields in tab order 1 to 16, all at Coord_X 5 and
        ''' Width 112, with Coord_Y = 5 + 20 × (TabIndex − 1), so the last lands at 5 + 20 × 15 =
        ''' 305. MultiEmpresa, Id_Proyecto and TipoAccion are NUMERO; every other field is TEXTO.
        ''' </summary>
        Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            Try
                Dim _Template_Fields As New CLS_Template_Field_Collection
                Dim _Template_Field As New CLS_Template_Fields

                ' Servidor is TEXTO of length 100 at Coord_Y 5. Inserting a field before it would
                ' mean shifting every later TabIndex and Coord_Y by one step.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "Servidor"
                    .FieldName = "Servidor"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 1
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' USR is limited to length 50 and the following Password to 100; TabIndex 2 and 3
                ' give Coord_Y 25 and 45.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 25
                    .Description = "USR"
                    .FieldName = "USR"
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
                    .Description = "Password"
                    .FieldName = "Password"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 3
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' DataBase and Service_Name both take length 100, at Coord_Y 65 and 85.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 65
                    .Description = "DataBase"
                    .FieldName = "DataBase"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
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
                    .Description = "Service_Name"
                    .FieldName = "Service_Name"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 5
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' Puerto is kept as TEXTO of length 10 rather than NUMERO, so its value is stored
                ' as text; TabIndex 6 gives Coord_Y 5 + 20 × 5 = 105.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 105
                    .Description = "Puerto"
                    .FieldName = "Puerto"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 10
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 6
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' Protocolo has length 20, the shortest text field apart from Puerto; TabIndex 7
                ' sits at Coord_Y 125.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 125
                    .Description = "Protocolo"
                    .FieldName = "Protocolo"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 20
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 7
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' Origen takes length 50, like USR; TabIndex 8 gives Coord_Y 145.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 145
                    .Description = "Origen"
                    .FieldName = "Origen"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 8
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' Paquete, Funcion and Procedimiento follow as TEXTO of length 100, at Coord_Y
                ' 165, 185 and 205 with TabIndex 9 to 11.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 165
                    .Description = "Paquete"
                    .FieldName = "Paquete"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 9
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 185
                    .Description = "Funcion"
                    .FieldName = "Funcion"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 10
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 205
                    .Description = "Procedimiento"
                    .FieldName = "Procedimiento"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 11
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' MultiEmpresa is the first NUMERO field; it and the other two, Id_Proyecto and
                ' TipoAccion, all carry length 100 as well.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 225
                    .Description = "MultiEmpresa"
                    .FieldName = "MultiEmpresa"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 12
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' Id_Proyecto is NUMERO with TabIndex 13, at Coord_Y 5 + 20 × 12 = 245.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 245
                    .Description = "Id_Proyecto"
                    .FieldName = "Id_Proyecto"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 13
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' LicenciaM sits between the numeric fields as TEXTO of length 100, with TabIndex
                ' 14 at Coord_Y 265.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 265
                    .Description = "LicenciaM"
                    .FieldName = "LicenciaM"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 14
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' TipoAccion is the third NUMERO field, with TabIndex 15 at Coord_Y 285.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 285
                    .Description = "TipoAccion"
                    .FieldName = "TipoAccion"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 15
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' TablaCancelaciones closes the list at TabIndex 16 and Coord_Y 305; a field added
                ' after it would take TabIndex 17 and Coord_Y 325.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 305
                    .Description = "TablaCancelaciones"
                    .FieldName = "TablaCancelaciones"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 16
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' The fields were added in TabIndex order 1 to 16.
                Return _Template_Fields
            Catch ex As Exception
                ' Only the message is kept, prefixed with the method name; when reached through
                ' GetBookStructure the text reads "GetBookStructure: GetTemplateFieldCollection:
                ' ...".
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Combines the book info, the sixteen fields and m_Version into one CLS_BookStructure
        ''' under AssemblyName. The description is passed both to BookInfo and to the constructor.
        ''' </summary>
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Dim result As CLS_BookStructure = Nothing

            Try
                Dim BookInfo As New CLS_BookInfo

                BookInfo.Description = "Configuración de importación SQL"
                BookInfo.IsForModule = True
                ' The Name and the template Description both come from the data access class's
                ' constant, so renaming it there renames this book too.
                BookInfo.Name = CLS_Conf_Import_SPDAL.BookName

                Dim template As New CLS_Template
                template.Description = CLS_Conf_Import_SPDAL.BookName
                template.Fields = Me.GetTemplateFieldCollection
                template.Version = m_Version
                result = New CLS_BookStructure(AssemblyName, BookInfo, "Configuración de importación SQL", template)

            Catch ex As Exception
                ' Any failure, including one from GetTemplateFieldCollection, is rethrown with
                ' this method's name and the original as inner exception.
                Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
            End Try
            ' Reached only on success, so the caller gets a built structure or an exception.
            Return result
        End Function
    End Class
End Namespace
