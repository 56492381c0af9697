Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.DIOT

Namespace BusinessLayer.DIOT
    ''' <summary>
    ''' The book gAduana_TransporteMercancias: Transporte de mercancías (502).
    ''' </summary>
    Public Class CLS_TransporteMercancias_BAL
        Inherits CLS_Aduana_BAL

        ''' <summary>
        ''' Unlike CLS_TasasPedimento_BAL, this class holds no DAL object. It maps rows and builds
        ''' field lists itself, and it writes through Functions.InsertinBook and
        ''' Functions.UpdateinBook.
        ''' </summary>
        Public Sub New()
            ' The book name is written as a literal here rather than taken from a constant.
            MyBase.New("gAduana_TransporteMercancias", "Transporte de mercancías (502)")
        End Sub

        ''' <summary>
        ''' The columns of the .asc layout file, one under the other.
        ''' </summary>
        Public Overrides Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            ' A new collection is built on each call, so a caller can change the result without
            ' affecting later calls.
            Try
                Dim _Template_Fields As New CLS_Template_Field_Collection
                Dim _Template_Field As CLS_Template_Fields

                ' Each field gets its own new CLS_Template_Fields before its With block, so no two
                ' entries share an object.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    ' Coord_X stays at 5, and Coord_Y steps by 20 from 5, so field n lands at 5 +
                    ' 20 × (n − 1). With ten fields, the last one, FechaPagoReal, is at 5 + 20 × 9
                    ' = 185.
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "Clave"
                    .FieldName = "Clave"
                    ' Every field except FechaPagoReal is TEXTO, including the RFC, CURP and
                    ' transport identifier fields. None is NUMERO, unlike the four numeric fields
                    ' in the rate-book template.
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    ' All ten fields share SectionType "E", Length 100, Width 112, an empty
                    ' Letter, Hide False and Read_Only False. Only name, position, type and
                    ' TabIndex change.
                    .SectionType = "E"
                    ' TabIndex runs from 1 to 10 in the same order as Coord_Y.
                    .TabIndex = 1
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 25
                    ' The FieldName values follow the member names of
                    ' CLS_TransporteMercancias_Info.FieldNames that GetEntityObject and Save use,
                    ' so this field is PatenteAduana here, not Patente as in the rate-book
                    ' template.
                    .Description = "PatenteAduana"
                    .FieldName = "PatenteAduana"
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
                    .Description = "NumeroPedimento"
                    .FieldName = "NumeroPedimento"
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
                    .Description = "RFCTransportista"
                    .FieldName = "RFCTransportista"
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
                    .Description = "CURPTransportista"
                    .FieldName = "CURPTransportista"
                    .FieldType = "TEXTO"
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
                    .Description = "NombreTransportista"
                    .FieldName = "NombreTransportista"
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
                    .Description = "ClavePaísTransporte"
                    ' ClavePaísTransporte keeps its accented í both here and in the FieldNames
                    ' member used below. An unaccented spelling would be a different name.
                    .FieldName = "ClavePaísTransporte"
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
                    .Description = "IdentificadorTransporte"
                    .FieldName = "IdentificadorTransporte"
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
                    .Description = "FechaPagoReal"
                    .FieldName = "FechaPagoReal"
                    ' FechaPagoReal is the only FECHA field and the only one GetEntityObject
                    ' converts with CDate.
                    .FieldType = "FECHA"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 10
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' The collection holds ten fields in all.
                Return _Template_Fields
            Catch ex As Exception
                ' The new exception carries only the method name and the original message. The
                ' original exception is not attached as its inner exception.
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Fills the entity from a row of the layout table; a missing or blank value keeps its default.
        ''' </summary>
        Public Function GetEntityObject(ByVal Row As DataRow) As CLS_TransporteMercancias_Info
            Try
                ' Each call starts from a new entity, so a field the row does not supply keeps the
                ' entity's own default rather than a value left from an earlier row.
                Dim Info As New CLS_TransporteMercancias_Info
                With Info
                    ' Each column is checked with HasValue before it is read, and text columns are
                    ' converted with CStr.
                    If HasValue(Row, CLS_TransporteMercancias_Info.FieldNames.Clave) Then .Clave = CStr(Row(CLS_TransporteMercancias_Info.FieldNames.Clave))
                    If HasValue(Row, CLS_TransporteMercancias_Info.FieldNames.PatenteAduana) Then .PatenteAduana = CStr(Row(CLS_TransporteMercancias_Info.FieldNames.PatenteAduana))
                    If HasValue(Row, CLS_TransporteMercancias_Info.FieldNames.NumeroPedimento) Then .NumeroPedimento = CStr(Row(CLS_TransporteMercancias_Info.FieldNames.NumeroPedimento))
                    If HasValue(Row, CLS_TransporteMercancias_Info.FieldNames.SeccionAduanera) Then .SeccionAduanera = CStr(Row(CLS_TransporteMercancias_Info.FieldNames.SeccionAduanera))
                    If HasValue(Row, CLS_TransporteMercancias_Info.FieldNames.RFCTransportista) Then .RFCTransportista = CStr(Row(CLS_TransporteMercancias_Info.FieldNames.RFCTransportista))
                    If HasValue(Row, CLS_TransporteMercancias_Info.FieldNames.CURPTransportista) Then .CURPTransportista = CStr(Row(CLS_TransporteMercancias_Info.FieldNames.CURPTransportista))
                    If HasValue(Row, CLS_TransporteMercancias_Info.FieldNames.NombreTransportista) Then .NombreTransportista = CStr(Row(CLS_TransporteMercancias_Info.FieldNames.NombreTransportista))
                    If HasValue(Row, CLS_TransporteMercancias_Info.FieldNames.ClavePaísTransporte) Then .ClavePaísTransporte = CStr(Row(CLS_TransporteMercancias_Info.FieldNames.ClavePaísTransporte))
                    If HasValue(Row, CLS_TransporteMercancias_Info.FieldNames.IdentificadorTransporte) Then .IdentificadorTransporte = CStr(Row(CLS_TransporteMercancias_Info.FieldNames.IdentificadorTransporte))
                    ' CDate throws on a value that is not a date. That failure is caught below and
                    ' rethrown with the "GetEntityObject: " prefix, so one bad date fails the
                    ' whole row rather than just this field.
                    If HasValue(Row, CLS_TransporteMercancias_Info.FieldNames.FechaPagoReal) Then .FechaPagoReal = CDate(Row(CLS_TransporteMercancias_Info.FieldNames.FechaPagoReal))
                End With
                ' Id is not read from the row, so it keeps whatever value the entity starts with.
                ' That value is what Save later uses to choose between update and insert.
                Return Info
            Catch ex As Exception
                ' Any conversion failure above is reported with only the method name and the
                ' original message.
                Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Updates the record when its Id is above 0, else inserts it; returns the rows changed or its NUM_DOC.
        ''' </summary>
        Public Function Save(ByVal Info As CLS_TransporteMercancias_Info) As Integer
            Try
                ' The list holds one name/value pair per book column, in the same order as the
                ' template. Id is not among them because it selects the record to update instead.
                Dim FieldValues As New List(Of CLS_FieldValues)
                With Info
                    ' Each pair uses the two-argument CLS_FieldValues constructor with no explicit
                    ' field type. CLS_ACuentaTercerosDAL, by contrast, marks MaestraId as Entero.
                    FieldValues.Add(New CLS_FieldValues(CLS_TransporteMercancias_Info.FieldNames.Clave, .Clave))
                    FieldValues.Add(New CLS_FieldValues(CLS_TransporteMercancias_Info.FieldNames.PatenteAduana, .PatenteAduana))
                    FieldValues.Add(New CLS_FieldValues(CLS_TransporteMercancias_Info.FieldNames.NumeroPedimento, .NumeroPedimento))
                    FieldValues.Add(New CLS_FieldValues(CLS_TransporteMercancias_Info.FieldNames.SeccionAduanera, .SeccionAduanera))
                    FieldValues.Add(New CLS_FieldValues(CLS_TransporteMercancias_Info.FieldNames.RFCTransportista, .RFCTransportista))
                    FieldValues.Add(New CLS_FieldValues(CLS_TransporteMercancias_Info.FieldNames.CURPTransportista, .CURPTransportista))
                    FieldValues.Add(New CLS_FieldValues(CLS_TransporteMercancias_Info.FieldNames.NombreTransportista, .NombreTransportista))
                    FieldValues.Add(New CLS_FieldValues(CLS_TransporteMercancias_Info.FieldNames.ClavePaísTransporte, .ClavePaísTransporte))
                    FieldValues.Add(New CLS_FieldValues(CLS_TransporteMercancias_Info.FieldNames.IdentificadorTransporte, .IdentificadorTransporte))
                    ' FechaPagoReal is passed as the entity holds it, not formatted as text here.
                    FieldValues.Add(New CLS_FieldValues(CLS_TransporteMercancias_Info.FieldNames.FechaPagoReal, .FechaPagoReal))
                End With
                ' With an Id above 0, UpdateinBook receives the book name, the ten pairs, Nothing
                ' as its third argument, and the Id. For example, Id 40 goes to UpdateinBook,
                ' while 0 or below falls through to the insert.
                If Info.Id > 0 Then Return Functions.UpdateinBook(BookName, FieldValues, Nothing, Info.Id)
                ' No connection string is passed here, unlike the calls in CLS_ACuentaTercerosDAL,
                ' which pass their own.
                Return Functions.InsertinBook(BookName, FieldValues)
            Catch ex As Exception
                ' Failures from either write path are rethrown with only the "Save: " prefix and
                ' the original message.
                Throw New Exception(String.Format("Save: {0}", ex.Message))
            End Try
        End Function

    End Class
End Namespace
