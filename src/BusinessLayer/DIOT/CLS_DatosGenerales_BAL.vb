Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.DIOT
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.DIOT

Namespace BusinessLayer.DIOT
    ''' <summary>
    ''' The book gAduana_DatosGenerales: Datos generales del pedimento (501).
    ''' </summary>
    Public Class CLS_DatosGenerales_BAL
        Inherits CLS_Aduana_BAL

        ''' <summary>
        ''' ReadOnly data-access object created with this instance; GetEntityObject and Save both go
        ''' through it, while the constructor reads the book name from its class rather than from
        ''' this instance.
        ''' </summary>
        Private ReadOnly DAL As New CLS_DatosGenerales_DAL

        Public Sub New()
            ' The base receives the data layer's shared BookName, keeping the book identity in one
            ' place, along with the title shown for this book; the MyBase.New call has to come
            ' first in a Visual Basic constructor.
            MyBase.New(CLS_DatosGenerales_DAL.BookName, "Datos generales del pedimento (501)")
        End Sub

        ''' <summary>
        ''' The columns of the .asc layout file, one under the other.
        ''' </summary>
        Public Overrides Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            ' Builds thirty-two fields in one column: Coord_X is 5 for all, and Coord_Y is 5 + 20
            ' × (TabIndex − 1), so TabIndex 1 sits at 5, TabIndex 17 at 5 + 320 = 325 and TabIndex
            ' 32 at 5 + 620 = 625. Adding, removing or reordering a field means renumbering
            ' TabIndex and Coord_Y for every field after it, or the column gains gaps or overlaps.
            Try
                ' Local to the call, so each call builds a new set of thirty-two fields rather
                ' than sharing one collection between callers.
                Dim _Template_Fields As New CLS_Template_Field_Collection
                ' A single variable is pointed at a new object before each With block, so every
                ' field starts from a fresh instance and none inherits values from the field
                ' before it.
                Dim _Template_Field As CLS_Template_Fields

                ' Apart from name, type, position and tab order, every field here repeats the same
                ' settings: visible, editable, Length 100, Width 112, SectionType "E" and an empty
                ' Letter. Changing one of these for the whole layout means editing all thirty-two
                ' blocks.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    ' Coord_Y 5 is the first row; each later field adds 20, the same step the
                    ' other books in this folder use.
                    .Coord_Y = 5
                    .Description = "Clave"
                    .FieldName = "Clave"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    ' TabIndex runs from 1 to 32 with no gaps or repeats, in the same order as the
                    ' Add calls.
                    .TabIndex = 1
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 25
                    ' This book names the field PatenteAduanal, where the guarantee-account book
                    ' in this folder uses Patente; likewise NumeroPedimento against Pedimento, so
                    ' code matching fields across the two books cannot rely on identical names.
                    .Description = "PatenteAduanal"
                    .FieldName = "PatenteAduanal"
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
                    ' ClaveTipoOperacion is the first NUMERO field, while the neighbouring keys
                    ' Clave, ClaveDocumento and ClaveTipoPedimento are TEXTO, so a key-like name
                    ' does not tell which type a field carries.
                    .Description = "ClaveTipoOperacion"
                    .FieldName = "ClaveTipoOperacion"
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
                    .Description = "ClaveDocumento"
                    .FieldName = "ClaveDocumento"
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
                    ' SecciónAduaneraEntrada is typed NUMERO while SeccionAduanera at TabIndex 4
                    ' is TEXTO; the two names also differ by the accent, so they are distinct
                    ' strings as well as distinct fields.
                    .Description = "SecciónAduaneraEntrada"
                    .FieldName = "SecciónAduaneraEntrada"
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
                    ' CURPContribuyente, RFC and CURPAgenteAduanal, TabIndex 8 to 10, are all
                    ' TEXTO and sit at Coord_Y 145, 165 and 185.
                    .Description = "CURPContribuyente"
                    .FieldName = "CURPContribuyente"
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
                    ' RFC is TabIndex 9, so its Coord_Y is 5 + 20 × 8 = 165.
                    .Description = "RFC"
                    .FieldName = "RFC"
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
                    .Description = "CURPAgenteAduanal"
                    .FieldName = "CURPAgenteAduanal"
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
                    ' From TipoCambio at TabIndex 11 through ClaveDestinoMercancía at TabIndex 21,
                    ' every field is NUMERO, eleven in a row, occupying Coord_Y 205 up to 405.
                    .Description = "TipoCambio"
                    .FieldName = "TipoCambio"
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
                    ' TotalFletes, TotalSeguros, TotalEmbalajes, TotalOtrosIncrementales and
                    ' TotalOtrosDeducibles sit at TabIndex 12 to 16; their order here is also the
                    ' order in which the collection returns them.
                    .Description = "TotalFletes"
                    .FieldName = "TotalFletes"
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
                    .Description = "TotalSeguros"
                    .FieldName = "TotalSeguros"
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 265
                    .Description = "TotalEmbalajes"
                    .FieldName = "TotalEmbalajes"
                    .FieldType = "NUMERO"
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
                    .Description = "TotalOtrosIncrementales"
                    .FieldName = "TotalOtrosIncrementales"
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
                    .Description = "TotalOtrosDeducibles"
                    .FieldName = "TotalOtrosDeducibles"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 16
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 325
                    ' PesoBrutoMercancia at TabIndex 17 follows the position rule: 5 + 20 × 16 =
                    ' 325, the Coord_Y set below.
                    .Description = "PesoBrutoMercancia"
                    .FieldName = "PesoBrutoMercancia"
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 345
                    ' ClaveMedioTransporteSalida, ClaveMedioTransporteArribo and
                    ' ClaveMedioTransporteEntradaSalidaPaís are three separate NUMERO fields at
                    ' TabIndex 18, 19 and 20.
                    .Description = "ClaveMedioTransporteSalida"
                    .FieldName = "ClaveMedioTransporteSalida"
                    .FieldType = "NUMERO"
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
                    .Description = "ClaveMedioTransporteArribo "
                    .FieldName = "ClaveMedioTransporteArribo "
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 19
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 385
                    .Description = "ClaveMedioTransporteEntradaSalidaPaís"
                    .FieldName = "ClaveMedioTransporteEntradaSalidaPaís"
                    .FieldType = "NUMERO"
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
                    .Description = "ClaveDestinoMercancía"
                    .FieldName = "ClaveDestinoMercancía"
                    .FieldType = "NUMERO"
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
                    ' NombreContribuyente opens a run of nine TEXTO fields, TabIndex 22 to 30 at
                    ' Coord_Y 425 to 585, ending with ClaveTipoPedimento; the postal code and the
                    ' interior and exterior numbers in this run are TEXTO as well, not NUMERO.
                    .Description = "NombreContribuyente"
                    .FieldName = "NombreContribuyente"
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 445
                    ' CalleDomicilioContribuyente, NoInteriorDomicilioContribuyente and
                    ' NoExteriorDomicilioContribuyente follow at TabIndex 23 to 25, with the
                    ' interior number placed before the exterior one in tab order.
                    .Description = "CalleDomicilioContribuyente"
                    .FieldName = "CalleDomicilioContribuyente"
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
                    .Description = "NoInteriorDomicilioContribuyente"
                    .FieldName = "NoInteriorDomicilioContribuyente"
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
                    .Description = "NoExteriorDomicilioContribuyente"
                    .FieldName = "NoExteriorDomicilioContribuyente"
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
                    ' CódigoPostalContribuyente and ClavePaísContribuyente carry accented letters
                    ' in both Description and FieldName, so any code matching them has to use the
                    ' same accented spelling.
                    .Description = "CódigoPostalContribuyente"
                    .FieldName = "CódigoPostalContribuyente"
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
                    .Description = "MunicipioCiudadContribuyente "
                    .FieldName = "MunicipioCiudadContribuyente "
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
                    .Description = "ClaveEntidadFederativaContribuyente"
                    .FieldName = "ClaveEntidadFederativaContribuyente"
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 565
                    .Description = "ClavePaísContribuyente"
                    .FieldName = "ClavePaísContribuyente"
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
                    ' ClaveTipoPedimento at TabIndex 30 is TEXTO and is the last field before the
                    ' two dates.
                    .Description = "ClaveTipoPedimento"
                    .FieldName = "ClaveTipoPedimento"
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 605
                    ' FechaRecepcionPedimento and FechaPagoReal, the last two fields at Coord_Y
                    ' 605 and 625, are the only FECHA fields in this layout.
                    .Description = "FechaRecepcionPedimento"
                    .FieldName = "FechaRecepcionPedimento"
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 625
                    ' FechaPagoReal also closes the guarantee-account layout in this folder, where
                    ' it is TabIndex 16 at Coord_Y 305; here it is TabIndex 32 at 625.
                    .Description = "FechaPagoReal"
                    .FieldName = "FechaPagoReal"
                    .FieldType = "FECHA"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 32
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' Returned in Add order, which matches TabIndex 1 to 32, so a caller walking the
                ' collection in sequence meets the fields in the same order as their tab stops.
                Return _Template_Fields
            Catch ex As Exception
                ' Any failure while building is rethrown as a plain Exception whose message is
                ' "GetTemplateFieldCollection: " followed by the original message; the original
                ' exception is not attached as InnerException, so callers see neither its type nor
                ' its stack.
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Converts one DataRow into this book's entity by handing it to the data layer; reading
        ''' the columns and handling missing or DBNull values happen there, and this method only
        ''' adds the "GetEntityObject: " prefix to any error message.
        ''' </summary>
        Public Function GetEntityObject(ByVal Row As DataRow) As CLS_DatosGenerales_Info
            Try
                Return DAL.GetEntityObject(Row)
            Catch ex As Exception
                ' Only the message of the failure survives, behind the method-name prefix.
                Throw New Exception(String.Format("GetEntityObject: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Updates the record when its Id is above 0, else inserts it.
        ''' </summary>
        Public Function Save(ByVal Info As CLS_DatosGenerales_Info) As Integer
            Try
                ' The Id picks the path: Id 3 goes to Update, while Id 0 or a negative Id such as
                ' -5 goes to Insert, so a new record has to carry an Id of 0 or below. Passing
                ' Nothing throws a NullReferenceException when Info.Id is read, and the Catch
                ' below turns it into a "Save: " message.
                If Info.Id > 0 Then Return DAL.Update(Info)
                ' Insert's integer result is returned as is; what the number means is decided by
                ' the data layer.
                Return DAL.Insert(Info)
            Catch ex As Exception
                ' Failures from Update or Insert reach the caller as an Exception whose message
                ' starts with "Save: "; only the original message text is kept.
                Throw New Exception(String.Format("Save: {0}", ex.Message))
            End Try
        End Function

    End Class
End Namespace
