Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.DIOT

Namespace BusinessLayer.DIOT
    ''' <summary>
    ''' The book gAduana_Mercancias: Mercancías (552).
    ''' </summary>
    Public Class CLS_Mercancias_BAL
        Inherits CLS_Aduana_BAL

        ''' <summary>
        ''' Binds this instance to the gAduana_Mercancias book and its display label. This is the
        ''' only constructor, so every instance uses that book.
        ''' </summary>
        Public Sub New()
            MyBase.New("gAduana_Mercancias", "Mercancías (552)")
        End Sub

        ''' <summary>
        ''' The columns of the .asc layout file, one under the other.
        ''' </summary>
        Public Overrides Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            ' Failures while building the layout are rethrown with the method name prefixed to the
            ' message.
            Try
                ' A new collection is built on each call, so callers can alter the returned
                ' collection without affecting later calls.
                Dim _Template_Fields As New CLS_Template_Field_Collection
                Dim _Template_Field As CLS_Template_Fields

                ' A new CLS_Template_Fields is created before every With block. Without it, the
                ' same object would be added repeatedly and end up holding the last field's
                ' values.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    ' Coord_X stays at 5 and Coord_Y = 5 + 20 × (TabIndex − 1), stacking the nine
                    ' fields vertically. For example, VinNumeroSerie at TabIndex 7 sits at 5 + 120
                    ' = 125.
                    .Coord_Y = 5
                    .Description = "Clave"
                    .FieldName = "Clave"
                    ' TEXTO fields correspond to CStr reads in GetEntityObject. The type here and
                    ' the conversion there must be changed together.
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
                    .Description = "Fraccion"
                    .FieldName = "Fraccion"
                    ' Fraccion is TEXTO in this book and read with CStr, so a value such as
                    ' "00123" keeps its leading zeros. The incidencias book stores the same field
                    ' as NUMERO.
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
                    .Description = "SecuenciaFraccion"
                    .FieldName = "SecuenciaFraccion"
                    ' NUMERO fields correspond to CDbl reads in GetEntityObject. Non-numeric text
                    ' in such a column makes that method throw.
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
                    .Description = "VinNumeroSerie"
                    .FieldName = "VinNumeroSerie"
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
                    .Description = "KilometrajeVehiculo"
                    .FieldName = "KilometrajeVehiculo"
                    ' KilometrajeVehiculo is NUMERO, so text that includes a unit, such as "1200
                    ' km", fails the CDbl conversion in GetEntityObject.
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
                    .Description = "FechaPagoReal"
                    .FieldName = "FechaPagoReal"
                    ' FECHA corresponds to CDate in GetEntityObject, which parses text according
                    ' to the current culture.
                    .FieldType = "FECHA"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    ' TabIndex 9 and Coord_Y 165 (5 + 20 × 8) close the layout. A new field would
                    ' take TabIndex 10 and Coord_Y 185.
                    .TabIndex = 9
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' The collection holds the nine fields in tab order.
                Return _Template_Fields
            Catch ex As Exception
                ' Only the inner message survives; the original exception type and stack are not
                ' attached.
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Fills the entity from a row of the layout table; a missing or blank value keeps its default.
        ''' </summary>
        Public Function GetEntityObject(ByVal Row As DataRow) As CLS_Mercancias_Info
            Try
                ' A fresh entity is built per row, so columns that fail HasValue keep the entity's
                ' initial values.
                Dim Info As New CLS_Mercancias_Info
                With Info
                    ' Columns are looked up by the entity's FieldNames keys, so a value is read
                    ' only where a key matches a FieldName string of the layout.
                    If HasValue(Row, CLS_Mercancias_Info.FieldNames.Clave) Then .Clave = CStr(Row(CLS_Mercancias_Info.FieldNames.Clave))
                    If HasValue(Row, CLS_Mercancias_Info.FieldNames.Patente) Then .Patente = CStr(Row(CLS_Mercancias_Info.FieldNames.Patente))
                    If HasValue(Row, CLS_Mercancias_Info.FieldNames.Pedimento) Then .Pedimento = CStr(Row(CLS_Mercancias_Info.FieldNames.Pedimento))
                    If HasValue(Row, CLS_Mercancias_Info.FieldNames.SeccionAduanera) Then .SeccionAduanera = CStr(Row(CLS_Mercancias_Info.FieldNames.SeccionAduanera))
                    ' CStr keeps Fraccion as text, consistent with its TEXTO layout type.
                    If HasValue(Row, CLS_Mercancias_Info.FieldNames.Fraccion) Then .Fraccion = CStr(Row(CLS_Mercancias_Info.FieldNames.Fraccion))
                    ' CDbl throws on non-numeric text, and the Catch reports it with the
                    ' "GetEntityObject: " prefix.
                    If HasValue(Row, CLS_Mercancias_Info.FieldNames.SecuenciaFraccion) Then .SecuenciaFraccion = CDbl(Row(CLS_Mercancias_Info.FieldNames.SecuenciaFraccion))
                    If HasValue(Row, CLS_Mercancias_Info.FieldNames.VinNumeroSerie) Then .VinNumeroSerie = CStr(Row(CLS_Mercancias_Info.FieldNames.VinNumeroSerie))
                    If HasValue(Row, CLS_Mercancias_Info.FieldNames.KilometrajeVehiculo) Then .KilometrajeVehiculo = CDbl(Row(CLS_Mercancias_Info.FieldNames.KilometrajeVehiculo))
                    ' The date is parsed with the current culture when the column holds text.
                    If HasValue(Row, CLS_Mercancias_Info.FieldNames.FechaPagoReal) Then .FechaPagoReal = CDate(Row(CLS_Mercancias_Info.FieldNames.FechaPagoReal))
                End With
                Return Info
            Catch ex As Exception
                Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Updates the record when its Id is above 0, else inserts it; returns the rows changed or its NUM_DOC.
        ''' </summary>
        Public Function Save(ByVal Info As CLS_Mercancias_Info) As Integer
            Try
                ' All nine properties are added in layout order. Each save writes every column,
                ' including ones left at their initial values.
                Dim FieldValues As New List(Of CLS_FieldValues)
                With Info
                    ' If Info is Nothing, reading .Clave throws NullReferenceException, which the
                    ' Catch reports as "Save: …".
                    FieldValues.Add(New CLS_FieldValues(CLS_Mercancias_Info.FieldNames.Clave, .Clave))
                    FieldValues.Add(New CLS_FieldValues(CLS_Mercancias_Info.FieldNames.Patente, .Patente))
                    FieldValues.Add(New CLS_FieldValues(CLS_Mercancias_Info.FieldNames.Pedimento, .Pedimento))
                    FieldValues.Add(New CLS_FieldValues(CLS_Mercancias_Info.FieldNames.SeccionAduanera, .SeccionAduanera))
                    FieldValues.Add(New CLS_FieldValues(CLS_Mercancias_Info.FieldNames.Fraccion, .Fraccion))
                    FieldValues.Add(New CLS_FieldValues(CLS_Mercancias_Info.FieldNames.SecuenciaFraccion, .SecuenciaFraccion))
                    FieldValues.Add(New CLS_FieldValues(CLS_Mercancias_Info.FieldNames.VinNumeroSerie, .VinNumeroSerie))
                    FieldValues.Add(New CLS_FieldValues(CLS_Mercancias_Info.FieldNames.KilometrajeVehiculo, .KilometrajeVehiculo))
                    FieldValues.Add(New CLS_FieldValues(CLS_Mercancias_Info.FieldNames.FechaPagoReal, .FechaPagoReal))
                End With
                ' An Id of 1 or more updates that record. An Id of 0 or below falls through to an
                ' insert.
                If Info.Id > 0 Then Return Functions.UpdateinBook(BookName, FieldValues, Nothing, Info.Id)
                ' Reached only for an Id of 0 or below, so a new record is created from the same
                ' field list.
                Return Functions.InsertinBook(BookName, FieldValues)
            Catch ex As Exception
                ' Update and insert failures both surface with the "Save: " prefix and only their
                ' message.
                Throw New Exception(String.Format("Save: {0}", ex.Message))
            End Try
        End Function

    End Class
End Namespace
