Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.DIOT
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.DIOT

Namespace BusinessLayer.DIOT
    ''' <summary>
    ''' The book gAduana_Partidas: Partidas del pedimento (551).
    ''' </summary>
    Public Class CLS_Partidas_BAL
        Inherits CLS_Aduana_BAL

        ''' <summary>
        ''' One data-access object is created with each instance and shared by GetEntityObject and
        ''' Save. This class hands row mapping and writing to it instead of building field lists
        ''' itself, so the column handling for this book lives in CLS_Partidas_DAL rather than here.
        ''' </summary>
        Private ReadOnly DAL As New CLS_Partidas_DAL

        Public Sub New()
            ' The book name comes from the shared BookName member of CLS_Partidas_DAL, so the base
            ' class and the data-access object are named from one place. Changing the name there
            ' changes it for this class too.
            MyBase.New(CLS_Partidas_DAL.BookName, "Partidas del pedimento (551)")
        End Sub

        ''' <summary>
        ''' The columns of the .asc layout file, one under the other.
        ''' </summary>
        Public Overrides Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            ' Any error while building the list is rethrown as a plain Exception carrying only the
            ' method name and the original message. No inner exception is attached, so callers
            ' lose the original exception type and stack.
            Try
                Dim _Template_Fields As New CLS_Template_Field_Collection
                ' The variable is reused, but every block starts with a New instance. Dropping
                ' that line would add the same object repeatedly and leave every entry with the
                ' last field's settings.
                Dim _Template_Field As CLS_Template_Fields

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    ' The 31 fields form one column: Coord_X is fixed at 5, and Coord_Y starts at
                    ' 5 and rises by 20 each time, so field n sits at 5 + (n − 1) × 20. For the
                    ' last field, FechaPagoReal, that gives 5 + 30 × 20 = 605, and TabIndex runs 1
                    ' to 31 in the same order.
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "Clave"
                    .FieldName = "Clave"
                    ' FieldType is TEXTO, NUMERO or FECHA, but this class does no conversion of
                    ' its own, since reading a row is passed to DAL.GetEntityObject. This list and
                    ' the DAL's reading of the same columns live apart and have to be changed
                    ' together when a column is added or renamed.
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    ' Every field shares section E, length 100, width 112 and the same visible,
                    ' editable settings. Only the name, position, tab order and type change
                    ' between blocks.
                    .SectionType = "E"
                    .TabIndex = 1
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' Each block's Coord_Y and TabIndex are set by hand. Inserting a field in the
                ' middle means shifting the Y by 20 and the TabIndex by 1 for every block after
                ' it.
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

                ' Clave, Patente, Pedimento and SeccionAduanera open the list as they do in
                ' CLS_ObservacionesPedimento_BAL, at Y 5, 25, 45 and 65 with tab indexes 1 to 4.
                ' The fields specific to this book start after them.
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

                ' Fraccion is kept as text, its sequence at TabIndex 6 is numeric, and the
                ' subdivision at TabIndex 7 is text again. The three Fraccion-related columns
                ' therefore do not share one type.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 85
                    .Description = "Fraccion"
                    .FieldName = "Fraccion"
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
                    .Description = "SubdivisionFraccion"
                    .FieldName = "SubdivisionFraccion"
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
                    .Description = "DescripcionMercancia"
                    .FieldName = "DescripcionMercancia"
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

                ' From PrecioUnitario at TabIndex 9 through CantidadUMComercial at 13, every field
                ' is NUMERO, at Y 165 to 245. This is the longest run of numeric columns in the
                ' layout.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 165
                    .Description = "PrecioUnitario"
                    .FieldName = "PrecioUnitario"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 9
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' ValorAduana, ValorComercial and ValorDolares are three separate numeric fields
                ' at Y 185, 205 and 225. None of them is derived from another anywhere in this
                ' class.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 185
                    .Description = "ValorAduana"
                    .FieldName = "ValorAduana"
                    .FieldType = "NUMERO"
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
                    .Description = "ValorComercial"
                    .FieldName = "ValorComercial"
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
                    .Description = "ValorDolares"
                    .FieldName = "ValorDolares"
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
                    .Description = "CantidadUMComercial"
                    .FieldName = "CantidadUMComercial"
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

                ' Each quantity is numeric and is followed by its unit of measure as text:
                ' CantidadUMComercial at 13 with UnidadMedidaComercial at 14, and CantidadUMTarifa
                ' at 15 with UnidadMedidaTarifa at 16.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 265
                    .Description = "UnidadMedidaComercial"
                    .FieldName = "UnidadMedidaComercial"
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
                    .Coord_Y = 285
                    .Description = "CantidadUMTarifa"
                    .FieldName = "CantidadUMTarifa"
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 305
                    .Description = "UnidadMedidaTarifa"
                    .FieldName = "UnidadMedidaTarifa"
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

                ' ValorAgregado, at TabIndex 17, is the last numeric field. Every field after it
                ' is TEXTO except the final date.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 325
                    .Description = "ValorAgregado"
                    .FieldName = "ValorAgregado"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 17
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' ClaveVinculacion and MetodoValorizacion, at Y 345 and 365, are plain text
                ' fields, like the product code, brand and model that follow.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 345
                    .Description = "ClaveVinculacion"
                    .FieldName = "ClaveVinculacion"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 18
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 365
                    .Description = "MetodoValorizacion"
                    .FieldName = "MetodoValorizacion"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 19
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' CodigoMercanciaProducto, MarcaMercanciaProducto and ModeloMercanciaProducto are
                ' consecutive text fields at tab indexes 20 to 22.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 385
                    .Description = "CodigoMercanciaProducto"
                    .FieldName = "CodigoMercanciaProducto"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 20
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 405
                    .Description = "MarcaMercanciaProducto"
                    .FieldName = "MarcaMercanciaProducto"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 21
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 425
                    .Description = "ModeloMercanciaProducto"
                    .FieldName = "ModeloMercanciaProducto"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 22
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' The country and state fields, from PaisOrigenDestino at 23 to EntidadFedVendedor
                ' at 28, are all text. They sit at Y 445 to 545, six rows 20 apart.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 445
                    .Description = "PaisOrigenDestino"
                    .FieldName = "PaisOrigenDestino"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 23
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 465
                    .Description = "PaisCompradorVendedor"
                    .FieldName = "PaisCompradorVendedor"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 24
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 485
                    .Description = "EntidadFedOrigen"
                    .FieldName = "EntidadFedOrigen"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 25
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 505
                    .Description = "EntidadFedDestino"
                    .FieldName = "EntidadFedDestino"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 26
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 525
                    .Description = "EntidadFedComprador"
                    .FieldName = "EntidadFedComprador"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 27
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 545
                    .Description = "EntidadFedVendedor"
                    .FieldName = "EntidadFedVendedor"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 28
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' TipoOperacion and ClaveDocumento are text fields at tab indexes 29 and 30, just
                ' before the date field.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 565
                    .Description = "TipoOperacion"
                    .FieldName = "TipoOperacion"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 29
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 585
                    .Description = "ClaveDocumento"
                    .FieldName = "ClaveDocumento"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 30
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' FechaPagoReal is the only FECHA field and closes the layout at TabIndex 31 and Y
                ' 605. A field added after it would continue at Y 625 with TabIndex 32 to keep the
                ' column.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 605
                    .Description = "FechaPagoReal"
                    .FieldName = "FechaPagoReal"
                    .FieldType = "FECHA"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 31
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' The collection holds the 31 fields in the order they were added, which is also
                ' tab order 1 to 31.
                Return _Template_Fields
            Catch ex As Exception
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Returns whatever CLS_Partidas_Info the shared DAL builds from the row. Unlike the
        ''' observaciones class, no HasValue checks or conversions appear here, so how blank or
        ''' missing cells are treated is decided by the DAL.
        ''' </summary>
        Public Function GetEntityObject(ByVal Row As DataRow) As CLS_Partidas_Info
            ' Row mapping is delegated entirely to the DAL. Any exception it raises is caught and
            ' rethrown with the "GetEntityObject: " prefix, keeping only the original message.
            Try
                Return DAL.GetEntityObject(Row)
            Catch ex As Exception
                Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Updates the record when its Id is above 0, else inserts it.
        ''' </summary>
        Public Function Save(ByVal Info As CLS_Partidas_Info) As Integer
            Try
                ' The Id picks the path: Id 42 goes to DAL.Update, while Id 0 or any negative Id
                ' goes to DAL.Insert. Whatever Integer that call returns is passed straight back
                ' to the caller.
                If Info.Id > 0 Then Return DAL.Update(Info)
                Return DAL.Insert(Info)
            Catch ex As Exception
                ' Failures from either call reach the caller as a plain Exception whose message
                ' begins with "Save: ", without the original exception attached.
                Throw New Exception(String.Format("Save: {0}", ex.Message))
            End Try
        End Function

    End Class
End Namespace
