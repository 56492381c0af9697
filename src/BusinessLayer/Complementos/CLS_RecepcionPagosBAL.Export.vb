' Turns the Pago entries of a CFDI payment complement into CLS_Pago entity lists, writes a stamped
' comprobante's XML to disk, deletes unstamped payment complements with message-box feedback, and
' describes the external commands that act on payments. The XML is read through DataSet.ReadXml,
' and the generated parent-child _Id columns it infers are how payments, related documents, taxes
' and their retention and transfer lines are joined back together. ExportToXML2 and SuprimirPago
' both start from CLS_ComprobanteBAL.GetComprobanteByNum_DocFecha and use the presence of a UUID
' to decide what is allowed. The class field _RecepcionPagosDAO is shared by the delegating
' lookups, and SuprimirPago replaces it with a new instance before its own lookup and delete.
Imports System.Windows.Forms

Namespace BusinessLayer.Complementos
Partial Public Class CLS_RecepcionPagosBAL


    ''' <summary>
    ''' Parses a CFDI XML string and returns one CLS_Pago per Pago row, each filled with its
    ''' attributes, its related documents and its tax blocks. The entity and list locals used below
    ''' are recreated per row, so only _LstPagos carries state from one payment to the next.
    ''' </summary>
    Public Function GetListPagosFromXML(CFDIXML As String) As List(Of EntityObjects.Complementos.CLS_Pago)
        Dim _Pago As New EntityObjects.CLS_ComplementosPagosInfo
        Dim _PagoCFDi As New EntityObjects.CLS_Pago
        Dim _PagoBal As New BusinessLayer.CLS_ComplementosPagosBAL
        Dim _CFD As New EntityObjects.CLS_ComprobanteInfo
        Dim _LstPagos As New List(Of EntityObjects.Complementos.CLS_Pago)
        Dim _PagoInfo As New EntityObjects.Complementos.CLS_Pago
        Dim _DoctoRelacionado As New EntityObjects.Complementos.CLS_DoctoRelacionado
        Dim _LstDocs As New List(Of EntityObjects.Complementos.CLS_DoctoRelacionado)
        Dim _lstImpuestos As New List(Of EntityObjects.Complementos.CLS_Impuestos)
        Dim _retencions As New List(Of EntityObjects.Complementos.CLS_Retencion)
        Dim _traslados As New List(Of EntityObjects.Complementos.CLS_Traslado)
        ' The XML is placed in a comprobante entity so that RemoveAddendaNode and ConservarPagos
        ' can work on its CFDXML property. The DataSet below reads _CFD.CFDXML as it stands after
        ' those two calls, not the original argument.
        _CFD.CFDXML = CFDIXML
        Dim _IO As New BusinessLayer.CLS_IoXMLBAL
        _IO.RemoveAddendaNode(_CFD)
        _IO.ConservarPagos(_CFD)
        Dim _sr As New IO.StringReader(_CFD.CFDXML)

        Dim ds As New DataSet
        ' ReadXml infers one table per element name (Pago, DoctoRelacionado, Impuestos,
        ' Retenciones, Retencion, Traslados, Traslado, Emisor and so on) with attributes as
        ' columns. For nested elements it adds generated link columns such as Pago_Id and
        ' Impuestos_Id, and every join below relies on those columns rather than on document
        ' order.
        ds.ReadXml(_sr)
        If Not ds Is Nothing Then
            If ds.Tables.Contains("Pago") Then
                ' With no Pago table or no Pago rows nothing is added, so the caller receives an
                ' empty list, never Nothing.
                If ds.Tables("Pago").Rows.Count > 0 Then
                    'Seleeci??n de pagos
                    For Each _Row As DataRow In ds.Tables("Pago").Rows
                        ' A new entity per row is required; reusing the previous instance would
                        ' make every list entry point to the same object.
                        _PagoInfo = New EntityObjects.Complementos.CLS_Pago
                        ' An attribute column exists only if some element of that name in the
                        ' document carries the attribute, so each optional attribute is guarded
                        ' and a missing one leaves the property at its default. Contains gives a
                        ' Boolean, which is turned into "True" or "False" text and converted back
                        ' to Boolean by the If.
                        If ds.Tables("Pago").Columns.Contains("FechaPago").ToString Then
                            _PagoInfo.FechaPago = _Row("FechaPago").ToString
                        End If
                        If ds.Tables("Pago").Columns.Contains("FormaDePagoP").ToString Then
                            _PagoInfo.FormaDePagoP = _Row("FormaDePagoP").ToString
                        End If
                        If ds.Tables("Pago").Columns.Contains("MonedaP").ToString Then
                            _PagoInfo.MonedaP = _Row("MonedaP").ToString
                        End If
                        ' This second assignment overwrites the FormaDePagoP value set a few lines
                        ' above, except that an empty attribute now becomes 0 instead of an empty
                        ' string.
                        If ds.Tables("Pago").Columns.Contains("FormaDePagoP").ToString Then
                            _PagoInfo.FormaDePagoP = IIf(_Row("FormaDePagoP").ToString = "", 0, _Row("FormaDePagoP").ToString)
                        End If
                        If ds.Tables("Pago").Columns.Contains("Monto").ToString Then
                            ' An empty Monto is replaced by 0; any other text is assigned as read.
                            _PagoInfo.Monto = IIf(_Row("Monto").ToString = "", 0, _Row("Monto").ToString)
                        End If
                        If ds.Tables("Pago").Columns.Contains("NumOperacion").ToString Then
                            _PagoInfo.NumOperacion = _Row("NumOperacion").ToString
                        End If
                        If ds.Tables("Pago").Columns.Contains("RfcEmisorCtaOrd").ToString Then
                            _PagoInfo.RfcEmisorCtaOrd = _Row("RfcEmisorCtaOrd").ToString
                        End If
                        If ds.Tables("Pago").Columns.Contains("NomBancoOrdExt").ToString Then
                            _PagoInfo.NomBancoOrdExt = _Row("NomBancoOrdExt").ToString
                        End If
                        If ds.Tables("Pago").Columns.Contains("CtaOrdenante").ToString Then
                            _PagoInfo.CtaOrdenante = _Row("CtaOrdenante").ToString
                        End If
                        If ds.Tables("Pago").Columns.Contains("RfcEmisorCtaBen").ToString Then
                            _PagoInfo.RfcEmisorCtaBen = _Row("RfcEmisorCtaBen").ToString
                        End If
                        If ds.Tables("Pago").Columns.Contains("CtaBeneficiario").ToString Then
                            _PagoInfo.CtaBeneficiario = _Row("CtaBeneficiario").ToString
                        End If
                        If ds.Tables("Pago").Columns.Contains("TipoCadPago").ToString Then
                            _PagoInfo.TipoCadPago = _Row("TipoCadPago").ToString
                        End If
                        If ds.Tables("Pago").Columns.Contains("CertPago").ToString Then
                            _PagoInfo.CertPago = _Row("CertPago").ToString
                        End If
                        If ds.Tables("Pago").Columns.Contains("CadPago").ToString Then
                            _PagoInfo.CadPago = _Row("CadPago").ToString
                        End If
                        If ds.Tables("Pago").Columns.Contains("SelloPago").ToString Then
                            _PagoInfo.SelloPago = _Row("SelloPago").ToString
                        End If
                        ' The RFC comes from the first Emisor row, so every payment in the result
                        ' gets the same issuer RFC. The XML must contain an Emisor element with an
                        ' Rfc attribute: ds.Tables returns Nothing for a missing table, and the
                        ' row indexer throws for a missing row or column, either of which aborts
                        ' the whole method.
                        _PagoInfo.RFC = ds.Tables("Emisor").Rows(0)("Rfc")

                        If Not ds Is Nothing Then
                            If ds.Tables.Contains("DoctoRelacionado") Then
                                If ds.Tables("DoctoRelacionado").Rows.Count > 0 Then
                                    ' The document list is recreated for each payment so that
                                    ' documents of one Pago never carry over into the next.
                                    _LstDocs = New List(Of EntityObjects.Complementos.CLS_DoctoRelacionado)
                                    For Each _Doc As DataRow In ds.Tables("DoctoRelacionado").Rows
                                        ' Rows are matched through the generated Pago_Id, compared
                                        ' as text. For example, with two Pago elements, the second
                                        ' one's documents are the DoctoRelacionado rows whose
                                        ' Pago_Id equals that second Pago row's Pago_Id.
                                        If _Doc("Pago_Id").ToString = _Row("Pago_Id").ToString Then
                                            _DoctoRelacionado = New EntityObjects.Complementos.CLS_DoctoRelacionado
                                            If ds.Tables("DoctoRelacionado").Columns.Contains("IdDocumento").ToString Then
                                                _DoctoRelacionado.IdDocumento = _Doc("IdDocumento").ToString
                                            End If
                                            If ds.Tables("DoctoRelacionado").Columns.Contains("Serie").ToString Then
                                                _DoctoRelacionado.Serie = _Doc("Serie").ToString
                                            End If
                                            If ds.Tables("DoctoRelacionado").Columns.Contains("Folio").ToString Then
                                                _DoctoRelacionado.Folio = _Doc("Folio").ToString
                                            End If
                                            If ds.Tables("DoctoRelacionado").Columns.Contains("MonedaDR").ToString Then
                                                _DoctoRelacionado.MonedaDR = _Doc("MonedaDR").ToString
                                            End If
                                            If ds.Tables("DoctoRelacionado").Columns.Contains("TipoCambioDR").ToString Then
                                                ' Unlike the other numeric fields, a non-empty
                                                ' TipoCambioDR is passed as the raw column value
                                                ' rather than its ToString text.
                                                _DoctoRelacionado.TipoCambioDR = IIf(_Doc("TipoCambioDR").ToString = "", 0, _Doc("TipoCambioDR"))
                                            End If
                                            If ds.Tables("DoctoRelacionado").Columns.Contains("MetodoDePagoDR").ToString Then
                                                _DoctoRelacionado.MetodoDePagoDR = _Doc("MetodoDePagoDR").ToString
                                            End If
                                            If ds.Tables("DoctoRelacionado").Columns.Contains("NumParcialidad").ToString Then
                                                _DoctoRelacionado.NumParcialidad = _Doc("NumParcialidad").ToString
                                            End If
                                            If ds.Tables("DoctoRelacionado").Columns.Contains("ImpSaldoAnt").ToString Then
                                                ' Balance and paid amounts follow the same rule as
                                                ' Monto: empty text becomes 0. The three are copied
                                                ' independently, e.g. ImpSaldoAnt "1000.00",
                                                ' ImpPagado "400.00" and ImpSaldoInsoluto "600.00"
                                                ' are taken as given, and nothing checks that the
                                                ' first minus the second equals the third.
                                                _DoctoRelacionado.ImpSaldoAnt = IIf(_Doc("ImpSaldoAnt").ToString = "", 0, _Doc("ImpSaldoAnt").ToString)
                                            End If
                                            If ds.Tables("DoctoRelacionado").Columns.Contains("ImpPagado").ToString Then
                                                _DoctoRelacionado.ImpPagado = IIf(_Doc("ImpPagado").ToString = "", 0, _Doc("ImpPagado").ToString)
                                            End If
                                            If ds.Tables("DoctoRelacionado").Columns.Contains("ImpSaldoInsoluto").ToString Then
                                                _DoctoRelacionado.ImpSaldoInsoluto = IIf(_Doc("ImpSaldoInsoluto").ToString = "", 0, _Doc("ImpSaldoInsoluto").ToString)
                                            End If
                                            _LstDocs.Add(_DoctoRelacionado)
                                        End If
                                    Next
                                    ' Only a non-empty list replaces Documentos, so a payment
                                    ' without related documents keeps whatever value a new
                                    ' CLS_Pago starts with.
                                    If _LstDocs.Count > 0 Then
                                        _PagoInfo.Documentos = _LstDocs
                                    End If
                                End If
                            End If
                        End If
                        If Not ds Is Nothing Then
                            If ds.Tables.Contains("Impuestos") Then
                                If ds.Tables("Impuestos").Rows.Count > 0 Then
                                    ' The taxes list is rebuilt per payment for the same reason as
                                    ' the document list.
                                    _lstImpuestos = New List(Of EntityObjects.Complementos.CLS_Impuestos)
                                    For Each _Imp As DataRow In ds.Tables("Impuestos").Rows
                                        ' Impuestos rows link to their payment through Pago_Id.
                                        ' Each matching row becomes one CLS_Impuestos carrying its
                                        ' totals plus the individual retention and transfer lines
                                        ' found beneath it.
                                        If _Imp("Pago_Id").ToString = _Row("Pago_Id").ToString Then
                                            Dim _Impuestos As New EntityObjects.Complementos.CLS_Impuestos
                                            If ds.Tables("Impuestos").Columns.Contains("TotalImpuestosRetenidos").ToString Then
                                                _Impuestos.TotalImpuestosRetenidos = IIf(_Imp("TotalImpuestosRetenidos").ToString = "", 0, _Imp("TotalImpuestosRetenidos").ToString)
                                            End If
                                            If ds.Tables("Impuestos").Columns.Contains("TotalImpuestosTrasladados").ToString Then
                                                _Impuestos.TotalImpuestosTrasladados = IIf(_Imp("TotalImpuestosTrasladados").ToString = "", 0, _Imp("TotalImpuestosTrasladados").ToString)
                                            End If
                                            If Not ds Is Nothing Then
                                                If ds.Tables.Contains("Retenciones") Then
                                                    If ds.Tables("Retenciones").Rows.Count > 0 Then
                                                        ' Retentions are nested two levels deep: a
                                                        ' Retenciones container row linked to this Impuestos
                                                        ' row by Impuestos_Id, then Retencion rows linked to
                                                        ' that container by Retenciones_Id. The list is
                                                        ' rebuilt for each Impuestos row and collects the
                                                        ' lines of every matching container.
                                                        _retencions = New List(Of EntityObjects.Complementos.CLS_Retencion)
                                                        For Each _Rat As DataRow In ds.Tables("Retenciones").Rows
                                                            If _Rat("Impuestos_Id").ToString = _Imp("Impuestos_Id").ToString Then
                                                                If Not ds Is Nothing Then
                                                                    If ds.Tables.Contains("Retencion") Then
                                                                        If ds.Tables("Retencion").Rows.Count > 0 Then
                                                                            For Each _Rate As DataRow In ds.Tables("Retencion").Rows
                                                                                If _Rate("Retenciones_Id").ToString = _Rat("Retenciones_Id").ToString Then
                                                                                    Dim _Retencione As New EntityObjects.Complementos.CLS_Retencion
                                                                                    If ds.Tables("Retencion").Columns.Contains("Impuesto").ToString Then
                                                                                        _Retencione.Impuesto = _Rate("Impuesto").ToString
                                                                                    End If
                                                                                    If ds.Tables("Retencion").Columns.Contains("Importe").ToString Then
                                                                                        ' An empty Importe becomes 0, as for the other
                                                                                        ' amounts.
                                                                                        _Retencione.Importe = IIf(_Rate("Importe").ToString = "", 0, _Rate("Importe").ToString)
                                                                                    End If
                                                                                    _retencions.Add(_Retencione)
                                                                                End If
                                                                            Next
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        Next
                                                        ' Retenciones is set only when at least one
                                                        ' retention line matched.
                                                        If _retencions.Count > 0 Then
                                                            _Impuestos.Retenciones = _retencions
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            If Not ds Is Nothing Then
                                                If ds.Tables.Contains("Traslados") Then
                                                    If ds.Tables("Traslados").Rows.Count > 0 Then
                                                        ' Transfers use the same two-level join as
                                                        ' retentions, going through Traslados_Id instead of
                                                        ' Retenciones_Id, and their list is likewise rebuilt
                                                        ' for each Impuestos row.
                                                        _traslados = New List(Of EntityObjects.Complementos.CLS_Traslado)
                                                        For Each _Tso As DataRow In ds.Tables("Traslados").Rows
                                                            If _Tso("Impuestos_Id").ToString = _Imp("Impuestos_Id").ToString Then
                                                                If Not ds Is Nothing Then
                                                                    If ds.Tables.Contains("Traslado") Then
                                                                        If ds.Tables("Traslado").Rows.Count > 0 Then
                                                                            For Each _Trase As DataRow In ds.Tables("Traslado").Rows
                                                                                If _Trase("Traslados_Id").ToString = _Tso("Traslados_Id").ToString Then
                                                                                    Dim _Traslado As New EntityObjects.Complementos.CLS_Traslado
                                                                                    If ds.Tables("Traslado").Columns.Contains("Impuesto").ToString Then
                                                                                        _Traslado.Impuesto = _Trase("Impuesto").ToString
                                                                                    End If
                                                                                    If ds.Tables("Traslado").Columns.Contains("TipoFactor").ToString Then
                                                                                        _Traslado.TipoFactor = _Trase("TipoFactor").ToString
                                                                                    End If
                                                                                    If ds.Tables("Traslado").Columns.Contains("TasaOCuota").ToString Then
                                                                                        ' TasaOCuota and Importe fall back to 0 when empty,
                                                                                        ' while Impuesto and TipoFactor are copied as text.
                                                                                        _Traslado.TasaOCuota = IIf(_Trase("TasaOCuota").ToString = "", 0, _Trase("TasaOCuota").ToString)
                                                                                    End If
                                                                                    If ds.Tables("Traslado").Columns.Contains("Importe").ToString Then
                                                                                        _Traslado.Importe = IIf(_Trase("Importe").ToString = "", 0, _Trase("Importe").ToString)
                                                                                    End If
                                                                                    _traslados.Add(_Traslado)
                                                                                End If
                                                                            Next
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        Next
                                                        ' As with retentions, Traslados is set only when
                                                        ' some transfer line matched.
                                                        If _traslados.Count > 0 Then
                                                            _Impuestos.Traslados = _traslados
                                                        End If
                                                    End If
                                                End If
                                            End If
                                            ' Every Impuestos row matching the payment is added,
                                            ' even when it has no retention or transfer lines.
                                            _lstImpuestos.Add(_Impuestos)
                                        End If
                                    Next
                                    If _lstImpuestos.Count > 0 Then
                                        _PagoInfo.Impuestos = _lstImpuestos
                                    End If
                                End If
                            End If
                        End If
                        ' The payment is added whether or not any documents or taxes were found,
                        ' so the result has one entry per Pago row, in table order.
                        _LstPagos.Add(_PagoInfo)
                    Next
                End If
            End If
        End If
        Return _LstPagos
    End Function
    ''' <summary>
    ''' Returns the complement number that the data layer associates with a document number in a
    ''' given book. SuprimirPago uses it to turn a payment's document number into the key passed to
    ''' the delete.
    ''' </summary>
    Public Function GetComplementoByNumDocP(ByVal NumDoc As Integer, ByVal BookId As Integer) As Integer
        Return _RecepcionPagosDAO.GetComplementoByNumDocP(NumDoc, BookId)
    End Function
    ''' <summary>
    ''' Writes the stored XML of the comprobante identified by folio and FechaAlta into folder and
    ''' returns the bare file name, not the full path. It returns an empty string, and writes
    ''' nothing, when the comprobante has no XML or no UUID.
    ''' </summary>
    Public Function ExportToXML2(ByVal folio As Integer, ByVal folder As String, ByVal FechaAlta As Date)

        Dim _CFD As New EntityObjects.CLS_ComprobanteInfo
        Dim _ComprobanteBAL As New BusinessLayer.CLS_ComprobanteBAL
        ' The lookup uses both the number and the registration date. The returned entity is used
        ' right away, so the lookup must return an object even when nothing matches.
        _CFD = _ComprobanteBAL.GetComprobanteByNum_DocFecha(folio, FechaAlta)

        If String.IsNullOrEmpty(_CFD.CFDXML) Then Return String.Empty
        ' A comprobante without a UUID is not exported, so only documents that carry one reach the
        ' disk.
        If String.IsNullOrEmpty(_CFD.UUID) Then Return String.Empty

        Dim _xCDF As New Xml.XmlDocument
        ' The XML is parsed twice: the XmlDocument is what gets saved, while the DataSet is only
        ' used to read Serie and Folio for the name.
        _xCDF.LoadXml(_CFD.CFDXML)
        Dim _sr As New IO.StringReader(_CFD.CFDXML)

        Dim ds As New DataSet
        ds.ReadXml(_sr)

        ' The file name is Serie followed by Folio and ".xml". For example, Serie "P" and Folio
        ' "125" give "P125.xml", and an empty Serie gives just "125.xml". Both attributes must
        ' exist on the Comprobante element, because the DataRow indexer throws when the column is
        ' missing.
        Dim _filename As String = String.Format(
            "{0}{1}",
            ds.Tables("Comprobante").Rows(0)("Serie").ToString,
            ds.Tables("Comprobante").Rows(0)("Folio").ToString & ".xml")
        ' The folder must already exist, since Save does not create directories.
        Dim _FileSaved As String = IO.Path.Combine(folder, _filename)

        ' Save overwrites a file of the same name, so two comprobantes with the same Serie and
        ' Folio exported to one folder leave only the later one.
        _xCDF.Save(_FileSaved)

        Return _filename
    End Function

    ''' <summary>
    ''' Deletes the payment complement behind document idPAG, and only when its comprobante has no
    ''' UUID. Pregunta controls only the success and failure messages; the notice for a stamped
    ''' payment is shown regardless. Returns the data layer's result, or 0 when the delete is
    ''' refused.
    ''' </summary>
    Public Overridable Function SuprimirPago(ByVal idPAG As Integer, ByVal Pregunta As Boolean, FechaALta As Date) As Integer
        ' A fresh data access object replaces the shared field before any call, including the one
        ' made inside GetComplementoByNumDocP below. Later calls on this instance also use this
        ' new object.
        _RecepcionPagosDAO = New DataLayer.Complementos.CLS_RecepcionPagosDAO
        Dim _Ret As Integer
        Dim _CFD As New EntityObjects.CLS_ComprobanteInfo
        Dim _ComprobanteBAL As New BusinessLayer.CLS_ComprobanteBAL
        _CFD = _ComprobanteBAL.GetComprobanteByNum_DocFecha(idPAG, FechaALta)
        ' A non-empty UUID marks the payment as stamped, and stamped payments are refused with 0
        ' before any data is changed.
        If Not String.IsNullOrEmpty(_CFD.UUID) Then
            MessageBox.Show(String.Format("Solo se pueden suprimir los pagos que no estan timbrados.", vbCrLf), "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return 0
        End If

        ' The document number is mapped to its complement number within the comprobante's book;
        ' that number, not idPAG, is what the delete receives.
        Dim _numComp As Integer = GetComplementoByNumDocP(idPAG, _CFD.ComprobanteBookId)
        _Ret = _RecepcionPagosDAO.SuprimirPago(_numComp)
        ' Any positive result counts as success. Zero or a negative value is reported as an error,
        ' but only when Pregunta is True.
        If _Ret > 0 Then
            If Pregunta Then
                MessageBox.Show("Se ha suprimido el pago correctamente", "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Else
            If Pregunta Then
                MessageBox.Show("Error al suprimir el pago", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
        Return _Ret

    End Function
    ''' <summary>
    ''' Hands the document number and book straight to the data layer and returns the payment list
    ''' it gives.
    ''' </summary>
    Public Function GetComplementoByNumDocMulti(ByVal Num_Doc As Integer, ByVal BookID As Integer) As List(Of EntityObjects.Complementos.CLS_Pago)
        Return _RecepcionPagosDAO.GetComplementoByNumDocmMulti(Num_Doc, BookID)
    End Function
    ''' <summary>
    ''' Passes year, month and issuer RFC, all as text, to the data layer's stored-procedure call
    ''' and returns its table as received.
    ''' </summary>
    Overridable Function GetRepSubPagosAntgGuardata(Anio As String, Mes As String, RFCEMISOR As String) As DataTable
        Return _RecepcionPagosDAO.GetStoredProcedurePagAntGuardata(Anio, Mes, RFCEMISOR)
    End Function
    ''' <summary>
    ''' Builds the nine process entries for payment actions, each launching eFacturas.exe with a
    ''' parameter template, and returns them in the order they are appended. If anything throws
    ''' while building, the method returns Nothing instead of a partial list.
    ''' </summary>
    Private Function Conf_ProcesosPagos() As List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetProcessInfo)
        Dim _lstProc As New List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetProcessInfo)
        Try

            Dim _info As New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetProcessInfo
            _info.ProcessName = Proc_VisualizarPago
            _info.FullPath = "eFacturas.exe"
            ' Every template has the same shape: the &USR and &PASS tokens, a command word that
            ' selects the action, then &NUM_DOC and &FECHAALTA. The tokens are stored literally
            ' here, and only the command word differs between entries.
            _info.Parameters = "&USR &PASS VERPAGO &NUM_DOC &FECHAALTA"
            _info.UpdateAfterExecution = False
            _info.Visible = False
            _lstProc.Add(_info)

            _info = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetProcessInfo
            _info.ProcessName = Proc_VerXML
            _info.FullPath = "eFacturas.exe"
            _info.Parameters = "&USR &PASS VERXMLPAGOS &NUM_DOC &FECHAALTA"
            _info.UpdateAfterExecution = False
            _info.Visible = False
            _lstProc.Add(_info)

            _info = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetProcessInfo
            _info.ProcessName = Proc_DescargarXML
            _info.FullPath = "eFacturas.exe"
            _info.Parameters = "&USR &PASS EXPORTARXMLPAGOS &NUM_DOC &FECHAALTA"
            _info.UpdateAfterExecution = False
            _info.Visible = False
            _lstProc.Add(_info)

            _info = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetProcessInfo
            _info.ProcessName = Proc_DescargarPDF
            _info.FullPath = "eFacturas.exe"
            _info.Parameters = "&USR &PASS EXPORTARPDFPAGOS &NUM_DOC &FECHAALTA"
            _info.UpdateAfterExecution = False
            _info.Visible = False
            _lstProc.Add(_info)

            _info = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetProcessInfo
            _info.ProcessName = Proc_Enviar
            _info.FullPath = "eFacturas.exe"
            _info.Parameters = "&USR &PASS ENVIARPAGOS &NUM_DOC &FECHAALTA"
            _info.UpdateAfterExecution = False
            _info.Visible = False
            _lstProc.Add(_info)

            _info = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetProcessInfo
            _info.ProcessName = Proc_SuprimirPago
            _info.FullPath = "eFacturas.exe"
            _info.Parameters = "&USR &PASS SUPRIMIRPAGO &NUM_DOC &FECHAALTA"
            ' From this entry on, UpdateAfterExecution is True, so the delete, cancel, stamp and
            ' Guardata entries have it set, while the five view, export and send entries above do
            ' not. Visible is False for all nine.
            _info.UpdateAfterExecution = True
            _info.Visible = False
            _lstProc.Add(_info)

            _info = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetProcessInfo
            _info.ProcessName = Proc_Cancelar
            _info.FullPath = "eFacturas.exe"
            _info.Parameters = "&USR &PASS CANCELARPAGO &NUM_DOC &FECHAALTA"
            _info.UpdateAfterExecution = True
            _info.Visible = False
            _lstProc.Add(_info)

            _info = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetProcessInfo
            _info.ProcessName = Proc_TimbrarPago
            _info.FullPath = "eFacturas.exe"
            _info.Parameters = "&USR &PASS TIMBRARPAGOS &NUM_DOC &FECHAALTA"
            _info.UpdateAfterExecution = True
            _info.Visible = False
            _lstProc.Add(_info)

            _info = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetProcessInfo
            _info.ProcessName = Proc_EnviarAGuardata
            _info.FullPath = "eFacturas.exe"
            _info.Parameters = "&USR &PASS IMPORT2GUARDATA &NUM_DOC &FECHAALTA"
            _info.UpdateAfterExecution = True
            _info.Visible = False
            _lstProc.Add(_info)
        Catch ex As Exception
            Return Nothing
        End Try


        ' This line is reached only when all nine entries were added without an exception.
        Return _lstProc
    End Function
End Class
End Namespace
