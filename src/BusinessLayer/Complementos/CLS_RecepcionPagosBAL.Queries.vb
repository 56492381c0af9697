' Provides the business layer for payment receipts, mostly by forwarding reads, inserts and
' updates of payments, related documents, taxes, retentions and transfers to the data-access
' object _RecepcionPagosDAO. The overload of UpdatePagoGen that takes a CLS_Pago does more: it
' updates the payment, then matches each of its documents to an existing balance row and updates
' that row through Update3. Convert2Comprobante33 builds a CFDI 3.3 header of type "P" from an
' operation and issuer data. ConvertPagotoCFDPago copies internal payment entities into the CFDLib
' complement entities, rounding document amounts to two decimals. GetResourceIcon_Path writes an
' embedded bitmap to a timestamped PNG file and returns its path.
Imports System.Data.SqlClient
Imports System.Drawing
Imports CFDLib.Entities
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Complementos
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.Complementos
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Facturak
Imports CFDLib.Entities.Cfd33
Imports CLS_Pago = LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Complementos.CLS_Pago
Imports CLS_DoctoRelacionado = LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Complementos.CLS_DoctoRelacionado
Imports CLS_Impuestos = LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Complementos.CLS_Impuestos
Imports CLS_Retencion = LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Complementos.CLS_Retencion
Imports CLS_Traslado = LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Complementos.CLS_Traslado
Imports CLS_CompaniaInfo = LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.DefaultBooks.CLS_CompaniaInfo

Namespace BusinessLayer.Complementos

Partial Public Class CLS_RecepcionPagosBAL

    ''' <summary>
    ''' Maps a button key to an embedded bitmap, saves it under the CXCTmp folder of the current
    ''' working directory, and returns the full path. For example, key "BtnVerXML" gives
    ''' CXCTmp\BtnVerXML_&lt;yyyyMMddHHmmss&gt;.PNG.
    ''' </summary>
    Private Function GetResourceIcon_Path(ByVal btnIcon As String) As String
        Try
            Dim FolderTemplates As String = System.IO.Path.Combine(Environment.CurrentDirectory, "CXCTmp")
            ' The timestamp has one-second resolution, so two calls with the same key in the same
            ' second produce the same path, and the second save writes over the first file.
            Dim FileName As String = $"{btnIcon}_{Format(Now, "yyyyMMddHHmmss")}.PNG"
            Dim FullPath As String = System.IO.Path.Combine(FolderTemplates, FileName)

            ' The folder is created before the key is checked, so an unknown key still leaves the
            ' folder in place even though no file is written.
            If Not System.IO.Directory.Exists(FolderTemplates) Then
                System.IO.Directory.CreateDirectory(FolderTemplates)
            End If

            Dim newbmp As Bitmap = Nothing

            Select Case btnIcon
                Case "BtnTimbRet"
                    newbmp = My.Resources.Documents_Check
                Case "BtnVerXML"
                    newbmp = My.Resources.XML_Data_2
                Case "BtnCancelRet"
                    newbmp = My.Resources.Documents_Delete
                Case "BtnExpXML"
                    newbmp = My.Resources.ExportXML
                Case "BtnExpPDF"
                    newbmp = My.Resources.PDF
                Case "BtnVerRPT"
                    newbmp = My.Resources.Documents_Search
                Case "BtnEnvio"
                    newbmp = My.Resources.email_templates
                Case "BtnTimbrado"
                    newbmp = My.Resources.Barcode_Progress
                Case "BtnImport2Guardata"
                    newbmp = My.Resources.guardata_02
                Case "BtnSuprimirPago"
                    newbmp = My.Resources.Symbol_Delete
                Case "RPT"
                    newbmp = My.Resources.RPT
                ' An unknown key returns an empty string instead of a path, so callers must check
                ' for "" before using the result.
                Case Else
                    Return ""
            End Select

            ' Disposing the bitmap right after saving releases its image resources, so the
            ' returned path is the only thing the caller keeps.
            Using newbmp
                newbmp.Save(FullPath)
            End Using
            Return FullPath
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function PagoActual(ByVal Id As Integer) As DataRow
        Return _RecepcionPagosDAO.PagoActual(Id)
    End Function

    Public Function GetComplementoByRFC(ByVal RFC As String, ByVal Generated As String) As List(Of CLS_Pago)
        Return _RecepcionPagosDAO.GetComplementoByRFC(RFC, Generated)
    End Function

    Public Function GetDocuByUUID(ByVal UUID As String) As List(Of CLS_DoctoRelacionado)
        Return _RecepcionPagosDAO.GetDocByUUID(UUID)
    End Function


    ''' <summary>
    ''' This function has no As clause, so it returns Object, and callers must cast the result
    ''' themselves.
    ''' </summary>
    Public Function GetXMLByOperacionID(OpID As String)
        Return _RecepcionPagosDAO.GetXMLByOperationID(OpID)
    End Function
    Public Function GetCFDXMLByPagos(Num_Doc As String, UUID As String)
        Return _RecepcionPagosDAO.GetCFDXMLFactByPago(Num_Doc, UUID)
    End Function

    Public Function GetDocumentsByUUID(UUID As String) As List(Of CLS_DoctoRelacionado)
        Return _RecepcionPagosDAO.GetDocumentsByUUID(UUID)
    End Function

    Public Function GetComprobantesByUUID(UUID As String) As DataTable
        Return _RecepcionPagosDAO.GetComprobantesByUUID(UUID)
    End Function

    ''' <summary>
    ''' Updates only the payment row by its ids and returns the DAO row count. Unlike the CLS_Pago
    ''' overload, it never touches the related documents.
    ''' </summary>
    Public Function UpdatePagoGen(PagoId As Integer, ComprobanteId As Integer, ComprobanteBookId As Integer, OperacionId As Integer) As Integer
        Return _RecepcionPagosDAO.UpdatePagoGen(PagoId, ComprobanteId, ComprobanteBookId, OperacionId)
    End Function

    ''' <summary>
    ''' Returns the payment row count on success, and 0 if the payment update or any later document
    ''' update affects no rows. Each document in Pago.Documentos may have its Id and OperacionId
    ''' overwritten during the matching.
    ''' </summary>
    Public Function UpdatePagoGen(Pago As CLS_Pago, ComprobanteId As Integer, ComprobanteBookId As Integer, OperacionId As Integer) As Integer

        Dim ResultRowCount As Integer = _RecepcionPagosDAO.UpdatePagoGen(Pago, ComprobanteId, ComprobanteBookId, OperacionId)
        ' When the payment update affects no rows, the documents are skipped and 0 is passed back
        ' unchanged.
        If ResultRowCount > 0 Then

            For Each Doc In Pago.Documentos
                '==> La Tabla de Saldo solo debe insertarse una vez, y actualizarse siempre, insert solo la primera vez
                Dim SaldoList = _RecepcionPagosDAO.GetDocByUUID(Doc.IdDocumento)
                ' The first balance row that belongs to this payment and has an exactly equal
                ' ImpPagado wins. For example, with Pago.Id 15, rows (15, 500) and (15, 300), and
                ' a document paying 300, the document takes the second row's Id.
                For Each ItemSaldo In SaldoList
                    If ItemSaldo.OperacionId = Pago.Id Then
                        If ItemSaldo.ImpPagado = Doc.ImpPagado Then
                            Doc.Id = ItemSaldo.Id
                            Doc.OperacionId = ItemSaldo.OperacionId
                            Exit For
                        End If
                    End If
                Next
                ' A document with no matching row keeps the Id it came with. Only documents whose
                ' Id is positive and whose OperacionId equals Pago.Id are updated, and no insert
                ' happens here.
                If Doc.Id > 0 Then
                    If Doc.OperacionId = Pago.Id Then
                        ' Returning here stops the loop, so any documents after the failed one are
                        ' not processed.
                        If Update3(Doc) = 0 Then
                            Return 0
                        End If
                    End If
                End If
            Next
        End If

        Return ResultRowCount
    End Function

    ''' <summary>
    ''' Writes the account string that CuentaPago later reads back for the same payment id.
    ''' </summary>
    Public Function UpdateCuentaPago(PagoId As Integer, CuentaPago As String) As Integer
        Return _RecepcionPagosDAO.UpdatePagoCuenta(PagoId, CuentaPago)
    End Function

    Public Function GetComplementoByNumOperacion2(ByVal NumOperacion As String) As List(Of CLS_Pago)
        Return _RecepcionPagosDAO.GetComplementoByNumOperacion2(NumOperacion)
    End Function

    ''' <summary>
    ''' Returns the whole receipt entity, looked up by book id plus operation id. The numbered
    ''' variants below take only the operation id.
    ''' </summary>
    Public Function GetComplementoByOperationId(OperationBookId As Integer, OperationId As Integer) As CLS_RecepcionPagosInfo
        Return _RecepcionPagosDAO.GetComplementoByOperationId(OperationBookId, OperationId)
    End Function
    ''' <summary>
    ''' The numeric suffixes follow the same order as Insert/Update 2 to 6: 2 returns payments, 3
    ''' related documents, 4 taxes, 5 retentions and 6 transfers.
    ''' </summary>
    Public Function GetComplementoByOperationId2(OperationId As Integer) As List(Of CLS_Pago)
        Return _RecepcionPagosDAO.GetComplementoByOperationId2(OperationId)
    End Function
    Public Function GetComplementoByOperationId3(OperationId As Integer) As List(Of CLS_DoctoRelacionado)
        Return _RecepcionPagosDAO.GetComplementoByOperationId3(OperationId)
    End Function

    Public Function GetComplementoByOperationId4(OperationId As Integer) As List(Of CLS_Impuestos)
        Return _RecepcionPagosDAO.GetComplementoByOperationId4(OperationId)
    End Function
    Public Function GetComplementoByOperationId5(OperationId As Integer) As List(Of CLS_Retencion)
        Return _RecepcionPagosDAO.GetComplementoByOperationId5(OperationId)
    End Function
    Public Function GetComplementoByOperationId6(OperationId As Integer) As List(Of CLS_Traslado)
        Return _RecepcionPagosDAO.GetComplementoByOperationId6(OperationId)
    End Function

    Public Function GetComplementoByNumDoc(NumDoc As Integer) As CLS_Pago
        Return _RecepcionPagosDAO.GetComplementoByNumDoc(NumDoc)
    End Function
    Public Function GetComplementoByNumDocMulti(Num_Doc As Integer) As List(Of CLS_Pago)
        Return _RecepcionPagosDAO.GetComplementoByNumDocmMulti(Num_Doc)
    End Function


    ''' <summary>
    ''' Returns Object, so the shape of the result depends entirely on the DAO.
    ''' </summary>
    Public Function GetNum_DocBookIdByOperationID(OpId As String) As Object
        Return _RecepcionPagosDAO.GetNum_DocBookIdByOperationID(OpId)
    End Function

    ''' <summary>
    ''' Insert and Update pass back whatever integer the DAO returns for the receipt header.
    ''' </summary>
    Public Function Insert(RecepcionPagos As CLS_RecepcionPagosInfo) As Integer
        Return _RecepcionPagosDAO.Insert(RecepcionPagos)
    End Function

    Public Function Update(RecepcionPagos As CLS_RecepcionPagosInfo) As Integer
        Return _RecepcionPagosDAO.Update(RecepcionPagos)
    End Function

    ''' <summary>
    ''' Insert2 through Insert6 and Update2 through Update6 persist one level each of the payment
    ''' tree: payment, related document, tax summary, retention and transfer.
    ''' </summary>
    Public Function Insert2(Pago As CLS_Pago) As Integer
        Return _RecepcionPagosDAO.Insert2(Pago)
    End Function
    Public Function Update2(Pago As CLS_Pago) As Integer
        Return _RecepcionPagosDAO.Update2(Pago)
    End Function


    Public Function Insert3(Doc As CLS_DoctoRelacionado) As Integer
        Return _RecepcionPagosDAO.Insert3(Doc)
    End Function
    Public Function Update3(Doc As CLS_DoctoRelacionado) As Integer
        Return _RecepcionPagosDAO.Update3(Doc)
    End Function


    Public Function Insert4(Impuestos As CLS_Impuestos) As Integer
        Return _RecepcionPagosDAO.Insert4(Impuestos)
    End Function
    Public Function Update4(Impuestos As CLS_Impuestos) As Integer
        Return _RecepcionPagosDAO.Update4(Impuestos)
    End Function


    Public Function Insert5(Retencion As CLS_Retencion) As Integer
        Return _RecepcionPagosDAO.Insert5(Retencion)
    End Function
    Public Function Update5(Retencion As CLS_Retencion) As Integer
        Return _RecepcionPagosDAO.Update5(Retencion)
    End Function


    Public Function Insert6(Traslado As CLS_Traslado) As Integer
        Return _RecepcionPagosDAO.Insert6(Traslado)
    End Function

    Public Function Update6(Traslado As CLS_Traslado) As Integer
        Return _RecepcionPagosDAO.Update6(Traslado)
    End Function


    ''' <summary>
    ''' Any failure, including the explicit check for a missing OperacionInfo, is printed to the
    ''' console and thrown again as a new Exception. Its message carries the prefix written below,
    ''' and the original exception is not attached as InnerException.
    ''' </summary>
    Public Function Convert2Comprobante33(OperacionInfo As CLS_OperacionInfo, EmisorInfo As CLS_CompaniaInfo) As Comprobante
        Try

            If OperacionInfo Is Nothing Then Throw New Exception("No recibí un objeto OperacionInfo")

            Dim Comprobante33 As Comprobante = New Comprobante
            With Comprobante33
                ' Version is assigned only when the global configuration selects 3.3. Otherwise it
                ' keeps whatever default Comprobante gives it.
                If gGeneralConfig.CFDVersion = CLS_GeneralConfigInfo.eCFDVersion.v3_3 Then .Version = "3.3"
                ' Rebuilding the DateTime from its parts drops the milliseconds, so Fecha always
                ' has whole-second precision.
                .Fecha = New DateTime(Now.Year, Now.Month, Now.Day, Now.Hour, Now.Minute, Now.Second)
                .SubTotal = OperacionInfo.Subtotal
                'Se agrego moneda para que siempre llevara la clave de la factura
                .Moneda = OperacionInfo.Moneda
                .Total = OperacionInfo.TotalImporte
                ' "P" marks the voucher as a payment receipt, which is why the taxes node is left
                ' empty further down.
                .TipoDeComprobante = "P"
                ' Trim needs ExpedidoEn and its CodigoPostal to be set. A missing value throws,
                ' and the catch block below wraps the error.
                .LugarExpedicion = OperacionInfo.ExpedidoEn.CodigoPostal.Trim()

                'INICIO *** NUEVA_VERSION ***
                'Si la operación essta relacionada con un CFD/CFDI se incluye dada información para el CFD/CFDI
                .CfdiRelacionados = New CfdiRelacionados
                ' CfdiRelacionados is always created above, but it is filled only when both the
                ' relation type and the UUID string are present.
                If (OperacionInfo.TipoRelacionCFDIRelacionado IsNot Nothing AndAlso
                    OperacionInfo.UUIDCFDIRelacionado IsNot Nothing) Then

                    .CfdiRelacionados.TipoRelacion = OperacionInfo.TipoRelacionCFDIRelacionado.Trim()

                    If OperacionInfo.UUIDCFDIRelacionado IsNot Nothing Then

                        Dim CfdiRelacionadoList As New List(Of CfdiRelacionado)
                        ' The UUID field holds a comma-separated list. For example, "a, b" becomes
                        ' two CfdiRelacionado entries, "a" and "b", after each piece is trimmed.
                        Dim ListUUID As List(Of String) = OperacionInfo.UUIDCFDIRelacionado.Split(",").ToList
                        For Each _UUID In ListUUID
                            CfdiRelacionadoList.Add(
                            New CfdiRelacionado() With {
                                 .UUID = _UUID.Trim()
                                 }
                                )
                        Next
                        .CfdiRelacionados.CfdiRelacionado = CfdiRelacionadoList

                    End If
                End If
                'FIN *** NUEVA_VERSION ***

                .Emisor = New Emisor
                With .Emisor
                    ' The issuer RFC and name come from EmisorInfo, but the tax regime comes from
                    ' the global configuration. EmisorInfo is not checked for Nothing.
                    .Rfc = EmisorInfo.Rfc
                    .RegimenFiscal = gGeneralConfig.RegimenFiscal.Trim()

                    If EmisorInfo.RazonSocial IsNot Nothing Then
                        .Nombre = EmisorInfo.RazonSocial
                    End If
                End With

                .Receptor = New Receptor
                With .Receptor

                    ' The receiver RFC is required, and a missing Receptor or RFC fails here.
                    .Rfc = OperacionInfo.Receptor.RFC.Trim()

                    If OperacionInfo.Receptor.RazonSocial IsNot Nothing Then
                        .Nombre = OperacionInfo.Receptor.RazonSocial.Trim()
                    End If

                    'Si hay Residencia Fiscal, se incluye
                    If OperacionInfo.ResidenciaFiscal IsNot Nothing Then
                        .ResidenciaFiscal = OperacionInfo.ResidenciaFiscal.Trim()
                    End If

                    'Si hay Número de Registro de Identidad TRibutaria, se incluye
                    If OperacionInfo.NumRegIdTrib IsNot Nothing Then
                        .NumRegIdTrib = OperacionInfo.NumRegIdTrib
                    End If

                    ' UsoCFDI is copied without trimming, unlike most of the other receiver
                    ' fields.
                    .UsoCFDI = OperacionInfo.UsoCFDI
                End With
                .Conceptos = New CFDLib.Entities.Cfd33.Conceptos
                With .Conceptos
                    .Concepto = New List(Of CFDLib.Entities.Cfd33.Concepto)
                End With

                ' Setting Impuestos to Nothing leaves the voucher without a header taxes node.
                .Impuestos = Nothing

                ' Only the first detail line becomes a concept, and any further lines are ignored.
                ' An empty Detalle makes the index access throw, and that error is wrapped by the
                ' catch block.
                Dim concepto2 As CFDLib.Entities.Cfd33.Concepto = New CFDLib.Entities.Cfd33.Concepto

                concepto2.ClaveProdServ = OperacionInfo.Detalle(0).ClaveProdServ
                concepto2.Cantidad = OperacionInfo.Detalle(0).Cantidad
                concepto2.ClaveUnidad = OperacionInfo.Detalle(0).ClaveUnidad
                concepto2.Descripcion = OperacionInfo.Detalle(0).Descripcion
                concepto2.ValorUnitario = OperacionInfo.Detalle(0).ValorUnitario
                concepto2.Importe = OperacionInfo.Detalle(0).Importe
                .Conceptos.Concepto.Add(concepto2)


            End With
            Return Comprobante33
        Catch ex As Exception
            Dim Message As String = String.Format("CLS_OperacionBAL.Convert2Comprobante33: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New Exception(Message)
        End Try
    End Function

    ''' <summary>
    ''' Builds one CFDLib payment for each input payment, copying its fields, documents, taxes,
    ''' retentions and transfers. An empty list returns an empty list. Documentos, Impuestos,
    ''' Retenciones and Traslados must be non-null for each payment, because they are enumerated
    ''' directly.
    ''' </summary>
    Public Function ConvertPagotoCFDPago(PagoList As List(Of CLS_Pago)) As List(Of CFDLib.Entities.Complementos.RecepcionPagos.CLS_Pago)
        Dim CFDIPagos As New List(Of CFDLib.Entities.Complementos.RecepcionPagos.CLS_Pago)
        For Each Pago In PagoList
            Dim LPago As New CFDLib.Entities.Complementos.RecepcionPagos.CLS_Pago
            LPago.FechaPago = Pago.FechaPago
            LPago.FormaDePagoP = Pago.FormaDePagoP
            LPago.MonedaP = Pago.MonedaP
            LPago.TipoCambioP = Pago.TipoCambioP
            LPago.Monto = Pago.Monto
            LPago.NumOperacion = Pago.NumOperacion
            LPago.RfcEmisorCtaOrd = Pago.RfcEmisorCtaOrd
            LPago.NomBancoOrdExt = Pago.NomBancoOrdExt
            LPago.CtaOrdenante = Pago.CtaOrdenante
            LPago.RfcEmisorCtaBen = Pago.RfcEmisorCtaBen
            LPago.CtaBeneficiario = Pago.CtaBeneficiario
            LPago.TipoCadPago = Pago.TipoCadPago
            LPago.CertPago = Pago.CertPago
            LPago.CadPago = Pago.CadPago
            LPago.SelloPago = Pago.SelloPago
            LPago.Documentos = New List(Of CFDLib.Entities.Complementos.RecepcionPagos.CLS_DoctoRelacionado)
            For Each Documento In Pago.Documentos
                Dim DoctoRelacionado As New CFDLib.Entities.Complementos.RecepcionPagos.CLS_DoctoRelacionado
                DoctoRelacionado.IdDocumento = Documento.IdDocumento
                DoctoRelacionado.Serie = Documento.Serie
                DoctoRelacionado.Folio = Documento.Folio
                DoctoRelacionado.MonedaDR = Documento.MonedaDR

                ' The document exchange rate is copied only when the currencies differ. For
                ' example, with MonedaP "USD" and MonedaDR "MXN" it is copied, but with both "MXN"
                ' it stays at its default.
                If LPago.MonedaP <> DoctoRelacionado.MonedaDR Then
                    DoctoRelacionado.TipoCambioDR = Documento.TipoCambioDR
                End If

                DoctoRelacionado.MetodoDePagoDR = Documento.MetodoDePagoDR
                DoctoRelacionado.NumParcialidad = Documento.NumParcialidad
                If Documento.MonedaDR <> "MXN" Then
                    If Not String.IsNullOrEmpty(Pago.TipoCambioP) Then
                        Dim TipoCP As Double = Pago.TipoCambioP
                    End If
                End If
                ' Math.Round on a Decimal defaults to rounding half to even, so 10.125 becomes
                ' 10.12 and 10.135 becomes 10.14. Only the three document amounts are rounded,
                ' while Monto and the tax amounts are copied as they are.
                DoctoRelacionado.ImpSaldoAnt = Math.Round(CDec(Documento.ImpSaldoAnt), 2)
                DoctoRelacionado.ImpPagado = Math.Round(CDec(Documento.ImpPagado), 2)
                DoctoRelacionado.ImpSaldoInsoluto = Math.Round(CDec(Documento.ImpSaldoInsoluto), 2)
                LPago.Documentos.Add(DoctoRelacionado)
            Next
            LPago.Impuestos = New List(Of CFDLib.Entities.Complementos.RecepcionPagos.CLS_Impuestos)
            ' CLS_Impuestos here is the imported alias for the internal entity, so the loop reads
            ' the source type and writes the fully qualified CFDLib type.
            For Each item As CLS_Impuestos In Pago.Impuestos
                Dim Impuestos As New CFDLib.Entities.Complementos.RecepcionPagos.CLS_Impuestos
                Impuestos.TotalImpuestosRetenidos = item.TotalImpuestosRetenidos
                Impuestos.TotalImpuestosTrasladados = item.TotalImpuestosTrasladados
                Impuestos.Retenciones = New List(Of CFDLib.Entities.Complementos.RecepcionPagos.CLS_Retencion)
                For Each item2 As CLS_Retencion In item.Retenciones
                    Dim Retenciones As New CFDLib.Entities.Complementos.RecepcionPagos.CLS_Retencion
                    Retenciones.Impuesto = item2.Impuesto
                    Retenciones.Importe = item2.Importe
                    Impuestos.Retenciones.Add(Retenciones)
                Next
                Impuestos.Traslados = New List(Of CFDLib.Entities.Complementos.RecepcionPagos.CLS_Traslado)
                ' Transfers carry TipoFactor and TasaOCuota as well as Impuesto and Importe, while
                ' retentions carry only the last two.
                For Each item3 As CLS_Traslado In item.Traslados
                    Dim Traslados As New CFDLib.Entities.Complementos.RecepcionPagos.CLS_Traslado
                    Traslados.Impuesto = item3.Impuesto
                    Traslados.TipoFactor = item3.TipoFactor
                    Traslados.TasaOCuota = item3.TasaOCuota
                    Traslados.Importe = item3.Importe
                    Impuestos.Traslados.Add(Traslados)
                Next
                LPago.Impuestos.Add(Impuestos)
            Next
            CFDIPagos.Add(LPago)

        Next

        Return CFDIPagos
    End Function


    ''' <summary>
    ''' Reads the account string stored by UpdateCuentaPago for the given payment id.
    ''' </summary>
    Public Function CuentaPago(Id As Integer) As String
        Return _RecepcionPagosDAO.CuentaPago(Id)
    End Function

End Class

End Namespace
