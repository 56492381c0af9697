Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.DIOT

Namespace BusinessLayer.DIOT
    ''' <summary>
    ''' The book gAduana_DescargoMercancias: Descargo de mercancías (512).
    ''' </summary>
    Public Class CLS_DescargoMercancias_BAL
        Inherits CLS_Aduana_BAL

        ''' <summary>
        ''' Every instance works on the same book: the base constructor receives the book name and
        ''' the display title shown in the summary above, and Save below reaches that book through
        ''' BookName rather than through a name held in this class.
        ''' </summary>
        Public Sub New()
            MyBase.New("gAduana_DescargoMercancias", "Descargo de mercancías (512)")
        End Sub

        ''' <summary>
        ''' The columns of the .asc layout file, one under the other.
        ''' </summary>
        Public Overrides Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            ' The layout is built fresh on every call and nothing is cached, so a caller may add,
            ' remove or edit entries in the returned collection without affecting what later calls
            ' return.
            Try
                Dim _Template_Fields As New CLS_Template_Field_Collection
                ' One variable is reused for all thirteen fields. Each block must begin with New
                ' CLS_Template_Fields; without it, the With block would change the very object
                ' already passed to Add for the previous field.
                Dim _Template_Field As CLS_Template_Fields

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    ' Coord_X stays 5 for every field while Coord_Y grows by 20 per field, which
                    ' gives a single column. Field n sits at Coord_Y = 5 + 20 × (n − 1), so the
                    ' 13th, TipoPedimento, lands at 5 + 240 = 245. A field appended after it would
                    ' continue at 265.
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "Clave"
                    .FieldName = "Clave"
                    ' FieldType must agree with the conversion GetEntityObject applies to the same
                    ' column: TEXTO columns are read with CStr, NUMERO with CDbl and FECHA with
                    ' CDate. Changing a type here without changing that conversion makes the form
                    ' and the entity disagree.
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    ' Length, Width, Letter, Hide, Read_Only and SectionType have the same values
                    ' in all thirteen fields. Only the position, the TabIndex, the two names and
                    ' FieldType vary from one field to the next.
                    .SectionType = "E"
                    ' TabIndex runs from 1 to 13 in the same order as Coord_Y, so the tab sequence
                    ' and the top-to-bottom order stay aligned as long as new fields keep both
                    ' counting up together.
                    .TabIndex = 1
                    .Width = 112
                End With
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 85
                    .Description = "PatenteAduanalOrig"
                    .FieldName = "PatenteAduanalOrig"
                    ' First of the five NUMERO fields. GetEntityObject reads it with CDbl, and
                    ' Save passes on the entity's value unchanged.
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
                    .Description = "PedimentoOriginal"
                    .FieldName = "PedimentoOriginal"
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
                    ' Description and FieldName both use this doubled identifier exactly as
                    ' written. GetEntityObject and Save reach the column through
                    ' CLS_DescargoMercancias_Info.FieldNames, so renaming it here needs the
                    ' matching change there.
                    .Description = "SeccionAduaneraDespOrigSeccionAduaneraDespOrig"
                    .FieldName = "SeccionAduaneraDespOrigSeccionAduaneraDespOrig"
                    .FieldType = "TEXTO"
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
                    .Description = "DocumentoOriginal"
                    .FieldName = "DocumentoOriginal"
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 165
                    .Description = "FechaOperacionOrig"
                    .FieldName = "FechaOperacionOrig"
                    ' This is the only FECHA field in this book. A row value that CDate cannot
                    ' parse makes GetEntityObject fail for the whole row, not just for this
                    ' column.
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 185
                    .Description = "FraccionOriginal"
                    .FieldName = "FraccionOriginal"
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
                    .Description = "UnidadMedida"
                    .FieldName = "UnidadMedida"
                    .FieldType = "NUMERO"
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
                    .Description = "MercanciaDescargada"
                    .FieldName = "MercanciaDescargada"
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

                ' TipoPedimento is the last field, at TabIndex 13 and Coord_Y 245. It is NUMERO,
                ' so its value passes through CDbl when a row is read.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 245
                    .Description = "TipoPedimento"
                    .FieldName = "TipoPedimento"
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

                ' Thirteen fields are returned, in the same order in which GetEntityObject reads
                ' them and Save writes them.
                Return _Template_Fields
            Catch ex As Exception
                ' Any failure is rethrown as a plain Exception whose message is
                ' "GetTemplateFieldCollection: " followed by the original message. Only that
                ' message text is carried over to the caller.
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Fills the entity from a row of the layout table; a missing or blank value keeps its default.
        ''' </summary>
        Public Function GetEntityObject(ByVal Row As DataRow) As CLS_DescargoMercancias_Info
            ' Id is not read from the row, so the entity keeps whatever Id its constructor gives
            ' it. That Id is what later decides Save's update-or-insert branch, so a caller
            ' updating an existing record must set Id itself.
            Try
                Dim Info As New CLS_DescargoMercancias_Info
                With Info
                    ' Columns are handled independently: each is checked with HasValue and
                    ' converted on its own. Their order here therefore does not matter, and adding
                    ' a column means one more line of the same shape.
                    If HasValue(Row, CLS_DescargoMercancias_Info.FieldNames.Clave) Then .Clave = CStr(Row(CLS_DescargoMercancias_Info.FieldNames.Clave))
                    If HasValue(Row, CLS_DescargoMercancias_Info.FieldNames.Patente) Then .Patente = CStr(Row(CLS_DescargoMercancias_Info.FieldNames.Patente))
                    If HasValue(Row, CLS_DescargoMercancias_Info.FieldNames.Pedimento) Then .Pedimento = CStr(Row(CLS_DescargoMercancias_Info.FieldNames.Pedimento))
                    If HasValue(Row, CLS_DescargoMercancias_Info.FieldNames.SeccionAduanera) Then .SeccionAduanera = CStr(Row(CLS_DescargoMercancias_Info.FieldNames.SeccionAduanera))
                    ' CDbl parses text using the current culture, so "1.5" and "1,5" can give
                    ' different results depending on regional settings. A value such as "abc"
                    ' throws InvalidCastException.
                    If HasValue(Row, CLS_DescargoMercancias_Info.FieldNames.PatenteAduanalOrig) Then .PatenteAduanalOrig = CDbl(Row(CLS_DescargoMercancias_Info.FieldNames.PatenteAduanalOrig))
                    If HasValue(Row, CLS_DescargoMercancias_Info.FieldNames.PedimentoOriginal) Then .PedimentoOriginal = CDbl(Row(CLS_DescargoMercancias_Info.FieldNames.PedimentoOriginal))
                    If HasValue(Row, CLS_DescargoMercancias_Info.FieldNames.SeccionAduaneraDespOrigSeccionAduaneraDespOrig) Then .SeccionAduaneraDespOrigSeccionAduaneraDespOrig = CStr(Row(CLS_DescargoMercancias_Info.FieldNames.SeccionAduaneraDespOrigSeccionAduaneraDespOrig))
                    If HasValue(Row, CLS_DescargoMercancias_Info.FieldNames.DocumentoOriginal) Then .DocumentoOriginal = CStr(Row(CLS_DescargoMercancias_Info.FieldNames.DocumentoOriginal))
                    ' CDate also parses text by the current culture, so a day-first date string
                    ' may be read month-first under another culture, or may be rejected.
                    If HasValue(Row, CLS_DescargoMercancias_Info.FieldNames.FechaOperacionOrig) Then .FechaOperacionOrig = CDate(Row(CLS_DescargoMercancias_Info.FieldNames.FechaOperacionOrig))
                    If HasValue(Row, CLS_DescargoMercancias_Info.FieldNames.FraccionOriginal) Then .FraccionOriginal = CStr(Row(CLS_DescargoMercancias_Info.FieldNames.FraccionOriginal))
                    If HasValue(Row, CLS_DescargoMercancias_Info.FieldNames.UnidadMedida) Then .UnidadMedida = CDbl(Row(CLS_DescargoMercancias_Info.FieldNames.UnidadMedida))
                    If HasValue(Row, CLS_DescargoMercancias_Info.FieldNames.MercanciaDescargada) Then .MercanciaDescargada = CDbl(Row(CLS_DescargoMercancias_Info.FieldNames.MercanciaDescargada))
                    If HasValue(Row, CLS_DescargoMercancias_Info.FieldNames.TipoPedimento) Then .TipoPedimento = CDbl(Row(CLS_DescargoMercancias_Info.FieldNames.TipoPedimento))
                End With
                Return Info
            Catch ex As Exception
                ' A failed conversion in any column aborts the whole row, so no partly filled
                ' entity is returned. The caller sees "GetEntityObject: " plus the original
                ' message.
                Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Updates the record when its Id is above 0, else inserts it; returns the rows changed or its NUM_DOC.
        ''' </summary>
        Public Function Save(ByVal Info As CLS_DescargoMercancias_Info) As Integer
            Try
                ' Values are added in the same order as the layout. Id is not among them; it only
                ' selects which record UpdateinBook changes.
                Dim FieldValues As New List(Of CLS_FieldValues)
                With Info
                    FieldValues.Add(New CLS_FieldValues(CLS_DescargoMercancias_Info.FieldNames.Clave, .Clave))
                    FieldValues.Add(New CLS_FieldValues(CLS_DescargoMercancias_Info.FieldNames.Patente, .Patente))
                    FieldValues.Add(New CLS_FieldValues(CLS_DescargoMercancias_Info.FieldNames.Pedimento, .Pedimento))
                    FieldValues.Add(New CLS_FieldValues(CLS_DescargoMercancias_Info.FieldNames.SeccionAduanera, .SeccionAduanera))
                    FieldValues.Add(New CLS_FieldValues(CLS_DescargoMercancias_Info.FieldNames.PatenteAduanalOrig, .PatenteAduanalOrig))
                    FieldValues.Add(New CLS_FieldValues(CLS_DescargoMercancias_Info.FieldNames.PedimentoOriginal, .PedimentoOriginal))
                    FieldValues.Add(New CLS_FieldValues(CLS_DescargoMercancias_Info.FieldNames.SeccionAduaneraDespOrigSeccionAduaneraDespOrig, .SeccionAduaneraDespOrigSeccionAduaneraDespOrig))
                    FieldValues.Add(New CLS_FieldValues(CLS_DescargoMercancias_Info.FieldNames.DocumentoOriginal, .DocumentoOriginal))
                    ' The entity's value goes in as it stands. If the source row had no value for
                    ' this column, GetEntityObject left the entity's default in place, and that
                    ' default is what gets stored.
                    FieldValues.Add(New CLS_FieldValues(CLS_DescargoMercancias_Info.FieldNames.FechaOperacionOrig, .FechaOperacionOrig))
                    FieldValues.Add(New CLS_FieldValues(CLS_DescargoMercancias_Info.FieldNames.FraccionOriginal, .FraccionOriginal))
                    FieldValues.Add(New CLS_FieldValues(CLS_DescargoMercancias_Info.FieldNames.UnidadMedida, .UnidadMedida))
                    FieldValues.Add(New CLS_FieldValues(CLS_DescargoMercancias_Info.FieldNames.MercanciaDescargada, .MercanciaDescargada))
                    FieldValues.Add(New CLS_FieldValues(CLS_DescargoMercancias_Info.FieldNames.TipoPedimento, .TipoPedimento))
                End With
                ' Id decides the branch. With Id 42, the call is UpdateinBook(BookName,
                ' FieldValues, Nothing, 42). With Id 0 or any negative value, the next line
                ' inserts a new record instead.
                If Info.Id > 0 Then Return Functions.UpdateinBook(BookName, FieldValues, Nothing, Info.Id)
                Return Functions.InsertinBook(BookName, FieldValues)
            Catch ex As Exception
                ' Errors from building the list or from either data call surface with the "Save: "
                ' prefix in front of the original message.
                Throw New Exception(String.Format("Save: {0}", ex.Message))
            End Try
        End Function

    End Class
End Namespace
