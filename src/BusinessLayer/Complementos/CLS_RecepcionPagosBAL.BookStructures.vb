Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Namespace BusinessLayer.Complementos
    Partial Public Class CLS_RecepcionPagosBAL

#Region "Variables Privadas"

#End Region

#Region "Metodos Privados"

        ''' <summary>
        ''' Builds the field list of the payment-data template. Visible entry fields for the payment
        ''' come first, followed by hidden fields for relation and totals. The Add order sets the
        ''' order of the returned collection.
        ''' </summary>
        Private Function GetTemplateFieldCollection2() As CLS_Template_Field_Collection
            ' The finished collection holds 24 fields: 16 visible entry fields from CuentaPago to
            ' SelloPago, then 8 hidden ones from OperacionID to NoDeControl.
            Try

                ' Declaraciones
                Dim objFieldCollection As New CLS_Template_Field_Collection
                ' This first instance is replaced before any property is set. Every field below
                ' starts from its own new CLS_Template_Fields, so no setting of the previous field
                ' carries over to the next.
                Dim objField As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields


                '******************************************************
                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                ' All fields sit in one column at Coord_X 5 with Width 112. Coord_Y grows down the
                ' form: CuentaPago is at 0, FechaPago at 20, FormaDePagoP at 40.
                objField.Coord_X = 5
                objField.Coord_Y = 0
                objField.Description = "Cuenta Pago"
                objField.FieldName = "CuentaPago"
                ' In this template, CuentaPago is the only CLAVE field and FechaPago the only
                ' FECHA field. Every other visible entry is TEXTO.
                objField.FieldType = "CLAVE"
                ' Visibility is decided by Hide alone. All 16 upper fields are visible and
                ' editable. Read_Only is True only on some of the hidden fields further down.
                objField.Hide = False
                objField.Length = 50
                ' isMandatory is False on every field in these templates. SectionType is "E" and
                ' Letter is empty throughout.
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                ' Every visible field has TabIndex 1, so TabIndex does not set an order among
                ' them. Hidden fields use 29 and upward.
                objField.TabIndex = 1
                objField.Width = 112
                ' CuentaPago, FechaPago and FormaDePagoP have Documentation texts of their own.
                ' From MonedaP down, Documentation just repeats the field name.
                objField.Documentation = "Cuenta donde se registrara el pago."
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 20
                objField.Description = "FechaPago"
                objField.FieldName = "FechaPago"
                objField.FieldType = "FECHA"
                objField.Hide = False
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "Fecha de Pago"
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 40
                objField.Description = "FormaDePagoP"
                objField.FieldName = "FormaDePagoP"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "Forma de PagoP"
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 60
                ' MonedaP and TipoCambioP hold the currency and rate of the payment as text of up
                ' to 50 characters. The related-document template has matching MonedaDR and
                ' TipoCambioDR fields.
                objField.Description = "MonedaP"
                objField.FieldName = "MonedaP"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "MonedaP"
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 80
                objField.Description = "TipoCambioP"
                objField.FieldName = "TipoCambioP"
                ' Amounts and rates such as TipoCambioP and Monto are declared TEXTO. Across these
                ' templates only OperacionID uses NUMERO.
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "TipoCambioP"
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 100
                objField.Description = "Monto"
                objField.FieldName = "Monto"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "Monto"
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 120
                objField.Description = "NumOperacion"
                objField.FieldName = "NumOperacion"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 100
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "NumOperacion"
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                ' Coord_Y jumps from 120 to 160 here, leaving the row at 140 empty. Every other
                ' step among the visible fields of this template is 20.
                objField.Coord_Y = 160
                objField.Description = "RfcEmisorCtaOrd"
                objField.FieldName = "RfcEmisorCtaOrd"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "RfcEmisorCtaOrd"
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                ' The ordering-account fields, RfcEmisorCtaOrd, NomBancoOrdExt and CtaOrdenante,
                ' sit at Coord_Y 160 to 200. They come above the beneficiary fields,
                ' RfcEmisorCtaBen and CtaBeneficiario, at 220 and 240.
                objField.Coord_X = 5
                objField.Coord_Y = 180
                objField.Description = "NomBancoOrdExt"
                objField.FieldName = "NomBancoOrdExt"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 300
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "NomBancoOrdExt"
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 200
                objField.Description = "CtaOrdenante"
                objField.FieldName = "CtaOrdenante"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "CtaOrdenante"
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 220
                objField.Description = "RfcEmisorCtaBen"
                objField.FieldName = "RfcEmisorCtaBen"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "RfcEmisorCtaBen"
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 240
                objField.Description = "CtaBeneficiario"
                objField.FieldName = "CtaBeneficiario"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "CtaBeneficiario"
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                ' TipoCadPago, CertPago, CadPago and SelloPago close the visible block at Coord_Y
                ' 260 to 320. Apart from Length they are set exactly like the text fields above.
                objField.Coord_Y = 260
                objField.Description = "TipoCadPago"
                objField.FieldName = "TipoCadPago"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "TipoCadPago"
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 280
                objField.Description = "CertPago"
                objField.FieldName = "CertPago"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 500
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "CertPago"
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 300
                objField.Description = "CadPago"
                objField.FieldName = "CadPago"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                ' CadPago has by far the largest Length, 8200. CertPago and SelloPago take 500,
                ' NomBancoOrdExt 300 and NumOperacion 100; every other field that sets a Length
                ' uses 50.
                objField.Length = 8200
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "CadPago"
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 320
                objField.Description = "SelloPago"
                objField.FieldName = "SelloPago"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 500
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "SelloPago"
                objFieldCollection.Add(objField)


                ' OperacionID is added to each template in this class with the same name, NUMERO
                ' type and TabIndex 29, always hidden and read-only. Its Documentation ties the
                ' complement rows to the prefactura document number.
                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                objField.Coord_X = 5
                ' The hidden fields continue the same column below the visible ones. They start at
                ' 340 and move 20 further down per field, reaching 460 with GranTotalPago.
                objField.Coord_Y = 340
                objField.Description = "OperacionID"
                objField.Documentation = "Numero de documento de la prefactura con la cual se relaciona esta información del complemento."
                objField.FieldName = "OperacionID"
                ' Length is not assigned for OperacionID, so it keeps whatever default
                ' CLS_Template_Fields gives. The same holds for PropinaAnt, PropinaPagada,
                ' PropinaInsoluto and GranTotal in the related-document template.
                objField.FieldType = "NUMERO"
                objField.Hide = True
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = True
                objField.SectionType = "E"
                ' The hidden fields take TabIndex 29 to 35 in Add order, apart from the last one,
                ' which repeats 35.
                objField.TabIndex = 29
                objField.Width = 112
                objFieldCollection.Add(objField)


                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                objField.Coord_X = 5
                objField.Coord_Y = 360
                objField.Description = "RFC"
                objField.Documentation = "RFC relacion de factura"
                objField.FieldName = "RFC"
                ' RFC, IsGenerated, ComprobanteId and ComprobanteBookId are all hidden and
                ' read-only. ComprobanteId and ComprobanteBookId are typed TEXTO, not NUMERO.
                objField.FieldType = "TEXTO"
                objField.Hide = True
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = True
                objField.SectionType = "E"
                objField.TabIndex = 30
                objField.Width = 112
                objFieldCollection.Add(objField)


                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                objField.Coord_X = 5
                objField.Coord_Y = 380
                objField.Description = "IsGenerated"
                objField.Documentation = "IsGenerated"
                objField.FieldName = "IsGenerated"
                objField.FieldType = "TEXTO"
                objField.Hide = True
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = True
                objField.SectionType = "E"
                objField.TabIndex = 31
                objField.Width = 112
                objFieldCollection.Add(objField)


                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                objField.Coord_X = 5
                objField.Coord_Y = 400
                objField.Description = "ComprobanteId"
                objField.Documentation = "ComprobanteId"
                objField.FieldName = "ComprobanteId"
                objField.FieldType = "TEXTO"
                objField.Hide = True
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = True
                objField.SectionType = "E"
                objField.TabIndex = 32
                objField.Width = 112
                objFieldCollection.Add(objField)


                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                objField.Coord_X = 5
                objField.Coord_Y = 420
                objField.Description = "ComprobanteBookId"
                objField.Documentation = "ComprobanteBookId"
                objField.FieldName = "ComprobanteBookId"
                objField.FieldType = "TEXTO"
                objField.Hide = True
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = True
                objField.SectionType = "E"
                objField.TabIndex = 33
                objField.Width = 112
                objFieldCollection.Add(objField)

                ' TotalPropina and GranTotalPago are hidden like the fields above them, but
                ' Read_Only stays False on both.
                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                objField.Coord_X = 5
                objField.Coord_Y = 440
                objField.Description = "TotalPropina"
                objField.FieldName = "TotalPropina"
                objField.FieldType = "TEXTO"
                objField.Hide = True
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 34
                objField.Width = 112
                objField.Documentation = "TotalPropina"
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                objField.Coord_X = 5
                objField.Coord_Y = 460
                objField.Description = "GranTotalPago"
                objField.FieldName = "GranTotalPago"
                objField.FieldType = "TEXTO"
                objField.Hide = True
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 35
                objField.Width = 112
                objField.Documentation = "GranTotalPago"
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                ' NoDeControl reuses GranTotalPago's Coord_Y of 460 and its TabIndex of 35, so the
                ' two share a position. Like TotalPropina and GranTotalPago, it is hidden but not
                ' read-only.
                objField.Coord_X = 5
                objField.Coord_Y = 460
                objField.Description = "NoDeControl"
                objField.FieldName = "NoDeControl"
                objField.FieldType = "TEXTO"
                objField.Hide = True
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 35
                objField.Width = 112
                objField.Documentation = "NoDeControl"
                objFieldCollection.Add(objField)

                ' Callers receive the fields in the order they were added, which is the only
                ' ordering among the visible fields since they all share TabIndex 1.
                Return objFieldCollection

            Catch ex As Exception
                ' A failure here comes out as a plain Exception with only the original message.
                ' The original exception is not attached as InnerException, so its type and stack
                ' trace are lost at this point.
                Throw New Exception(ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Builds the book for the related invoices (DoctoRelacionado) of a payment. It combines
        ''' book info marked IsForModule, a template from GetTemplateFieldCollection3, and the
        ''' shared _Version.
        ''' </summary>
        Public Function GetBookStructure3(AssemblyName As String) As CLS_BookStructure
            Try

                Dim objBook As New CLS_BookInfo()
                ' This is assigned once, after the book info and the template are complete, and it
                ' is returned right away.
                Dim objBookStructure As CLS_BookStructure = Nothing

                With objBook
                    .Description = "Complemento RecepcionPagos DoctoRelacionado"
                    ' IsForModule is True for every book shown here, both the three complement
                    ' books and the catalogue books of the other classes.
                    .IsForModule = True
                    .Name = _BookName3
                    ' ModuleName comes from My.Resources.AssemblyName, not from the AssemblyName
                    ' argument. The argument only goes to the CLS_BookStructure constructor, so
                    ' the two values can differ, and changing one does not change the other.
                    .ModuleName = My.Resources.AssemblyName
                End With

                ' The template is filled in three steps, Description, Fields and Version, before
                ' the structure is built from it. Each must be set before the CLS_BookStructure
                ' constructor call below.
                Dim objTemplate As New CLS_Template()


                ' The template Description and the book Name both come from _BookName3.
                objTemplate.Description = _BookName3
                ' A failure in the builder arrives here as its message-only exception and becomes
                ' the InnerException of the one thrown below. A failure "X" thus surfaces as
                ' "GetBookStructure3: X", with an InnerException that has message "X" and no
                ' further inner exception.
                objTemplate.Fields = GetTemplateFieldCollection3()
                ' _Version is shared by the templates of books 3, 4 and 5, so changing it affects
                ' all three.
                objTemplate.Version = _Version

                ' The third argument repeats the text set as objBook.Description. Edit both
                ' strings together so the book and its structure keep the same description.
                objBookStructure = New CLS_BookStructure(AssemblyName, objBook, "Complemento RecepcionPagos DoctoRelacionado", objTemplate)

                'Este regreso
                Return objBookStructure

            Catch ex As Exception
                ' Unlike the field builders, this keeps the original exception as InnerException
                ' and prefixes the method name. A failure with message "X" surfaces as
                ' "GetBookStructure3: X".
                Throw New Exception(String.Format("GetBookStructure3: {0}", ex.Message), ex)
            End Try
        End Function


        ''' <summary>
        ''' Builds the related-document template. It holds the identifiers (IdDocumento, Serie,
        ''' Folio), currency and rate, payment method and installment number. Then come the
        ''' previous, paid and remaining balance, followed by hidden read-only fields for tips and
        ''' grand total.
        ''' </summary>
        Private Function GetTemplateFieldCollection3() As CLS_Template_Field_Collection
            ' The collection ends with 15 fields: 10 visible ones from IdDocumento to
            ' ImpSaldoInsoluto, then 5 hidden ones from OperacionID to GranTotal. Coord_Y rises by
            ' 20 from 20 to 300 with no gap.
            Try
                ' Declaraciones
                Dim objFieldCollection As New CLS_Template_Field_Collection
                Dim objField As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                '******************************************************
                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                ' Coord_Y starts at 20 here, not at 0 as in the payment-data template.
                objField.Coord_Y = 20
                ' Each visible field in this template is TEXTO with Length 50, TabIndex 1,
                ' editable and not mandatory. Only FieldName, Description, Documentation and
                ' Coord_Y change from one field to the next.
                objField.Description = "IdDocumento"
                objField.FieldName = "IdDocumento"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "IdDocumento"
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 40
                objField.Description = "Serie"
                objField.FieldName = "Serie"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "Serie"
                objFieldCollection.Add(objField)


                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 60
                objField.Description = "Folio"
                objField.FieldName = "Folio"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "Folio"
                objFieldCollection.Add(objField)


                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 80
                ' MonedaDR and TipoCambioDR take the place of MonedaP and TipoCambioP from the
                ' payment-data template, with the same type and length.
                objField.Description = "MonedaDR"
                objField.FieldName = "MonedaDR"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "MonedaDR"
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 100
                objField.Description = "TipoCambioDR"
                objField.FieldName = "TipoCambioDR"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "TipoCambioDR"
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 120
                objField.Description = "MetodoDePagoDR"
                objField.FieldName = "MetodoDePagoDR"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "MetodoDePagoDR"
                objFieldCollection.Add(objField)


                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 140
                ' NumParcialidad is declared TEXTO, not NUMERO, like every visible field in this
                ' template.
                objField.Description = "NumParcialidad"
                objField.FieldName = "NumParcialidad"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "NumParcialidad"
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 160
                ' ImpSaldoAnt, ImpPagado and ImpSaldoInsoluto sit at Coord_Y 160, 180 and 200 in
                ' that order. Nothing in this class computes any of them from the others.
                objField.Description = "ImpSaldoAnt"
                objField.FieldName = "ImpSaldoAnt"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "ImpSaldoAnt"
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 180
                objField.Description = "ImpPagado"
                objField.FieldName = "ImpPagado"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "ImpPagado"
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 200
                objField.Description = "ImpSaldoInsoluto"
                objField.FieldName = "ImpSaldoInsoluto"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "ImpSaldoInsoluto"
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                objField.Coord_X = 5
                ' Here OperacionID directly follows ImpSaldoInsoluto at 220 and is the first of
                ' the hidden fields.
                objField.Coord_Y = 220
                objField.Description = "OperacionID"
                objField.Documentation = "Numero de documento de la prefactura con la cual se relaciona esta información del complemento."
                objField.FieldName = "OperacionID"
                objField.FieldType = "NUMERO"
                objField.Hide = True
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = True
                objField.SectionType = "E"
                objField.TabIndex = 29
                objField.Width = 112
                objFieldCollection.Add(objField)

                ' The tip fields follow the balance trio above: previous (PropinaAnt), paid
                ' (PropinaPagada) and remaining (PropinaInsoluto). All three are hidden and
                ' read-only.
                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                objField.Coord_X = 5
                objField.Coord_Y = 240
                objField.Description = "PropinaAnt"
                objField.Documentation = "Propina anterior de la factura pagada."
                objField.FieldName = "PropinaAnt"
                objField.FieldType = "TEXTO"
                objField.Hide = True
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = True
                objField.SectionType = "E"
                objField.TabIndex = 30
                objField.Width = 112
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                objField.Coord_X = 5
                objField.Coord_Y = 260
                objField.Description = "PropinaPagada"
                objField.Documentation = "Cantidad de propina pagado de la factura pagada."
                objField.FieldName = "PropinaPagada"
                objField.FieldType = "TEXTO"
                objField.Hide = True
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = True
                objField.SectionType = "E"
                objField.TabIndex = 31
                objField.Width = 112
                objFieldCollection.Add(objField)


                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                objField.Coord_X = 5
                objField.Coord_Y = 280
                objField.Description = "PropinaInsoluto"
                objField.Documentation = "Saldo de la propina de la factura pagada."
                objField.FieldName = "PropinaInsoluto"
                objField.FieldType = "TEXTO"
                objField.Hide = True
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = True
                objField.SectionType = "E"
                ' PropinaInsoluto reuses PropinaPagada's TabIndex of 31, so the hidden fields of
                ' this template run 29, 30, 31, 31 and 32.
                objField.TabIndex = 31
                objField.Width = 112
                objFieldCollection.Add(objField)


                ' GranTotal is hidden and read-only, like the tip fields before it.
                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                objField.Coord_X = 5
                objField.Coord_Y = 300
                objField.Description = "GranTotal"
                objField.Documentation = "GranTotal de la factura pagada."
                objField.FieldName = "GranTotal"
                objField.FieldType = "TEXTO"
                objField.Hide = True
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = True
                objField.SectionType = "E"
                objField.TabIndex = 32
                objField.Width = 112
                objFieldCollection.Add(objField)

                Return objFieldCollection

            Catch ex As Exception
                ' As in the other field builders, only the message of the original exception is
                ' carried forward.
                Throw New Exception(ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Builds the tax book of the payment complement. It follows the same pattern as
        ''' GetBookStructure3, using _BookName4 and the fields from GetTemplateFieldCollection4.
        ''' </summary>
        Public Function GetBookStructure4(AssemblyName As String) As CLS_BookStructure
            Try

                Dim objBook As New CLS_BookInfo()
                Dim objBookStructure As CLS_BookStructure = Nothing

                ' These book settings follow GetBookStructure3; only Description and Name differ.
                With objBook
                    .Description = "Complemento RecepcionPagos Impuestos"
                    .IsForModule = True
                    .Name = _BookName4
                    ' As in GetBookStructure3, the module name comes from the resource value and
                    ' not from the AssemblyName argument.
                    .ModuleName = My.Resources.AssemblyName
                End With

                Dim objTemplate As New CLS_Template()

                ' The template Description and the book Name both read _BookName4 in this method,
                ' so the two always match.
                objTemplate.Description = _BookName4
                ' A failure in GetTemplateFieldCollection4 reaches the catch below as a
                ' message-only exception. It is wrapped again there with the GetBookStructure4
                ' prefix.
                objTemplate.Fields = GetTemplateFieldCollection4()
                objTemplate.Version = _Version

                ' Keep this description text the same as objBook.Description above.
                objBookStructure = New CLS_BookStructure(AssemblyName, objBook, "Complemento RecepcionPagos Impuestos", objTemplate)

                'Este regreso
                Return objBookStructure

            Catch ex As Exception
                ' The original exception is kept as InnerException, and the message is prefixed
                ' "GetBookStructure4: ".
                Throw New Exception(String.Format("GetBookStructure4: {0}", ex.Message), ex)
            End Try
        End Function


        ''' <summary>
        ''' In the tax template only the two totals, retained and transferred, are visible.
        ''' OperacionID is the hidden link field.
        ''' </summary>
        Private Function GetTemplateFieldCollection4() As CLS_Template_Field_Collection
            ' The template holds three fields: the two totals at Coord_Y 20 and 40, both with
            ' TabIndex 1, then OperacionID at 60.
            Try
                ' Declaraciones
                Dim objFieldCollection As New CLS_Template_Field_Collection
                Dim objField As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                '******************************************************
                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 20
                ' Both tax totals are TEXTO with Length 50 and are editable.
                objField.Description = "TotalImpuestosRetenidos"
                objField.FieldName = "TotalImpuestosRetenidos"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "TotalImpuestosRetenidos"
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 40
                objField.Description = "TotalImpuestosTrasladados"
                objField.FieldName = "TotalImpuestosTrasladados"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 50
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objField.Documentation = "TotalImpuestosTrasladados"
                objFieldCollection.Add(objField)


                ' OperacionID here is the same definition as in the payment-data and
                ' related-document templates.
                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                objField.Coord_X = 5
                objField.Coord_Y = 60
                objField.Description = "OperacionID"
                objField.Documentation = "Numero de documento de la prefactura con la cual se relaciona esta información del complemento."
                objField.FieldName = "OperacionID"
                objField.FieldType = "NUMERO"
                objField.Hide = True
                objField.isMandatory = False
                objField.Letter = ""
                objField.Read_Only = True
                objField.SectionType = "E"
                objField.TabIndex = 29
                objField.Width = 112
                objFieldCollection.Add(objField)


                Return objFieldCollection

            Catch ex As Exception
                ' This builder adds no prefix. An error seen through GetBookStructure4 therefore
                ' reads "GetBookStructure4: " followed by the raw message, with nothing to name
                ' the builder.
                Throw New Exception(ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Builds the retention book of the complement. _BookName5 serves as both the book name and
        ''' the template description.
        ''' </summary>
        Public Function GetBookStructure5(AssemblyName As String) As CLS_BookStructure
            Try

                Dim objBook As New CLS_BookInfo()
                Dim objBookStructure As CLS_BookStructure = Nothing

                With objBook
                    ' The book settings match books 3 and 4 except for Description and Name.
                    .Description = "Complemento RecepcionPagos Retencion"
                    .IsForModule = True
                    .Name = _BookName5
                    ' The module name again comes from the resource value, not from the
                    ' AssemblyName argument.
                    .ModuleName = My.Resources.AssemblyName
                End With

                Dim objTemplate As New CLS_Template()

                objTemplate.Description = _BookName5
                ' GetTemplateFieldCollection5 differs from the other complement builders in layout
                ' and in how it defines OperacionID.
                objTemplate.Fields = GetTemplateFieldCollection5()
                objTemplate.Version = _Version

                ' Keep this description text the same as objBook.Description above.
                objBookStructure = New CLS_BookStructure(AssemblyName, objBook, "Complemento RecepcionPagos Retencion", objTemplate)

                'Este regreso
                Return objBookStructure

            Catch ex As Exception
                ' The original exception is kept as InnerException, and the message is prefixed
                ' "GetBookStructure5: ".
                Throw New Exception(String.Format("GetBookStructure5: {0}", ex.Message), ex)
            End Try
        End Function

        ''' <summary>
        ''' The retention template: tax and amount, with the OperacionID link.
        ''' </summary>
        Private Function GetTemplateFieldCollection5() As CLS_Template_Field_Collection
            ' The three fields follow the layout of the catalogue books in the other classes.
            ' Coord_Y is 5, 25 and 45, and TabIndex is 1, 2 and 3 in the same order, instead of
            ' the shared TabIndex 1 of the other complement templates.
            Try
                Dim objFieldCollection As New CLS_Template_Field_Collection
                Dim objField As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                ' None of the fields here sets isMandatory or Documentation, so both keep the
                ' values CLS_Template_Fields starts with.
                objField.Coord_X = 5
                objField.Coord_Y = 5
                objField.Description = "Impuesto"
                ' Impuesto and Importe are capitalized here, while the gTraslados template uses
                ' impuesto and importe. Field names are used exactly as written.
                objField.FieldName = "Impuesto"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 50
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 1
                objField.Width = 112
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 25
                objField.Description = "Importe"
                objField.FieldName = "Importe"
                objField.FieldType = "TEXTO"
                objField.Hide = False
                objField.Length = 50
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 2
                objField.Width = 112
                objFieldCollection.Add(objField)

                objField = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

                objField.Coord_X = 5
                objField.Coord_Y = 45
                ' Here OperacionID is visible, editable, Length 100 and TabIndex 3. In the other
                ' three templates of this class it is hidden, read-only and TabIndex 29, so the
                ' comment above the payment-data OperacionID does not hold for this book.
                objField.Description = "OperacionID"
                objField.FieldName = "OperacionID"
                objField.FieldType = "NUMERO"
                objField.Hide = False
                objField.Length = 100
                objField.Letter = ""
                objField.Read_Only = False
                objField.SectionType = "E"
                objField.TabIndex = 3
                objField.Width = 112
                objFieldCollection.Add(objField)

                Return objFieldCollection

            Catch ex As Exception
                ' The message gets a method prefix but the original exception is dropped. Through
                ' GetBookStructure5, a failure "X" reads "GetBookStructure5:
                ' GetTemplateFieldCollection5: X".
                Throw New Exception(String.Format("GetTemplateFieldCollection5: {0}", ex.Message))
            End Try
        End Function

#End Region

    End Class

End Namespace
