' Business layer for payment-complement records, which are stored in seven related books: a
' header, Pago, DoctoRelacionado, Impuestos, Retencion, Traslado and totals. Most public methods
' pass their arguments unchanged to one data-layer instance created in the constructor. That means
' the connection string set through ConnectionString applies to every call that does not pass its
' own. The class also builds a book structure and field template for each of the seven books, and
' parses payment XML into a Pago graph through an inferred DataSet. It converts that graph into
' CFDLib types and records a single full payment by inserting a Pago and then a DoctoRelacionado
' keyed by the new Pago's id.
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports System.Data.SqlClient
Imports System.IO

Namespace BusinessLayer

''' <summary>
''' Holds one data-layer instance for its lifetime. Every forwarding method and the ConnectionString
''' property act on that same instance, so configuring the connection once covers all later calls
''' made through this object. Apart from that reference and the field-name objects, the class keeps
''' no state between calls.
''' </summary>
Public Class CLS_ComplementosPagosBAL
    ''' <summary>
    ''' Public and writable, so a caller can replace the data layer after construction. The
    ''' constructor always fills it. If it is set to Nothing, any forwarding call or the
    ''' ConnectionString property throws NullReferenceException, because each one dereferences it
    ''' directly.
    ''' </summary>
    Public _ComplementoPagosDAL As LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.CLS_ComplementosPagosDAL
    ''' <summary>
    ''' Stamped as the Version of every template built by the seven GetBookStructure methods.
    ''' Changing it changes the version reported by all seven books at once, not by one of them.
    ''' </summary>
    Public _Version As String = "4.4.8.01"


    ''' <summary>
    ''' Read from the project resources when the instance is created. It is used as ModuleName in
    ''' the book info of every book, so all seven books are tied to the same module text.
    ''' </summary>
    Public _Modulo As String = My.Resources.AssemblyName

#Region "BookNames"
    ''' <summary>
    ''' Book names for the seven levels, from the header down to totals. Each GetBookStructureN uses
    ''' the matching constant, through its BookNameN property, as the book's Name and Description
    ''' and as the template Description. A rename therefore changes all three places for that book.
    ''' </summary>
    Public Const _BookName As String = "ComplementosPagos"
    Public Const _BookName2 As String = "ComplementosPagosPago"
    Public Const _BookName3 As String = "ComplementosPagosDoctoRelacionado"
    Public Const _BookName4 As String = "ComplementosPagosImpuestos"
    Public Const _BookName5 As String = "ComplementosPagosRetencion"
    Public Const _BookName6 As String = "ComplementosPagosTraslado"
    ''' <summary>
    ''' Totals book. Its template is the only one whose fields are all NUMERO and carry a run of
    ''' Letter values.
    ''' </summary>
    Public Const _BookName7 As String = "ComplementosPagosTotales"

    ''' <summary>
    ''' Declared without As, so each of these fields is typed Object even though it holds a
    ''' field-name instance. The typed FieldName properties below convert them back on return, which
    ''' relies on implicit narrowing conversions being allowed in this project.
    ''' </summary>
    Private m_FieldName = New CLS_ComplementosPagosInfo.FieldNames
    Private m_FieldName2 = New CLS_Pago.FieldNames
    Private m_FieldName3 = New CLS_DoctoRelacionado.FieldNames
    Private m_FieldName4 = New CLS_Impuestos.FieldNames
    Private m_FieldName5 = New CLS_Retencion.FieldNames
    Private m_FieldName6 = New CLS_Traslado.FieldNames
    ''' <summary>
    ''' One field-name object per book, created once per BAL instance and returned by the FieldName1
    ''' to FieldName7 properties for use as field names in the templates.
    ''' </summary>
    Private m_FieldName7 = New CLS_PagosTotales.FieldNames
#End Region

    ''' <summary>
    ''' Creates the data-layer instance eagerly so that no forwarding method needs to check for it.
    ''' Its connection string stays at the data-layer class's own starting value until the
    ''' ConnectionString property is set.
    ''' </summary>
    Public Sub New()
        _ComplementoPagosDAL = New LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.CLS_ComplementosPagosDAL
    End Sub

#Region "Public Properties"
    ''' <summary>
    ''' Declared without a return type, so it returns Object. Callers need a cast or late binding to
    ''' reach the data-layer members.
    ''' </summary>
    Public Overridable ReadOnly Property ComplementoPagosDAL
        Get
            Return Me._ComplementoPagosDAL
        End Get
    End Property

    ''' <summary>
    ''' The BookName and FieldName properties are Overridable, and the GetBookStructure and template
    ''' methods read names through them rather than through the constants or fields. A subclass that
    ''' overrides one therefore changes the name or field set used when that book's structure is
    ''' built.
    ''' </summary>
    Public Overridable ReadOnly Property BookName() As String
        Get
            Return _BookName
        End Get
    End Property

    Public Overridable ReadOnly Property BookName2() As String
        Get
            Return _BookName2
        End Get
    End Property

    Public Overridable ReadOnly Property BookName3() As String
        Get
            Return _BookName3
        End Get
    End Property

    Public Overridable ReadOnly Property BookName4() As String
        Get
            Return _BookName4
        End Get
    End Property

    Public Overridable ReadOnly Property BookName5() As String
        Get
            Return _BookName5
        End Get
    End Property

    Public Overridable ReadOnly Property BookName6() As String
        Get
            Return _BookName6
        End Get
    End Property

    Public Overridable ReadOnly Property BookName7() As String
        Get
            Return _BookName7
        End Get
    End Property

    ''' <summary>
    ''' Returns the same header field-name instance on every call, so the template builders and
    ''' callers share one object per BAL instance.
    ''' </summary>
    Public Overridable ReadOnly Property FieldName() As CLS_ComplementosPagosInfo.FieldNames
        Get
            Return m_FieldName
        End Get
    End Property

    Public Overridable ReadOnly Property FieldName2() As CLS_Pago.FieldNames
        Get
            Return m_FieldName2
        End Get
    End Property

    Public Overridable ReadOnly Property FieldName3() As CLS_DoctoRelacionado.FieldNames
        Get
            Return m_FieldName3
        End Get
    End Property

    Public Overridable ReadOnly Property FieldName4() As CLS_Impuestos.FieldNames
        Get
            Return m_FieldName4
        End Get
    End Property

    Public Overridable ReadOnly Property FieldName5() As CLS_Retencion.FieldNames
        Get
            Return m_FieldName5
        End Get
    End Property

    Public Overridable ReadOnly Property FieldName6() As CLS_Traslado.FieldNames
        Get
            Return m_FieldName6
        End Get
    End Property

    Public Overridable ReadOnly Property FieldName7() As CLS_PagosTotales.FieldNames
        Get
            Return m_FieldName7
        End Get
    End Property

    ''' <summary>
    ''' Exposes the resource-derived module name that every book info receives as ModuleName.
    ''' </summary>
    Public Overridable ReadOnly Property Modulo() As String
        Get
            Return _Modulo
        End Get
    End Property
#End Region

#Region "Get's"

    ''' <summary>
    ''' Forwards both arguments as given. No trimming or case change of the RFC happens here, so the
    ''' caller must pass it in the form the data layer compares against. Generated is a string
    ''' passed through untouched.
    ''' </summary>
    Public Function GetComplementoByRFC(RFC As String, Generated As String) As List(Of CLS_Pago)
        Return _ComplementoPagosDAL.GetComplementoByRFC(RFC, Generated)
    End Function

    ''' <summary>
    ''' Forwards the UUID argument and an explicit connection string to
    ''' GetComplementoPagoByOperationID and returns its Boolean unchanged. This BAL's own
    ''' ConnectionString is not among the arguments.
    ''' </summary>
    Public Function GetCompPagoByOperationID(UUID As String, GuadataConnectionString As String) As Boolean
        Return _ComplementoPagosDAL.GetComplementoPagoByOperationID(UUID, GuadataConnectionString)
    End Function

    ''' <summary>
    ''' Returns the DoctoRelacionado list the data layer finds for the given UUID. No filtering or
    ''' ordering is added here.
    ''' </summary>
    Public Function GetDocumentsByUUID(UUID As String) As List(Of CLS_DoctoRelacionado)
        Return _ComplementoPagosDAL.GetDocumentsByUUID(UUID)
    End Function

    ''' <summary>
    ''' The optional connection argument is forwarded exactly as received, so a caller that omits it
    ''' gets whatever the data layer does with the default value.
    ''' </summary>
    Public Function GetComprobantesByUUID(UUID As String, Optional GuardataConnetion As String = "") As DataTable
        Return _ComplementoPagosDAL.GetComprobantesByUUID(UUID, GuardataConnetion)
    End Function

    ''' <summary>
    ''' Takes the same ComprobanteId and ComprobanteBookId pair that InsPagoInmediato fills from the
    ''' operation's CfdId and CfdBookId, together with the Pago's id. The Integer result is returned
    ''' exactly as the data layer produces it.
    ''' </summary>
    Public Function UpdatePagoGen(PagoId As Integer, ComprobanteId As Integer, ComprobanteBookId As Integer) As Integer
        Return _ComplementoPagosDAL.UpdatePagoGen(PagoId, ComprobanteId, ComprobanteBookId)
    End Function

    ''' <summary>
    ''' The first variant looks up the header record by book id and operation id and returns a
    ''' single object. Variants 2 to 7 take only an operation id and return lists of Pago,
    ''' DoctoRelacionado, Impuestos, Retencion, Traslado and totals rows, following the same
    ''' numbering as the BookName and FieldName members.
    ''' </summary>
    Public Function GetComplementoByOperationId(ByVal OperationBookId As Integer, ByVal OperationId As Integer) As CLS_ComplementosPagosInfo
        Return _ComplementoPagosDAL.GetComplementoByOperationId(OperationBookId, OperationId)
    End Function

    Public Function GetComplementoByOperationId2(ByVal OperationId As Integer) As List(Of CLS_Pago)
        Return _ComplementoPagosDAL.GetComplementoByOperationId2(OperationId)
    End Function

    Public Function GetComplementoByOperationId3(ByVal OperationId As Integer) As List(Of CLS_DoctoRelacionado)
        Return _ComplementoPagosDAL.GetComplementoByOperationId3(OperationId)
    End Function

    Public Function GetComplementoByOperationId4(ByVal OperationId As Integer) As List(Of CLS_Impuestos)
        Return _ComplementoPagosDAL.GetComplementoByOperationId4(OperationId)
    End Function

    Public Function GetComplementoByOperationId5(ByVal OperationId As Integer) As List(Of CLS_Retencion)
        Return _ComplementoPagosDAL.GetComplementoByOperationId5(OperationId)
    End Function

    Public Function GetComplementoByOperationId6(ByVal OperationId As Integer) As List(Of CLS_Traslado)
        Return _ComplementoPagosDAL.GetComplementoByOperationId6(OperationId)
    End Function

    Public Function GetComplementoByOperationId7(ByVal OperationId As Integer) As List(Of CLS_PagosTotales)
        Return _ComplementoPagosDAL.GetComplementoByOperationId7(OperationId)
    End Function

    ''' <summary>
    ''' Looks up one Pago by an integer document number and returns the data layer's result as is.
    ''' </summary>
    Public Function GetComplementoByNumDoc(ByVal NumDoc As Integer) As CLS_Pago
        Return _ComplementoPagosDAL.GetComplementoByNumDoc(NumDoc)
    End Function
#End Region

#Region "Insert"
    ''' <summary>
    ''' Each Insert and Update comes in two overloads. One relies on the data layer's current
    ''' connection string, set through ConnectionString. The other passes ConexionDataBase
    ''' explicitly. Both return the data layer's Integer untouched.
    ''' </summary>
    Public Function Insert(ByVal RecepcionPagos As CLS_ComplementosPagosInfo) As Integer
        Return _ComplementoPagosDAL.Insert(RecepcionPagos)
    End Function
    Public Function Insert(ByVal RecepcionPagos As CLS_ComplementosPagosInfo, ByVal ConexionDataBase As String) As Integer
        Return _ComplementoPagosDAL.Insert(RecepcionPagos, ConexionDataBase)
    End Function

    ''' <summary>
    ''' Update for the header record. It uses the data layer's current connection, mirroring the
    ''' one-argument Insert above it.
    ''' </summary>
    Public Function Update(ByVal RecepcionPagos As CLS_ComplementosPagosInfo) As Integer
        Return _ComplementoPagosDAL.Update(RecepcionPagos)
    End Function

    Public Function Update(ByVal RecepcionPagos As CLS_ComplementosPagosInfo, ByVal ConexionDataBase As String) As Integer
        Return _ComplementoPagosDAL.Update(RecepcionPagos, ConexionDataBase)
    End Function


    ''' <summary>
    ''' Overload resolution picks this form for Insert2(pago) and Insert2(pago, True or False), and
    ''' the ConexionDataBase form when a String is the second argument. InsPagoInmediato uses the
    ''' one-argument call and treats the returned Integer as the new Pago's id.
    ''' </summary>
    Public Function Insert2(ByVal Pago As CLS_Pago, Optional ByVal Is_eFact_ReceivedCFD As Boolean = False) As Integer
        Return _ComplementoPagosDAL.Insert2(Pago, Is_eFact_ReceivedCFD)
    End Function
    Public Function Insert2(ByVal Pago As CLS_Pago, ByVal ConexionDataBase As String) As Integer
        Return _ComplementoPagosDAL.Insert2(Pago, ConexionDataBase)
    End Function

    ''' <summary>
    ''' Update for a Pago. Unlike Insert2, it has no Is_eFact_ReceivedCFD flag.
    ''' </summary>
    Public Function Update2(ByVal Pago As CLS_Pago) As Integer
        Return _ComplementoPagosDAL.Update2(Pago)
    End Function

    Public Function Update2(ByVal Pago As CLS_Pago, ByVal ConexionDataBase As String) As Integer
        Return _ComplementoPagosDAL.Update2(Pago, ConexionDataBase)
    End Function

    ''' <summary>
    ''' Same overload pattern as Insert2, for DoctoRelacionado records. InsPagoInmediato calls this
    ''' right after Insert2, with the document already carrying the new Pago id in OperacionId, and
    ''' ignores its result.
    ''' </summary>
    Public Function Insert3(ByVal Doc As CLS_DoctoRelacionado, Optional ByVal Is_eFact_ReceivedCFD As Boolean = False) As Integer
        Return _ComplementoPagosDAL.Insert3(Doc, Is_eFact_ReceivedCFD)
    End Function
    Public Function Insert3(ByVal Doc As CLS_DoctoRelacionado, ByVal ConexionDataBase As String) As Integer
        Return _ComplementoPagosDAL.Insert3(Doc, ConexionDataBase)
    End Function

    Public Function Update3(ByVal Doc As CLS_DoctoRelacionado) As Integer
        Return _ComplementoPagosDAL.Update3(Doc)
    End Function

    Public Function Update3(ByVal Doc As CLS_DoctoRelacionado, ByVal ConexionDataBase As String) As Integer
        Return _ComplementoPagosDAL.Update3(Doc, ConexionDataBase)
    End Function

    ''' <summary>
    ''' Insert for an Impuestos record, with the same optional flag and connection-string overloads
    ''' as Insert2 and Insert3.
    ''' </summary>
    Public Function Insert4(ByVal Impuestos As CLS_Impuestos, Optional ByVal Is_eFact_ReceivedCFD As Boolean = False) As Integer
        Return _ComplementoPagosDAL.Insert4(Impuestos, Is_eFact_ReceivedCFD)
    End Function
    Public Function Insert4(ByVal Impuestos As CLS_Impuestos, ByVal ConexionDataBase As String) As Integer
        Return _ComplementoPagosDAL.Insert4(Impuestos, ConexionDataBase)
    End Function

    Public Function Update4(ByVal Impuestos As CLS_Impuestos) As Integer
        Return _ComplementoPagosDAL.Update4(Impuestos)
    End Function

    Public Function Update4(ByVal Impuestos As CLS_Impuestos, ByVal ConexionDataBase As String) As Integer
        Return _ComplementoPagosDAL.Update4(Impuestos, ConexionDataBase)
    End Function

    ''' <summary>
    ''' Insert for a Retencion record. Apart from the entity type, its overloads match the other
    ''' numbered inserts.
    ''' </summary>
    Public Function Insert5(ByVal Retencion As CLS_Retencion, Optional ByVal Is_eFact_ReceivedCFD As Boolean = False) As Integer
        Return _ComplementoPagosDAL.Insert5(Retencion, Is_eFact_ReceivedCFD)
    End Function
    Public Function Insert5(ByVal Retencion As CLS_Retencion, ByVal ConexionDataBase As String) As Integer
        Return _ComplementoPagosDAL.Insert5(Retencion, ConexionDataBase)
    End Function

    Public Function Update5(ByVal Retencion As CLS_Retencion) As Integer
        Return _ComplementoPagosDAL.Update5(Retencion)
    End Function
    Public Function Update5(ByVal Retencion As CLS_Retencion, ByVal ConexionDataBase As String) As Integer
        Return _ComplementoPagosDAL.Update5(Retencion, ConexionDataBase)
    End Function

    ''' <summary>
    ''' Insert for a Traslado record, using the same two-overload shape.
    ''' </summary>
    Public Function Insert6(ByVal Traslado As CLS_Traslado, Optional ByVal Is_eFact_ReceivedCFD As Boolean = False) As Integer
        Return _ComplementoPagosDAL.Insert6(Traslado, Is_eFact_ReceivedCFD)
    End Function
    Public Function Insert6(ByVal Traslado As CLS_Traslado, ByVal ConexionDataBase As String) As Integer
        Return _ComplementoPagosDAL.Insert6(Traslado, ConexionDataBase)
    End Function

    Public Function Update6(ByVal Traslado As CLS_Traslado) As Integer
        Return _ComplementoPagosDAL.Update6(Traslado)
    End Function
    Public Function Update6(ByVal Traslado As CLS_Traslado, ByVal ConexionDataBase As String) As Integer
        Return _ComplementoPagosDAL.Update6(Traslado, ConexionDataBase)
    End Function

    ''' <summary>
    ''' Insert for a totals record. The level-7 methods carry the same flag and connection overloads
    ''' as the other child levels.
    ''' </summary>
    Public Function Insert7(ByVal Total As CLS_PagosTotales, Optional ByVal Is_eFact_ReceivedCFD As Boolean = False) As Integer
        Return _ComplementoPagosDAL.Insert7(Total, Is_eFact_ReceivedCFD)
    End Function
    Public Function Insert7(ByVal Total As CLS_PagosTotales, ByVal ConexionDataBase As String) As Integer
        Return _ComplementoPagosDAL.Insert7(Total, ConexionDataBase)
    End Function

    Public Function Update7(ByVal Total As CLS_PagosTotales) As Integer
        Return _ComplementoPagosDAL.Update7(Total)
    End Function
    Public Function Update7(ByVal Total As CLS_PagosTotales, ByVal ConexionDataBase As String) As Integer
        Return _ComplementoPagosDAL.Update7(Total, ConexionDataBase)
    End Function

    ''' <summary>
    ''' Records an operation as paid in full with one payment. The Pago takes the operation's date,
    ''' form, currency, exchange rate and total, and one DoctoRelacionado points at the operation's
    ''' UUID with nothing left owing. Insert2 must run before the document is built, because the id
    ''' it returns becomes the document's OperacionId, which is how the document is tied to the
    ''' Pago. That id is also the method's result.
    ''' </summary>
    Public Function InsPagoInmediato(ByVal Operation As CLS_OperacionInfo) As Integer
        Dim Pago As New CLS_Pago
        Dim Docto As New CLS_DoctoRelacionado
        Dim PagoId As Integer = 0

        ' FechaFactura becomes the payment date, so the payment is dated on the invoice date
        ' rather than on the day the method runs.
        Pago.FechaPago = Operation.FechaFactura
        Pago.FormaDePagoP = Operation.FormaPago
        Pago.MonedaP = Operation.Moneda
        Pago.TipoCambioP = Operation.Paridad
        Pago.Monto = Operation.TotalImporte
        ' IsGenerated starts at 0. ComprobanteId and ComprobanteBookId come from the operation's
        ' CfdId and CfdBookId, the same pair that UpdatePagoGen writes.
        Pago.IsGenerated = 0
        ' The Pago's RFC comes from the operation's receiver. GetListPagosFromXML, by contrast,
        ' fills RFC from the XML's Emisor.
        Pago.RFC = Operation.Receptor.RFC
        Pago.ComprobanteId = Operation.CfdId
        Pago.ComprobanteBookId = Operation.CfdBookId

        ' The returned Integer is used directly as the Pago id in the next step. Whatever Insert2
        ' returns, including 0, is what the document receives as OperacionId and what this method
        ' returns.
        PagoId = Me.Insert2(Pago)

        Docto.OperacionId = PagoId
        ' The document is identified by the operation's UUID, with its series and folio copied
        ' alongside, so a later lookup by UUID can find it.
        Docto.IdDocumento = Operation.UUID
        Docto.Serie = Operation.FolioSerie
        Docto.Folio = Operation.FolioNumber
        Docto.MonedaDR = Operation.Moneda
        Docto.TipoCambioDR = Operation.Paridad
        Docto.MetodoDePagoDR = Operation.MetodoPago
        ' Previous balance and amount paid both equal TotalImporte, and the remaining balance is
        ' 0, which describes one full payment. For a total of 1160, the document shows 1160
        ' before, 1160 paid and 0 left. NumParcialidad is not set here.
        Docto.ImpSaldoAnt = Operation.TotalImporte
        Docto.ImpPagado = Operation.TotalImporte
        Docto.ImpSaldoInsoluto = 0

        ' The Integer result of Insert3 is not kept. The caller learns only the Pago id.
        Me.Insert3(Docto)

        Return PagoId

    End Function

    ''' <summary>
    ''' Deep-copies the entity graph into CFDLib types, building new lists at every level, so the
    ''' output shares no list objects with the input and keeps the source order throughout. Only the
    ''' fields assigned below carry over; entity values such as RFC, IsGenerated, OperacionId and
    ''' the comprobante ids do not. Each source list (PagoList, Documentos, Impuestos, Retenciones,
    ''' Traslados) must be non-null, because For Each over Nothing throws.
    ''' </summary>
    Public Function ConvertPagotoCFDPago(PagoList As List(Of EntityObjects.Complementos.CLS_Pago)) As List(Of CFDLib.Entities.Complementos.RecepcionPagos.CLS_Pago)
        Dim ListPago As New List(Of CFDLib.Entities.Complementos.RecepcionPagos.CLS_Pago)
        ' An empty PagoList yields an empty result list, never Nothing.
        For Each pg As EntityObjects.Complementos.CLS_Pago In PagoList
            Dim Pago As New CFDLib.Entities.Complementos.RecepcionPagos.CLS_Pago()

            Pago.FechaPago = pg.FechaPago
            Pago.FormaDePagoP = pg.FormaDePagoP
            Pago.MonedaP = pg.MonedaP
            Pago.TipoCambioP = pg.TipoCambioP
            Pago.Monto = pg.Monto
            ' The bank and chain fields, from NumOperacion through SelloPago, are copied as they
            ' are, with no blank-to-zero or other conversion.
            Pago.NumOperacion = pg.NumOperacion
            Pago.RfcEmisorCtaOrd = pg.RfcEmisorCtaOrd
            Pago.NomBancoOrdExt = pg.NomBancoOrdExt
            Pago.CtaOrdenante = pg.CtaOrdenante
            Pago.RfcEmisorCtaBen = pg.RfcEmisorCtaBen
            Pago.CtaBeneficiario = pg.CtaBeneficiario
            Pago.TipoCadPago = pg.TipoCadPago
            Pago.CertPago = pg.CertPago
            Pago.CadPago = pg.CadPago
            Pago.SelloPago = pg.SelloPago

            ' Documentos is always replaced with a new list, even when the source has no
            ' documents, so every output Pago has a non-null Documentos.
            Pago.Documentos = New List(Of CFDLib.Entities.Complementos.RecepcionPagos.CLS_DoctoRelacionado)
            For Each dt As EntityObjects.Complementos.CLS_DoctoRelacionado In pg.Documentos
                Dim docto As New CFDLib.Entities.Complementos.RecepcionPagos.CLS_DoctoRelacionado()
                docto.IdDocumento = dt.IdDocumento
                docto.Serie = dt.Serie
                docto.Folio = dt.Folio
                docto.MonedaDR = dt.MonedaDR
                docto.TipoCambioDR = dt.TipoCambioDR
                docto.MetodoDePagoDR = dt.MetodoDePagoDR
                docto.NumParcialidad = dt.NumParcialidad
                docto.ImpSaldoAnt = dt.ImpSaldoAnt
                docto.ImpPagado = dt.ImpPagado
                docto.ImpSaldoInsoluto = dt.ImpSaldoInsoluto

                Pago.Documentos.Add(docto)
            Next

            ' One output Impuestos per source Impuestos. The two totals are copied as stored and
            ' are not recomputed from the Retenciones or Traslados that follow.
            Pago.Impuestos = New List(Of CFDLib.Entities.Complementos.RecepcionPagos.CLS_Impuestos)
            For Each imp As EntityObjects.Complementos.CLS_Impuestos In pg.Impuestos
                Dim impuesto As New CFDLib.Entities.Complementos.RecepcionPagos.CLS_Impuestos()

                impuesto.TotalImpuestosRetenidos = imp.TotalImpuestosRetenidos
                impuesto.TotalImpuestosTrasladados = imp.TotalImpuestosTrasladados

                ' Each Retencion copies only Impuesto and Importe. Each Traslado below also copies
                ' TipoFactor and TasaOCuota.
                impuesto.Retenciones = New List(Of CFDLib.Entities.Complementos.RecepcionPagos.CLS_Retencion)
                For Each rt As EntityObjects.Complementos.CLS_Retencion In imp.Retenciones
                    Dim retencion As New CFDLib.Entities.Complementos.RecepcionPagos.CLS_Retencion()
                    retencion.Impuesto = rt.Impuesto
                    retencion.Importe = rt.Importe
                    impuesto.Retenciones.Add(retencion)
                Next

                ' Traslados also get a new list even when empty, so output Impuestos never carry a
                ' null Retenciones or Traslados list.
                impuesto.Traslados = New List(Of CFDLib.Entities.Complementos.RecepcionPagos.CLS_Traslado)
                For Each tr As EntityObjects.Complementos.CLS_Traslado In imp.Traslados
                    Dim trs As New CFDLib.Entities.Complementos.RecepcionPagos.CLS_Traslado()
                    trs.Impuesto = tr.Impuesto
                    trs.TipoFactor = tr.TipoFactor
                    trs.TasaOCuota = tr.TasaOCuota
                    trs.Importe = tr.Importe
                    impuesto.Traslados.Add(trs)
                Next

                Pago.Impuestos.Add(impuesto)
            Next

            ListPago.Add(Pago)
        Next

        Return ListPago
    End Function


#End Region

#Region "Get"

    ''' <summary>
    ''' TypeDate is passed through untouched with the date range and filter text. Any failure is
    ''' rethrown as a new Exception holding only the message prefixed with "GetPagos:". Unlike the
    ''' GetBookStructure methods, it does not attach the original exception as the inner exception,
    ''' so the original stack trace is lost.
    ''' </summary>
    Public Function GetPagos(ByVal FechaInicio As Date, ByVal FechaFin As Date, ByVal TypeDate As Boolean, ByVal Filter As String) As DataTable
        Try
            Return _ComplementoPagosDAL.GetPagos(FechaInicio, FechaFin, TypeDate, Filter)
        Catch ex As Exception
            Throw New Exception(String.Format("GetPagos: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' UUIDs travels as one string, and any splitting or quoting is left to the data layer. The
    ''' three field-name objects are passed with it as received.
    ''' </summary>
    Public Function GetPagosDtByUUIDs(ByVal UUIDs As String,
                                      ByVal FieldsMaestra As CLS_gMaestraInfo.FieldNames,
                                      ByVal FieldsPago As CLS_Pago.FieldNames,
                                      ByVal FieldsDocto As CLS_DoctoRelacionado.FieldNames) As DataTable
        Return _ComplementoPagosDAL.GetPagosDtByUUIDs(UUIDs, FieldsMaestra, FieldsPago, FieldsDocto)
    End Function

    ''' <summary>
    ''' Connection is ByRef, so if the data layer assigns a different SqlConnection to that
    ''' parameter, the caller's variable changes as well. TableNameUUIDs takes the place of the UUID
    ''' string used by GetPagosDtByUUIDs.
    ''' </summary>
    Public Function GetPagosDtByUUIDs2(ByVal FieldsMaestra As CLS_gMaestraInfo.FieldNames,
                                      ByVal FieldsPago As CLS_Pago.FieldNames,
                                      ByVal FieldsDocto As CLS_DoctoRelacionado.FieldNames, ByVal TableNameUUIDs As String, ByRef Connection As SqlConnection) As DataTable
        Return _ComplementoPagosDAL.GetPagosDtByUUIDs2(FieldsMaestra, FieldsPago, FieldsDocto, TableNameUUIDs, Connection)
    End Function

    ''' <summary>
    ''' Same field-name sets and ByRef connection as GetPagosDtByUUIDs2, but with no UUID or
    ''' table-name argument at all.
    ''' </summary>
    Public Function GetPagosDtByUUIDsCalculado(ByVal FieldsMaestra As CLS_gMaestraInfo.FieldNames,
                                      ByVal FieldsPago As CLS_Pago.FieldNames,
                                      ByVal FieldsDocto As CLS_DoctoRelacionado.FieldNames, ByRef Connection As SqlConnection) As DataTable
        Return _ComplementoPagosDAL.GetPagosDtByUUIDsCalculado(FieldsMaestra, FieldsPago, FieldsDocto, Connection)
    End Function

    ''' <summary>
    ''' Parses payment XML into entity objects. The text is cleaned by the IO helper, then loaded
    ''' into a DataSet whose inferred tables mirror the element tree, then walked Pago by Pago,
    ''' joining child tables through the generated _Id columns. It returns one CLS_Pago per Pago
    ''' element, in document order, and writes nothing to the database.
    ''' </summary>
    Public Function GetListPagosFromXML(ByVal FileName As String, ByVal esArchivo As Boolean) As List(Of CLS_Pago)
        Dim ComplementosPagosInfo As New CLS_ComplementosPagosInfo
        Dim PagoInfo As New CLS_Pago
        Dim ComplementosPagosBAL As New CLS_ComplementosPagosBAL
        Dim ComprobanteInfo As New CLS_ComprobanteInfo
        Dim ListPagosInfo As New List(Of CLS_Pago)
        Dim NuevoPago As New CLS_Pago
        Dim DoctoRelacionado As New CLS_DoctoRelacionado
        Dim ListDoctosRelacionados As New List(Of CLS_DoctoRelacionado)
        Dim Impuestos As New List(Of CLS_Impuestos)
        Dim Retenciones As New List(Of CLS_Retencion)
        Dim TrasladosInfo As New List(Of CLS_Traslado)

        Dim ioxmlbal As New CLS_IoXMLBAL

        ' esArchivo decides how FileName is read. True treats it as a path and loads the file
        ' through ReadTextFile. False treats FileName itself as the XML text.
        If esArchivo Then
            ComprobanteInfo.CFDXML = ioxmlbal.ReadTextFile(FileName, Nothing)
        Else
            ComprobanteInfo.CFDXML = FileName
        End If

        ' Both helpers receive the comprobante after CFDXML has been filled, and whatever they
        ' leave in CFDXML is what gets parsed next. They must therefore run after the load above
        ' and before the StringReader is created over CFDXML.
        ioxmlbal.RemoveAddendaNode(ComprobanteInfo)
        ioxmlbal.ConservarPagos(ComprobanteInfo)

        ''Se Crea un Dataset y un DataTable 

        Dim xmlSR As New StringReader(ComprobanteInfo.CFDXML)

        ''Se Carga el Documento XML
        Dim DsComprobante As DataSet = New DataSet
        ' ReadXml infers one table per element name, with attributes as columns. It links nested
        ' elements by adding an auto-numbered Parent_Id column, such as Pago_Id, to both parent
        ' and child tables, starting from 0. Those Pago_Id, Impuestos_Id, Retenciones_Id and
        ' Traslados_Id columns are what the matching loops below compare.
        DsComprobante.ReadXml(xmlSR)
        If Not DsComprobante Is Nothing Then
            ' When the XML contains no Pago element there is no Pago table, and the method returns
            ' an empty list.
            If DsComprobante.Tables.Contains("Pago") Then
                If DsComprobante.Tables("Pago").Rows.Count > 0 Then

                    For Each rowPago As DataRow In DsComprobante.Tables("Pago").Rows
                        NuevoPago = New CLS_Pago
                        ' Each assignment is guarded by a column check, so an attribute that
                        ' appears on no Pago element leaves the property at its default. An
                        ' attribute missing from only some Pago elements reads as DBNull, whose
                        ' text is empty. The check's Boolean is turned into the text True or False
                        ' and converted back for the If, which gives the same result as the
                        ' Boolean itself.
                        If DsComprobante.Tables("Pago").Columns.Contains("FechaPago").ToString Then NuevoPago.FechaPago = rowPago.Item("FechaPago").ToString
                        If DsComprobante.Tables("Pago").Columns.Contains("FormaDePagoP").ToString Then NuevoPago.FormaDePagoP = rowPago.Item("FormaDePagoP").ToString
                        If DsComprobante.Tables("Pago").Columns.Contains("MonedaP").ToString Then NuevoPago.MonedaP = rowPago.Item("MonedaP").ToString
                        ' This second FormaDePagoP assignment overwrites the one above, so an
                        ' empty value ends up as 0 instead of an empty string.
                        If DsComprobante.Tables("Pago").Columns.Contains("FormaDePagoP").ToString Then NuevoPago.FormaDePagoP = IIf(rowPago.Item("FormaDePagoP").ToString = "", 0, rowPago.Item("FormaDePagoP").ToString)
                        ' A blank Monto becomes 0 through IIf. Non-blank text is handed to the
                        ' property as a string and converted implicitly to its type, so text that
                        ' cannot be converted throws here. IIf evaluates both branches, which only
                        ' costs a second read of the same cell.
                        If DsComprobante.Tables("Pago").Columns.Contains("Monto").ToString Then NuevoPago.Monto = IIf(rowPago.Item("Monto").ToString = "", 0, rowPago.Item("Monto").ToString)
                        If DsComprobante.Tables("Pago").Columns.Contains("NumOperacion").ToString Then NuevoPago.NumOperacion = rowPago.Item("NumOperacion").ToString
                        If DsComprobante.Tables("Pago").Columns.Contains("RfcEmisorCtaOrd").ToString Then NuevoPago.RfcEmisorCtaOrd = rowPago.Item("RfcEmisorCtaOrd").ToString
                        If DsComprobante.Tables("Pago").Columns.Contains("NomBancoOrdExt").ToString Then NuevoPago.NomBancoOrdExt = rowPago.Item("NomBancoOrdExt").ToString
                        If DsComprobante.Tables("Pago").Columns.Contains("CtaOrdenante").ToString Then NuevoPago.CtaOrdenante = rowPago.Item("CtaOrdenante").ToString
                        If DsComprobante.Tables("Pago").Columns.Contains("RfcEmisorCtaBen").ToString Then NuevoPago.RfcEmisorCtaBen = rowPago.Item("RfcEmisorCtaBen").ToString
                        If DsComprobante.Tables("Pago").Columns.Contains("CtaBeneficiario").ToString Then NuevoPago.CtaBeneficiario = rowPago.Item("CtaBeneficiario").ToString
                        If DsComprobante.Tables("Pago").Columns.Contains("TipoCadPago").ToString Then NuevoPago.TipoCadPago = rowPago.Item("TipoCadPago").ToString
                        If DsComprobante.Tables("Pago").Columns.Contains("CertPago").ToString Then NuevoPago.CertPago = rowPago.Item("CertPago").ToString
                        If DsComprobante.Tables("Pago").Columns.Contains("CadPago").ToString Then NuevoPago.CadPago = rowPago.Item("CadPago").ToString
                        If DsComprobante.Tables("Pago").Columns.Contains("SelloPago").ToString Then NuevoPago.SelloPago = rowPago.Item("SelloPago").ToString
                        ' Unlike Monto, a blank TipoCambioP is passed on as an empty string rather
                        ' than replaced by 0.
                        If DsComprobante.Tables("Pago").Columns.Contains("TipoCambioP").ToString Then NuevoPago.TipoCambioP = rowPago.Item("TipoCambioP").ToString

                        ''Se Recuperan los datos para reconocer a la Empresa
                        NuevoPago.RFC = DsComprobante.Tables("Emisor").Rows(0).Item("Rfc")

                        ' DoctoRelacionado rows are matched to the current Pago by comparing their
                        ' Pago_Id text. With two Pago elements numbered 0 and 1, a
                        ' DoctoRelacionado nested under the second carries Pago_Id 1 and lands
                        ' only in the second Pago's list. Each Pago scans the whole
                        ' DoctoRelacionado table, so the work grows with Pago rows times document
                        ' rows.
                        If DsComprobante IsNot Nothing AndAlso DsComprobante.Tables.Contains("DoctoRelacionado") Then
                            If DsComprobante.Tables("DoctoRelacionado").Rows.Count > 0 Then
                                ' A new list is made for each Pago, so documents from one Pago
                                ' never appear in another Pago's list.
                                ListDoctosRelacionados = New List(Of CLS_DoctoRelacionado)
                                For Each rowDoctoRelacionado As DataRow In DsComprobante.Tables("DoctoRelacionado").Rows
                                    If rowDoctoRelacionado.Item("Pago_Id").ToString = rowPago.Item("Pago_Id").ToString Then
                                        DoctoRelacionado = New CLS_DoctoRelacionado
                                        If DsComprobante.Tables("DoctoRelacionado").Columns.Contains("IdDocumento").ToString Then DoctoRelacionado.IdDocumento = rowDoctoRelacionado.Item("IdDocumento").ToString
                                        If DsComprobante.Tables("DoctoRelacionado").Columns.Contains("Serie").ToString Then DoctoRelacionado.Serie = rowDoctoRelacionado.Item("Serie").ToString
                                        If DsComprobante.Tables("DoctoRelacionado").Columns.Contains("Folio").ToString Then DoctoRelacionado.Folio = rowDoctoRelacionado.Item("Folio").ToString
                                        If DsComprobante.Tables("DoctoRelacionado").Columns.Contains("MonedaDR").ToString Then DoctoRelacionado.MonedaDR = rowDoctoRelacionado.Item("MonedaDR").ToString
                                        ' When TipoCambioDR is not blank, the raw cell value is
                                        ' passed rather than its text. A blank or DBNull value
                                        ' gives 0.
                                        If DsComprobante.Tables("DoctoRelacionado").Columns.Contains("TipoCambioDR").ToString Then DoctoRelacionado.TipoCambioDR = IIf(rowDoctoRelacionado.Item("TipoCambioDR").ToString = "", 0, rowDoctoRelacionado.Item("TipoCambioDR"))
                                        If DsComprobante.Tables("DoctoRelacionado").Columns.Contains("MetodoDePagoDR").ToString Then DoctoRelacionado.MetodoDePagoDR = rowDoctoRelacionado.Item("MetodoDePagoDR").ToString
                                        If DsComprobante.Tables("DoctoRelacionado").Columns.Contains("NumParcialidad").ToString Then DoctoRelacionado.NumParcialidad = rowDoctoRelacionado.Item("NumParcialidad").ToString
                                        ' The three amounts follow the blank-to-zero rule: a
                                        ' document with ImpSaldoAnt empty, ImpPagado 500 and
                                        ' ImpSaldoInsoluto 0 yields 0, 500 and 0.
                                        If DsComprobante.Tables("DoctoRelacionado").Columns.Contains("ImpSaldoAnt").ToString Then DoctoRelacionado.ImpSaldoAnt = IIf(rowDoctoRelacionado.Item("ImpSaldoAnt").ToString = "", 0, rowDoctoRelacionado.Item("ImpSaldoAnt").ToString)
                                        If DsComprobante.Tables("DoctoRelacionado").Columns.Contains("ImpPagado").ToString Then DoctoRelacionado.ImpPagado = IIf(rowDoctoRelacionado.Item("ImpPagado").ToString = "", 0, rowDoctoRelacionado.Item("ImpPagado").ToString)
                                        If DsComprobante.Tables("DoctoRelacionado").Columns.Contains("ImpSaldoInsoluto").ToString Then DoctoRelacionado.ImpSaldoInsoluto = IIf(rowDoctoRelacionado.Item("ImpSaldoInsoluto").ToString = "", 0, rowDoctoRelacionado.Item("ImpSaldoInsoluto").ToString)

                                        ListDoctosRelacionados.Add(DoctoRelacionado)
                                    End If
                                Next
                                ' Documentos is assigned only when at least one row matched. A
                                ' Pago with no documents keeps the default Documentos of a new
                                ' CLS_Pago, which ConvertPagotoCFDPago later iterates.
                                If ListDoctosRelacionados.Count > 0 Then NuevoPago.Documentos = ListDoctosRelacionados
                            End If
                        End If

                        ' The Pago_Id column check restricts this block to an Impuestos table
                        ' linked to Pago. When the Impuestos table lacks that column, the whole
                        ' block is skipped and no Pago receives taxes.
                        If DsComprobante IsNot Nothing AndAlso DsComprobante.Tables.Contains("Impuestos") _
                            AndAlso DsComprobante.Tables("Impuestos").Rows.Count > 0 AndAlso DsComprobante.Tables("Impuestos").Columns.Contains("Pago_Id") Then
                            ' A new list is made for each Pago, as with the documents list above.
                            Impuestos = New List(Of CLS_Impuestos)
                            For Each rowImpuestos As DataRow In DsComprobante.Tables("Impuestos").Rows
                                ' Each matching Impuestos row yields one CLS_Impuestos. Its two
                                ' totals are read from the attributes, not summed from the
                                ' Retencion or Traslado rows.
                                If rowImpuestos.Item("Pago_Id").ToString = rowPago.Item("Pago_Id").ToString Then
                                    Dim ImpuestosInfo As New CLS_Impuestos
                                    If DsComprobante.Tables("Impuestos").Columns.Contains("TotalImpuestosRetenidos").ToString Then ImpuestosInfo.TotalImpuestosRetenidos = IIf(rowImpuestos.Item("TotalImpuestosRetenidos").ToString = "", 0, rowImpuestos.Item("TotalImpuestosRetenidos").ToString)
                                    If DsComprobante.Tables("Impuestos").Columns.Contains("TotalImpuestosTrasladados").ToString Then ImpuestosInfo.TotalImpuestosTrasladados = IIf(rowImpuestos.Item("TotalImpuestosTrasladados").ToString = "", 0, rowImpuestos.Item("TotalImpuestosTrasladados").ToString)

                                    'Retenciones
                                    If DsComprobante IsNot Nothing AndAlso DsComprobante.Tables.Contains("Retenciones") _
                                AndAlso DsComprobante.Tables("Retenciones").Rows.Count > 0 Then
                                        ' Retenciones is a container element. Its rows link to
                                        ' Impuestos through Impuestos_Id, and the individual
                                        ' Retencion rows link to the container through
                                        ' Retenciones_Id. For example, an Impuestos row with
                                        ' Impuestos_Id 0 owns the Retenciones row whose
                                        ' Impuestos_Id is 0 and Retenciones_Id is 0, which in turn
                                        ' owns every Retencion row with Retenciones_Id 0.
                                        Retenciones = New List(Of CLS_Retencion)
                                        For Each rowRetenciones As DataRow In DsComprobante.Tables("Retenciones").Rows
                                            If rowRetenciones.Item("Impuestos_Id").ToString = rowImpuestos.Item("Impuestos_Id").ToString Then
                                                'Retencion
                                                If DsComprobante IsNot Nothing AndAlso DsComprobante.Tables.Contains("Retencion") AndAlso DsComprobante.Tables("Retencion").Rows.Count > 0 Then
                                                    For Each rowRetencion As DataRow In DsComprobante.Tables("Retencion").Rows
                                                        ' Every Retencion found under any matching container
                                                        ' is collected into one flat list for this
                                                        ' Impuestos.
                                                        If rowRetencion.Item("Retenciones_Id").ToString = rowRetenciones.Item("Retenciones_Id").ToString Then
                                                            Dim RetencionInfo As New CLS_Retencion
                                                            If DsComprobante.Tables("Retencion").Columns.Contains("Impuesto").ToString Then RetencionInfo.Impuesto = rowRetencion.Item("Impuesto").ToString
                                                            ' A blank retention Importe becomes 0. Impuesto is
                                                            ' kept as text, with blanks left empty.
                                                            If DsComprobante.Tables("Retencion").Columns.Contains("Importe").ToString Then RetencionInfo.Importe = IIf(rowRetencion.Item("Importe").ToString = "", 0, rowRetencion.Item("Importe").ToString)
                                                            Retenciones.Add(RetencionInfo)
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        Next
                                        ' Left unassigned when nothing matched, so ImpuestosInfo
                                        ' keeps the Retenciones value a new CLS_Impuestos starts
                                        ' with.
                                        If Retenciones.Count > 0 Then ImpuestosInfo.Retenciones = Retenciones
                                    End If

                                    'Traslados
                                    If DsComprobante IsNot Nothing AndAlso DsComprobante.Tables.Contains("Traslados") _
                                AndAlso DsComprobante.Tables("Traslados").Rows.Count > 0 Then
                                        ' Traslados use the same two-step join as Retenciones:
                                        ' container rows are matched by Impuestos_Id, then
                                        ' Traslado rows by Traslados_Id.
                                        TrasladosInfo = New List(Of CLS_Traslado)
                                        For Each rowTraslados As DataRow In DsComprobante.Tables("Traslados").Rows
                                            If rowTraslados.Item("Impuestos_Id").ToString = rowImpuestos.Item("Impuestos_Id").ToString Then
                                                'Traslados
                                                If DsComprobante IsNot Nothing AndAlso DsComprobante.Tables.Contains("Traslado") AndAlso DsComprobante.Tables("Traslado").Rows.Count > 0 Then
                                                    For Each rowTraslado As DataRow In DsComprobante.Tables("Traslado").Rows
                                                        If rowTraslado.Item("Traslados_Id").ToString = rowTraslados.Item("Traslados_Id").ToString Then
                                                            Dim TrasladoInfo As New CLS_Traslado
                                                            If DsComprobante.Tables("Traslado").Columns.Contains("Impuesto").ToString Then TrasladoInfo.Impuesto = rowTraslado.Item("Impuesto").ToString
                                                            If DsComprobante.Tables("Traslado").Columns.Contains("TipoFactor").ToString Then TrasladoInfo.TipoFactor = rowTraslado.Item("TipoFactor").ToString
                                                            ' TasaOCuota and Importe become 0 when blank.
                                                            ' Impuesto and TipoFactor stay as text.
                                                            If DsComprobante.Tables("Traslado").Columns.Contains("TasaOCuota").ToString Then TrasladoInfo.TasaOCuota = IIf(rowTraslado.Item("TasaOCuota").ToString = "", 0, rowTraslado.Item("TasaOCuota").ToString)
                                                            If DsComprobante.Tables("Traslado").Columns.Contains("Importe").ToString Then TrasladoInfo.Importe = IIf(rowTraslado.Item("Importe").ToString = "", 0, rowTraslado.Item("Importe").ToString)
                                                            TrasladosInfo.Add(TrasladoInfo)
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        Next
                                        ' Same rule as for Retenciones: Traslados is set only when
                                        ' at least one Traslado matched.
                                        If TrasladosInfo.Count > 0 Then ImpuestosInfo.Traslados = TrasladosInfo
                                    End If

                                    ' The Impuestos entry is added even when it matched no
                                    ' Retencion or Traslado, in which case it carries only its
                                    ' totals.
                                    Impuestos.Add(ImpuestosInfo)
                                End If

                            Next
                            ' If no Impuestos row belonged to this Pago, Impuestos is left at its
                            ' default rather than set to an empty list.
                            If Impuestos.Count > 0 Then NuevoPago.Impuestos = Impuestos
                        End If

                        ' The Pago is appended after its children are attached, so the output
                        ' keeps the order of the Pago rows.
                        ListPagosInfo.Add(NuevoPago)
                    Next
                End If
            End If
        End If

        ' The result is an empty list, never Nothing, when no Pago was found.
        Return ListPagosInfo
    End Function

#End Region

#Region "Setup's"
    ''' <summary>
    ''' Nothing is stored in this class. Reads and writes go straight to the data-layer instance, so
    ''' the value is lost if _ComplementoPagosDAL is later replaced with a new object.
    ''' </summary>
    Public Property ConnectionString() As String
        Set(ByVal value As String)
            _ComplementoPagosDAL.ConnectionString = value
        End Set
        Get
            Return _ComplementoPagosDAL.ConnectionString
        End Get
    End Property

    ''' <summary>
    ''' Builds the header book. It combines a book info marked IsForModule with this module's name,
    ''' a template holding the header fields and _Version, and a structure joining both with the
    ''' caller's assembly name and a fixed title. Any failure is rethrown with a "GetBookStructure:"
    ''' prefix and the original exception as the inner exception. The other six GetBookStructureN
    ''' methods follow the same steps with their own BookNameN and template builder.
    ''' </summary>
    Public Function GetBookStructure(ByVal AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
        Dim BookStructure As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure = Nothing

        Try
            'Info del Libro
            Dim bookInfo As CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            bookInfo = New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            ' Name and Description both come from the BookName property, so an override of that
            ' property renames the book and its template together.
            bookInfo.Description = BookName
            bookInfo.IsForModule = True
            bookInfo.Name = BookName
            bookInfo.ModuleName = Me.Modulo

            'Template
            Dim bookTemplate As New CoreFoundation.eBook.BusinessLayer.CLS_Template
            bookTemplate.Description = BookName
            ' The template builder runs inside the Try, so its errors surface with this method's
            ' prefix. By that point they have already been reduced to a plain Exception carrying
            ' only the message.
            bookTemplate.Fields = GetTemplateFieldCollection()
            bookTemplate.Version = _Version

            'BookStructure
            BookStructure = New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, bookInfo, "Complemento Pagos", bookTemplate)
        Catch ex As Exception
            Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
        End Try

        ' The Catch always rethrows, so callers receive either a built structure or an exception,
        ' never Nothing.
        Return BookStructure
    End Function

    ''' <summary>
    ''' Lists the header book's fields in the order added: Version, then OperacionId,
    ''' OperacionBookId and OperacionGenericId. The Catch rethrows a new Exception with only the
    ''' message, dropping the original exception type and stack trace.
    ''' </summary>
    Private Function GetTemplateFieldCollection() As CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
        Try
            ''Basic Information
            Dim template_Field_Collection As New CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
            Dim fieldInfo As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 20
            ' Description and FieldName both take the field-name property, so each field's
            ' description is the same text as its field name. The same holds in the other six
            ' templates.
            fieldInfo.Description = FieldName.Version
            fieldInfo.FieldName = FieldName.Version
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            ' The only mandatory field in this template. It is read-only and gets DefaultValue
            ' "1.0", so its value comes from the default rather than from editing.
            fieldInfo.isMandatory = True
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = True
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.DefaultValue = "1.0"
            fieldInfo.Documentation = "Version del complemento."
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 40
            fieldInfo.Description = FieldName.OperacionId
            fieldInfo.Documentation = "Numero de documento de la prefactura con la cual se relaciona esta información del complemento."
            fieldInfo.FieldName = FieldName.OperacionId
            fieldInfo.FieldType = "NUMERO"
            ' Hidden and read-only. OperacionId also appears in the six child templates, and it is
            ' the key that GetComplementoByOperationId2 to 7 query by.
            fieldInfo.Hide = True
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = True
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 29
            fieldInfo.Width = 112
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 50
            fieldInfo.Coord_Y = 60
            fieldInfo.Description = FieldName.OperacionBookId
            fieldInfo.Documentation = "Id del book de la prefactura a la que se relaciona este complemento."
            fieldInfo.FieldName = FieldName.OperacionBookId
            fieldInfo.FieldType = "NUMERO"
            fieldInfo.Hide = True
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 30
            fieldInfo.Width = 112
            ' OperacionBookId and OperacionGenericId are hidden but editable, default to 0, and
            ' take TabIndex 30 and 31, directly after OperacionId at 29.
            fieldInfo.DefaultValue = 0
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 50
            fieldInfo.Coord_Y = 80
            fieldInfo.Description = FieldName.OperacionGenericId
            fieldInfo.Documentation = "Numero de documento de la prefactura que se relaciona a este complemento."
            fieldInfo.FieldName = FieldName.OperacionGenericId
            fieldInfo.FieldType = "NUMERO"
            fieldInfo.Hide = True
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            ' The only field in this template with a non-empty Letter.
            fieldInfo.Letter = "AC"
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 31
            fieldInfo.Width = 112
            fieldInfo.DefaultValue = 0
            template_Field_Collection.Add(fieldInfo)

            Return template_Field_Collection

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same steps as GetBookStructure, for the Pago book, with its own title, template and
    ''' "GetBookStructure2:" error prefix.
    ''' </summary>
    Public Function GetBookStructure2(ByVal AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
        Dim BookStructure As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure = Nothing

        Try
            'Info del Libro
            Dim bookInfo As CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            bookInfo = New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            bookInfo.Description = BookName2
            bookInfo.IsForModule = True
            bookInfo.Name = BookName2
            bookInfo.ModuleName = Me.Modulo

            'Template
            Dim bookTemplate As New CoreFoundation.eBook.BusinessLayer.CLS_Template
            bookTemplate.Description = BookName2
            bookTemplate.Fields = GetTemplateFieldCollection2()
            bookTemplate.Version = _Version

            'BookStructure
            BookStructure = New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, bookInfo, "Complemento RecepcionPagos Pago", bookTemplate)
        Catch ex As Exception
            Throw New Exception(String.Format("GetBookStructure2: {0}", ex.Message), ex)
        End Try

        Return BookStructure
    End Function

    ''' <summary>
    ''' Pago fields are laid out in one column at Coord_X 5, with Coord_Y rising by 20 per field
    ''' from 20, except that 140 is skipped between NumOperacion and RfcEmisorCtaOrd. All visible
    ''' fields share TabIndex 1, so this value does not order them. The hidden fields OperacionId,
    ''' RFC, IsGenerated, ComprobanteId and ComprobanteBookId take 29 through 33.
    ''' </summary>
    Private Function GetTemplateFieldCollection2() As CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
        Try
            ''Basic Information
            Dim template_Field_Collection As New CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
            Dim fieldInfo As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 20
            fieldInfo.Description = FieldName2.FechaPago
            fieldInfo.FieldName = FieldName2.FechaPago
            ' FechaPago is the only FECHA field in any of the seven templates. Every other field
            ' is TEXTO or NUMERO.
            fieldInfo.FieldType = "FECHA"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "Fecha de Pago"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 40
            fieldInfo.Description = FieldName2.FormaDePagoP
            fieldInfo.FieldName = FieldName2.FormaDePagoP
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "Forma de PagoP"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 60
            fieldInfo.Description = FieldName2.MonedaP
            fieldInfo.FieldName = FieldName2.MonedaP
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "MonedaP"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 80
            fieldInfo.Description = FieldName2.TipoCambioP
            fieldInfo.FieldName = FieldName2.TipoCambioP
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "TipoCambioP"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 100
            fieldInfo.Description = FieldName2.Monto
            fieldInfo.FieldName = FieldName2.Monto
            ' Monto is a TEXTO field here. GetListPagosFromXML supplies 0 for a blank Monto before
            ' it reaches the entity.
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "Monto"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 120
            fieldInfo.Description = FieldName2.NumOperacion
            fieldInfo.FieldName = FieldName2.NumOperacion
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            ' NumOperacion gets Length 100, twice the 50 used by most fields in this template.
            fieldInfo.Length = 100
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "NumOperacion"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            ' Coord_Y jumps from 120 to 160 here, leaving the 140 position in the column empty.
            fieldInfo.Coord_Y = 160
            fieldInfo.Description = FieldName2.RfcEmisorCtaOrd
            fieldInfo.FieldName = FieldName2.RfcEmisorCtaOrd
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "RfcEmisorCtaOrd"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 180
            fieldInfo.Description = FieldName2.NomBancoOrdExt
            fieldInfo.FieldName = FieldName2.NomBancoOrdExt
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            ' NomBancoOrdExt gets Length 300.
            fieldInfo.Length = 300
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "NomBancoOrdExt"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 200
            fieldInfo.Description = FieldName2.CtaOrdenante
            fieldInfo.FieldName = FieldName2.CtaOrdenante
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "CtaOrdenante"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 220
            fieldInfo.Description = FieldName2.RfcEmisorCtaBen
            fieldInfo.FieldName = FieldName2.RfcEmisorCtaBen
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "RfcEmisorCtaBen"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 240
            fieldInfo.Description = FieldName2.CtaBeneficiario
            fieldInfo.FieldName = FieldName2.CtaBeneficiario
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "CtaBeneficiario"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 260
            fieldInfo.Description = FieldName2.TipoCadPago
            fieldInfo.FieldName = FieldName2.TipoCadPago
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "TipoCadPago"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 280
            fieldInfo.Description = FieldName2.CertPago
            fieldInfo.FieldName = FieldName2.CertPago
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            ' CertPago and SelloPago get Length 4000 and CadPago gets 8200, the largest lengths in
            ' any of the seven templates.
            fieldInfo.Length = 4000
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "CertPago"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 300
            fieldInfo.Description = FieldName2.CadPago
            fieldInfo.FieldName = FieldName2.CadPago
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 8200
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "CadPago"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 320
            fieldInfo.Description = FieldName2.SelloPago
            fieldInfo.FieldName = FieldName2.SelloPago
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 4000
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "SelloPago"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 340
            fieldInfo.Description = FieldName2.OperacionId
            fieldInfo.Documentation = "Numero de documento de la prefactura con la cual se relaciona esta información del complemento."
            fieldInfo.FieldName = FieldName2.OperacionId
            fieldInfo.FieldType = "NUMERO"
            ' Hidden and read-only, and no Length is set, so it keeps whatever length
            ' CLS_Template_Fields starts with.
            fieldInfo.Hide = True
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = True
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 29
            fieldInfo.Width = 112
            template_Field_Collection.Add(fieldInfo)

            'Campos nuevos para la version 1.0
            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 360
            ' RFC, IsGenerated, ComprobanteId and ComprobanteBookId are the values
            ' InsPagoInmediato fills on insert. All four are hidden and read-only, and the two ids
            ' are TEXTO rather than NUMERO.
            fieldInfo.Description = FieldName2.RFC
            fieldInfo.Documentation = "RFC relacion de factura"
            fieldInfo.FieldName = FieldName2.RFC
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = True
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = True
            fieldInfo.SectionType = "E"
            ' RFC, IsGenerated, ComprobanteId and ComprobanteBookId continue the hidden run at
            ' TabIndex 30 to 33, after OperacionId at 29.
            fieldInfo.TabIndex = 30
            fieldInfo.Width = 112
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 380
            fieldInfo.Description = FieldName2.IsGenerated
            fieldInfo.Documentation = "IsGenerated"
            fieldInfo.FieldName = FieldName2.IsGenerated
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = True
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = True
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 31
            fieldInfo.Width = 112
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 400
            fieldInfo.Description = FieldName2.ComprobanteId
            fieldInfo.Documentation = "ComprobanteId"
            fieldInfo.FieldName = FieldName2.ComprobanteId
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = True
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = True
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 32
            fieldInfo.Width = 112
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 420
            fieldInfo.Description = FieldName2.ComprobanteBookId
            fieldInfo.Documentation = "ComprobanteBookId"
            fieldInfo.FieldName = FieldName2.ComprobanteBookId
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = True
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = True
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 33
            fieldInfo.Width = 112
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 440
            ' Version is last at Coord_Y 440. It is visible, editable and optional, unlike the
            ' header's Version, which is mandatory and read-only.
            fieldInfo.Description = FieldName2.Version
            fieldInfo.FieldName = FieldName2.Version
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "Version de pago"
            template_Field_Collection.Add(fieldInfo)

            Return template_Field_Collection

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same steps as GetBookStructure, for the DoctoRelacionado book, with its own title and
    ''' "GetBookStructure3:" error prefix.
    ''' </summary>
    Public Function GetBookStructure3(ByVal AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
        Dim BookStructure As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure = Nothing

        Try
            'Info del Libro
            Dim bookInfo As CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            bookInfo = New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            bookInfo.Description = BookName3
            bookInfo.IsForModule = True
            bookInfo.Name = BookName3
            bookInfo.ModuleName = Me.Modulo

            'Template
            Dim bookTemplate As New CoreFoundation.eBook.BusinessLayer.CLS_Template
            bookTemplate.Description = BookName3
            bookTemplate.Fields = GetTemplateFieldCollection3()
            bookTemplate.Version = _Version

            'BookStructure
            BookStructure = New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, bookInfo, "Complemento RecepcionPagos DoctoRelacionado", bookTemplate)
        Catch ex As Exception
            Throw New Exception(String.Format("GetBookStructure3: {0}", ex.Message), ex)
        End Try

        Return BookStructure
    End Function

    ''' <summary>
    ''' DoctoRelacionado fields run in one column from Coord_Y 20 to 240 in steps of 20. The
    ''' amounts, the exchange rate and NumParcialidad are all TEXTO.
    ''' </summary>
    Private Function GetTemplateFieldCollection3() As CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
        Try
            ''Basic Information
            Dim template_Field_Collection As New CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
            Dim fieldInfo As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 20
            fieldInfo.Description = FieldName3.IdDocumento
            fieldInfo.FieldName = FieldName3.IdDocumento
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "IdDocumento"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 40
            fieldInfo.Description = FieldName3.Serie
            fieldInfo.FieldName = FieldName3.Serie
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "Serie"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 60
            fieldInfo.Description = FieldName3.Folio
            fieldInfo.FieldName = FieldName3.Folio
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "Folio"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 80
            fieldInfo.Description = FieldName3.MonedaDR
            fieldInfo.FieldName = FieldName3.MonedaDR
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "MonedaDR"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 100
            fieldInfo.Description = FieldName3.TipoCambioDR
            fieldInfo.FieldName = FieldName3.TipoCambioDR
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "TipoCambioDR"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 120
            fieldInfo.Description = FieldName3.MetodoDePagoDR
            fieldInfo.FieldName = FieldName3.MetodoDePagoDR
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "MetodoDePagoDR"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 140
            fieldInfo.Description = FieldName3.NumParcialidad
            fieldInfo.FieldName = FieldName3.NumParcialidad
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "NumParcialidad"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 160
            fieldInfo.Description = FieldName3.ImpSaldoAnt
            fieldInfo.FieldName = FieldName3.ImpSaldoAnt
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "ImpSaldoAnt"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 180
            fieldInfo.Description = FieldName3.ImpPagado
            fieldInfo.FieldName = FieldName3.ImpPagado
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "ImpPagado"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 200
            fieldInfo.Description = FieldName3.ImpSaldoInsoluto
            fieldInfo.FieldName = FieldName3.ImpSaldoInsoluto
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "ImpSaldoInsoluto"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 220
            fieldInfo.Description = FieldName3.OperacionId
            fieldInfo.Documentation = "Numero de documento de la prefactura con la cual se relaciona esta información del complemento."
            fieldInfo.FieldName = FieldName3.OperacionId
            fieldInfo.FieldType = "NUMERO"
            ' OperacionId is visible here, though read-only, whereas the header, Pago and
            ' Impuestos templates hide it.
            fieldInfo.Hide = False
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = True
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 29
            fieldInfo.Width = 112
            template_Field_Collection.Add(fieldInfo)

            'Campos nuevos para la version 1.0
            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 240
            ' ObjetoImpDR is read-only, has no Length set, and shares TabIndex 29 with
            ' OperacionId. Neither ConvertPagotoCFDPago nor GetListPagosFromXML reads or writes
            ' it.
            fieldInfo.Description = FieldName3.ObjetoImpDR
            fieldInfo.Documentation = "Si el pago del documento relacionado es objeto o no de impuesto."
            fieldInfo.FieldName = FieldName3.ObjetoImpDR
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = True
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 29
            fieldInfo.Width = 112
            template_Field_Collection.Add(fieldInfo)

            Return template_Field_Collection

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same steps as GetBookStructure, for the Impuestos book, with its own title and
    ''' "GetBookStructure4:" error prefix.
    ''' </summary>
    Public Function GetBookStructure4(ByVal AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
        Dim BookStructure As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure = Nothing

        Try
            'Info del Libro
            Dim bookInfo As CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            bookInfo = New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            bookInfo.Description = BookName4
            bookInfo.IsForModule = True
            bookInfo.Name = BookName4
            bookInfo.ModuleName = Me.Modulo

            'Template
            Dim bookTemplate As New CoreFoundation.eBook.BusinessLayer.CLS_Template
            bookTemplate.Description = BookName4
            bookTemplate.Fields = GetTemplateFieldCollection4()
            bookTemplate.Version = _Version

            'BookStructure
            BookStructure = New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, bookInfo, "Complemento Pagos Impuestos", bookTemplate)
        Catch ex As Exception
            Throw New Exception(String.Format("GetBookStructure4: {0}", ex.Message), ex)
        End Try

        Return BookStructure
    End Function

    ''' <summary>
    ''' Holds only the two tax totals and a hidden OperacionId. Retention and transfer details are
    ''' kept in the Retencion and Traslado books, not as fields here.
    ''' </summary>
    Private Function GetTemplateFieldCollection4() As CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
        Try
            ''Basic Information
            Dim template_Field_Collection As New CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
            Dim fieldInfo As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 20
            fieldInfo.Description = FieldName4.TotalImpuestosRetenidos
            fieldInfo.FieldName = FieldName4.TotalImpuestosRetenidos
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "TotalImpuestosRetenidos"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 40
            fieldInfo.Description = FieldName4.TotalImpuestosTrasladados
            fieldInfo.FieldName = FieldName4.TotalImpuestosTrasladados
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "TotalImpuestosTrasladados"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 60
            fieldInfo.Description = FieldName4.OperacionId
            fieldInfo.Documentation = "Numero de documento de la prefactura con la cual se relaciona esta información del complemento."
            fieldInfo.FieldName = FieldName4.OperacionId
            fieldInfo.FieldType = "NUMERO"
            fieldInfo.Hide = True
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = True
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 29
            fieldInfo.Width = 112
            template_Field_Collection.Add(fieldInfo)

            Return template_Field_Collection

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same steps as GetBookStructure, for the Retencion book, with its own title and
    ''' "GetBookStructure5:" error prefix.
    ''' </summary>
    Public Function GetBookStructure5(ByVal AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
        Dim BookStructure As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure = Nothing

        Try
            'Info del Libro
            Dim bookInfo As CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            bookInfo = New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            bookInfo.Description = BookName5
            bookInfo.IsForModule = True
            bookInfo.Name = BookName5
            bookInfo.ModuleName = Me.Modulo

            'Template
            Dim bookTemplate As New CoreFoundation.eBook.BusinessLayer.CLS_Template
            bookTemplate.Description = BookName5
            bookTemplate.Fields = GetTemplateFieldCollection5()
            bookTemplate.Version = _Version

            'BookStructure
            BookStructure = New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, bookInfo, "Complemento RecepcionPagos Retencion", bookTemplate)
        Catch ex As Exception
            Throw New Exception(String.Format("GetBookStructure5: {0}", ex.Message), ex)
        End Try

        Return BookStructure
    End Function

    ''' <summary>
    ''' Impuesto and Importe are editable TEXTO fields. OperacionId, Base, TipoFactor, TasaOCuota
    ''' and Retencion follow as read-only fields, all at TabIndex 29 and without a Length.
    ''' ConvertPagotoCFDPago copies only Impuesto and Importe of each retention.
    ''' </summary>
    Private Function GetTemplateFieldCollection5() As CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
        Try
            ''Basic Information
            Dim template_Field_Collection As New CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
            Dim fieldInfo As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 20
            fieldInfo.Description = FieldName5.Impuesto
            fieldInfo.FieldName = FieldName5.Impuesto
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "Impuesto"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 40
            fieldInfo.Description = FieldName5.Importe
            fieldInfo.FieldName = FieldName5.Importe
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "Importe"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 60
            fieldInfo.Description = FieldName5.OperacionId
            fieldInfo.Documentation = "Numero de documento de la prefactura con la cual se relaciona esta información del complemento."
            fieldInfo.FieldName = FieldName5.OperacionId
            fieldInfo.FieldType = "NUMERO"
            ' OperacionId is visible in this book, as in the DoctoRelacionado and Traslado books.
            fieldInfo.Hide = False
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = True
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 29
            fieldInfo.Width = 112
            template_Field_Collection.Add(fieldInfo)

            'Campos nuevos para la version 1.0
            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 80
            fieldInfo.Description = FieldName5.Base
            fieldInfo.Documentation = "Señalar la base para el cálculo de la retención conforme al monto del pago"
            fieldInfo.FieldName = FieldName5.Base
            ' Base is NUMERO, while Importe above is TEXTO.
            fieldInfo.FieldType = "NUMERO"
            fieldInfo.Hide = False
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = True
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 29
            fieldInfo.Width = 112
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 100
            fieldInfo.Description = FieldName5.TipoFactor
            fieldInfo.Documentation = "Señalar la clave del tipo de factor que se aplica a la base del impuesto"
            fieldInfo.FieldName = FieldName5.TipoFactor
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = True
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 29
            fieldInfo.Width = 112
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 120
            fieldInfo.Description = FieldName5.TasaOCuota
            fieldInfo.Documentation = "Señalar el valor de la tasa o cuota del impuesto que se retiene"
            fieldInfo.FieldName = FieldName5.TasaOCuota
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = True
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 29
            fieldInfo.Width = 112
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 140
            fieldInfo.Description = FieldName5.Retencion
            fieldInfo.Documentation = "retencion"
            fieldInfo.FieldName = FieldName5.Retencion
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = True
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 29
            fieldInfo.Width = 112
            template_Field_Collection.Add(fieldInfo)

            Return template_Field_Collection

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same steps as GetBookStructure, for the Traslado book, with its own title and
    ''' "GetBookStructure6:" error prefix.
    ''' </summary>
    Public Function GetBookStructure6(ByVal AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
        Dim BookStructure As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure = Nothing

        Try
            'Info del Libro
            Dim bookInfo As CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            bookInfo = New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            bookInfo.Description = BookName6
            bookInfo.IsForModule = True
            bookInfo.Name = BookName6
            bookInfo.ModuleName = Me.Modulo

            'Template
            Dim bookTemplate As New CoreFoundation.eBook.BusinessLayer.CLS_Template
            bookTemplate.Description = BookName6
            bookTemplate.Fields = GetTemplateFieldCollection6()
            bookTemplate.Version = _Version

            'BookStructure
            BookStructure = New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, bookInfo, "Complemento RecepcionPagos Traslado", bookTemplate)
        Catch ex As Exception
            Throw New Exception(String.Format("GetBookStructure6: {0}", ex.Message), ex)
        End Try

        Return BookStructure
    End Function

    ''' <summary>
    ''' The four editable TEXTO fields, Impuesto, TipoFactor, TasaOCuota and Importe, are the same
    ''' four values ConvertPagotoCFDPago copies for a Traslado. OperacionId, Base and Traslado
    ''' follow as read-only fields at TabIndex 29 with no Length.
    ''' </summary>
    Private Function GetTemplateFieldCollection6() As CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
        Try
            ''Basic Information
            Dim template_Field_Collection As New CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
            Dim fieldInfo As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 20
            fieldInfo.Description = FieldName6.Impuesto
            fieldInfo.FieldName = FieldName6.Impuesto
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "Impuesto"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 40
            fieldInfo.Description = FieldName6.TipoFactor
            fieldInfo.FieldName = FieldName6.TipoFactor
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "TipoFactor"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 60
            fieldInfo.Description = FieldName6.TasaOCuota
            fieldInfo.FieldName = FieldName6.TasaOCuota
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "TasaOCuota"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 80
            fieldInfo.Description = FieldName6.Importe
            fieldInfo.FieldName = FieldName6.Importe
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 1
            fieldInfo.Width = 112
            fieldInfo.Documentation = "Importe"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 100
            fieldInfo.Description = FieldName6.OperacionId
            fieldInfo.Documentation = "Numero de documento de la prefactura con la cual se relaciona esta información del complemento."
            fieldInfo.FieldName = FieldName6.OperacionId
            fieldInfo.FieldType = "NUMERO"
            ' OperacionId is visible and read-only here, matching the Retencion template.
            fieldInfo.Hide = False
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = True
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 29
            fieldInfo.Width = 112
            template_Field_Collection.Add(fieldInfo)

            'Campos nuevos para la version 1.0
            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 120
            fieldInfo.Description = FieldName6.Base
            fieldInfo.Documentation = "señalar la base para el cálculo del impuesto trasladado conforme al monto del pago, aplicable al documento relacionado."
            fieldInfo.FieldName = FieldName6.Base
            fieldInfo.FieldType = "NUMERO"
            fieldInfo.Hide = False
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = True
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 29
            fieldInfo.Width = 112
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 140
            fieldInfo.Description = FieldName6.Traslado
            fieldInfo.Documentation = "Traslado."
            fieldInfo.FieldName = FieldName6.Traslado
            fieldInfo.FieldType = "TEXTO"
            fieldInfo.Hide = False
            fieldInfo.isMandatory = False
            fieldInfo.Letter = ""
            fieldInfo.Read_Only = True
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 29
            fieldInfo.Width = 112
            template_Field_Collection.Add(fieldInfo)

            Return template_Field_Collection

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Same steps as GetBookStructure, for the totals book, with its own title and
    ''' "GetBookStructure7:" error prefix.
    ''' </summary>
    Public Function GetBookStructure7(ByVal AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
        Dim BookStructure As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure = Nothing

        Try
            'Info del Libro
            Dim bookInfo As CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            bookInfo = New CoreFoundation.eBook.EntityObjects.CLS_BookInfo
            bookInfo.Description = BookName7
            bookInfo.IsForModule = True
            bookInfo.Name = BookName7
            bookInfo.ModuleName = Me.Modulo

            'Template
            Dim bookTemplate As New CoreFoundation.eBook.BusinessLayer.CLS_Template
            bookTemplate.Description = BookName7
            bookTemplate.Fields = GetTemplateFieldCollection7()
            bookTemplate.Version = _Version

            'BookStructure
            BookStructure = New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, bookInfo, "Complemento RecepcionPagos Totales", bookTemplate)
        Catch ex As Exception
            Throw New Exception(String.Format("GetBookStructure7: {0}", ex.Message), ex)
        End Try

        Return BookStructure
    End Function

    ''' <summary>
    ''' Totals fields are all NUMERO and visible. Letter runs A to L and TabIndex rises by 5 from 5
    ''' to 60, in the same order as Coord_Y, so here tab order follows the layout. Coord_Y skips 140
    ''' between TotalTrasladosBaseIVA8 and TotalTrasladosImpuestoIVA8.
    ''' </summary>
    Private Function GetTemplateFieldCollection7() As CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
        Try
            ''Basic Information
            Dim template_Field_Collection As New CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
            Dim fieldInfo As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields

            ' Unlike the other builders, the first field is set on the instance created by the
            ' declaration, with no second New. Each later field still starts from a new instance.
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 20
            fieldInfo.Description = FieldName7.TotalRetencionesIVA
            fieldInfo.FieldName = FieldName7.TotalRetencionesIVA
            fieldInfo.FieldType = "NUMERO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = "A"
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 5
            fieldInfo.Width = 112
            fieldInfo.Documentation = "El total de los impuestos retenidos de IVA"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 40
            fieldInfo.Description = FieldName7.TotalRetencionesISR
            fieldInfo.FieldName = FieldName7.TotalRetencionesISR
            fieldInfo.FieldType = "NUMERO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = "B"
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 10
            fieldInfo.Width = 112
            fieldInfo.Documentation = "El total de los impuestos retenidos de ISR"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 60
            fieldInfo.Description = FieldName7.TotalRetencionesIEPS
            fieldInfo.FieldName = FieldName7.TotalRetencionesIEPS
            fieldInfo.FieldType = "NUMERO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = "C"
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 15
            fieldInfo.Width = 112
            fieldInfo.Documentation = "Total de los impuestos retenidos de IEPS"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 80
            fieldInfo.Description = FieldName7.TotalTrasladosBaseIVA16
            fieldInfo.FieldName = FieldName7.TotalTrasladosBaseIVA16
            fieldInfo.FieldType = "NUMERO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = "D"
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 20
            fieldInfo.Width = 112
            fieldInfo.Documentation = "Total de la base de IVA trasladado a la tasa del 16%"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 100
            fieldInfo.Description = FieldName7.TotalTrasladosImpuestoIVA16
            fieldInfo.FieldName = FieldName7.TotalTrasladosImpuestoIVA16
            fieldInfo.FieldType = "NUMERO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = "E"
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 25
            fieldInfo.Width = 112
            fieldInfo.Documentation = "Total de los impuestos de IVA trasladado a la tasa del 16%"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 120
            fieldInfo.Description = FieldName7.TotalTrasladosBaseIVA8
            fieldInfo.FieldName = FieldName7.TotalTrasladosBaseIVA8
            fieldInfo.FieldType = "NUMERO"
            fieldInfo.Hide = False
            ' TotalTrasladosBaseIVA8 gets Length 100 and TotalTrasladosBaseIVA0 gets 300. The
            ' other totals use 50.
            fieldInfo.Length = 100
            fieldInfo.isMandatory = False
            fieldInfo.Letter = "F"
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 30
            fieldInfo.Width = 112
            fieldInfo.Documentation = "Total de la base de IVA trasladado a la tasa del 8%"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 160
            fieldInfo.Description = FieldName7.TotalTrasladosImpuestoIVA8
            fieldInfo.FieldName = FieldName7.TotalTrasladosImpuestoIVA8
            fieldInfo.FieldType = "NUMERO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = "G"
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 35
            fieldInfo.Width = 112
            fieldInfo.Documentation = "Total de los impuestos de IVA trasladado a la tasa del 8%"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 180
            fieldInfo.Description = FieldName7.TotalTrasladosBaseIVA0
            fieldInfo.FieldName = FieldName7.TotalTrasladosBaseIVA0
            fieldInfo.FieldType = "NUMERO"
            fieldInfo.Hide = False
            fieldInfo.Length = 300
            fieldInfo.isMandatory = False
            fieldInfo.Letter = "H"
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 40
            fieldInfo.Width = 112
            fieldInfo.Documentation = "Total de la base de IVA trasladado a la tasa del 0%"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 200
            fieldInfo.Description = FieldName7.TotalTrasladosImpuestoIVA0
            fieldInfo.FieldName = FieldName7.TotalTrasladosImpuestoIVA0
            fieldInfo.FieldType = "NUMERO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = "I"
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 45
            fieldInfo.Width = 112
            fieldInfo.Documentation = "El total de los impuestos de IVA trasladado a la tasa del 0%"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 220
            fieldInfo.Description = FieldName7.TotalTrasladosBaseIVAExento
            fieldInfo.FieldName = FieldName7.TotalTrasladosBaseIVAExento
            fieldInfo.FieldType = "NUMERO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = "J"
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 50
            fieldInfo.Width = 112
            fieldInfo.Documentation = "Total de la base de IVA trasladado exento"
            template_Field_Collection.Add(fieldInfo)

            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 240
            fieldInfo.Description = FieldName7.MontoTotalPagos
            fieldInfo.FieldName = FieldName7.MontoTotalPagos
            fieldInfo.FieldType = "NUMERO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = "K"
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 55
            fieldInfo.Width = 112
            ' MontoTotalPagos is stored as its own field rather than computed here from the Pago
            ' rows.
            fieldInfo.Documentation = "El total de los pagos que se desprenden de los nodos Pago"
            template_Field_Collection.Add(fieldInfo)

            ' OperacionId is editable and visible here, with Letter L and the documentation "Id
            ' Comprobante". In the other six templates it is read-only.
            fieldInfo = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            fieldInfo.Coord_X = 5
            fieldInfo.Coord_Y = 260
            fieldInfo.Description = FieldName7.OperacionId
            fieldInfo.FieldName = FieldName7.OperacionId
            fieldInfo.FieldType = "NUMERO"
            fieldInfo.Hide = False
            fieldInfo.Length = 50
            fieldInfo.isMandatory = False
            fieldInfo.Letter = "L"
            fieldInfo.Read_Only = False
            fieldInfo.SectionType = "E"
            fieldInfo.TabIndex = 60
            fieldInfo.Width = 112
            fieldInfo.Documentation = "Id Comprobante"
            template_Field_Collection.Add(fieldInfo)

            Return template_Field_Collection

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Delegates the field check to the data layer. The rethrown message carries the original
    ''' message, a line break and the original stack trace as text, but not the original exception
    ''' object.
    ''' </summary>
    Public Sub VerifyFieldsComplementosPagos()
        Try
            _ComplementoPagosDAL.CheckFields()
        Catch ex As Exception
            Throw New Exception(String.Format("VerifyFieldsComplementosPagos: {0} {1} {2}", ex.Message, vbCrLf, ex.StackTrace))
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same wrapping as VerifyFieldsComplementosPagos, but its message prefix reads
    ''' "VerifyFieldsPagos", so errors from this method appear under that label.
    ''' </summary>
    Public Sub AlterFieldsPagos()
        Try
            _ComplementoPagosDAL.AlterFieldsPagos()
        Catch ex As Exception
            Throw New Exception(String.Format("VerifyFieldsPagos: {0} {1} {2}", ex.Message, vbCrLf, ex.StackTrace))
        End Try
    End Sub

End Class

End Namespace
