' Loads payment-complement data from a book-based database into entity objects: a complement
' header, its payments, and each payment's related documents and taxes. Each query first turns a
' logical book name such as ComplementosPagosPago into a physical table name through CLS_MAESTRA.
' It skips the query when that name comes back empty and reads only rows with num_doc greater than
' zero. Child rows link to their parent by OperacionId equal to the parent's NUM_DOC, so building
' one header cascades: GetEntityObject loads the payments, and each payment row loads its
' documents and taxes. Other lookups check a UUID against another database, or join payments to
' related documents for a given document UUID.
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.EVRERA.DataAccess

Namespace DataLayer
Partial Public Class CLS_ComplementosPagosDAL
    Inherits CLS_BaseDataObject

    ''' <summary>
    ''' Logical book names. The query methods pass these constants directly to
    ''' CLS_MAESTRA.GetHeaderTableName to get the physical tables for headers, payments, related
    ''' documents, taxes, withholdings, transfers and totals.
    ''' </summary>
    Public Const m_BookName As String = "ComplementosPagos"
    Public Const m_BookName2 As String = "ComplementosPagosPago"
    Public Const m_BookName3 As String = "ComplementosPagosDoctoRelacionado"
    Public Const m_BookName4 As String = "ComplementosPagosImpuestos"
    Public Const m_BookName5 As String = "ComplementosPagosRetencion"
    Public Const m_BookName6 As String = "ComplementosPagosTraslado"
    Public Const m_BookName7 As String = "ComplementosPagosTotales"


#Region "Compatibilidad con 2016"
    Private Const m_BookNameR2 As String = "RecepcionPagosPago"
    Private Const m_BookNameR3 As String = "RecepcionPagosDoctoRelacionado"
    Private Const m_BookNameR4 As String = "RecepcionPagosImpuestos"
    Private Const m_BookNameR5 As String = "RecepcionPagosRetencion"
    Private Const m_BookNameR6 As String = "RecepcionPagosTraslado"
    Private Const m_BookNameR7 As String = "RecepcionPagosTotales"
#End Region


    ''' <summary>
    ''' Field-name helper instances held as Object and handed back through the typed FieldName
    ''' properties; each is created once, in the constructor.
    ''' </summary>
    Private m_FieldName As Object
    Private m_FieldName2 As Object
    Private m_FieldName3 As Object
    Private m_FieldName4 As Object
    Private m_FieldName5 As Object
    Private m_FieldName6 As Object
    Private m_FieldName7 As Object


    ''' <summary>
    ''' Creates one FieldNames instance per entity type, so the FieldName properties have a value
    ''' from construction on.
    ''' </summary>
    Sub New()
        m_FieldName = New CLS_ComplementosPagosInfo.FieldNames
        m_FieldName2 = New CLS_Pago.FieldNames
        m_FieldName3 = New CLS_DoctoRelacionado.FieldNames
        m_FieldName4 = New CLS_Impuestos.FieldNames
        m_FieldName5 = New CLS_Retencion.FieldNames
        m_FieldName6 = New CLS_Traslado.FieldNames
        m_FieldName7 = New CLS_PagosTotales.FieldNames
    End Sub


    ''' <summary>
    ''' Overridable, but the query methods below read the m_BookName constants rather than these
    ''' properties. An override therefore changes only the matching m_HeaderTableName property, not
    ''' what the queries read.
    ''' </summary>
    Public Overridable ReadOnly Property BookName() As String
        Get
            Return m_BookName
        End Get
    End Property

    Public Overridable ReadOnly Property BookName2() As String 'Pagos
        Get
            Return m_BookName2
        End Get
    End Property
    Public Overridable ReadOnly Property BookName3() As String  'DoctosRelacionados
        Get
            Return m_BookName3
        End Get
    End Property

    Public Overridable ReadOnly Property BookName4() As String 'Impuestos
        Get
            Return m_BookName4
        End Get
    End Property


    Public Overridable ReadOnly Property BookName5() As String 'Retencion
        Get
            Return m_BookName5
        End Get
    End Property


    Public Overridable ReadOnly Property BookName6() As String 'Traslado
        Get
            Return m_BookName6
        End Get
    End Property


    Public Overridable ReadOnly Property BookName7() As String 'Pagos Totales
        Get
            Return m_BookName7
        End Get
    End Property

    ''' <summary>
    ''' Resolves through GetHeaderTableName, which yields an empty string when no global
    ''' configuration or connection string is set.
    ''' </summary>
    Private ReadOnly Property m_HeaderTableName() As String
        Get
            Return Me.GetHeaderTableName(Me.BookName)
        End Get
    End Property

    Private ReadOnly Property m_HeaderTableName2() As String
        Get
            Return Me.GetHeaderTableName(Me.BookName2)
        End Get
    End Property

    Private ReadOnly Property m_HeaderTableName3() As String
        Get
            Return Me.GetHeaderTableName(Me.BookName3)
        End Get
    End Property

    Private ReadOnly Property m_HeaderTableName4() As String
        Get
            Return Me.GetHeaderTableName(Me.BookName4)
        End Get
    End Property

    Private ReadOnly Property m_HeaderTableName5() As String
        Get
            Return Me.GetHeaderTableName(Me.BookName5)
        End Get
    End Property

    Private ReadOnly Property m_HeaderTableName6() As String
        Get
            Return Me.GetHeaderTableName(Me.BookName6)
        End Get
    End Property

    Private ReadOnly Property m_HeaderTableName7() As String
        Get
            Return Me.GetHeaderTableName(Me.BookName7)
        End Get
    End Property

    ''' <summary>
    ''' Typed view of the Object field filled in the constructor.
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
    ''' Returns the physical table for a logical book. It returns an empty string, without creating
    ''' CLS_MAESTRA, when the global CONFIG is Nothing or this object has no connection string.
    ''' </summary>
    Private Function GetHeaderTableName(ByVal book As String) As String
        Dim tablename As String = String.Empty
        If (Not LORVAVEX.EVRERA.GLOBAL.CONFIG Is Nothing) AndAlso (Not String.IsNullOrEmpty(ConnectionString)) Then
            Dim m As New eBOOK.DataLayer.CLS_MAESTRA()
            tablename = m.GetHeaderTableName(book)
        End If
        Return tablename
    End Function

    ''' <summary>
    ''' Despite its name, checks by UUID: it resolves the gMaestra table on the supplied connection
    ''' and returns True if at least one row with num_doc above zero carries that UUID. Returns
    ''' False when the table name cannot be resolved or nothing matches. Single quotes in the UUID
    ''' are doubled, so AB'C becomes AB''C inside the SQL literal.
    ''' </summary>
    Public Function GetComplementoPagoByOperationID(UUID As String, GuadataConnectionString As String) As Boolean
        Dim existe As Boolean = False
        Dim header As New DataTable
        Try
            Dim m As New eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = GuadataConnectionString}
            Dim m_header As String = m.GetHeaderTableName("gMaestra")
            If Not String.IsNullOrEmpty(m_header) Then
                header = SqlHelper.ExecuteDatatable(String.Format("select * from {0} where (num_doc > 0) and (UUID='{1}');", m_header, Replace(UUID, "'", "''")), GuadataConnectionString)
                If Not header Is Nothing AndAlso header.Rows.Count > 0 Then
                    existe = True
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return existe
    End Function


    ''' <summary>
    ''' Returns every payment row for an RFC, each fully built with its related documents and taxes.
    ''' An unresolved table name or no matches gives an empty list, never Nothing.
    ''' </summary>
    Public Function GetComplementoByRFC(ByVal RFC As String, Generated As String) As List(Of CLS_Pago)
        Dim SQL As String
        Dim DTComplementos As New DataTable
        Dim m_header As String
        Dim objlist As New List(Of CLS_Pago)
        Try
            Dim m As New eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
            m_header = m.GetHeaderTableName(Me.m_BookName2)
            If Not String.IsNullOrEmpty(m_header) Then
                ' RFC and Generated are embedded as quoted literals with single quotes doubled;
                ' the table name comes from CLS_MAESTRA, not from the caller.
                SQL = String.Format("select * from {0} where num_doc > 0 and RFC='{1}'", m_header, Replace(RFC, "'", "''"))
                ' Generated is an optional filter: an empty string leaves IsGenerated out of the
                ' WHERE clause, and any other value must match exactly.
                If Generated <> "" Then
                    SQL &= String.Format(" and IsGenerated = '{0}'", Replace(Generated, "'", "''"))
                End If
                DTComplementos = Me.ExecuteDatatable(SQL, Nothing, Nothing)
                If Not DTComplementos Is Nothing AndAlso DTComplementos.Rows.Count > 0 Then
                    For Each drwComplementos As DataRow In DTComplementos.Rows
                        objlist.Add(GetEntityObject2(drwComplementos))
                    Next
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return objlist
    End Function

    ''' <summary>
    ''' Finds related-document rows whose IdDocumento equals the given UUID, in num_doc order.
    ''' Unlike the payment loaders, these rows are mapped without loading any child data. Returns an
    ''' empty list when the table is unresolved or nothing matches.
    ''' </summary>
    Public Function GetDocumentsByUUID(ByVal UUID As String) As List(Of CLS_DoctoRelacionado)
        Dim SQL As String
        Dim DTDocuments As New DataTable
        Dim m_header As String
        Dim objlist As New List(Of CLS_DoctoRelacionado)
        Try
            Dim m As New eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
            m_header = m.GetHeaderTableName(Me.m_BookName3)
            If Not String.IsNullOrEmpty(m_header) Then
                SQL = String.Format("select * from {0} where (num_doc > 0) and (IdDocumento='{1}') order by num_doc;", m_header, Replace(UUID, "'", "''"))
                DTDocuments = Me.ExecuteDatatable(SQL, Nothing, Nothing)
                If Not DTDocuments Is Nothing AndAlso DTDocuments.Rows.Count > 0 Then
                    For Each drwDocuments As DataRow In DTDocuments.Rows
                        objlist.Add(GetEntityObject3(drwDocuments))
                    Next
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return objlist
    End Function

    ''' <summary>
    ''' Builds a three-column string table of the payments applied to a document UUID. UUID repeats
    ''' the input, PUUID is the UUID of the receipt the payment was registered in (empty if none is
    ''' linked), and PImporte is the amount paid.
    ''' </summary>
    Public Function GetComprobantesByUUID(ByVal UUID As String, Optional connectionStringGuardata As String = "") As DataTable
        Dim SQL As String
        Dim DTPagos As New DataTable
        Dim Dtdatos As New DataTable
        Dim m_header_pago As String
        Dim m_header_doctorelacionado As String
        Try
            Dim m As New eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
            Dim mdt As New CLS_BaseDataObject With {.ConnectionString = Me.ConnectionString}
            ' Switches both the table-name resolver and the query runner to the alternate
            ' connection only when it is non-empty and differs from this object's own. The per-row
            ' UUID lookup further down still runs on this object's connection.
            If connectionStringGuardata <> "" And ConnectionString <> connectionStringGuardata Then
                m = New eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = connectionStringGuardata}
                mdt = New CLS_BaseDataObject With {.ConnectionString = connectionStringGuardata}
            End If
            m_header_pago = m.GetHeaderTableName(Me.m_BookName2)
            m_header_doctorelacionado = m.GetHeaderTableName(Me.m_BookName3)
            If Not String.IsNullOrEmpty(m_header_pago) Then
                ' Payments (A) are joined to related documents (B), where B.OperacionId is the
                ' payment NUM_DOC. Because the filter is on B.IdDocumento, payments without a
                ' matching document do not appear. ISNULL turns missing receipt links into empty
                ' strings, which the loop below tests for.
                SQL = String.Format("select ISNULL(A.ComprobanteId, '') AS ComprobanteId, ISNULL(A.ComprobanteBookId, '') AS ComprobanteBookId, B.ImpPagado from {0} A LEFT JOIN {1} B ON A.NUM_DOC = B.OperacionId where B.IdDocumento='{2}'", m_header_pago, m_header_doctorelacionado, Replace(UUID, "'", "''"))
                DTPagos = mdt.ExecuteDatatable(SQL, Nothing, Nothing)
                If Not DTPagos Is Nothing AndAlso DTPagos.Rows.Count > 0 Then
                    ' Columns are added only once at least one payment row exists, so a lookup
                    ' with no match returns a table with no columns at all.
                    Dtdatos.Columns.Add("UUID", Type.GetType("System.String"))
                    Dtdatos.Columns.Add("PUUID", Type.GetType("System.String"))
                    Dtdatos.Columns.Add("PImporte", Type.GetType("System.String"))
                    For Each drwPagos As DataRow In DTPagos.Rows
                        Dim drwnewdatos As DataRow
                        ' A non-empty ComprobanteBookId names the receipt's book, and its header
                        ' table is dbENC followed by that id. For example, book 5 and
                        ' ComprobanteId 12 read UUID from dbENC5 where num_doc = 12. If that
                        ' lookup returns no row, the payment is left out of the result.
                        If drwPagos("ComprobanteBookId") <> "" Then
                            Dim DTUUIDPago As New DataTable
                            SQL = "select UUID from dbENC" + drwPagos("ComprobanteBookId") + " where num_doc =" + drwPagos("ComprobanteId")
                            DTUUIDPago = Me.ExecuteDatatable(SQL, Nothing, Nothing)
                            If Not DTUUIDPago Is Nothing AndAlso DTUUIDPago.Rows.Count > 0 Then
                                drwnewdatos = Dtdatos.NewRow
                                drwnewdatos("UUID") = UUID
                                drwnewdatos("PUUID") = DTUUIDPago.Rows(0)("UUID")
                                drwnewdatos("PImporte") = drwPagos("ImpPagado")
                                Dtdatos.Rows.Add(drwnewdatos)
                            End If
                        Else
                            ' No linked receipt: the payment is still reported, with an empty
                            ' PUUID.
                            drwnewdatos = Dtdatos.NewRow
                            drwnewdatos("UUID") = UUID
                            drwnewdatos("PUUID") = ""
                            drwnewdatos("PImporte") = drwPagos("ImpPagado")
                            Dtdatos.Rows.Add(drwnewdatos)
                        End If
                    Next
                End If
            End If

        Catch ex As Exception
            Throw ex
        End Try
        Return Dtdatos
    End Function

    ''' <summary>
    ''' Loads the complement header whose OperacionGenericId matches and builds it fully through
    ''' GetEntityObject, taking only the first row if several match. Returns Nothing when the table
    ''' is unresolved or no row matches.
    ''' </summary>
    Public Function GetComplementoByGenericId(ByVal GenericOperationId As Integer) As CLS_ComplementosPagosInfo
        Dim SQL As String
        Dim DTComplementos As New DataTable
        Dim m_header As String
        Dim obj As CLS_ComplementosPagosInfo = Nothing
        Try
            Dim m As New eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
            m_header = m.GetHeaderTableName(Me.m_BookName)
            If String.IsNullOrEmpty(m_header) Then Return obj
            SQL = String.Format("select * from {0} where (num_doc > 0) and (OperacionGenericId={1});", m_header, GenericOperationId)
            'Detalles
            DTComplementos = Me.ExecuteDatatable(SQL, Nothing, Nothing)
            If Not DTComplementos Is Nothing AndAlso DTComplementos.Rows.Count > 0 Then
                obj = GetEntityObject(DTComplementos.Rows(0))
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return obj
    End Function

    ''' <summary>
    ''' Same kind of lookup, keyed by OperacionId and OperacionBookId. On a miss it returns a new,
    ''' empty CLS_ComplementosPagosInfo instead of Nothing, so a Nothing check cannot detect absence
    ''' here.
    ''' </summary>
    Public Function GetComplementoByOperationId(ByVal OperationBookId As Integer, ByVal OperationId As Integer) As CLS_ComplementosPagosInfo
        Dim SQL As String
        Dim DTComplementos As New DataTable
        Dim m_header As String
        Dim obj As New CLS_ComplementosPagosInfo
        Try
            Dim m As New eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
            m_header = m.GetHeaderTableName(Me.m_BookName)
            If Not String.IsNullOrEmpty(m_header) Then
                SQL = String.Format("select * from {0} where (num_doc > 0) and (OperacionId={1} and OperacionBookId={2});", m_header, OperationId, OperationBookId)
                'Detalles
                DTComplementos = Me.ExecuteDatatable(SQL, Nothing, Nothing)
                If Not DTComplementos Is Nothing AndAlso DTComplementos.Rows.Count > 0 Then
                    obj = GetEntityObject(DTComplementos.Rows(0))
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return obj
    End Function

    ''' <summary>
    ''' Maps a header row and loads its payments by passing the header NUM_DOC as OperacionId to
    ''' GetComplementoByOperationId2, which in turn loads documents and taxes for each payment. A
    ''' header with three payments thus costs one payments query plus six child queries.
    ''' OperacionBookId and OperacionGenericId become 0 when DBNull, while a DBNull NUM_DOC or
    ''' OperacionId makes CInt throw.
    ''' </summary>
    Private Function GetEntityObject(ByVal row As DataRow) As CLS_ComplementosPagosInfo
        Dim obj As CLS_ComplementosPagosInfo = Nothing
        If Not row Is Nothing Then
            obj = New CLS_ComplementosPagosInfo
            obj.Id = CInt(row("NUM_DOC"))
            obj.Version = row("Version").ToString
            obj.Pagos = New List(Of CLS_Pago)
            obj.Pagos = GetComplementoByOperationId2(obj.Id)
            obj.OperacionId = CInt(row("OperacionId"))
            obj.OperacionBookId = CInt(IIf(Not IsDBNull(row("OperacionBookId")), row("OperacionBookId"), 0))
            obj.OperacionGenericId = CInt(IIf(Not IsDBNull(row("OperacionGenericId")), row("OperacionGenericId"), 0))
        End If
        Return obj
    End Function

    ''' <summary>
    ''' Returns all payment rows whose OperacionId is the given header NUM_DOC, each built through
    ''' GetEntityObject2. Returns an empty list when there is no table or no matching row.
    ''' </summary>
    Public Function GetComplementoByOperationId2(ByVal OperationId As Integer) As List(Of CLS_Pago)
        Dim SQL As String
        Dim DTComplementos2 As New DataTable
        Dim m_header As String
        Dim objlist As New List(Of CLS_Pago)
        Try
            Dim m As New eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
            m_header = m.GetHeaderTableName(Me.m_BookName2)
            If Not String.IsNullOrEmpty(m_header) Then
                SQL = String.Format("select * from {0} where (num_doc > 0) and (OperacionId={1});", m_header, OperationId)
                'Detalles
                DTComplementos2 = Me.ExecuteDatatable(SQL, Nothing, Nothing)
                If Not DTComplementos2 Is Nothing AndAlso DTComplementos2.Rows.Count > 0 Then
                    For Each drwComplementos2 As DataRow In DTComplementos2.Rows
                        objlist.Add(GetEntityObject2(drwComplementos2))
                    Next
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return objlist
    End Function

    ''' <summary>
    ''' Copies the payment columns as they are, then fetches the payment's related documents and
    ''' taxes using its NUM_DOC as OperacionId, so each mapped row issues two more queries. Every
    ''' column except NUM_DOC is assigned raw, so any type conversion, including of DBNull, is left
    ''' to the CLS_Pago properties.
    ''' </summary>
    Private Function GetEntityObject2(ByVal row As DataRow) As CLS_Pago
        Dim obj As CLS_Pago = Nothing
        If Not row Is Nothing Then
            obj = New CLS_Pago
            obj.Id = CInt(row("NUM_DOC"))
            obj.FechaPago = row("FechaPago")
            obj.FormaDePagoP = row("FormaDePagoP")
            obj.MonedaP = row("MonedaP")
            obj.TipoCambioP = row("TipoCambioP")
            obj.Monto = row("Monto")
            obj.NumOperacion = row("NumOperacion")
            obj.RfcEmisorCtaOrd = row("RfcEmisorCtaOrd")
            obj.NomBancoOrdExt = row("NomBancoOrdExt")
            obj.CtaOrdenante = row("CtaOrdenante")
            obj.RfcEmisorCtaBen = row("RfcEmisorCtaBen")
            obj.CtaBeneficiario = row("CtaBeneficiario")
            obj.TipoCadPago = row("TipoCadPago")
            obj.CertPago = row("CertPago")
            obj.CadPago = row("CadPago")
            obj.SelloPago = row("SelloPago")
            obj.Documentos = New List(Of CLS_DoctoRelacionado)
            obj.Documentos = GetComplementoByOperationId3(obj.Id)
            obj.Impuestos = New List(Of CLS_Impuestos)
            obj.Impuestos = GetComplementoByOperationId4(obj.Id)
            obj.RFC = row("RFC")
            obj.IsGenerated = row("IsGenerated")
            obj.ComprobanteId = row("ComprobanteId")
            obj.ComprobanteBookId = row("ComprobanteBookId")
        End If
        Return obj
    End Function

    ''' <summary>
    ''' Related documents of one payment, matched by OperacionId equal to the payment NUM_DOC. Each
    ''' row becomes a CLS_DoctoRelacionado with no further queries.
    ''' </summary>
    Public Function GetComplementoByOperationId3(ByVal OperationId As Integer) As List(Of CLS_DoctoRelacionado)
        Dim SQL As String
        Dim DTComplementos As New DataTable
        Dim m_header As String
        Dim objlist As New List(Of CLS_DoctoRelacionado)
        Try
            Dim m As New eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
            m_header = m.GetHeaderTableName(Me.m_BookName3)
            If Not String.IsNullOrEmpty(m_header) Then
                SQL = String.Format("select * from {0} where (num_doc > 0) and (OperacionId={1});", m_header, OperationId)
                'Detalles
                DTComplementos = Me.ExecuteDatatable(SQL, Nothing, Nothing)
                If Not DTComplementos Is Nothing AndAlso DTComplementos.Rows.Count > 0 Then
                    For Each drwComplementos3 As DataRow In DTComplementos.Rows
                        objlist.Add(GetEntityObject3(drwComplementos3))
                    Next
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return objlist
    End Function

    ''' <summary>
    ''' Maps one related-document row. Only TipoCambioDR and NumParcialidad are guarded and become
    ''' an empty string when DBNull; the other columns are copied raw.
    ''' </summary>
    Private Function GetEntityObject3(ByVal row As DataRow) As CLS_DoctoRelacionado
        Dim obj As CLS_DoctoRelacionado = Nothing
        If Not row Is Nothing Then
            obj = New CLS_DoctoRelacionado
            obj.Id = CInt(row("NUM_DOC"))
            obj.IdDocumento = row("IdDocumento")
            obj.Serie = row("Serie")
            obj.Folio = row("Folio")
            obj.MonedaDR = row("MonedaDR")
            obj.TipoCambioDR = IIf(Not IsDBNull(row("TipoCambioDR")), row("TipoCambioDR"), "")
            obj.MetodoDePagoDR = row("MetodoDePagoDR")
            obj.NumParcialidad = IIf(Not IsDBNull(row("NumParcialidad")), row("NumParcialidad"), "")
            obj.ImpSaldoAnt = row("ImpSaldoAnt")
            obj.ImpPagado = row("ImpPagado")
            obj.ImpSaldoInsoluto = row("ImpSaldoInsoluto")
            obj.ObjetoImpDR = row("ObjetoImpDR")
        End If
        Return obj
    End Function

    ''' <summary>
    ''' Tax rows of one payment, matched by OperacionId equal to the payment NUM_DOC and converted
    ''' by GetEntityObject4. Returns an empty list when the table is unresolved or nothing matches.
    ''' </summary>
    Public Function GetComplementoByOperationId4(ByVal OperationId As Integer) As List(Of CLS_Impuestos)
        Dim SQL As String
        Dim DTComplementos3 As New DataTable
        Dim m_header As String
        Dim objlist As New List(Of CLS_Impuestos)
        Try
            Dim m As New eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
            m_header = m.GetHeaderTableName(Me.m_BookName4)
            If Not String.IsNullOrEmpty(m_header) Then
                SQL = String.Format("select * from {0} where (num_doc > 0) and (OperacionId={1});", m_header, OperationId)
                'Detalles
                DTComplementos3 = Me.ExecuteDatatable(SQL, Nothing, Nothing)
                If Not DTComplementos3 Is Nothing AndAlso DTComplementos3.Rows.Count > 0 Then
                    For Each drwComplementos4 As DataRow In DTComplementos3.Rows
                        objlist.Add(GetEntityObject4(drwComplementos4))
                    Next
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return objlist
    End Function

End Class
End Namespace
