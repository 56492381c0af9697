Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.DIOT

Namespace BusinessLayer.DIOT
    ''' <summary>
    ''' The book gAduana_Rectificaciones: Rectificaciones (701).
    ''' </summary>
    Public Class CLS_Rectificaciones_BAL
        Inherits CLS_Aduana_BAL

        Public Sub New()
            ' The first string is the book name from the class summary and the second its title;
            ' the Save method below reaches the book only through the inherited BookName.
            MyBase.New("gAduana_Rectificaciones", "Rectificaciones (701)")
        End Sub

        ''' <summary>
        ''' The columns of the .asc layout file, one under the other.
        ''' </summary>
        Public Overrides Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            ' Fifteen fields are built and added one after another, top to bottom. A failure at
            ' any step is rethrown with the method name prepended to its message.
            Try
                ' The collection is returned only after all fifteen Add calls succeed, so no
                ' caller ever receives a partial layout.
                Dim _Template_Fields As New CLS_Template_Field_Collection
                Dim _Template_Field As CLS_Template_Fields

                ' Each column gets a new instance; the single variable is reassigned before every
                ' block.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    ' X stays at 5 and Y climbs by 20 per field, so field n sits at Y = 5 + 20 ×
                    ' (n − 1). The fifteenth field, FechaPagoReal, ends up at 5 + 20 × 14 = 285.
                    ' Adding a field in the middle means moving the Y and TabIndex of every field
                    ' after it.
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "Clave"
                    .FieldName = "Clave"
                    ' The conversion in GetEntityObject follows this type: TEXTO fields are read
                    ' with CStr, NUMERO with CDbl and FECHA with CDate. Keep the two in step when
                    ' a type changes.
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    ' All fifteen fields share section type E, length 100 and width 112, and each
                    ' TabIndex equals its position in the stack.
                    .SectionType = "E"
                    .TabIndex = 1
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    ' The first four fields, Clave, Patente, Pedimento and SeccionAduanera, have
                    ' the same names, types and positions as the first four in the Permisos book.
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 85
                    ' GetEntityObject and Save address this column only through
                    ' CLS_Rectificaciones_Info.FieldNames, so renaming it here alone leaves them
                    ' unchanged.
                    .Description = "ClaveDocumento"
                    .FieldName = "ClaveDocumento"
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 105
                    .Description = "FechaPago"
                    .FieldName = "FechaPago"
                    ' FechaPago is the first of three FECHA fields here, along with
                    ' FechaOperacionAnterior and FechaPagoReal. All three are read with CDate,
                    ' which parses text cells by the current culture.
                    .FieldType = "FECHA"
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
                    .Description = "PedimentoAnterior"
                    .FieldName = "PedimentoAnterior"
                    ' PedimentoAnterior is NUMERO, unlike Pedimento above, which is TEXTO. It is
                    ' therefore read with CDbl, and a cell such as "0012345" arrives as 12345.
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
                    .Description = "PatenteAnterior"
                    .FieldName = "PatenteAnterior"
                    ' PatenteAnterior is also NUMERO while Patente is TEXTO. CDbl turns "0345"
                    ' into 345 and throws on a value containing letters.
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 8
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 165
                    .Description = "SeccionAduaneraAnterior"
                    .FieldName = "SeccionAduaneraAnterior"
                    ' The remaining Anterior and Orig columns are TEXTO, except PedimentoOriginal,
                    ' so they pass through CStr with their characters kept as read.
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
                    .Description = "DocumentoAnterior"
                    .FieldName = "DocumentoAnterior"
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
                    .Description = "FechaOperacionAnterior"
                    .FieldName = "FechaOperacionAnterior"
                    .FieldType = "FECHA"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 11
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 225
                    .Description = "PedimentoOriginal"
                    .FieldName = "PedimentoOriginal"
                    ' PedimentoOriginal is the third and last NUMERO field, converted with CDbl
                    ' just like PedimentoAnterior and PatenteAnterior.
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 245
                    .Description = "PatenteAduanalOrig"
                    .FieldName = "PatenteAduanalOrig"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 13
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 265
                    .Description = "SeccionAduaneraDespOrig"
                    .FieldName = "SeccionAduaneraDespOrig"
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    ' Y = 285 is the lowest position in either book's layout, because this book
                    ' has three more fields than Permisos.
                    .Coord_Y = 285
                    .Description = "FechaPagoReal"
                    .FieldName = "FechaPagoReal"
                    .FieldType = "FECHA"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 15
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' The fields are returned in insertion order, which matches TabIndex 1 through 15.
                Return _Template_Fields
            Catch ex As Exception
                ' Only the message survives, prefixed with "GetTemplateFieldCollection: "; the
                ' original exception is not attached as an inner exception.
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Fills the entity from a row of the layout table; a missing or blank value keeps its default.
        ''' </summary>
        Public Function GetEntityObject(ByVal Row As DataRow) As CLS_Rectificaciones_Info
            ' The fifteen columns are converted in template order. The first conversion that
            ' throws ends the method, and the caller never receives a partly filled entity.
            Try
                ' No column is copied into Id, so the returned entity keeps the Id a new
                ' CLS_Rectificaciones_Info starts with, and Save later branches on that Id.
                Dim Info As New CLS_Rectificaciones_Info
                With Info
                    If HasValue(Row, CLS_Rectificaciones_Info.FieldNames.Clave) Then .Clave = CStr(Row(CLS_Rectificaciones_Info.FieldNames.Clave))
                    If HasValue(Row, CLS_Rectificaciones_Info.FieldNames.Patente) Then .Patente = CStr(Row(CLS_Rectificaciones_Info.FieldNames.Patente))
                    If HasValue(Row, CLS_Rectificaciones_Info.FieldNames.Pedimento) Then .Pedimento = CStr(Row(CLS_Rectificaciones_Info.FieldNames.Pedimento))
                    If HasValue(Row, CLS_Rectificaciones_Info.FieldNames.SeccionAduanera) Then .SeccionAduanera = CStr(Row(CLS_Rectificaciones_Info.FieldNames.SeccionAduanera))
                    If HasValue(Row, CLS_Rectificaciones_Info.FieldNames.ClaveDocumento) Then .ClaveDocumento = CStr(Row(CLS_Rectificaciones_Info.FieldNames.ClaveDocumento))
                    ' CDate takes a DateTime cell directly and parses a text cell. Unparseable
                    ' text throws and is reported through the Catch below.
                    If HasValue(Row, CLS_Rectificaciones_Info.FieldNames.FechaPago) Then .FechaPago = CDate(Row(CLS_Rectificaciones_Info.FieldNames.FechaPago))
                    If HasValue(Row, CLS_Rectificaciones_Info.FieldNames.PedimentoAnterior) Then .PedimentoAnterior = CDbl(Row(CLS_Rectificaciones_Info.FieldNames.PedimentoAnterior))
                    ' PatenteAnterior is assigned a Double here, while Patente above gets a
                    ' String, following their NUMERO and TEXTO template types.
                    If HasValue(Row, CLS_Rectificaciones_Info.FieldNames.PatenteAnterior) Then .PatenteAnterior = CDbl(Row(CLS_Rectificaciones_Info.FieldNames.PatenteAnterior))
                    If HasValue(Row, CLS_Rectificaciones_Info.FieldNames.SeccionAduaneraAnterior) Then .SeccionAduaneraAnterior = CStr(Row(CLS_Rectificaciones_Info.FieldNames.SeccionAduaneraAnterior))
                    If HasValue(Row, CLS_Rectificaciones_Info.FieldNames.DocumentoAnterior) Then .DocumentoAnterior = CStr(Row(CLS_Rectificaciones_Info.FieldNames.DocumentoAnterior))
                    If HasValue(Row, CLS_Rectificaciones_Info.FieldNames.FechaOperacionAnterior) Then .FechaOperacionAnterior = CDate(Row(CLS_Rectificaciones_Info.FieldNames.FechaOperacionAnterior))
                    ' A text cell such as "12a" makes CDbl throw InvalidCastException, which ends
                    ' the whole fill.
                    If HasValue(Row, CLS_Rectificaciones_Info.FieldNames.PedimentoOriginal) Then .PedimentoOriginal = CDbl(Row(CLS_Rectificaciones_Info.FieldNames.PedimentoOriginal))
                    If HasValue(Row, CLS_Rectificaciones_Info.FieldNames.PatenteAduanalOrig) Then .PatenteAduanalOrig = CStr(Row(CLS_Rectificaciones_Info.FieldNames.PatenteAduanalOrig))
                    If HasValue(Row, CLS_Rectificaciones_Info.FieldNames.SeccionAduaneraDespOrig) Then .SeccionAduaneraDespOrig = CStr(Row(CLS_Rectificaciones_Info.FieldNames.SeccionAduaneraDespOrig))
                    ' FechaPagoReal is the last column read, so an error in any earlier column
                    ' stops the method before this line runs.
                    If HasValue(Row, CLS_Rectificaciones_Info.FieldNames.FechaPagoReal) Then .FechaPagoReal = CDate(Row(CLS_Rectificaciones_Info.FieldNames.FechaPagoReal))
                End With
                ' The entity is returned only when every present column converted without error.
                Return Info
            Catch ex As Exception
                ' The caller sees "GetEntityObject: " followed by the conversion message.
                Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Updates the record when its Id is above 0, else inserts it; returns the rows changed or its NUM_DOC.
        ''' </summary>
        Public Function Save(ByVal Info As CLS_Rectificaciones_Info) As Integer
            ' All fifteen columns are sent on both the update and the insert path. An update
            ' therefore overwrites each column with the entity's current value, including defaults
            ' the caller never changed.
            Try
                ' The pairs are built in template order, each joining a FieldNames entry with the
                ' entity's current value.
                Dim FieldValues As New List(Of CLS_FieldValues)
                With Info
                    FieldValues.Add(New CLS_FieldValues(CLS_Rectificaciones_Info.FieldNames.Clave, .Clave))
                    FieldValues.Add(New CLS_FieldValues(CLS_Rectificaciones_Info.FieldNames.Patente, .Patente))
                    FieldValues.Add(New CLS_FieldValues(CLS_Rectificaciones_Info.FieldNames.Pedimento, .Pedimento))
                    FieldValues.Add(New CLS_FieldValues(CLS_Rectificaciones_Info.FieldNames.SeccionAduanera, .SeccionAduanera))
                    FieldValues.Add(New CLS_FieldValues(CLS_Rectificaciones_Info.FieldNames.ClaveDocumento, .ClaveDocumento))
                    ' FechaPago, FechaOperacionAnterior and FechaPagoReal go in as dates, and
                    ' PedimentoAnterior, PatenteAnterior and PedimentoOriginal as Doubles,
                    ' mirroring their FECHA and NUMERO template types.
                    FieldValues.Add(New CLS_FieldValues(CLS_Rectificaciones_Info.FieldNames.FechaPago, .FechaPago))
                    FieldValues.Add(New CLS_FieldValues(CLS_Rectificaciones_Info.FieldNames.PedimentoAnterior, .PedimentoAnterior))
                    FieldValues.Add(New CLS_FieldValues(CLS_Rectificaciones_Info.FieldNames.PatenteAnterior, .PatenteAnterior))
                    FieldValues.Add(New CLS_FieldValues(CLS_Rectificaciones_Info.FieldNames.SeccionAduaneraAnterior, .SeccionAduaneraAnterior))
                    FieldValues.Add(New CLS_FieldValues(CLS_Rectificaciones_Info.FieldNames.DocumentoAnterior, .DocumentoAnterior))
                    FieldValues.Add(New CLS_FieldValues(CLS_Rectificaciones_Info.FieldNames.FechaOperacionAnterior, .FechaOperacionAnterior))
                    FieldValues.Add(New CLS_FieldValues(CLS_Rectificaciones_Info.FieldNames.PedimentoOriginal, .PedimentoOriginal))
                    FieldValues.Add(New CLS_FieldValues(CLS_Rectificaciones_Info.FieldNames.PatenteAduanalOrig, .PatenteAduanalOrig))
                    FieldValues.Add(New CLS_FieldValues(CLS_Rectificaciones_Info.FieldNames.SeccionAduaneraDespOrig, .SeccionAduaneraDespOrig))
                    ' FechaPagoReal closes the list, matching its last place in the template.
                    FieldValues.Add(New CLS_FieldValues(CLS_Rectificaciones_Info.FieldNames.FechaPagoReal, .FechaPagoReal))
                End With
                ' The Id picks the path: Id 12 updates record 12 and returns the rows changed,
                ' while Id 0 or a negative Id goes on to the insert.
                If Info.Id > 0 Then Return Functions.UpdateinBook(BookName, FieldValues, Nothing, Info.Id)
                ' This line is reached only when Id is 0 or less, and the insert's result is
                ' returned unchanged as the Integer.
                Return Functions.InsertinBook(BookName, FieldValues)
            Catch ex As Exception
                ' Errors from building the list or from either book call are rethrown as "Save: "
                ' plus their message.
                Throw New Exception(String.Format("Save: {0}", ex.Message))
            End Try
        End Function

    End Class
End Namespace
