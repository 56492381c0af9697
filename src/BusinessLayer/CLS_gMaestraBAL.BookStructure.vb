Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports System.Drawing
Imports System.ServiceModel
Imports System.Security.Cryptography.X509Certificates
Imports System.ComponentModel
Imports LORVAVEX.MINETRA.Satelites.eFacturasCore
Imports System.Data.SqlClient


Namespace BusinessLayer
    Partial Public Class CLS_gMaestraBAL

#Region "Métodos públicos"

        ''' <summary>
        ''' Deletes invoice IDs through the data layer, inside the transaction the caller already
        ''' has open.
        ''' </summary>
        Public Sub ExecDeleteUUIDs(ByRef transacConnection As SqlTransaction)
            ' transacConnection is declared ByRef, but this method never assigns to it and only
            ' hands the same variable on to the data layer. If the deletion throws, the caller
            ' gets the rethrown exception while still holding its open transaction, so any
            ' rollback must happen in the caller's own handler. The message prefix differs from
            ' this method's name, so a log search has to use the prefix text.
            Try
                Dim objDAL As New CLS_gMaestraDAL
                ' The caller's transaction is passed straight through. This method never commits
                ' or rolls it back, so the caller decides whether the deletions persist. A new
                ' data object is created on every call.
                objDAL.ExecDeleteUUIDs(transacConnection)
            Catch ex As Exception
                ' Rethrows a plain Exception that keeps only the message, prefixed with
                ' "CreateScriptsDeleteUUIDs:". No inner exception is attached, so callers see
                ' neither the original exception type nor its stack.
                Throw New Exception(String.Format("CreateScriptsDeleteUUIDs: {0}", ex.Message))
            End Try

        End Sub

        ''' <summary>
        ''' Passes schema changes for the master table to the data layer. Unlike ExecDeleteUUIDs, it
        ''' takes no transaction.
        ''' </summary>
        Public Sub AlterFieldsMaestra()

            ' This is a single pass-through with no arguments, no transaction and no return value.
            ' The prefix in the handler below differs from the method name, so log searches must
            ' use the prefix text.
            Try
                ' Unlike ExecDeleteUUIDs, this calls the gMaestraDAL member instead of creating a
                ' fresh CLS_gMaestraDAL, so the result depends on whatever that member holds at
                ' the moment of the call.
                gMaestraDAL.AlterFieldsMaestra()
            Catch ex As Exception
                ' Same shape as above: a message-only Exception prefixed with
                ' "VerifyFieldsMaestra:". The original exception object is not attached.
                Throw New Exception(String.Format("VerifyFieldsMaestra: {0}", ex.Message))
            End Try
        End Sub

#End Region



        ''' <summary>
        ''' Builds the field list for the master book. A new collection and new field objects are
        ''' made on every call, so a caller can change the result without affecting later calls. The
        ''' Add order below is the only ordering that is unique, because TabIndex and coordinates
        ''' repeat.
        ''' </summary>
        Public Overridable Function GetTemplateFieldCollection() As Lorvavex.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
            ' voCollection is assigned and returned only inside the Try. The function therefore
            ' either returns the fully built list or throws, and a caller never receives a partly
            ' filled collection.
            Dim voCollection As Lorvavex.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection

            Try

                ' The finished list has 51 entries: 29 TEXTO, 15 NUMERO, 6 FECHA and 1 SINO. Of
                ' these, 29 are visible and 22 have Hide set to True.
                voCollection = New Lorvavex.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
                Dim voTemplateFld As New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields


                ' Each field gets its own new instance before its With block, so no two entries
                ' share one object's settings.
                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                ' Every With block in this function sets the same twelve properties in the same
                ' order. They run from Coord_X down to Width, so a property left out of a new
                ' block keeps whatever default CLS_Template_Fields gives it.
                With voTemplateFld
                    ' X 5 is used only by AgrupacionId, TipoComprobante and IdPDF, and all three
                    ' are hidden. Visible entries sit at X 0 or in the right-hand column at X 305
                    ' or 306.
                    .Coord_X = 5
                    .Coord_Y = 5
                    ' In every entry of this list Description holds the same string as FieldName,
                    ' so renaming a field means editing both lines.
                    .Description = "AgrupacionId"
                    .FieldName = "AgrupacionId"
                    ' In this class FieldType takes one of four values: NUMERO, TEXTO, FECHA or
                    ' SINO. SINO appears only on PolizaGenerada.
                    .FieldType = "NUMERO"
                    ' The entry is hidden yet still carries Letter A, so Hide and Letter are set
                    ' independently of each other.
                    .Hide = True
                    .Length = 100
                    ' Letters A to E go only to the numeric fields AgrupacionId, IdPDF, Iva,
                    ' Subtotal and Total, in that Add order. Every other field leaves Letter
                    ' empty.
                    .Letter = "A"
                    ' Read_Only is False on all 51 entries.
                    .Read_Only = False
                    ' SectionType is "E" on all 51 entries.
                    .SectionType = "E"
                    ' TabIndex is not unique. 1 is shared with TipoComprobante, and 15 covers nine
                    ' fields from UUID to IsValid. 16 covers six fields from ClaveNomina to
                    ' CanceladoContabilizado, 20 and 25 each appear more than once, and 11 is
                    ' never used. The values also do not rise with Add order.
                    .TabIndex = 1
                    ' Width 112 is the most common value, on 27 entries. The other widths are 150
                    ' on 15 entries, 420 on 3, and 170, 200 and 250 on 2 each.
                    .Width = 112
                End With
                ' Each entry is added straight after its With block fills it, before the variable
                ' is pointed at the next new object.
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 5
                    .Coord_Y = 5
                    ' This entry takes the same position 5,5, TabIndex 1 and hidden state as
                    ' AgrupacionId. It differs in being TEXTO with Length 255 and an empty Letter.
                    .Description = "TipoComprobante"
                    .FieldName = "TipoComprobante"
                    .FieldType = "TEXTO"
                    .Hide = True
                    .Length = 255
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 1
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    ' FechaTimbrado is the first visible entry in Add order and the only visible
                    ' one at X 305 besides the two RazonSocial fields. Subtotal, Iva and Total sit
                    ' one unit further right, at 306.
                    .Coord_X = 305
                    .Coord_Y = 23
                    .Description = "FechaTimbrado"
                    .FieldName = "FechaTimbrado"
                    ' This is the first of the six FECHA entries in this list.
                    .FieldType = "FECHA"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 2
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    ' This entry is in the left column. The visible left-column entries in screen
                    ' order are Origen at 25, RFCEmisor at 47, RFCReceptor at 71, Folio at 95 and
                    ' Serie at 117, so Folio's place in Add order is not its place on screen.
                    .Coord_X = 0
                    ' Y 95 is also Subtotal's Y, so Folio at X 0 and Subtotal at X 306 share one
                    ' row.
                    .Coord_Y = 95
                    .Description = "Folio"
                    .FieldName = "Folio"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 3
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)


                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    ' IdPDF is hidden at 5,65, away from the other two X 5 entries at 5,5.
                    .Coord_X = 5
                    .Coord_Y = 65
                    .Description = "IdPDF"
                    .FieldName = "IdPDF"
                    .FieldType = "NUMERO"
                    .Hide = True
                    .Length = 100
                    ' B is the second letter, after AgrupacionId. The letters follow Add order,
                    ' not position or visibility.
                    .Letter = "B"
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 4
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)


                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    ' The right-hand column stacks Subtotal at 95, Iva at 118 and Total at 141,
                    ' each 23 below the one before it. Iva is still added before both.
                    .Coord_X = 306
                    .Coord_Y = 118
                    .Description = "Iva"
                    .FieldName = "Iva"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = "C"
                    .Read_Only = False
                    .SectionType = "E"
                    ' Iva's TabIndex 5 is lower than Subtotal's 13 and Total's 14. Tab order in
                    ' this column therefore does not follow its top-to-bottom order of 95, 118,
                    ' 141.
                    .TabIndex = 5
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    ' Y 25 makes Origen the top visible entry of the left column, even though it
                    ' is the seventh entry added.
                    .Coord_X = 0
                    .Coord_Y = 25
                    .Description = "Origen"
                    .FieldName = "Origen"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 6
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    ' With width 250, this entry spans X 305 to 555 at row 300.
                    .Coord_X = 305
                    .Coord_Y = 300
                    .Description = "RazonSocialEmisor"
                    .FieldName = "RazonSocialEmisor"
                    .FieldType = "TEXTO"
                    .Hide = False
                    ' 255 is shared with RazonSocialReceptor, TipoComprobante and the seven hidden
                    ' entries from Anio to IsValid.
                    .Length = 255
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 7
                    ' Width 250 appears only on the two RazonSocial entries.
                    .Width = 250
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 305
                    ' Shares the coordinates 305,300 with RazonSocialEmisor. Positions are not
                    ' unique in this list: UUID and Xml also share 0,180, and many hidden fields
                    ' sit at 0,200.
                    .Coord_Y = 300
                    .Description = "RazonSocialReceptor"
                    .FieldName = "RazonSocialReceptor"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 255
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    ' RazonSocialReceptor has the same position as RazonSocialEmisor but one tab
                    ' stop later, 8 against 7.
                    .TabIndex = 8
                    .Width = 250
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    ' RFCEmisor sits at 0,47, 22 below Origen, and RFCReceptor follows 24 lower at
                    ' 71.
                    .Coord_X = 0
                    .Coord_Y = 47
                    .Description = "RFCEmisor"
                    .FieldName = "RFCEmisor"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 300
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 9
                    ' Width 170 is used only by RFCEmisor and RFCReceptor.
                    .Width = 170
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    ' Starting from this row, the left-column visible rows go 71, then 95 for
                    ' Folio, then 117 for Serie, keeping gaps of 22 to 24.
                    .Coord_Y = 71
                    .Description = "RFCReceptor"
                    .FieldName = "RFCReceptor"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 300
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 10
                    .Width = 170
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    ' Serie at 0,117 lies one unit above Iva's row 118 in the right-hand column.
                    .Coord_X = 0
                    .Coord_Y = 117
                    .Description = "Serie"
                    .FieldName = "Serie"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 12
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    ' Subtotal is added after Iva even though it sits above Iva on screen, at 95
                    ' against 118.
                    .Coord_X = 306
                    .Coord_Y = 95
                    .Description = "Subtotal"
                    .FieldName = "Subtotal"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    ' D goes on Subtotal, which is why Iva got C before it. The letters match Add
                    ' order, not the screen order of the three totals.
                    .Letter = "D"
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 13
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    ' Total at 306,141 is the lowest of the right-hand column's three numeric
                    ' rows.
                    .Coord_X = 306
                    .Coord_Y = 141
                    .Description = "Total"
                    .FieldName = "Total"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    ' E is the last letter used. The ten other NUMERO entries, from Anio to
                    ' MontoPago, all leave Letter empty.
                    .Letter = "E"
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 14
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    ' With width 420, UUID spans X 0 to 420 at row 180. It crosses into the
                    ' right-hand column's X range, but no right-hand entry sits at row 180.
                    .Coord_X = 0
                    .Coord_Y = 180
                    .Description = "UUID"
                    .FieldName = "UUID"
                    .FieldType = "TEXTO"
                    .Hide = False
                    ' A Length of 300 here, against 4000 on Xml, shows that entries at one
                    ' position can differ in Length.
                    .Length = 300
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 15
                    ' Width 420 is used by UUID, Xml and AcuseCancelado only.
                    .Width = 420
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 180
                    ' Xml begins a run of seventeen hidden entries in Add order. Every entry from
                    ' here until Descuento has Hide set to True.
                    .Description = "Xml"
                    .FieldName = "Xml"
                    .FieldType = "TEXTO"
                    ' Hidden, and placed at the same coordinates and width as the visible UUID
                    ' field above.
                    .Hide = True
                    ' One of three fields with Length 4000, along with Informacion and
                    ' AcuseCancelado. Only Observaciones1 and Observaciones2 are longer, at 5000.
                    .Length = 4000
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 15
                    .Width = 420
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    ' Anio is the first of 13 hidden entries stacked at 0,200 with width 150. They
                    ' are the seven entries from Anio to IsValid, then ClaveNomina to FechaPago,
                    ' then FechaFacturacion and CanceladoContabilizado.
                    .Coord_X = 0
                    .Coord_Y = 200
                    .Description = "Anio"
                    .FieldName = "Anio"
                    ' Anio is NUMERO while Mes below is TEXTO, so the two parts of the period do
                    ' not share a type.
                    .FieldType = "NUMERO"
                    .Hide = True
                    ' A NUMERO entry with Length 255 shows that Length is not tied to FieldType.
                    ' NUMERO lengths in this list range from 50 on Sucursal and MontoPago to 300
                    ' on CanceladoContabilizado.
                    .Length = 255
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 15
                    .Width = 150
                End With
                voCollection.Add(voTemplateFld)


                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 200
                    .Description = "Mes"
                    .FieldName = "Mes"
                    ' TEXTO, not NUMERO like Anio above.
                    .FieldType = "TEXTO"
                    .Hide = True
                    .Length = 255
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 15
                    .Width = 150
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 200
                    ' Cancelado is a separate NUMERO entry from CanceladoContabilizado, which is
                    ' added much later. The two have different lengths, 255 and 300, and different
                    ' tab stops, 15 and 16.
                    .Description = "Cancelado"
                    .FieldName = "Cancelado"
                    .FieldType = "NUMERO"
                    .Hide = True
                    .Length = 255
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 15
                    .Width = 150
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 200
                    ' The TEXTO Moneda is followed by the NUMERO TipoCambio. Both are hidden at
                    ' 0,200 with Length 255.
                    .Description = "Moneda"
                    .FieldName = "Moneda"
                    .FieldType = "TEXTO"
                    .Hide = True
                    .Length = 255
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 15
                    .Width = 150
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 200
                    .Description = "TipoCambio"
                    .FieldName = "TipoCambio"
                    .FieldType = "NUMERO"
                    .Hide = True
                    .Length = 255
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 15
                    .Width = 150
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 200
                    ' Informacion takes Length 4000 although it shares the 150 width of the
                    ' stacked 0,200 group. Length and Width are set independently throughout.
                    .Description = "Informacion"
                    .FieldName = "Informacion"
                    .FieldType = "TEXTO"
                    .Hide = True
                    .Length = 4000
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 15
                    .Width = 150
                End With
                voCollection.Add(voTemplateFld)
                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 200
                    ' IsValid is the last of the nine TabIndex 15 entries.
                    .Description = "IsValid"
                    .FieldName = "IsValid"
                    .FieldType = "NUMERO"
                    .Hide = True
                    .Length = 255
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 15
                    .Width = 150
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 200
                    ' ClaveNomina starts the TabIndex 16 entries. From here the hidden 0,200
                    ' entries switch from Length 255 to 300 while keeping the same position and
                    ' width.
                    .Description = "ClaveNomina"
                    .FieldName = "ClaveNomina"
                    .FieldType = "TEXTO"
                    .Hide = True
                    .Length = 300
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 16
                    .Width = 150
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 200
                    .Description = "TipoNomina"
                    .FieldName = "TipoNomina"
                    .FieldType = "TEXTO"
                    .Hide = True
                    .Length = 300
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 16
                    .Width = 150
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 200
                    .Description = "PeriodicidadPago"
                    .FieldName = "PeriodicidadPago"
                    .FieldType = "TEXTO"
                    .Hide = True
                    .Length = 300
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 16
                    .Width = 150
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 200
                    ' FechaPago is the only FECHA entry among the four contiguous TabIndex 16
                    ' entries.
                    .Description = "FechaPago"
                    .FieldName = "FechaPago"
                    .FieldType = "FECHA"
                    .Hide = True
                    .Length = 300
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 16
                    .Width = 150
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    ' PolizaGenerada leaves the 0,200 stack for 0,220, a spot it shares with the
                    ' hidden AcuseCancelado. Its width drops back to 112.
                    .Coord_Y = 220
                    .Description = "PolizaGenerada"
                    .FieldName = "PolizaGenerada"
                    ' The only SINO field in the list.
                    .FieldType = "SINO"
                    .Hide = True
                    ' Length 50 is also used by FechaGeneracionPoliza, Sucursal, Version,
                    ' EstatusSAT, FechaIniSAT, FechaActualizacionSAT and MontoPago.
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    ' TabIndex 20 is shared with ISHImporte, which is added much later.
                    .TabIndex = 20
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    ' FechaGeneracionPoliza is hidden at 0,240, the same position as the visible
                    ' Descuento added later.
                    .Coord_X = 0
                    .Coord_Y = 240
                    .Description = "FechaGeneracionPoliza"
                    .FieldName = "FechaGeneracionPoliza"
                    .FieldType = "FECHA"
                    .Hide = True
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    ' TabIndex 25 also goes to Sucursal and Version, making three entries with
                    ' this value.
                    .TabIndex = 25
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)


                ' FechaFacturacion returns to 0,200 and TabIndex 16 after entries with 20 and 25.
                ' The TabIndex 16 group is therefore split in Add order, with four entries before
                ' the Poliza pair and two after it.
                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 200
                    .Description = "FechaFacturacion"
                    .FieldName = "FechaFacturacion"
                    .FieldType = "FECHA"
                    .Hide = True
                    .Length = 300
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 16
                    .Width = 150
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 200
                    ' CanceladoContabilizado is the last entry of the 0,200 stack. It is also the
                    ' only NUMERO entry with Length 300.
                    .Description = "CanceladoContabilizado"
                    .FieldName = "CanceladoContabilizado"
                    .FieldType = "NUMERO"
                    .Hide = True
                    .Length = 300
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 16
                    .Width = 150
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 220
                    ' AcuseCancelado sits at 0,220 with width 420, overlapping PolizaGenerada's
                    ' position.
                    .Description = "AcuseCancelado"
                    .FieldName = "AcuseCancelado"
                    .FieldType = "TEXTO"
                    .Hide = True
                    .Length = 4000
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    ' From this entry to the end of the list, TabIndex never decreases: 17, 18,
                    ' 19, 20, 25, 25, 30, 35, then every value from 36 to 47.
                    .TabIndex = 17
                    .Width = 420
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 240
                    ' Descuento is the first visible entry since UUID. From here the left column
                    ' mostly steps down in rows 20 apart: 240, 260, 280, 300, 320. The exceptions
                    ' are 341 and 362, 21 apart, and 380, 18 after 362, after which the step is 20
                    ' again up to 600.
                    .Description = "Descuento"
                    .FieldName = "Descuento"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 18
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 260
                    ' ISHPorcentaje and ISHImporte are visible NUMERO entries with Length 100 and
                    ' no Letter, unlike the lettered totals above.
                    .Description = "ISHPorcentaje"
                    .FieldName = "ISHPorcentaje"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 19
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 280
                    .Description = "ISHImporte"
                    .FieldName = "ISHImporte"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 20
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    ' Sucursal shares row 300 with the two RazonSocial entries. Its width of 112
                    ' ends at X 112, well left of their start at 305.
                    .Coord_Y = 300
                    .Description = "Sucursal"
                    .FieldName = "Sucursal"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 25
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 320
                    ' This Version is an ordinary TEXTO data field in the list. It is separate
                    ' from m_Version, which GetBookStructure stamps on the template itself.
                    .Description = "Version"
                    .FieldName = "Version"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 25
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 341
                    ' FormaDePago and MetodoDePago are the only entries with width 200 and Length
                    ' 400.
                    .Description = "FormaDePago"
                    .FieldName = "FormaDePago"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 400
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 30
                    .Width = 200
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 362
                    ' MetodoDePago's tab stop jumps from 30 to 35, although its row is only 21
                    ' below FormaDePago's.
                    .Description = "MetodoDePago"
                    .FieldName = "MetodoDePago"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 400
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 35
                    .Width = 200
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 380
                    ' EstatusSAT, FechaIniSAT and FechaActualizacionSAT all use Length 50 and
                    ' width 112, with rows 20 apart from 380 to 420.
                    .Description = "EstatusSAT"
                    .FieldName = "EstatusSAT"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 36
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 400
                    .Description = "FechaIniSAT"
                    .FieldName = "FechaIniSAT"
                    ' Declared TEXTO, not FECHA, and FechaActualizacionSAT below is the same. Only
                    ' FechaTimbrado, FechaPago, FechaGeneracionPoliza, FechaFacturacion,
                    ' FechaCancelacion and FechaCambioEstatus use FECHA.
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 37
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 420
                    .Description = "FechaActualizacionSAT"
                    .FieldName = "FechaActualizacionSAT"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 38
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 440
                    ' MontoPago is the last NUMERO entry and one of the two with Length 50, the
                    ' other being Sucursal.
                    .Description = "MontoPago"
                    .FieldName = "MontoPago"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 50
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 39
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 460
                    ' FechaCancelacion and FechaCambioEstatus are hidden FECHA entries with width
                    ' 150. Unlike the other width-150 entries, they sit outside the 0,200 stack,
                    ' at rows 460 and 480.
                    .Description = "FechaCancelacion"
                    .FieldName = "FechaCancelacion"
                    .FieldType = "FECHA"
                    .Hide = True
                    .Length = 300
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 40
                    .Width = 150
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 480
                    .Description = "FechaCambioEstatus"
                    .FieldName = "FechaCambioEstatus"
                    .FieldType = "FECHA"
                    .Hide = True
                    .Length = 300
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 41
                    .Width = 150
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 500
                    ' LugarExpedicion has Length 500, the same as Observaciones3 to
                    ' Observaciones5, but keeps width 112.
                    .Description = "LugarExpedicion"
                    .FieldName = "LugarExpedicion"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 500
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 42
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 520
                    ' The five Observaciones entries occupy rows 520 to 600 at 20 apart, with tab
                    ' stops 43 to 47.
                    .Description = "Observaciones1"
                    .FieldName = "Observaciones1"
                    .FieldType = "TEXTO"
                    .Hide = False
                    ' Observaciones1 and Observaciones2 take Length 5000. Observaciones3 to
                    ' Observaciones5 take 500.
                    .Length = 5000
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 43
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 540
                    .Description = "Observaciones2"
                    .FieldName = "Observaciones2"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 5000
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 44
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 560
                    .Description = "Observaciones3"
                    .FieldName = "Observaciones3"
                    .FieldType = "TEXTO"
                    .Hide = False
                    ' Length drops to 500 from this field on, against 5000 for the first two
                    ' remarks fields.
                    .Length = 500
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 45
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 580
                    .Description = "Observaciones4"
                    .FieldName = "Observaciones4"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 500
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 46
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    .Coord_X = 0
                    .Coord_Y = 600
                    ' This is the final entry. Its row 600 is the lowest and its TabIndex 47 the
                    ' highest value in the list.
                    .Description = "Observaciones5"
                    .FieldName = "Observaciones5"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 500
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 47
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)

                ' The collection comes back in Add order. Nothing here sorts it by TabIndex or by
                ' position.
                Return voCollection

            Catch ex As Exception
                ' Only the message survives; the exception type, stack and inner exception are
                ' dropped. No method name is added, unlike the handlers in the public methods.
                Throw New Exception(ex.Message())
            End Try

        End Function

        ''' <summary>
        ''' Assembles the book for m_BookName from three parts: the book info, a template holding
        ''' GetTemplateFieldCollection and m_Version, and the AssemblyName passed through unchanged.
        ''' </summary>
        Public Overridable Function GetBookStructure(ByVal AssemblyName As String) As Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
            ' voItm is declared before the Try so that the Return after End Try can use it.
            Dim voItm As Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookStructure = Nothing


            ' If building the field list fails, GetTemplateFieldCollection throws a message-only
            ' exception with a message such as "X". The handler below then rethrows it as
            ' "GetBookStructure: X", with that message-only exception as InnerException, so the
            ' type of the first failure is still not recoverable.
            Try

                ' A new book info object is created on each call. Together with the fresh template
                ' and field list, no object in the result is shared with an earlier call.
                Dim voNewBookInfo As New Lorvavex.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_BookInfo()
                ' This same description text is passed again as the structure description in the
                ' constructor call below.
                voNewBookInfo.Description = "Tabla maestra de guardata"
                ' IsForModule is fixed to True and does not depend on AssemblyName or on any state
                ' of this instance.
                voNewBookInfo.IsForModule = True
                ' m_BookName supplies both the book info Name here and the template Description
                ' just below, so changing it changes both together.
                voNewBookInfo.Name = CLS_gMaestraBAL.m_BookName

                Dim voTemplate As New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template()
                voTemplate.Description = CLS_gMaestraBAL.m_BookName
                ' The fields come from Me.GetTemplateFieldCollection, which is Overridable. A
                ' derived class that overrides it changes the layout stored in the book structure,
                ' while the version stamped beside it stays m_Version.
                voTemplate.Fields = Me.GetTemplateFieldCollection()
                ' The template carries m_Version together with the field list built above. Any
                ' field added to or removed from GetTemplateFieldCollection ships under whatever
                ' m_Version holds at that moment.
                voTemplate.Version = CLS_gMaestraBAL.m_Version

                ' The description argument matches voNewBookInfo.Description set above, so the two
                ' strings must be edited together to stay equal.
                voItm = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, voNewBookInfo, "Tabla maestra de guardata", voTemplate)


            Catch ex As Exception
                ' Unlike the other handlers in this class, this one prefixes the message and also
                ' keeps the original exception as InnerException.
                Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
            End Try

            ' Reached only when construction succeeded, because every failure above is rethrown.
            ' The result is therefore never Nothing here.
            Return voItm
        End Function

        ''' <summary>
        ''' A separate one-field list. GetBookStructure does not use it, so ImportFilePathCancel is
        ''' not part of the gMaestra template built there.
        ''' </summary>
        Public Overridable Function GetTemplateFieldCollectionAud_Suc() As Lorvavex.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
            ' Each call returns a new collection holding exactly one entry.
            Dim voCollection As Lorvavex.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection

            Try
                voCollection = New Lorvavex.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
                Dim voTemplateFld As New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                voTemplateFld = New Lorvavex.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                With voTemplateFld
                    ' This entry sits at 0,300, the same position as Sucursal in
                    ' GetTemplateFieldCollection. Since the two lists are separate, the positions
                    ' do not interact here.
                    .Coord_X = 0
                    .Coord_Y = 300
                    .Description = "ImportFilePathCancel"
                    .FieldName = "ImportFilePathCancel"
                    .FieldType = "TEXTO"
                    .Hide = False
                    ' Length 300 and width 112 match several TEXTO entries of the main list, but
                    ' nothing links the two lists.
                    .Length = 300
                    ' "A" is also the Letter of AgrupacionId in GetTemplateFieldCollection. The
                    ' two lists are built independently of each other.
                    .Letter = "A"
                    .Read_Only = False
                    .SectionType = "E"
                    ' TabIndex 1 is the only tab stop in this single-entry list, so its relation
                    ' to the main list's values is not settled here.
                    .TabIndex = 1
                    .Width = 112
                End With
                voCollection.Add(voTemplateFld)

                ' The Return is inside the Try, so a caller gets either the complete one-entry
                ' list or the rethrown exception.
                Return voCollection

            Catch ex As Exception
                ' As in GetTemplateFieldCollection, only the message is kept.
                Throw New Exception(ex.Message())
            End Try

        End Function

    End Class 'CLS_gMaestraBAL
End Namespace 'LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
