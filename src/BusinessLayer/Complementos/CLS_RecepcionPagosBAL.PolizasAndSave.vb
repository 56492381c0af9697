' Turns payment complements into accounting movements and stores them along with their related
' documents. Save inserts only payments whose control number is not already stored, while
' SaveMulti inserts every payment; both then insert each related document through Insert2, Insert3
' and Update3. ActualizarPagos first checks that every related document exists and only then
' updates the payment and each document. GenerarPolizaPago_DorlaTixEntityObject builds one
' movement per related document from the client catalog and the SINF accounting configuration.
' GenerarPolizaPagoCancela_DorlaTix negates the document numbers of a journal entry. The CONFIG
' region finds, repairs or builds the report subset that lists payment complements with their
' detail rows.
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.Complementos
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer

Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Complementos

Namespace BusinessLayer.Complementos
Partial Public Class CLS_RecepcionPagosBAL

    ''' <summary>
    ''' Builds the accounting movements for one payment; a missing client or missing SINF
    ''' configuration throws before anything is returned.
    ''' </summary>
    Public Function GenerarPolizaPago_DorlaTixEntityObject(ByVal Pago As EntityObjects.Complementos.CLS_Pago, Optional ByVal EsCancelacion As Boolean = False) As String
        Dim result As String = String.Empty

        ' A missing payment gives the empty string, not an error, while a missing connection
        ' string throws.
        If Pago Is Nothing Then Return result

        If String.IsNullOrEmpty(Me.ConnectionString) Then
            Throw New Exception("No estableció la conexión para el sistema contable.")
        End If

        Dim amount = Pago.Monto
        Dim currentDate = Date.Parse(Pago.FechaPago)

        Dim subRef As String = ""
        Dim FolioPoliza As Integer
        Dim ClienteCveRef As CoreFoundation.eBOOK.EntityObjects.DefaultBooks.CLS_ClientInfo

        ' The client is looked up by the payment's RFC. Its account key becomes the account of
        ' every movement, and its business name becomes the reference.
        ClienteCveRef = (New CoreFoundation.eBOOK.BusinessLayer.DefaultBooks.Client With {.ConnectionString = Me.ConnectionString}).GetClient(Pago.RFC)
        If ClienteCveRef Is Nothing Then
            Throw New Exception(String.Format("No es posible contabilizar este pago debido a que el cliente [{0}] no se encuentra en el catalogo.", Pago.RFC))
        Else
            subRef = ClienteCveRef.CveCtaContable
        End If

        Dim ClienteRazonSocial = ClienteCveRef.RazonSocial
        Dim cuenta = Pago.CuentaPago


        FolioPoliza = 0

        Dim Ebooks As New CoreFoundation.eBOOK.BusinessLayer.InternalBooks.CLS_AccountingSystemBAL With {.ConnectionString = Me.ConnectionString}
        Dim SistemaContable As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_AccountingSystemInfo = Ebooks.GetEntityObjects("SINF")

        Dim Movimientos As New List(Of CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_PolizaInfo)
        If Not SistemaContable Is Nothing Then

            ' One movement per related document, credited with the amount paid on that document,
            ' with folio, series and UUID taken from it.
            For Each Doc In Pago.Documentos
                Dim mov As New CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_PolizaInfo
                With mov
                    .CveCtaContable = subRef
                    .ReferPoliza = ClienteRazonSocial
                    .NumReferencia = Doc.Folio
                    .Credito = CDbl(Doc.ImpPagado)
                    .SerieReferencia = Doc.Serie
                    ' Val turns a blank or non-numeric rate into 0, so any rate of 0 or less falls
                    ' back to 1. For example, TipoCambioP "18.5" gives 18.5, and "" gives 1.
                    .Paridad = IIf(Val(Pago.TipoCambioP) <= 0, 1, Val(Pago.TipoCambioP))
                    .Moneda = Pago.MonedaP
                    If Pago.MonedaP <> Doc.MonedaDR Then
                        ' When the currencies differ, the rate is replaced by the inverse of this
                        ' document's exchange rate, defaulting to 1 the same way. For example,
                        ' TipoCambioDR 0.05 gives 20.
                        .Paridad = 1 / CDbl(IIf(Val(Doc.TipoCambioDR) <= 0, 1, Val(Doc.TipoCambioDR)))
                    End If
                    ' MontoXML receives the document's exchange rate (TipoCambioDR) with the same
                    ' fallback to 1, not the paid amount.
                    .MontoXML = CDbl(IIf(Val(Doc.TipoCambioDR) <= 0, 1, Val(Doc.TipoCambioDR)))
                    .RFCxml = Pago.RFC
                    .UUIDxml = Doc.IdDocumento
                End With
                Movimientos.Add(mov)
            Next
        Else
            ' Reached only when the SINF configuration lookup returns Nothing, so no movement has
            ' been built.
            Throw New Exception("No fue posible encontrar la configuración del sistema contable SINF.")
        End If


        ' Only a positive folio is written to the activity log under the current user and returned
        ' as text; otherwise the result stays empty.
        If FolioPoliza > 0 Then
            With New CoreFoundation.Estuder.BusinessLayer.CLS_Bitacora
                .PushBitacora(PROCNASA.GLOBAL.gUsuario.ID, CoreFoundation.Estuder.EntityObjects.CLS_BitacoraInfo.eType.Estudiantes, "GSM: Póliza fué Grabada con éxito, con el Folio #" & FolioPoliza)
            End With

            result = FolioPoliza
        End If


        Return result
    End Function

    ''' <summary>
    ''' Cancels an accounting entry by folio and returns the same folio text.
    ''' </summary>
    Public Function GenerarPolizaPagoCancela_DorlaTix(ByVal cxcFolioPoliza_Pago As String) As String
        Dim result As String = String.Empty
        Try
            Dim folioPoliza As Long
            ' Parsing to Long before building the SQL lets only a number reach the WHERE clause;
            ' bad input raises ArgumentException, which is rethrown.
            If Not Long.TryParse(cxcFolioPoliza_Pago, folioPoliza) Then
                Throw New ArgumentException("El folio de la póliza no es válido.")
            End If
            ' The ePoliza header table name is resolved through the system connection. Negating
            ' num_doc records the cancellation, and the num_Doc>0 filter skips rows that are
            ' already negative, so a repeated call does not flip them back.
            PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery($"UPDATE {New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString}.GetHeaderTableName("ePoliza")} SET num_doc = (num_doc * -1) WHERE folioPoliza={folioPoliza} AND num_Doc>0", PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            result = cxcFolioPoliza_Pago
        Catch ex As System.Exception
            Throw ex
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Saves a batch of payments with their documents and returns the first payment's Id.
    ''' </summary>
    Public Function Save(ByVal PagoList As List(Of EntityObjects.Complementos.CLS_Pago)) As Integer
        Dim result As Integer
        ' A Nothing or empty list throws rather than returning 0.
        If PagoList IsNot Nothing AndAlso PagoList.Count > 0 Then
            Dim idDoc As Integer = 0
            Dim idActualizada As Integer = 0
            For Each pago In PagoList
                'checamos si ya esta el pago
                Dim ExistePago As Boolean
                ' For a payment already stored, ExistePago copies the stored Id and IsGenerated
                ' onto it, so it is not inserted again but still carries its Id.
                ExistePago = Me.ExistePago(pago)
                If ExistePago = False Then
                    ' idActualizada advances in step with the loop, so PagoList(idActualizada) is
                    ' the current payment; the key from Insert2 is written back onto it.
                    PagoList(idActualizada).Id = Me.Insert2(pago)
                    For Each documento In pago.Documentos
                        ' Each document is linked to its payment's new Id before it is inserted.
                        documento.OperacionId = PagoList(idActualizada).Id
                        idDoc = Me.Insert3(documento)
                        ' Documents with no series get the key Insert3 returned and are saved
                        ' again through Update3. VB compares Nothing as equal to "", so a Nothing
                        ' series counts here too.
                        If documento.Serie = "" Then
                            documento.Id = idDoc
                            Me.Update3(documento)
                        End If
                    Next
                End If
                idActualizada = idActualizada + 1
            Next
            ' The first payment's Id, whether it was inserted now or found already stored.
            result = PagoList(0).Id
        Else
            Throw (New Exception("No recibí ningun pago para guardar."))
        End If

        Return result
    End Function
    ''' <summary>
    ''' Matches on NoDeControl. When no payment matches, the Id of the payment passed in is reset to
    ''' 0.
    ''' </summary>
    Private Function ExistePago(ByVal PagoInfo As EntityObjects.Complementos.CLS_Pago) As Boolean
        Try
            Dim pago As EntityObjects.Complementos.CLS_Pago = _RecepcionPagosDAO.GetPagoByNoDeControl(PagoInfo.NoDeControl)
            If pago IsNot Nothing Then
                PagoInfo.Id = pago.Id
                PagoInfo.IsGenerated = pago.IsGenerated
                Return True
            Else
                PagoInfo.Id = 0
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Function
    ''' <summary>
    ''' Same insert path as Save but with no existence check, so every payment is inserted. The new
    ''' keys are written onto the caller's list objects, and that same list is returned.
    ''' </summary>
    Public Function SaveMulti(ByRef PagoList As List(Of EntityObjects.Complementos.CLS_Pago)) As List(Of EntityObjects.Complementos.CLS_Pago)
        Dim result As List(Of EntityObjects.Complementos.CLS_Pago)
        If PagoList IsNot Nothing AndAlso PagoList.Count > 0 Then
            Dim idDoc As Integer = 0
            Dim i As Integer = 0
            For Each pago In PagoList
                PagoList(i).Id = Me.Insert2(pago)
                For Each documento In pago.Documentos
                    documento.OperacionId = PagoList(i).Id
                    idDoc = Me.Insert3(documento)
                    If documento.Serie = "" Then
                        documento.Id = idDoc
                        Me.Update3(documento)
                    End If
                Next
                i = i + 1
            Next
            result = PagoList
        Else
            Throw (New Exception("No recibí ningun pago para guardar."))
        End If

        Return result
    End Function
    Public Function ActualizarPagos(ByVal IdPago As Integer, ByVal PagoList As List(Of EntityObjects.Complementos.CLS_Pago)) As Integer
        Dim result As Integer
        Dim ListDocPagos As New List(Of EntityObjects.Complementos.CLS_DoctoRelacionado)


        If PagoList IsNot Nothing AndAlso PagoList.Count > 0 Then
            ' The first pass only validates: every related document UUID must already exist, so
            ' one missing document throws before any update is written.
            For Each pago In PagoList
                For Each documento In pago.Documentos
                    ListDocPagos = _RecepcionPagosDAO.GetDocByUUID(documento.IdDocumento)
                    If ListDocPagos Is Nothing OrElse ListDocPagos.Count = 0 Then
                        Throw New Exception(String.Format("No se encontró el documento relacionado [{0}].", documento.IdDocumento))
                    End If
                Next
            Next
            For Each pago In PagoList
                ' Every payment is updated under the same IdPago, and each return value overwrites
                ' PagoList(0).Id, so the result is the value from the last UpdatePago call.
                PagoList(0).Id = _RecepcionPagosDAO.UpdatePago(IdPago, pago)

                For Each documento In pago.Documentos
                    ListDocPagos = _RecepcionPagosDAO.GetDocByUUID(documento.IdDocumento)
                    ' When several stored documents share a UUID, only the first match is updated.
                    _RecepcionPagosDAO.UpdateParcialidadDoc(ListDocPagos(0).Id, documento)
                Next
            Next
            result = PagoList(0).Id
        Else
            Throw (New Exception("No recibí ningun pago para guardar."))
        End If

        Return result
    End Function

#Region "CONFIG"
    ''' <summary>
    ''' Returns the payment-complement subset for a satellite and origin, creating or completing it
    ''' as needed; returns Nothing when it cannot be built.
    ''' </summary>
    Public Function GetOrCreateSubsetGenericPagosProveedoresClientes(ByVal Satellite As Integer, ByVal Origen As String) As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo
        Dim result As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo = Nothing
        Dim SubsetCode As String = String.Empty
        Dim ReportID As String = String.Empty

        'Start Subset Indivual por Entidad
        If Satellite = 0 Then 'Guardata
            If (Origen = "Proveedores") Then
                ReportID = "Guardata_ComplementosPagosRecibidos"
                SubsetCode = "Guardata_Facturas_ComplementosPagosRecibidos"
            Else
                ReportID = "Guardata_ComplementosPagosEmitidos"
                SubsetCode = "Guardata_Facturas_ComplementosPagosEmitidos"
            End If
        End If
        If Satellite = 1 Then 'AuditaNET
            If (Origen = "Proveedores") Then
                ReportID = "AuditaNET_ComplementosPagosRecibidos"
                SubsetCode = "AuditaNET_Facturas_ComplementosPagosRecibidos"
            Else
                ReportID = "AuditaNET_ComplementosPagosEmitidos"
                SubsetCode = "AuditaNET_Facturas_ComplementosPagosEmitidos"
            End If
        End If

        Dim SubsetBAL As New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_SubSet
        ' The code is the default prefix for the origin plus "Guardata" when Satellite is 0, else
        ' "AuditaNET". For example, Origen "Clientes" with Satellite 1 gives
        ' m_DefaultSubsetCodePagosClientes followed by "AuditaNET".
        Dim GenericSubset As CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo = SubsetBAL.GetSubSetConfiguration(String.Format("{0}{1}", If(Origen = "Proveedores", m_DefaultSubsetCodePagosProveedores, m_DefaultSubsetCodePagosClientes), If(Satellite = 0, "Guardata", "AuditaNET")))
        If Not GenericSubset Is Nothing Then
            ' An existing subset is changed only when it has no processes or no header relation
            ' field. Only the missing part is filled in, and then the subset is saved again.
            If GenericSubset.Processes.Count = 0 Or String.IsNullOrEmpty(GenericSubset.RelationShipFieldEnc) Then
                Dim FacturasPagosReportId As Integer = (New CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL).GetId(SubsetCode)
                Dim ProcesosPagosFacturas As New List(Of CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetProcessInfo)
                ProcesosPagosFacturas = Conf_ProcesosPagos()

                If GenericSubset.Processes.Count = 0 Then
                    For Each it In ProcesosPagosFacturas
                        GenericSubset.Processes.Add(it)
                    Next
                End If
                If String.IsNullOrEmpty(GenericSubset.RelationShipFieldEnc) Then
                    GenericSubset.SourceDetail = True
                    GenericSubset.SourceIdDetail = FacturasPagosReportId
                    GenericSubset.SourceTypeDetail = CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo.eSubSetSourceType.Report
                    ' Header rows are joined to detail rows by matching UUID with UUIDP.
                    GenericSubset.RelationShipFieldEnc = "UUID"
                    GenericSubset.RelationShipFieldDet = "UUIDP"
                End If
                GenericSubset.Id = SubsetBAL.Save(GenericSubset)
            End If

            result = GenericSubset

        Else
            Dim ReportBAL As New CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL
            Dim ReportIdEncabezado As Integer = ReportBAL.GetId(ReportID)
            Dim ReportIdDetalle As Integer = ReportBAL.GetId(SubsetCode)

            ' A new subset is built only when the header report exists; otherwise the result stays
            ' Nothing.
            If ReportIdEncabezado > 0 Then
                GenericSubset = New CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo
                With GenericSubset
                    .Processes = New List(Of CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetProcessInfo)
                    .AllowEdit = False
                    .AllowNew = False
                    .Code = String.Format("{0}{1}", If(Origen = "Proveedores", m_DefaultSubsetCodePagosProveedores, m_DefaultSubsetCodePagosClientes), If(Satellite = 0, "Guardata", "AuditaNET"))
                    .DisplayEmailButton = False
                    .DisplayExcelButton = True
                    .DisplayPreviewButton = True
                    .MultiSelect = True
                    .SourceId = ReportIdEncabezado
                    .SourceType = CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo.eSubSetSourceType.Report
                    .Title = String.Format("{0}{1}", If(Origen = "Proveedores", "Complementos de Pagos Recibidos ", "Complementos de Pagos Emitidos "), If(Satellite = 0, "Guardata", "AuditaNET"))
                    .SourceDetail = True
                    .SourceIdDetail = ReportIdDetalle
                    .SourceTypeDetail = CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetInfo.eSubSetSourceType.Report
                    .RelationShipFieldEnc = "UUID"
                    .RelationShipFieldDet = "UUIDP"

                End With
                Dim ProcesosPagosConcepto As New List(Of CoreFoundation.eBook.EntityObjects.InternalBooks.CLS_SubsetProcessInfo)
                ProcesosPagosConcepto = Conf_ProcesosPagos()
                For Each it In ProcesosPagosConcepto
                    GenericSubset.Processes.Add(it)
                Next
                ' Save returns the new key, which is stored on the subset before it is returned.
                GenericSubset.Id = SubsetBAL.Save(GenericSubset)
                result = GenericSubset
            End If
        End If


        Return result
    End Function

#End Region

End Class
End Namespace
