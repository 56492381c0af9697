Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

Namespace BusinessLayer
    ''' <summary>
    ''' The transferred taxes of the imported CFDI (gTraslados).
    ''' </summary>
    Public Class CLS_gTrasladosBAL
        ''' <summary>
        ''' This constant names the book that Save writes into and that GetBookStructure describes.
        ''' Both uses must name the same book for saved taxes to match the declared template.
        ''' </summary>
        Public Const m_BookName As String = "gTraslados"
        Public Const m_Version As String = "1.0.0.0"

        ''' <summary>
        ''' Inserts the tax and returns its NUM_DOC.
        ''' </summary>
        Public Function Save(Traslado As CLS_gTrasladosInfo, ConnectionString As String) As Integer
            ' The column names come from CLS_gTrasladosInfo.FieldNames, not from literal strings.
            ' Save and the template fields therefore line up only as far as those constants equal
            ' the FieldName values declared below.
            Dim FN As New CLS_gTrasladosInfo.FieldNames
            ' Inside With, each ".Member" reads from Traslado. If Traslado is Nothing, the first
            ' such read raises NullReferenceException. Save has no Try, so that error, like any
            ' error from InsertinBook, reaches the caller unwrapped.
            With Traslado
                ' IdComprobante is sent as Entero, and tasa, importe and Base as Numeric.
                ' Clave_Impuesto, impuesto and TipoFactor carry no explicit type, so
                ' CLS_FieldValues applies its own default. The explicit ConnectionString picks the
                ' target database, unlike the default inserts of the catalogue books. Save returns
                ' the Integer that InsertinBook returns.
                Return Functions.InsertinBook(m_BookName, New List(Of CLS_FieldValues) From {
                    New CLS_FieldValues(FN.IdComprobante, .IdComprobante, ModEnums.FieldType.Entero),
                    New CLS_FieldValues(FN.Clave_Impuesto, .Clave_Impuesto),
                    New CLS_FieldValues(FN.impuesto, .impuesto),
                    New CLS_FieldValues(FN.TipoFactor, .TipoFactor),
                    New CLS_FieldValues(FN.tasa, .tasa, ModEnums.FieldType.Numeric),
                    New CLS_FieldValues(FN.importe, .importe, ModEnums.FieldType.Numeric),
                    New CLS_FieldValues(FN.Base, .Base, ModEnums.FieldType.Numeric)}, Nothing, ConnectionString)
            End With
        End Function

        Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            Try
                Dim _Template_Fields As New CLS_Template_Field_Collection
                Dim _Template_Field As New CLS_Template_Fields

                ' Seven fields stack at Coord_X 5. Coord_Y runs from 5 to 125 in steps of 20, and
                ' TabIndex runs 1 to 7 in the same order, so entry order follows screen order.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "IdComprobante"
                    .FieldName = "IdComprobante"
                    ' The four NUMERO fields here are IdComprobante, tasa, importe and Base. These
                    ' are the same four that Save sends with an explicit Entero or Numeric type.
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 25
                    .Description = "Clave_Impuesto"
                    .FieldName = "Clave_Impuesto"
                    .FieldType = "TEXTO"
                    .Hide = False
                    ' Each text field in this template allows 50 characters, and each numeric
                    ' field has Length 100.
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
                    .Description = "impuesto"
                    .FieldName = "impuesto"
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
                    .Description = "Tipo Factor"
                    ' This FieldName contains a space. Save does not use this string; it writes
                    ' through FN.TipoFactor, so a change to either name has to be matched in the
                    ' other.
                    .FieldName = "Tipo Factor"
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
                    .Description = "tasa"
                    .FieldName = "tasa"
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
                    .Description = "importe"
                    .FieldName = "importe"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 6
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 125
                    .Description = "Base"
                    .FieldName = "Base"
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

                Return _Template_Fields
            Catch ex As Exception
                ' The rethrown exception keeps only the prefixed message, not the original as
                ' InnerException.
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Dim result As CLS_BookStructure = Nothing

            Try
                Dim BookInfo As New CLS_BookInfo

                BookInfo.Description = "Impuestos trasladados"
                BookInfo.IsForModule = True
                BookInfo.Name = m_BookName

                Dim template As New CLS_Template
                template.Description = m_BookName
                template.Fields = Me.GetTemplateFieldCollection
                template.Version = m_Version
                ' The third argument repeats the text of BookInfo.Description, "Impuestos
                ' trasladados". Edit both strings together.
                result = New CLS_BookStructure(AssemblyName, BookInfo, "Impuestos trasladados", template)

            Catch ex As Exception
                ' Here the original exception is attached, so its type and stack trace stay
                ' reachable through InnerException.
                Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
            End Try
            Return result
        End Function

    End Class
End Namespace
