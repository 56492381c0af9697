Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.DIOT

Namespace BusinessLayer.DIOT
    ''' <summary>
    ''' The book gAduana_Resumen: Resumen.
    ''' </summary>
    Public Class CLS_Resumen_BAL
        Inherits CLS_Aduana_BAL

        ''' <summary>
        ''' The first argument names the book, and the second is the text shown for it. Both go to
        ''' the CLS_Aduana_BAL constructor. Save later passes the inherited BookName to the insert
        ''' and update calls.
        ''' </summary>
        Public Sub New()
            MyBase.New("gAduana_Resumen", "Resumen")
        End Sub

        ''' <summary>
        ''' The columns of the .asc layout file, one under the other.
        ''' </summary>
        Public Overrides Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            ' Builds seven column definitions in a fixed order: NumFolio, RFCoPatenteAduanal,
            ' FechaInicial, FechaFinal, FechaEjecucion, TotalFracciones, TotalContribuciones.
            ' GetEntityObject and Save use the same seven names in the same order. A column added
            ' or removed here must also be added or removed in both methods and in
            ' CLS_Resumen_Info.FieldNames.
            Try
                Dim _Template_Fields As New CLS_Template_Field_Collection
                ' This one variable is reused for every column. Each block assigns a new instance
                ' to it first, so the properties set for one column do not change an entry already
                ' added.
                Dim _Template_Field As CLS_Template_Fields

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    ' Every column sits at X 5, and Y grows by 20 per column. TabIndex grows by 1
                    ' in the same order, so the columns stack one under the other.
                    .Coord_Y = 5
                    .Description = "NumFolio"
                    .FieldName = "NumFolio"
                    ' FieldType sets how GetEntityObject reads the value: TEXTO columns are read
                    ' with CStr, FECHA with CDate and NUMERO with CDbl. A changed type here needs
                    ' the matching conversion changed there.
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 25
                    .Description = "RFCoPatenteAduanal"
                    .FieldName = "RFCoPatenteAduanal"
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
                    .Description = "FechaInicial"
                    .FieldName = "FechaInicial"
                    ' FechaInicial, FechaFinal and FechaEjecucion are FECHA columns.
                    ' GetEntityObject turns them into Date values with CDate.
                    .FieldType = "FECHA"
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
                    .Description = "FechaFinal"
                    .FieldName = "FechaFinal"
                    .FieldType = "FECHA"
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
                    .Description = "FechaEjecucion"
                    .FieldName = "FechaEjecucion"
                    .FieldType = "FECHA"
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
                    .Description = "TotalFracciones"
                    .FieldName = "TotalFracciones"
                    ' TotalFracciones is a NUMERO column and is read as a Double. A fractional
                    ' value is kept as it is, not rounded to a whole number.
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
                    ' This is the seventh and last column, so its Y is 5 + 20 × 6 = 125 and its
                    ' TabIndex is 7.
                    .Coord_Y = 125
                    .Description = "TotalContribuciones"
                    .FieldName = "TotalContribuciones"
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
                ' Any failure is rethrown as a plain Exception whose message starts with the
                ' method name. Only the message is carried over, so the original exception type
                ' and stack trace are not available to callers.
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Fills the entity from a row of the layout table; a missing or blank value keeps its default.
        ''' </summary>
        Public Function GetEntityObject(ByVal Row As DataRow) As CLS_Resumen_Info
            Try
                ' Each property starts at its type's default: Nothing for strings, the zero Date
                ' for dates and 0 for Doubles. Those defaults remain wherever the row gives no
                ' value.
                Dim Info As New CLS_Resumen_Info
                With Info
                    If HasValue(Row, CLS_Resumen_Info.FieldNames.NumFolio) Then .NumFolio = CStr(Row(CLS_Resumen_Info.FieldNames.NumFolio))
                    If HasValue(Row, CLS_Resumen_Info.FieldNames.RFCoPatenteAduanal) Then .RFCoPatenteAduanal = CStr(Row(CLS_Resumen_Info.FieldNames.RFCoPatenteAduanal))
                    ' When the cell holds a string, CDate parses it under the current culture. A
                    ' value it cannot turn into a date throws, and the whole row fails instead of
                    ' leaving only this field at its default.
                    If HasValue(Row, CLS_Resumen_Info.FieldNames.FechaInicial) Then .FechaInicial = CDate(Row(CLS_Resumen_Info.FieldNames.FechaInicial))
                    If HasValue(Row, CLS_Resumen_Info.FieldNames.FechaFinal) Then .FechaFinal = CDate(Row(CLS_Resumen_Info.FieldNames.FechaFinal))
                    If HasValue(Row, CLS_Resumen_Info.FieldNames.FechaEjecucion) Then .FechaEjecucion = CDate(Row(CLS_Resumen_Info.FieldNames.FechaEjecucion))
                    If HasValue(Row, CLS_Resumen_Info.FieldNames.TotalFracciones) Then .TotalFracciones = CDbl(Row(CLS_Resumen_Info.FieldNames.TotalFracciones))
                    If HasValue(Row, CLS_Resumen_Info.FieldNames.TotalContribuciones) Then .TotalContribuciones = CDbl(Row(CLS_Resumen_Info.FieldNames.TotalContribuciones))
                End With
                Return Info
            Catch ex As Exception
                ' A cast failure on any column ends up here. Because the column is not named, the
                ' message gives only the conversion error prefixed with "GetEntityObject".
                Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Updates the record when its Id is above 0, else inserts it; returns the rows changed or its NUM_DOC.
        ''' </summary>
        Public Function Save(ByVal Info As CLS_Resumen_Info) As Integer
            Try
                ' All seven values are sent on both insert and update. This includes any defaults
                ' that GetEntityObject left in place, so an update passes a zero Date or 0 for
                ' fields the row did not supply.
                Dim FieldValues As New List(Of CLS_FieldValues)
                With Info
                    FieldValues.Add(New CLS_FieldValues(CLS_Resumen_Info.FieldNames.NumFolio, .NumFolio))
                    FieldValues.Add(New CLS_FieldValues(CLS_Resumen_Info.FieldNames.RFCoPatenteAduanal, .RFCoPatenteAduanal))
                    FieldValues.Add(New CLS_FieldValues(CLS_Resumen_Info.FieldNames.FechaInicial, .FechaInicial))
                    FieldValues.Add(New CLS_FieldValues(CLS_Resumen_Info.FieldNames.FechaFinal, .FechaFinal))
                    FieldValues.Add(New CLS_FieldValues(CLS_Resumen_Info.FieldNames.FechaEjecucion, .FechaEjecucion))
                    FieldValues.Add(New CLS_FieldValues(CLS_Resumen_Info.FieldNames.TotalFracciones, .TotalFracciones))
                    FieldValues.Add(New CLS_FieldValues(CLS_Resumen_Info.FieldNames.TotalContribuciones, .TotalContribuciones))
                End With
                ' With Info.Id = 12, record 12 is updated and Nothing is passed as the third
                ' argument. With Id 0 or any negative value, a new record is inserted. Save never
                ' changes Info.Id, so a second Save of the same instance takes the same branch
                ' again.
                If Info.Id > 0 Then Return Functions.UpdateinBook(BookName, FieldValues, Nothing, Info.Id)
                Return Functions.InsertinBook(BookName, FieldValues)
            Catch ex As Exception
                Throw New Exception(String.Format("Save: {0}", ex.Message))
            End Try
        End Function

    End Class
End Namespace
