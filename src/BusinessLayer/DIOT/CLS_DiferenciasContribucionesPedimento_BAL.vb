Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.DIOT
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.DIOT

Namespace BusinessLayer.DIOT
    ''' <summary>
    ''' The book gAduana_DiferenciasContribucionesPedimento: Diferencias de contribuciones (702).
    ''' </summary>
    Public Class CLS_DiferenciasContribucionesPedimento_BAL
        Inherits CLS_Aduana_BAL

        ''' <summary>
        ''' Each business object owns its own data-access instance, created when the object is
        ''' built. Because it is ReadOnly it is never replaced, so GetEntityObject and Save always
        ''' go through the same instance.
        ''' </summary>
        Private ReadOnly DAL As New CLS_DiferenciasContribucionesPedimento_DAL

        Public Sub New()
            ' The base class receives the book name taken from the data-access class together with
            ' the display title. This keeps the book's identity defined on the data-access side
            ' instead of being typed again here.
            MyBase.New(CLS_DiferenciasContribucionesPedimento_DAL.BookName, "Diferencias de contribuciones (702)")
        End Sub

        ''' <summary>
        ''' The columns of the .asc layout file, one under the other.
        ''' </summary>
        Public Overrides Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            ' Any failure while building the list is rethrown as a plain Exception whose message
            ' is prefixed with "GetTemplateFieldCollection: ". Callers can see which step failed,
            ' but they receive only the original message text.
            Try
                ' A fresh collection is built on every call, so a caller that changes or reorders
                ' the returned fields does not affect later calls.
                Dim _Template_Fields As New CLS_Template_Field_Collection
                Dim _Template_Field As CLS_Template_Fields

                ' A new field object must be created before each With block. If one object were
                ' reused, the same reference would be added several times and every entry would
                ' end up holding the last field's values.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    ' Every field in this book keeps Coord_X at 5 and steps Coord_Y by 20 from 5,
                    ' so field n sits at Coord_Y = 5 + 20 × (n − 1) with TabIndex n. All fields
                    ' also share Length 100, Width 112, SectionType "E" and an empty Letter, and
                    ' none is hidden or read-only.
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "Clave"
                    .FieldName = "Clave"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 1
                    .Width = 112
                End With
                ' The order of the Add calls is the order of the collection, and it matches
                ' TabIndex 1 to 9. A column inserted in the middle needs its own TabIndex, and
                ' every later field needs its TabIndex raised by 1 and its Coord_Y raised by 20.
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 25
                    .Description = "Patente"
                    .FieldName = "Patente"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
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
                    .Description = "Pedimento"
                    .FieldName = "Pedimento"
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 65
                    .Description = "SeccionAduanera"
                    .FieldName = "SeccionAduanera"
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

                ' ClaveContribucion opens the run of three NUMERO fields (TabIndex 5 to 7). They
                ' sit between the four leading TEXTO fields and the trailing TipoPedimento and
                ' date.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 85
                    .Description = "ClaveContribucion"
                    .FieldName = "ClaveContribucion"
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
                    .Description = "FormaPago"
                    .FieldName = "FormaPago"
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
                    .Description = "ImportePago"
                    .FieldName = "ImportePago"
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 145
                    .Description = "TipoPedimento"
                    .FieldName = "TipoPedimento"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 8
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' The ninth and last field lands at Coord_Y 5 + 20 × 8 = 165 and is the only FECHA
                ' column of this book. The invoice book's layout also ends with a FechaPagoReal
                ' field.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 165
                    .Description = "FechaPagoReal"
                    .FieldName = "FechaPagoReal"
                    .FieldType = "FECHA"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 9
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                Return _Template_Fields
            Catch ex As Exception
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        Public Function GetEntityObject(ByVal Row As DataRow) As CLS_DiferenciasContribucionesPedimento_Info
            Try
                ' Turning the row into an entity is left entirely to the data-access object. An
                ' error there comes back as an Exception whose message starts with
                ' "GetEntityObject: ".
                Return DAL.GetEntityObject(Row)
            Catch ex As Exception
                Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Updates the record when its Id is above 0, else inserts it.
        ''' </summary>
        Public Function Save(ByVal Info As CLS_DiferenciasContribucionesPedimento_Info) As Integer
            Try
                ' For example, Id 17 goes to Update, while Id 0 or -1 goes to Insert. The Integer
                ' result of whichever call runs is returned unchanged, and a failure in either
                ' call is rethrown with the prefix "Save: ".
                If Info.Id > 0 Then Return DAL.Update(Info)
                Return DAL.Insert(Info)
            Catch ex As Exception
                Throw New Exception(String.Format("Save: {0}", ex.Message))
            End Try
        End Function

    End Class
End Namespace
