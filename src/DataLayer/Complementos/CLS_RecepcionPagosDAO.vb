Imports LORVAVEX.MINETRA.Satelites.Guardata.Core
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Complementos
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation


Namespace DataLayer.Complementos
''' <summary>
''' Data access for a payment-receipt complement stored across six books: a header, its payments,
''' each payment's related documents and tax rows, and each tax row's retentions and transfers. Each
''' logical book name is turned into a physical table name by CLS_MAESTRA.GetHeaderTableName, and
''' most reads skip their query when that name comes back empty. Child rows point to their parent
''' through OperacionId, which holds the parent's NUM_DOC. Reads treat NUM_DOC &gt; 0 as a live row.
''' Deletions negate NUM_DOC instead of removing the row, so those same filters then hide it.
''' </summary>
Public Class CLS_RecepcionPagosDAO
    Inherits CoreFoundation.eBOOK.DataLayer.CLS_BaseDataObject

#Region " Properties "
    ''' <summary>
    ''' Header-level book name. Insert and Update pass it as is to the book insert/update helpers.
    ''' Readers resolve it to a table name first.
    ''' </summary>
    Private Const m_BookName As String = "RecepcionPagos"
    ''' <summary>
    ''' Shared, so callers can name the book without creating an instance.
    ''' </summary>
    Public Shared ReadOnly Property BookName() As String
        Get
            Return m_BookName
        End Get
    End Property
    ''' <summary>
    ''' Resolved again on every read, with no caching. Through GetHeaderTableName it yields an empty
    ''' string while the global configuration or the ConnectionString is missing.
    ''' </summary>
    Private ReadOnly Property m_HeaderTableName() As String
        Get
            Return GetHeaderTableName(BookName)
        End Get
    End Property

    'Tabla 2
    Private Const m_BookName2 As String = "RecepcionPagosPago"
    ''' <summary>
    ''' Payment-level book. Its rows carry OperacionId = header NUM_DOC, plus the
    ''' ComprobanteBookId/ComprobanteId pair that points at the generated comprobante.
    ''' </summary>
    Public Shared ReadOnly Property BookName2() As String
        Get
            Return m_BookName2
        End Get
    End Property
    ''' <summary>
    ''' Same lazy resolution as m_HeaderTableName, applied to the payment book.
    ''' </summary>
    Private ReadOnly Property m_HeaderTableName2() As String
        Get
            Return GetHeaderTableName(BookName2)
        End Get
    End Property
    'Tabla 3
    Private Const m_BookName3 As String = "RecepcionPagosDoctoRelacionado"
    ''' <summary>
    ''' Related-document book. Its OperacionId holds the owning payment's NUM_DOC, and IdDocumento
    ''' holds the UUID of the document being paid.
    ''' </summary>
    Public Shared ReadOnly Property BookName3() As String
        Get
            Return m_BookName3
        End Get
    End Property
    ''' <summary>
    ''' Same lazy resolution, applied to the related-document book.
    ''' </summary>
    Private ReadOnly Property m_HeaderTableName3() As String
        Get
            Return GetHeaderTableName(BookName3)
        End Get
    End Property
    'Tabla 4
    Private Const m_BookName4 As String = "RecepcionPagosImpuestos"
    ''' <summary>
    ''' Tax book. Its OperacionId is the payment NUM_DOC, and its own NUM_DOC is the parent key for
    ''' the retention and transfer books.
    ''' </summary>
    Public Shared ReadOnly Property BookName4() As String
        Get
            Return m_BookName4
        End Get
    End Property
    ''' <summary>
    ''' Same lazy resolution, applied to the tax book.
    ''' </summary>
    Private ReadOnly Property m_HeaderTableName4() As String
        Get
            Return GetHeaderTableName(BookName4)
        End Get
    End Property

    'Tabla 5
    Private Const m_BookName5 As String = "RecepcionPagosRetencion"
    ''' <summary>
    ''' Retention book. Its rows hang off a tax row, not off a payment: OperacionId = tax NUM_DOC.
    ''' </summary>
    Public Shared ReadOnly Property BookName5() As String
        Get
            Return m_BookName5
        End Get
    End Property
    ''' <summary>
    ''' Same lazy resolution, applied to the retention book.
    ''' </summary>
    Private ReadOnly Property m_HeaderTableName5() As String
        Get
            Return GetHeaderTableName(BookName5)
        End Get
    End Property

    'Tabla 6
    Private Const m_BookName6 As String = "RecepcionPagosTraslado"
    ''' <summary>
    ''' Transfer book. Like retentions, its OperacionId is the NUM_DOC of a tax row.
    ''' </summary>
    Public Shared ReadOnly Property BookName6() As String
        Get
            Return m_BookName6
        End Get
    End Property
    ''' <summary>
    ''' Same lazy resolution, applied to the transfer book.
    ''' </summary>
    Private ReadOnly Property m_HeaderTableName6() As String
        Get
            Return GetHeaderTableName(BookName6)
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Returns an empty string unless the global configuration exists and this object has a
    ''' non-empty ConnectionString. Callers therefore get "" rather than an exception when the
    ''' object is not yet configured.
    ''' </summary>
    Private Function GetHeaderTableName(ByVal book As String) As String
        Dim ls_HeaderTable As String = String.Empty
        ' Both conditions are checked before any resolver is created, so an unconfigured instance
        ' does no database work here.
        If PROCNASA.GLOBAL.CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(ConnectionString) Then
            Dim maestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
            ls_HeaderTable = maestra.GetHeaderTableName(book)
            maestra = Nothing
        End If
        Return ls_HeaderTable
    End Function

    ''' <summary>
    ''' Returns True when sysobjects holds any object with the given name, whatever its type. The
    ''' T-SQL batch selects 1 or 0, and CBool turns that scalar into the result.
    ''' </summary>
    Private Function VerifyIfStoredExist(ByVal StoredName As String) As Boolean
        Try
            Dim sb As New Text.StringBuilder
            ' Single quotes in the name are doubled so the name stays inside the string literal.
            sb.AppendLine("IF EXISTS (SELECT * FROM sysobjects WHERE name='" & Replace(StoredName, "'", "''") & "') BEGIN")
            sb.AppendLine("SELECT 1")
            sb.AppendLine("END")
            sb.AppendLine("ELSE BEGIN")
            sb.AppendLine("SELECT 0")
            sb.AppendLine("END")
            Return CBool(PROCNASA.DataAccess.SqlHelper.ExecuteScalar(sb.ToString(), ConnectionString))
        Catch ex As Exception
            ' The rethrown exception keeps only the message text of the original one.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the first live payment whose NoDeControl matches, or Nothing when the payment table
    ''' does not resolve or no row matches. The row is mapped through GetEntityObject2, so its
    ''' related documents and taxes are loaded as well.
    ''' </summary>
    Public Function GetPagoByNoDeControl(ByVal NoDeControl As String) As CLS_Pago
        Dim result As CLS_Pago = Nothing
        Try
            Dim BookName As String
            Dim BoMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            With BoMaestra
                .ConnectionString = ConnectionString
                ' Inside this method BookName is the local variable, which shadows the shared
                ' BookName property. It holds the resolved payment table, not the logical name.
                BookName = .GetHeaderTableName(m_BookName2)
            End With

            If Not String.IsNullOrEmpty(BookName) Then
                ' num_doc > 0 leaves out payments that SuprimirPago or DeletePagosPagoPrepago
                ' negated.
                Dim query As String = String.Format("Select * from {0} where NoDeControl = '{1}' and num_doc>0", BookName, Replace(NoDeControl, "'", "''"))
                Dim lo_result As DataTable = ExecuteDatatable(query)
                If lo_result IsNot Nothing AndAlso lo_result.Rows.Count > 0 Then
                    ' When several live payments share a NoDeControl, only the first row returned
                    ' is mapped.
                    result = Me.GetEntityObject2(lo_result.Rows(0))

                End If
            End If

        Catch ex As Exception
            Throw ex
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Three chained lookups. First the payment date, then the active block whose description is
    ''' 'eFact_Cfds' followed by that date's year and two-digit month, and finally the comprobante
    ''' in DBENC&lt;block key&gt; linked through the related document's UUID. Returns the first
    ''' result row (NUM_DOC, BOOKID, FOLIOSERIES), or Nothing when any step finds no rows.
    ''' </summary>
    Public Function PagoActual(ByVal ID As Integer) As DataRow
        Try
            Dim yearMonthPAgo As DataRow = Nothing

            Dim abm As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            abm.ConnectionString = ConnectionString
            Dim BookNameDocRel As String = abm.GetHeaderTableName(Me.m_BookName3)
            Dim BookNamePago As String = abm.GetHeaderTableName(Me.m_BookName2)
            If Not String.IsNullOrEmpty(BookNameDocRel) And Not String.IsNullOrEmpty(BookNamePago) Then
                ' ID is the payment NUM_DOC. No num_doc > 0 filter is applied here, so a negated
                ' ID would also match its row.
                Dim queryBookSerie As String = String.Format("SELECT fechapago FROM {0} WHERE NUM_DOC={1}", BookNamePago, ID)
                Dim lo_resultBookSerie As DataTable = Me.ExecuteDatatable(queryBookSerie)
                If lo_resultBookSerie IsNot Nothing AndAlso lo_resultBookSerie.Rows.Count > 0 Then
                    Dim lo_FechaPago As DataRow = lo_resultBookSerie.Rows(0)

                    ' Format(Month(...), "0#") pads single-digit months, so a March payment
                    ' searches for a description ending in the four-digit year followed by "03".
                    ' rtrim tolerates trailing blanks in des_bloq.
                    Dim queryBook As String = String.Format("select cve_bloq from dbconf_bloq where rtrim(des_bloq) = 'eFact_Cfds{0}{1}' and estatus = 'A'", Year(lo_FechaPago("fechapago")), Format(Month(lo_FechaPago("fechapago")), "0#"))
                    Dim lo_resultBook As DataTable = Me.ExecuteDatatable(queryBook)
                    If lo_resultBook IsNot Nothing AndAlso lo_resultBook.Rows.Count > 0 Then
                        Dim lo_Bloque As DataRow = lo_resultBook.Rows(0)
                        ' The block key is used twice: as a literal BOOKID column and as the
                        ' suffix of the DBENC table name. The joins are LEFT OUTER, so when no
                        ' comprobante has the related document's UUID, NUM_DOC and FOLIOSERIES
                        ' come back as DBNull while BOOKID is still filled.
                        Dim queryDatosDoc As String = String.Format("SELECT C.NUM_DOC,{0}  AS BOOKID,C.FOLIOSERIES FROM {1} PR LEFT OUTER JOIN {2} PP ON PR.OPERACIONID=PP.NUM_DOC LEFT OUTER JOIN DBENC{3} C ON PR.IdDocumento=C.UUID WHERE PP.NUM_DOC={4} ", lo_Bloque("cve_bloq"), BookNameDocRel, BookNamePago, lo_Bloque("cve_bloq"), ID)
                        Dim LO_ComprobanteDocRel As DataTable = Me.ExecuteDatatable(queryDatosDoc)
                        If LO_ComprobanteDocRel IsNot Nothing AndAlso LO_ComprobanteDocRel.Rows.Count > 0 Then
                            ' Only the first related-document row is kept when the payment covers
                            ' several documents.
                            yearMonthPAgo = LO_ComprobanteDocRel.Rows(0)
                        End If
                    End If
                End If

            End If
            Return yearMonthPAgo
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    'Funciones que devuelvene valor de cuenta representada en el pago.                        
    Public Function CuentaPago(ByVal ID As Integer) As String
        ' Stays "" when the payment table does not resolve, the payment does not exist or its
        ' CuentaPago is null. Callers therefore always receive a string.
        Dim ls_Cuenta As String = ""
        Try
            Dim BookName As String
            Dim BoMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
            With BoMaestra
                .ConnectionString = ConnectionString
                BookName = .GetHeaderTableName(Me.m_BookName2)

            End With

            If (Not String.IsNullOrEmpty(BookName)) Then
                ' No num_doc > 0 filter, so a negated payment is found if its negative ID is
                ' passed.
                Dim query As String = String.Format("Select CuentaPago from {0} where NUM_DOC = {1}", BookName, ID)
                Dim lo_CuentaPago As DataTable = ExecuteDatatable(query)
                ' The DBNull check comes before CStr because CStr throws on DBNull.
                If lo_CuentaPago IsNot Nothing AndAlso lo_CuentaPago.Rows.Count > 0 AndAlso Not IsDBNull(lo_CuentaPago.Rows(0)("CuentaPago")) Then
                    ls_Cuenta = CStr(lo_CuentaPago.Rows(0)("CuentaPago"))
                End If
            End If


        Catch ex As Exception
            Throw ex
        End Try

        Return ls_Cuenta
    End Function

    Public Function SuprimirPago(ByVal ID As Integer) As Integer
        ' 1 means the cancellation batch was sent. It stays 0 when the payment's comprobante block
        ' is not found or when any step throws, because the Catch below is empty.
        Dim Retorno As Integer = 0
        Try

            Dim BoMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
            With BoMaestra
                .ConnectionString = ConnectionString
            End With
            Dim BookNamePago As String = BoMaestra.GetHeaderTableName(BookName2)
            ' The subquery reads the payment's ComprobanteBookId. DES_BLOQ of that block is then
            ' used below as a logical book name for the comprobante header table.
            Dim queryPAG As String = String.Format("SELECT DES_BLOQ FROM dbCONF_BLOQ WHERE CVE_BLOQ = (SELECT ComprobanteBookId FROM {0} WHERE NUM_DOC = {1})", BookNamePago, ID)
            Dim lo_result As DataTable = Me.ExecuteDatatable(queryPAG)
            If lo_result IsNot Nothing AndAlso lo_result.Rows.Count > 0 Then
                ' DES_BLOQ is converted implicitly to String. It is the same kind of name the
                ' resolver accepts for the literal books.
                Dim tabcfd As String = lo_result.Rows(0)("DES_BLOQ")

                'inhabilitar

                Dim BookNameDocRel As String = BoMaestra.GetHeaderTableName(BookName3)
                Dim BookNamePoliza As String = BoMaestra.GetHeaderTableName("ePoliza")
                Dim BookNameFol As String = BoMaestra.GetHeaderTableName("eFact_SPAG09")
                ' Resolving tabcfd gives the header table of the book that holds the comprobante
                ' generated for this payment.
                Dim BookNameCfd As String = BoMaestra.GetHeaderTableName(tabcfd)

                Dim sb As New Text.StringBuilder

                ' With XACT_ABORT ON, a runtime error in any statement rolls back the whole
                ' transaction, so the negations below apply together or not at all.
                sb.AppendLine("SET XACT_ABORT ON")
                sb.AppendLine("BEGIN TRANSACTION")
                ' @ComprobanteId and @FolioNumber are read before the payment row is negated.
                ' After that step, NUM_DOC = ID no longer matches the payment.
                sb.AppendLine(String.Format("DECLARE @ComprobanteId AS int = (SELECT ComprobanteId FROM {0} WHERE NUM_DOC = {1})", BookNamePago, ID))
                sb.AppendLine(String.Format("DECLARE @FolioNumber AS int = (SELECT top 1 FolioNumber FROM {0} M INNER JOIN {1} PA ON M.NUM_DOC = PA.ComprobanteId WHERE M.NUM_DOC = @ComprobanteId)", BookNameCfd, BookNamePago))
                ' Negating marks rows as deleted. For example, payment 57 becomes -57, every
                ' num_doc > 0 filter in this class then skips it, and negating again would restore
                ' it.
                sb.AppendLine(String.Format("UPDATE {0} SET NUM_DOC = (NUM_DOC * -1) WHERE NUM_DOC = {1}", BookNamePago, ID))
                ' Related documents are linked by OperacionID, which is not changed, so this still
                ' finds them after the payment's NUM_DOC has been negated.
                sb.AppendLine(String.Format("UPDATE {0} SET NUM_DOC = (NUM_DOC * -1) WHERE OperacionID = {1}", BookNameDocRel, ID))

                ' The join uses PA.ComprobanteId, which the earlier update leaves untouched, so
                ' the comprobante row is still matched.
                sb.AppendLine(String.Format("UPDATE M SET M.NUM_DOC = (M.NUM_DOC * -1) FROM {0} M INNER JOIN {1} PA ON M.NUM_DOC = PA.ComprobanteId WHERE M.NUM_DOC = @ComprobanteId", BookNameCfd, BookNamePago))
                ' Folio rows are matched by the folio number captured before any change, so
                ' negating the comprobante first does not affect this join.
                sb.AppendLine(String.Format("UPDATE PF SET PF.NUM_DOC = (PF.NUM_DOC * -1) FROM {0} PF INNER JOIN {1} M ON PF.FolioNumber = M.FolioNumber WHERE PF.FolioNumber = @FolioNumber", BookNameFol, BookNameCfd))
                ' Accounting entries are found through the folio rows' cxcFolioPoliza. Only the
                ' folio rows' NUM_DOC has changed, so the link is still valid.
                sb.AppendLine(String.Format("UPDATE EP SET EP.NUM_DOC = (EP.NUM_DOC * -1) FROM {0} EP INNER JOIN {1} PF ON EP.FolioPoliza = PF.cxcFolioPoliza WHERE PF.FolioNumber = @FolioNumber", BookNamePoliza, BookNameFol))
                sb.AppendLine("COMMIT TRANSACTION")

                Dim oData As String = sb.ToString()
                ' The whole script runs as one command on the instance's ConnectionString.
                PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(oData, ConnectionString)
                sb = Nothing
                Retorno = 1
            End If
        Catch ex As Exception
        End Try
        Return Retorno
    End Function
    'Funcion que devuelve Emailandtypeoperacion para correo 1-07-2019
    Public Function EmailPago(ByVal IdP As Integer) As DataRow
        ' Returns the first row joining the payment's comprobante to the client table by RFC:
        ' NUM_DOC, Email, OperationType, FolioSeries, ReceptorRFC and ComprobanteBookID. Returns
        ' Nothing when the tables do not resolve or no row is found.
        Dim Emailrecep As DataRow = Nothing
        Try
            Dim BookNameEncFact As String
            Dim BookNameRecPag As String
            Dim BookNameCliente As String
            Dim BoMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            With BoMaestra
                .ConnectionString = ConnectionString
                BookNameEncFact = .GetHeaderTableName(Me.m_BookName3)
                BookNameRecPag = .GetHeaderTableName(Me.m_BookName2)
                BookNameCliente = .GetHeaderTableName("eclient")
            End With
            ' Only the related-document and payment tables are checked for a non-empty name. The
            ' client table name is used as resolved.
            If Not String.IsNullOrEmpty(BookNameEncFact) And Not String.IsNullOrEmpty(BookNameRecPag) Then
                Dim queryConsecutivo As String = String.Format("Select P.ComprobanteBookId,P.ComprobanteId from {0} P  where P.NUM_DOC = {1}", BookNameRecPag, IdP)
                Dim lo_resultConsecutivo As DataTable = Me.ExecuteDatatable(queryConsecutivo)
                If lo_resultConsecutivo IsNot Nothing AndAlso lo_resultConsecutivo.Rows.Count > 0 Then
                    Dim lo_Pago As DataRow = lo_resultConsecutivo.Rows(0)
                    ' ComprobanteBookId picks the DBENC table suffix, and ComprobanteId picks the
                    ' row inside it. Both are converted to strings so they can be spliced into the
                    ' SQL text.
                    Dim ComprobanteBookId As String = lo_Pago("ComprobanteBookId")
                    Dim ComprobanteId As String = lo_Pago("ComprobanteId")

                    ' With the left outer join, a comprobante whose receptor RFC has no client row
                    ' still returns, with Email as DBNull.
                    Dim query As String = String.Format("select C.NUM_DOC, Cli.Email,C.OperationType,C.FolioSeries,C.ReceptorRFC,{0} as ComprobanteBookID from dbENC{1} C left outer join {2} Cli on C.ReceptorRFC = Cli.RFC where C.NUM_DOC = {3}", ComprobanteBookId, ComprobanteBookId, BookNameCliente, ComprobanteId)
                    Dim lo_result As DataTable = Me.ExecuteDatatable(query)
                    If lo_result IsNot Nothing AndAlso lo_result.Rows.Count > 0 Then
                        Emailrecep = lo_result.Rows(0)
                    End If

                    ' This may return Nothing when the payment exists but its comprobante row does
                    ' not.
                    Return Emailrecep

                End If
            End If

            Return Nothing

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    'Devuelve los datos del CFD origen de pago
    Public Function GetCFDXMLFactByPago(ByVal Num_Doc As String, ByVal UUID As String) As Object
        ' The returned row has one of two shapes. It is the dbMaestra row (column tab_enc) when
        ' the payment's book is found but no CFDXML is found for the UUID, and the XML row (column
        ' CFDXML) when one is. It is Nothing when the book lookup itself fails. Callers must check
        ' which column is present.
        Dim CFDXML As DataRow = Nothing
        Try
            Dim BookNamePago As String
            Dim BoMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
            With BoMaestra
                .ConnectionString = ConnectionString
                BookNamePago = .GetHeaderTableName(Me.m_BookName2)
            End With
            If Not String.IsNullOrEmpty(BookNamePago) Then
                ' Num_Doc arrives as a string and is compared as a quoted literal, with embedded
                ' quotes doubled.
                Dim queryPAG As String = String.Format("select tab_enc from dbMaestra where cve_bloq = (select ComprobanteBookId from {0} where num_doc = '{1}')", BookNamePago, Replace(Num_Doc, "'", "''"))
                Dim lo_result As DataTable = Me.ExecuteDatatable(queryPAG)
                If lo_result IsNot Nothing AndAlso lo_result.Rows.Count > 0 AndAlso Not IsDBNull(lo_result.Rows(0)("tab_enc")) Then
                    CFDXML = lo_result.Rows(0)


                    ' IIf evaluates both branches. When tab_enc is an empty string, TabCfd becomes
                    ' the text "0" and is used as the table name in the next query.
                    Dim TabCfd As String = IIf(Not String.IsNullOrEmpty(CFDXML("tab_enc")), CFDXML("tab_enc"), 0)
                    ' The table is chosen by the payment's ComprobanteBookId, but the row is
                    ' chosen only by UUID, not by the payment number.
                    Dim queryXML As String = String.Format("select CFDXML from {0} where UUID = '{1}'", TabCfd, Replace(UUID, "'", "''"))
                    Dim lo_resultXML As DataTable = Me.ExecuteDatatable(queryXML)

                    If lo_resultXML IsNot Nothing AndAlso lo_resultXML.Rows.Count > 0 AndAlso Not IsDBNull(lo_resultXML.Rows(0)("CFDXML")) Then

                        CFDXML = lo_resultXML.Rows(0)

                    End If

                End If
            End If
            Return CFDXML
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    Public Function GetXMLByOperationID(OpID As Integer) As Object
        ' As in GetCFDXMLFactByPago, the result is either the first-step row (comprobantebookid)
        ' or the second-step row (CFDXML, UUID), depending on how far the lookup got.
        Dim XML As DataRow = Nothing
        Try
            Dim BoMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            With BoMaestra
                .ConnectionString = ConnectionString
            End With

            Dim BookNameDocRel As String = BoMaestra.GetHeaderTableName(Me.m_BookName3)
            Dim BookNamePago As String = BoMaestra.GetHeaderTableName(Me.m_BookName2)
            If Not String.IsNullOrEmpty(BookNameDocRel) And Not String.IsNullOrEmpty(BookNamePago) Then
                ' OpID is the payment NUM_DOC that related documents carry in operacionid. The
                ' left join returns one row per related document, and only the first row is used.
                Dim query As String = String.Format("Select p.comprobantebookid from {0} PR left outer join {1} P on PR.operacionid = p.num_doc where(PR.operacionid = {2})", BookNameDocRel, BookNamePago, OpID)
                Dim lo_result As DataTable = Me.ExecuteDatatable(query)
                If lo_result IsNot Nothing AndAlso lo_result.Rows.Count > 0 AndAlso Not IsDBNull(lo_result.Rows(0)("comprobantebookid")) Then
                    XML = lo_result.Rows(0)

                    ' DataRow column lookup ignores case, so "ComprobanteBookId" reads the
                    ' comprobantebookid column. A value that is not positive makes the suffix 0.
                    Dim BookXML As String = IIf(XML("ComprobanteBookId") > 0, XML("ComprobanteBookId"), 0)
                    ' The comprobante table is DBENC plus the book id, and the row is the
                    ' payment's comprobanteid. With several related documents the query repeats
                    ' the same CFDXML per document, and only the first row is kept.
                    Dim query2 As String = String.Format("Select CFDXML,UUID from {0} PR left outer join {1} P on PR.operacionid = p.num_doc left outer join dbENC{2} C on p.comprobanteid = c.num_doc where PR.operacionid = {3}", BookNameDocRel, BookNamePago, BookXML, OpID)
                    Dim lo_result2 As DataTable = Me.ExecuteDatatable(query2)
                    If lo_result2 IsNot Nothing AndAlso lo_result2.Rows.Count > 0 Then
                        XML = lo_result2.Rows(0)

                    End If
                End If
            End If
            Return XML
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    Public Function GetNum_DocBookIdByOperationID(OpID As Integer) As Object
        ' Returns the ComprobanteBookId/ComprobanteId row for a live payment whose NUM_DOC is
        ' OpID, or Nothing when the table does not resolve or the payment is negated or missing.
        Dim BookId As DataRow = Nothing
        Try
            Dim BookNamePAgo As String
            Dim BoMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            With BoMaestra
                .ConnectionString = ConnectionString
                BookNamePAgo = .GetHeaderTableName(Me.m_BookName2)
            End With
            If Not String.IsNullOrEmpty(BookNamePAgo) Then
                Dim query As String = String.Format("Select ComprobanteBookId,ComprobanteId from {0} where Num_Doc = {1} And Num_Doc > 0;", BookNamePAgo, OpID)
                Dim lo_BookId As DataTable = Me.ExecuteDatatable(query)
                If lo_BookId IsNot Nothing AndAlso lo_BookId.Rows.Count > 0 Then
                    BookId = lo_BookId.Rows(0)
                End If
            End If
            Return BookId


        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function GetComplementoByRFC(ByVal RFC As String, Generated As String) As List(Of CLS_Pago)
        ' The list is never Nothing. It stays empty when the table does not resolve or nothing
        ' matches.
        Dim retVal As List(Of CLS_Pago) = New List(Of CLS_Pago)
        Try
            Dim BookName As String
            Dim BoMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
            With BoMaestra
                .ConnectionString = ConnectionString
                BookName = .GetHeaderTableName(Me.m_BookName2)
            End With

            If (Not String.IsNullOrEmpty(BookName)) Then
                ' RFC is matched exactly. Rows with num_doc <= 0 are excluded.
                Dim query As String = String.Format("select * from {0} where num_doc > 0 and RFC='{1}'", BookName, Replace(RFC, "'", "''"))
                ' An empty Generated means no IsGenerated filter. Any other value is compared as a
                ' quoted literal.
                If Generated <> "" Then
                    query = query + String.Format(" and IsGenerated = '{0}'", Replace(Generated, "'", "''"))
                End If

                Dim lo_result As DataTable = ExecuteDatatable(query)
                If ((Not lo_result Is Nothing)) Then
                    If (lo_result.Rows.Count > 0) Then
                        For Each row As DataRow In lo_result.Rows()
                            ' GetEntityObject2 issues further queries per payment. For 3 payments
                            ' each with one tax row, this method runs 1 + 3 × (1 related-doc + 1
                            ' tax + 1 retention + 1 transfer) = 13 queries, not counting
                            ' table-name resolution.
                            retVal.Add(Me.GetEntityObject2(row))
                        Next
                    End If
                End If
            End If

            Return retVal
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function GetDocumentsByUUID(UUID As String) As List(Of CLS_DoctoRelacionado)
        ' Returns every live related-document row whose IdDocumento equals the UUID, ordered by
        ' NUM_DOC. It is an empty list, never Nothing, when nothing matches.
        Dim retVal As List(Of CLS_DoctoRelacionado) = New List(Of CLS_DoctoRelacionado)()
        Try
            Dim BookName As String
            Dim BoMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
            With BoMaestra
                .ConnectionString = ConnectionString
                BookName = .GetHeaderTableName(Me.m_BookName3)
            End With

            If (Not String.IsNullOrEmpty(BookName)) Then
                Dim query As String = String.Format("select * from {0} where (num_doc > 0) and (IdDocumento='{1}') order by num_doc;", BookName, Replace(UUID, "'", "''"))
                Dim lo_result As DataTable = ExecuteDatatable(query)
                If ((Not lo_result Is Nothing)) Then
                    If (lo_result.Rows.Count > 0) Then
                        For Each row As DataRow In lo_result.Rows()
                            retVal.Add(Me.GetEntityObject3(row))
                        Next
                    End If
                End If
            End If

            Return retVal
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function GetDocByUUID(UUID As String) As List(Of CLS_DoctoRelacionado)
        ' Runs the same query as GetDocumentsByUUID. It maps rows with GetEntityObj3, which reads
        ' the same columns as GetEntityObject3, so both methods return equivalent lists.
        Dim retVal As List(Of CLS_DoctoRelacionado) = New List(Of CLS_DoctoRelacionado)()
        Try
            Dim BookName As String
            Dim BoMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
            With BoMaestra
                .ConnectionString = ConnectionString
                BookName = .GetHeaderTableName(Me.m_BookName3)
            End With

            If (Not String.IsNullOrEmpty(BookName)) Then
                Dim query As String = String.Format("select * from {0} where (num_doc > 0) and (IdDocumento='{1}') order by num_doc;", BookName, Replace(UUID, "'", "''"))
                Dim lo_result As DataTable = ExecuteDatatable(query)
                If ((Not lo_result Is Nothing)) Then
                    If (lo_result.Rows.Count > 0) Then
                        For Each row As DataRow In lo_result.Rows()
                            retVal.Add(Me.GetEntityObj3(row))
                        Next
                    End If
                End If
            End If

            Return retVal
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function GetSaldoByUUID(UUID As String) As Double
        Try

            ' These locals shadow the shared BookName and BookName2 properties inside this method.
            ' BookName3 here is the eFact_SPAG09 table, not the tax book.
            Dim BookName As String = ""
            Dim BookName2 As String = ""
            Dim BookName3 As String = ""
            Dim BoMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
            With BoMaestra
                .ConnectionString = ConnectionString
                BookName = .GetHeaderTableName(Me.m_BookName3)
                BookName2 = .GetHeaderTableName(Me.m_BookName2)
                ' The operation table is not checked for emptiness. Only the related-document and
                ' payment tables guard the query.
                BookName3 = .GetHeaderTableName("eFact_SPAG09")
            End With

            If (Not String.IsNullOrEmpty(BookName) AndAlso Not String.IsNullOrEmpty(BookName2)) Then

                Dim strSQL As New System.Text.StringBuilder
                ' isnull turns a null ImpPagado into 0 before the float cast, so one null row does
                ' not wipe out the sum. For example, 100.5 and 49.5 give 150.
                strSQL.AppendLine(String.Format("select SUM(cast(isnull(doc.ImpPagado,0) as float)) AS TotalPagado from {0} doc inner join {1} pago on doc.OperacionID = pago.NUM_DOC  ", BookName, BookName2))
                ' Inner joins drop related documents whose payment or whose payment's operation
                ' row is missing. Those amounts do not count toward the balance.
                strSQL.AppendLine(String.Format("inner join {0} op on pago.OperacionID = op.NUM_DOC", BookName3))
                ' Only live documents for the UUID count, and only when the operation is not
                ' cancelled (null IsCancelled counts as not cancelled). If one of two payments
                ' above is cancelled, only the other's amount is summed.
                strSQL.AppendLine(String.Format("where doc.num_doc > 0 and doc.IdDocumento='{0}' and isnull(op.IsCancelled,0) = 0", Replace(UUID, "'", "''")))

                Dim lo_result As DataTable = ExecuteDatatable(strSQL.ToString)
                If ((Not lo_result Is Nothing)) Then
                    If (lo_result.Rows.Count > 0) Then

                        ' Not binds more loosely than =, so this reads Not (value = 0). A zero sum
                        ' falls through to the final Return 0 anyway.
                        If (Not IsDBNull(lo_result.Rows(0)("TotalPagado")) AndAlso Not lo_result.Rows(0)("TotalPagado") = 0) Then

                            Return CDbl(lo_result.Rows(0)("TotalPagado"))
                        End If
                    End If
                End If
            End If

            ' Also covers the case where no row matched: SUM then yields a single DBNull row.
            Return CDbl(0)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function GetComprobantesByUUID(UUID As String) As DataTable
        ' The columns are added only when the payment query returns rows. With no matches the
        ' caller gets a DataTable with no columns and no rows.
        Dim retVal As DataTable = New DataTable()
        Dim BookName As String = ""
        Dim BookName_RelDoc As String = ""
        Dim query As String
        Dim lo_result As DataTable

        Try

            Dim BoMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
            With BoMaestra
                .ConnectionString = ConnectionString
                BookName = .GetHeaderTableName(Me.m_BookName2)
                BookName_RelDoc = .GetHeaderTableName(Me.m_BookName3)
            End With

            If (Not String.IsNullOrEmpty(BookName)) Then
                ' ISNULL(x, '') becomes 0 when x is an integer column, because '' converts to 0.
                ' That is why the loop checks for both "" and "0". The WHERE on B.IdDocumento
                ' keeps only payments that actually have a related-document row for the UUID.
                query = String.Format("select A.NUM_DOC, A.FHA_ALTA, ISNULL(A.ComprobanteId, '') AS ComprobanteId, ISNULL(A.ComprobanteBookId, '') AS ComprobanteBookId, B.ImpPagado, A.FechaPago from {0} A LEFT JOIN {1} B ON A.NUM_DOC = B.OperacionId where B.IdDocumento='{2}' and A.num_doc > 0", BookName, BookName_RelDoc, Replace(UUID, "'", "''"))
                ' The inner handler clears lo_result and rethrows, so a query failure still
                ' reaches the outer Catch.
                Try
                    lo_result = ExecuteDatatable(query)
                Catch ex As Exception
                    lo_result = Nothing
                    Throw ex
                End Try
                If ((Not lo_result Is Nothing)) Then
                    If (lo_result.Rows.Count > 0) Then

                        retVal.Columns.Add("idPago", Type.GetType("System.String"))
                        retVal.Columns.Add("UUID", Type.GetType("System.String"))
                        retVal.Columns.Add("PUUID", Type.GetType("System.String"))
                        retVal.Columns.Add("PFecha", Type.GetType("System.String"))
                        retVal.Columns.Add("PImporte", Type.GetType("System.String"))
                        retVal.Columns.Add("FolioSeries", Type.GetType("System.String"))
                        retVal.Columns.Add("FolioNumber", Type.GetType("System.String"))
                        retVal.Columns.Add("IsCancelled", Type.GetType("System.String"))

                        For Each row As DataRow In lo_result.Rows()
                            ' A payment with a comprobante gets its data from the comprobante
                            ' header. A payment without one (ComprobanteBookId "" or "0") gets a
                            ' row built only from payment data.
                            If (Not row("ComprobanteBookId").ToString().Trim() = "" AndAlso Not row("ComprobanteBookId").ToString().Trim() = "0") Then

                                ' One extra query per payment that has a comprobante. If the
                                ' comprobante row is missing, the payment is left out of the
                                ' result entirely.
                                query = String.Format("select UUID, InvoiceDate, FolioSeries, FolioNumber, IsCancelled from dbENC{0} where num_doc ={1}", row("ComprobanteBookId"), row("ComprobanteId"))
                                Dim lo_resultPago As DataTable = ExecuteDatatable(query)
                                If ((Not lo_resultPago Is Nothing)) Then
                                    If (lo_resultPago.Rows.Count > 0) Then

                                        Dim newRowAdd As DataRow
                                        newRowAdd = retVal.NewRow()
                                        newRowAdd("idPago") = row("NUM_DOC").ToString().Trim()
                                        newRowAdd("UUID") = UUID
                                        newRowAdd("PUUID") = lo_resultPago.Rows(0)("UUID").ToString().Trim()
                                        ' FechaPago comes from the payment, while folio and
                                        ' cancellation data come from the comprobante.
                                        newRowAdd("PFecha") = row("FechaPago").ToString().Trim()
                                        newRowAdd("PImporte") = row("ImpPagado").ToString().Trim()
                                        newRowAdd("FolioSeries") = lo_resultPago.Rows(0)("FolioSeries").ToString().Trim()
                                        newRowAdd("FolioNumber") = lo_resultPago.Rows(0)("FolioNumber").ToString().Trim()
                                        newRowAdd("IsCancelled") = lo_resultPago.Rows(0)("IsCancelled").ToString().Trim()

                                        retVal.Rows.Add(newRowAdd)
                                    End If
                                End If
                            Else
                                ' Without a comprobante, PFecha falls back to the payment's
                                ' creation date FHA_ALTA. FolioSeries, FolioNumber and IsCancelled
                                ' stay DBNull.
                                Dim newRowAdd As DataRow
                                newRowAdd = retVal.NewRow()
                                newRowAdd("idPago") = row("NUM_DOC").ToString().Trim()
                                newRowAdd("UUID") = UUID
                                newRowAdd("PUUID") = ""
                                newRowAdd("PFecha") = row("FHA_ALTA").ToString().Trim()
                                newRowAdd("PImporte") = row("ImpPagado").ToString().Trim()
                                retVal.Rows.Add(newRowAdd)
                            End If
                        Next
                    End If
                End If
            End If

            Return retVal

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function GetComplementoByGenericId(ByVal GenericOperationId As Integer) As CLS_RecepcionPagosInfo
        ' Returns Nothing when no live header has that generic operation id. This differs from
        ' GetComplementoByOperationId, which returns an empty object.
        Dim retVal As CLS_RecepcionPagosInfo = Nothing

        Try
            Dim BookName As String
            Dim BoMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
            With BoMaestra
                .ConnectionString = ConnectionString
                BookName = .GetHeaderTableName(Me.m_BookName)
            End With
            ' BookName is not checked for emptiness here, unlike in the other readers.
            Dim query As String = String.Format("select * from {0} where (num_doc > 0) and (OperacionGenericId={1});", BookName, GenericOperationId)
            Dim lo_result As DataTable = ExecuteDatatable(query)
            If ((Not lo_result Is Nothing)) Then
                If (lo_result.Rows.Count > 0) Then
                    ' Only the first live header is mapped. Through GetEntityObject this loads the
                    ' full payment tree.
                    retVal = Me.GetEntityObject(lo_result.Rows(0))
                End If
            End If

            Return retVal
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function GetComplementoByNumOperacion2(ByVal NumOperacion As String) As List(Of CLS_Pago)
        ' The query uses top(1), so the list holds at most one payment.
        Dim retVal As List(Of CLS_Pago) = New List(Of CLS_Pago)
        Try
            Dim BookName As String
            Dim BoMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
            With BoMaestra
                .ConnectionString = ConnectionString
                BookName = .GetHeaderTableName(Me.m_BookName2)

            End With
            If ((Not String.IsNullOrEmpty(BookName))) Then
                ' Only generated payments (isGenerated = 1) with the exact NumOperacion are
                ' considered.
                Dim query As String = String.Format("select top(1) * from {0} where (num_doc > 0) and (NumOperacion='{1}' and isGenerated = 1);", BookName, Replace(NumOperacion, "'", "''"))
                Dim lo_result As DataTable = ExecuteDatatable(query)
                If ((Not lo_result Is Nothing)) Then
                    If (lo_result.Rows.Count > 0) Then
                        For Each row As DataRow In lo_result.Rows()
                            retVal.Add(Me.GetEntityObject2(row))
                        Next
                    End If
                End If
            End If
            Return retVal
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function GetComplementoByOperationId(ByVal OperationBookId As Integer, OperationId As Integer) As CLS_RecepcionPagosInfo
        ' Starts as a fresh empty object, so callers get a non-Nothing result with default fields
        ' when the table does not resolve or no header matches.
        Dim retVal As CLS_RecepcionPagosInfo = New CLS_RecepcionPagosInfo()

        Try
            Dim BookName As String
            Dim BoMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
            With BoMaestra
                .ConnectionString = ConnectionString
                BookName = .GetHeaderTableName(Me.m_BookName)
            End With
            If (Not String.IsNullOrEmpty(BookName)) Then
                ' A header is identified by the pair OperacionId plus OperacionBookId. The first
                ' live match wins.
                Dim query As String = String.Format("select * from {0} where (num_doc > 0) and (OperacionId={1} and OperacionBookId={2});", BookName, OperationId, OperationBookId)
                Dim lo_result As DataTable = ExecuteDatatable(query)
                If ((Not lo_result Is Nothing)) Then
                    If (lo_result.Rows.Count > 0) Then

                        retVal = Me.GetEntityObject(lo_result.Rows(0))

                    End If
                End If
            End If

            Return retVal
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Maps a header row and loads its payments, whose OperacionId equals this header's NUM_DOC.
    ''' Returns Nothing for a Nothing row.
    ''' </summary>
    Private Function GetEntityObject(row As DataRow) As CLS_RecepcionPagosInfo
        '// Crear y retornar una nueva instancia de CLS_RecepcionPagosInfo

        Dim retVal As CLS_RecepcionPagosInfo = Nothing
        If ((Not row Is Nothing)) Then
            retVal = New CLS_RecepcionPagosInfo()
            ' A DBNull NUM_DOC would make this CType throw.
            retVal.Id = CType(row("NUM_DOC"), Integer)
            retVal.Version = row("Version").ToString()

            retVal.Pagos = New List(Of CLS_Pago)()
            ' Overwrites the empty list created on the line above with the loaded list.
            retVal.Pagos = Me.GetComplementoByOperationId2(retVal.Id)

            ' OperacionId is converted directly and throws when null, while OperacionBookId and
            ' OperacionGenericId default to 0.
            retVal.OperacionId = CType(row("OperacionId"), Integer)
            retVal.OperacionBookId = CType(IIf(Not IsDBNull(row("OperacionBookId")), row("OperacionBookId"), 0), Integer)
            retVal.OperacionGenericId = CType(IIf(Not IsDBNull(row("OperacionGenericId")), row("OperacionGenericId"), 0), Integer)

        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Returns the live payments whose OperacionId equals the header id, each fully loaded through
    ''' GetEntityObject2. The list is empty, never Nothing, when none exist.
    ''' </summary>
    Public Function GetComplementoByOperationId2(ByVal OperationId As Integer) As List(Of CLS_Pago)
        Dim retVal As List(Of CLS_Pago) = New List(Of CLS_Pago)

        Try
            Dim BookName As String
            Dim BoMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
            With BoMaestra
                .ConnectionString = ConnectionString
                BookName = .GetHeaderTableName(Me.m_BookName2)
            End With

            If (Not String.IsNullOrEmpty(BookName)) Then
                Dim query As String = String.Format("select * from {0} where (num_doc > 0) and (OperacionId={1});", BookName, OperationId)
                Dim lo_result As DataTable = ExecuteDatatable(query)
                If ((Not lo_result Is Nothing)) Then
                    If (lo_result.Rows.Count > 0) Then
                        For Each row As DataRow In lo_result.Rows()
                            retVal.Add(Me.GetEntityObject2(row))
                        Next
                    End If
                End If
            End If

            Return retVal

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Maps a payment row, replacing null columns with defaults. Text fields get "". TipoCambioP
    ''' gets "1". Monto, totals, IsGenerated and the comprobante keys get "0". It then loads the
    ''' payment's related documents and tax rows by its NUM_DOC.
    ''' </summary>
    Private Function GetEntityObject2(row As DataRow) As CLS_Pago

        Dim retVal As CLS_Pago = Nothing
        If ((Not row Is Nothing)) Then
            retVal = New CLS_Pago()
            retVal.Id = CType(row("NUM_DOC"), Integer)

            ' IIf evaluates both branches. DBNull.ToString() returns "", so the trimmed branch
            ' does not throw on a null CuentaPago. Only this field is trimmed.
            retVal.CuentaPago = IIf(IsDBNull(row("CuentaPago")), "", row("CuentaPago").ToString().Trim())
            retVal.FechaPago = IIf(IsDBNull(row("FechaPago")), "", row("FechaPago"))
            retVal.FormaDePagoP = IIf(IsDBNull(row("FormaDePagoP")), "", row("FormaDePagoP"))
            retVal.MonedaP = IIf(IsDBNull(row("MonedaP")), "", row("MonedaP"))
            retVal.TipoCambioP = IIf(IsDBNull(row("TipoCambioP")), "1", row("TipoCambioP"))
            retVal.Monto = IIf(IsDBNull(row("Monto")), "0", row("Monto"))
            retVal.NumOperacion = IIf(IsDBNull(row("NumOperacion")), "", row("NumOperacion"))
            retVal.RfcEmisorCtaOrd = IIf(IsDBNull(row("RfcEmisorCtaOrd")), "", row("RfcEmisorCtaOrd"))
            retVal.NomBancoOrdExt = IIf(IsDBNull(row("NomBancoOrdExt")), "", row("NomBancoOrdExt"))
            retVal.CtaOrdenante = IIf(IsDBNull(row("CtaOrdenante")), "", row("CtaOrdenante"))
            retVal.RfcEmisorCtaBen = IIf(IsDBNull(row("RfcEmisorCtaBen")), "", row("RfcEmisorCtaBen"))
            retVal.CtaBeneficiario = IIf(IsDBNull(row("CtaBeneficiario")), "", row("CtaBeneficiario"))
            retVal.TipoCadPago = IIf(IsDBNull(row("TipoCadPago")), "", row("TipoCadPago"))
            retVal.CertPago = IIf(IsDBNull(row("CertPago")), "", row("CertPago"))
            retVal.CadPago = IIf(IsDBNull(row("CadPago")), "", row("CadPago"))
            retVal.SelloPago = IIf(IsDBNull(row("SelloPago")), "", row("SelloPago"))

            retVal.Documentos = New List(Of CLS_DoctoRelacionado)
            ' The related documents are looked up with OperacionId = this payment's Id.
            retVal.Documentos = Me.GetComplementoByOperationId3(retVal.Id)

            retVal.Impuestos = New List(Of CLS_Impuestos)
            ' Tax rows are looked up the same way. Each tax row then loads its own retentions and
            ' transfers.
            retVal.Impuestos = Me.GetComplementoByOperationId4(retVal.Id)

            'Campo para la recuperacion del cliente
            retVal.RFC = IIf(IsDBNull(row("RFC")), "", row("RFC"))
            retVal.IsGenerated = IIf(IsDBNull(row("IsGenerated")), "0", row("IsGenerated"))
            retVal.ComprobanteId = IIf(IsDBNull(row("ComprobanteId")), "0", row("ComprobanteId"))
            retVal.ComprobanteBookId = IIf(IsDBNull(row("ComprobanteBookId")), "0", row("ComprobanteBookId"))
            ' A null OperacionId becomes the text "0", which CType converts to the integer 0.
            retVal.OperacionId = CType(IIf(IsDBNull(row("OperacionId")), "0", row("OperacionId")), Integer)
            'total propina
            retVal.TotalPropina = IIf(IsDBNull(row("TotalPropina")), "0", row("TotalPropina"))
            retVal.GranTotalPago = IIf(IsDBNull(row("GranTotalPago")), "0", row("GranTotalPago"))
            retVal.NoDeControl = IIf(IsDBNull(row("NoDeControl")), "", row("NoDeControl"))

        End If


        Return retVal
    End Function

    ''' <summary>
    ''' Returns the live related documents whose OperacionId equals the payment id.
    ''' </summary>
    Public Function GetComplementoByOperationId3(ByVal OperationId As Integer) As List(Of CLS_DoctoRelacionado)
        Dim retVal As List(Of CLS_DoctoRelacionado) = New List(Of CLS_DoctoRelacionado)

        Try
            Dim BookName As String
            Dim BoMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
            With BoMaestra
                .ConnectionString = ConnectionString
                BookName = .GetHeaderTableName(m_BookName3)
            End With

            If (Not String.IsNullOrEmpty(BookName)) Then
                Dim query As String = String.Format("select * from {0} where (num_doc > 0) and (OperacionId={1});", BookName, OperationId)
                Dim lo_result As DataTable = ExecuteDatatable(query)
                If ((Not lo_result Is Nothing)) Then
                    If (lo_result.Rows.Count > 0) Then
                        For Each row As DataRow In lo_result.Rows()
                            retVal.Add(Me.GetEntityObject3(row))
                        Next
                    End If
                End If
            End If

            Return retVal
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Maps a related-document row. IdDocumento and OperacionId are converted directly and throw on
    ''' DBNull. Serie, Folio, MonedaDR, MetodoDePagoDR and the amount fields become "" when null.
    ''' TipoCambioDR and NumParcialidad default to "", and the tip fields and GranTotal default to
    ''' "0".
    ''' </summary>
    Private Function GetEntityObject3(row As DataRow) As CLS_DoctoRelacionado
        '// Crear y retornar una nueva instancia de CLS_DoctoRelacionado

        Dim retVal As CLS_DoctoRelacionado = Nothing
        If ((Not row Is Nothing)) Then
            retVal = New CLS_DoctoRelacionado()
            retVal.Id = CType(row("NUM_DOC"), Integer)
            retVal.IdDocumento = CType(row("IdDocumento"), String)
            retVal.Serie = row("Serie").ToString()
            retVal.Folio = row("Folio").ToString()
            retVal.MonedaDR = row("MonedaDR").ToString()
            retVal.TipoCambioDR = IIf((Not IsDBNull(row("TipoCambioDR"))), row("TipoCambioDR"), "")
            retVal.MetodoDePagoDR = row("MetodoDePagoDR").ToString()
            retVal.NumParcialidad = IIf((Not IsDBNull(row("NumParcialidad"))), row("NumParcialidad"), "")
            retVal.ImpSaldoAnt = row("ImpSaldoAnt").ToString()
            retVal.ImpPagado = row("ImpPagado").ToString()
            retVal.ImpSaldoInsoluto = row("ImpSaldoInsoluto").ToString()
            retVal.OperacionId = CType(row("OperacionId"), Integer)
            retVal.PropinaAnt = IIf((Not IsDBNull(row("PropinaAnt"))), row("PropinaAnt"), "0")
            retVal.PropinaPagada = IIf((Not IsDBNull(row("PropinaPagada"))), row("PropinaPagada"), "0")
            retVal.PropinaInsoluto = IIf((Not IsDBNull(row("PropinaInsoluto"))), row("PropinaInsoluto"), "0")
            retVal.GranTotal = IIf((Not IsDBNull(row("GranTotal"))), row("GranTotal"), "0")

        End If

        Return retVal
    End Function
    ''' <summary>
    ''' Same column mapping and defaults as GetEntityObject3. It is used by GetDocByUUID.
    ''' </summary>
    Private Function GetEntityObj3(row As DataRow) As CLS_DoctoRelacionado
        '// Crear y retornar una nueva instancia de CLS_DoctoRelacionado

        Dim retVal As CLS_DoctoRelacionado = Nothing
        If ((Not row Is Nothing)) Then
            retVal = New CLS_DoctoRelacionado()
            retVal.Id = CType(row("NUM_DOC"), Integer)
            retVal.IdDocumento = CType(row("IdDocumento"), String)
            retVal.Serie = row("Serie").ToString()
            retVal.Folio = row("Folio").ToString()
            retVal.MonedaDR = row("MonedaDR").ToString()
            retVal.TipoCambioDR = IIf((Not IsDBNull(row("TipoCambioDR"))), row("TipoCambioDR"), "")
            retVal.MetodoDePagoDR = row("MetodoDePagoDR").ToString()
            retVal.NumParcialidad = IIf((Not IsDBNull(row("NumParcialidad"))), row("NumParcialidad"), "")
            retVal.ImpSaldoAnt = row("ImpSaldoAnt").ToString()
            retVal.ImpPagado = row("ImpPagado").ToString()
            retVal.ImpSaldoInsoluto = row("ImpSaldoInsoluto").ToString()
            retVal.OperacionId = CType(row("OperacionId"), Integer)
            retVal.PropinaAnt = IIf((Not IsDBNull(row("PropinaAnt"))), row("PropinaAnt"), "0")
            retVal.PropinaPagada = IIf((Not IsDBNull(row("PropinaPagada"))), row("PropinaPagada"), "0")
            retVal.PropinaInsoluto = IIf((Not IsDBNull(row("PropinaInsoluto"))), row("PropinaInsoluto"), "0")
            retVal.GranTotal = IIf((Not IsDBNull(row("GranTotal"))), row("GranTotal"), "0")
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Returns the live tax rows whose OperacionId equals the payment id, each with its retentions
    ''' and transfers.
    ''' </summary>
    Public Function GetComplementoByOperationId4(ByVal OperationId As Integer) As List(Of CLS_Impuestos)
        Dim retVal As List(Of CLS_Impuestos) = New List(Of CLS_Impuestos)
        Try
            Dim BookName As String
            Dim BoMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
            With BoMaestra
                .ConnectionString = ConnectionString
                BookName = .GetHeaderTableName(Me.m_BookName4)

            End With
            If ((Not String.IsNullOrEmpty(BookName))) Then

                Dim query As String = String.Format("select * from {0} where (num_doc > 0) and (OperacionId={1});", BookName, OperationId)
                Dim lo_result As DataTable = ExecuteDatatable(query)
                If ((Not lo_result Is Nothing)) Then
                    If (lo_result.Rows.Count > 0) Then
                        For Each row As DataRow In lo_result.Rows()
                            retVal.Add(Me.GetEntityObject4(row))
                        Next
                    End If
                End If
            End If
            Return retVal
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Maps a tax row. The totals are assigned as raw column values with no DBNull handling. The
    ''' children are looked up by this tax row's NUM_DOC, not by the payment id.
    ''' </summary>
    Private Function GetEntityObject4(row As DataRow) As CLS_Impuestos

        Dim retVal As CLS_Impuestos = Nothing
        If ((Not row Is Nothing)) Then
            retVal = New CLS_Impuestos()
            retVal.Id = CType(row("NUM_DOC"), Integer)

            retVal.TotalImpuestosRetenidos = row("TotalImpuestosRetenidos")
            retVal.TotalImpuestosTrasladados = row("TotalImpuestosTrasladados")

            retVal.Retenciones = New List(Of CLS_Retencion)()

            ' Replaces the empty list created above with the retentions whose OperacionId is this
            ' tax row's Id.
            retVal.Retenciones = Me.GetComplementoByOperationId5(retVal.Id)

            retVal.Traslados = New List(Of CLS_Traslado)()
            ' Transfers are linked to the tax row the same way.
            retVal.Traslados = Me.GetComplementoByOperationId6(retVal.Id)
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Returns the live retention rows whose OperacionId equals the tax-row id.
    ''' </summary>
    Public Function GetComplementoByOperationId5(ByVal OperationId As Integer) As List(Of CLS_Retencion)

        Dim retVal As List(Of CLS_Retencion) = New List(Of CLS_Retencion)


        Try
            Dim BookName As String
            Dim BoMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
            With BoMaestra
                .ConnectionString = ConnectionString
                BookName = .GetHeaderTableName(Me.m_BookName5)
            End With

            If (Not String.IsNullOrEmpty(BookName)) Then
                Dim query As String = String.Format("select * from {0} where (num_doc > 0) and (OperacionId={1});", BookName, OperationId)
                Dim lo_result As DataTable = ExecuteDatatable(query)
                If ((Not lo_result Is Nothing)) Then
                    If (lo_result.Rows.Count > 0) Then
                        For Each row As DataRow In lo_result.Rows()
                            retVal.Add(Me.GetEntityObject5(row))
                        Next
                    End If
                End If
            End If
            Return retVal
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Maps a retention row. Impuesto and Importe are assigned as raw values with no DBNull
    ''' default.
    ''' </summary>
    Private Function GetEntityObject5(row As DataRow) As CLS_Retencion

        Dim retVal As CLS_Retencion = Nothing
        If ((Not row Is Nothing)) Then
            retVal = New CLS_Retencion()
            retVal.Id = CType(row("NUM_DOC"), Integer)
            retVal.Impuesto = row("Impuesto")
            retVal.Importe = row("Importe")

        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Returns the live transfer rows whose OperacionId equals the tax-row id.
    ''' </summary>
    Public Function GetComplementoByOperationId6(ByVal OperationId As Integer) As List(Of CLS_Traslado)
        Dim retVal As List(Of CLS_Traslado) = New List(Of CLS_Traslado)
        Try
            Dim BookName As String
            Dim BoMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
            With BoMaestra
                .ConnectionString = ConnectionString
                BookName = .GetHeaderTableName(Me.m_BookName6)

            End With
            If ((Not String.IsNullOrEmpty(BookName))) Then
                Dim query As String = String.Format("select * from {0} where (num_doc > 0) and (OperacionId={1});", BookName, OperationId)
                Dim lo_result As DataTable = ExecuteDatatable(query)
                If ((Not lo_result Is Nothing)) Then
                    If (lo_result.Rows.Count > 0) Then
                        For Each row As DataRow In lo_result.Rows()
                            retVal.Add(Me.GetEntityObject6(row))
                        Next
                    End If
                End If

            End If
            Return retVal
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Maps a transfer row. All four values are assigned raw, so a null column reaches the property
    ''' as DBNull.
    ''' </summary>
    Private Function GetEntityObject6(row As DataRow) As CLS_Traslado

        Dim retVal As CLS_Traslado = Nothing

        If ((Not row Is Nothing)) Then
            retVal = New CLS_Traslado()
            retVal.Id = CType(row("NUM_DOC"), Integer)
            retVal.Impuesto = row("Impuesto")
            retVal.TipoFactor = row("TipoFactor")
            retVal.TasaOCuota = row("TasaOCuota")
            retVal.Importe = row("Importe")

        End If

        Return retVal
    End Function

    Public Function GetComplementoByNumDoc(ByVal NumDoc As Integer) As CLS_Pago

        Try
            ' Returns this empty payment, not Nothing, when the table does not resolve or the id
            ' does not exist.
            Dim retVal As CLS_Pago = New CLS_Pago()
            Dim BookName As String
            Dim maestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            With maestra
                .ConnectionString = ConnectionString
                BookName = .GetHeaderTableName(Me.m_BookName2)
            End With
            If ((Not String.IsNullOrEmpty(BookName))) Then
                ' No num_doc > 0 filter: passing a negated id returns the deleted payment.
                Dim query As String = String.Format("select * from {0} where (NUM_DOC={1});", BookName, NumDoc)
                Dim lo_result As DataTable = ExecuteDatatable(query)
                If ((Not lo_result Is Nothing)) Then
                    If ((lo_result.Rows.Count > 0)) Then
                        retVal = Me.GetEntityObject2(lo_result.Rows(0))
                    End If
                End If
            End If

            Return retVal
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function GetComplementoByNumDocmMulti(ByVal NumDoc As Integer) As List(Of CLS_Pago)
        ' Same lookup as GetComplementoByNumDoc, but returned as a list. It is empty when nothing
        ' matches and, because NUM_DOC is matched exactly, normally holds one entry.
        Dim retVal As List(Of CLS_Pago) = New List(Of CLS_Pago)
        Try
            Dim BookName As String
            Dim maestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            With maestra
                .ConnectionString = ConnectionString
                BookName = .GetHeaderTableName(Me.m_BookName2)

            End With
            If ((Not String.IsNullOrEmpty(BookName))) Then
                Dim query As String = String.Format("Select * From {0} Where NUM_DOC={1};", BookName, NumDoc)

                Dim lo_result As DataTable = ExecuteDatatable(query)
                If ((Not lo_result Is Nothing)) Then

                    If ((lo_result.Rows.Count > 0)) Then
                        For Each row As DataRow In lo_result.Rows
                            retVal.Add(Me.GetEntityObject2(row))
                        Next
                    End If

                End If
            End If


            Return retVal
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function Insert(ByVal RecepcionPagos As CLS_RecepcionPagosInfo) As Integer
        Try

            ' Only Version, OperacionId and OperacionBookId are written. OperacionGenericId, which
            ' GetComplementoByGenericId filters on, is not set by this method.
            Dim lo_Fields2 As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
            With RecepcionPagos

                lo_Fields2.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Version", .Version))
                lo_Fields2.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("OperacionId", .OperacionId, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Entero))
                lo_Fields2.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("OperacionBookId", .OperacionBookId, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Entero))

            End With
            ' The logical book name is passed, not a resolved table. The insert helper returns the
            ' result, which callers use as the new header id.
            Return CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(Me.m_BookName, lo_Fields2, Nothing, ConnectionString)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function Update(ByVal RecepcionPagos As CLS_RecepcionPagosInfo) As Integer
        Try

            Dim lo_Fields2 As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
            With RecepcionPagos

                ' NUM_DOC is sent both as a field and as the id argument.
                lo_Fields2.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NUM_DOC", .Id, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Entero))

                lo_Fields2.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Version", .Version))

            End With
            ' Returns the header id when the helper reports a positive count, otherwise 0.
            Return IIf(CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(Me.m_BookName, lo_Fields2, Nothing, RecepcionPagos.Id, ConnectionString) > 0, RecepcionPagos.Id, 0)
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    Public Function Insert2(ByVal Pago As CLS_Pago) As Integer
        Try

            ' Writes the payment fields and the link to its header (OperacionId). IsGenerated,
            ' ComprobanteId and ComprobanteBookId are not written here; UpdatePagoGen and
            ' UpdateComprobanteBookIdAndComprobanteId set them later.
            Dim lo_Fields3 As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
            With Pago

                ' CuentaPago is sent typed as numeric and FechaPago as a date. The other fields
                ' use the helper's default type.
                lo_Fields3.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CuentaPago", .CuentaPago, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numerico))
                lo_Fields3.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("FechaPago", .FechaPago, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Fecha))
                lo_Fields3.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("FormaDePagoP", .FormaDePagoP))
                lo_Fields3.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("MonedaP", .MonedaP))
                lo_Fields3.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TipoCambioP", .TipoCambioP))
                lo_Fields3.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Monto", .Monto))
                lo_Fields3.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NumOperacion", .NumOperacion))
                lo_Fields3.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("RfcEmisorCtaOrd", .RfcEmisorCtaOrd))
                lo_Fields3.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NomBancoOrdExt", .NomBancoOrdExt))
                lo_Fields3.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CtaOrdenante", .CtaOrdenante))
                lo_Fields3.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("RfcEmisorCtaBen", .RfcEmisorCtaBen))
                lo_Fields3.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CtaBeneficiario", .CtaBeneficiario))
                lo_Fields3.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TipoCadPago", .TipoCadPago))
                lo_Fields3.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CertPago", .CertPago))
                lo_Fields3.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CadPago", .CadPago))
                lo_Fields3.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("SelloPago", .SelloPago))
                lo_Fields3.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("OperacionId", .OperacionId, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Entero))
                lo_Fields3.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("RFC", .RFC))
                lo_Fields3.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TotalPropina", .TotalPropina))
                lo_Fields3.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("GranTotalPago", .GranTotalPago))
                lo_Fields3.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NoDeControl", .NoDeControl))

            End With
            Return CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(Me.m_BookName2, lo_Fields3, Nothing, ConnectionString)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function Update2(ByVal Pago As CLS_Pago) As Integer
        Try

            ' Rewrites the editable payment fields. OperacionId, RFC, NoDeControl and the
            ' comprobante link keep their stored values.
            Dim lo_Fields4 As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
            With Pago

                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NUM_DOC", .Id, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Entero))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CuentaPago", .CuentaPago, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numerico))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("FechaPago", .FechaPago, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Fecha))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("FormaDePagoP", .FormaDePagoP))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("MonedaP", .MonedaP))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TipoCambioP", .TipoCambioP))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Monto", .Monto))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NumOperacion", .NumOperacion))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("RfcEmisorCtaOrd", .RfcEmisorCtaOrd))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NomBancoOrdExt", .NomBancoOrdExt))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CtaOrdenante", .CtaOrdenante))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("RfcEmisorCtaBen", .RfcEmisorCtaBen))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CtaBeneficiario", .CtaBeneficiario))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TipoCadPago", .TipoCadPago))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CertPago", .CertPago))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CadPago", .CadPago))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("SelloPago", .SelloPago))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TotalPropina", .TotalPropina))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("GranTotalPago", .GranTotalPago))

            End With
            ' Like Update, returns the payment id on success and 0 otherwise.
            Return IIf(CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(Me.m_BookName2, lo_Fields4, Nothing, Pago.Id, ConnectionString) > 0, Pago.Id, 0)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function Insert3(ByVal Doc As CLS_DoctoRelacionado) As Integer
        Try

            ' The related document is attached to a payment through OperacionId, which must hold
            ' that payment's NUM_DOC for the readers to find it.
            Dim lo_Fields5 As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
            With Doc

                lo_Fields5.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("IdDocumento", .IdDocumento))
                lo_Fields5.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Serie", .Serie))
                lo_Fields5.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Folio", .Folio))
                lo_Fields5.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("MonedaDR", .MonedaDR))
                lo_Fields5.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TipoCambioDR", .TipoCambioDR))
                lo_Fields5.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("MetodoDePagoDR", .MetodoDePagoDR))
                lo_Fields5.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NumParcialidad", .NumParcialidad))
                lo_Fields5.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ImpSaldoAnt", .ImpSaldoAnt))
                lo_Fields5.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ImpPagado", .ImpPagado))
                lo_Fields5.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ImpSaldoInsoluto", .ImpSaldoInsoluto))
                lo_Fields5.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("OperacionId", .OperacionId, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Entero))
                lo_Fields5.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("PropinaAnt", .PropinaAnt))
                lo_Fields5.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("PropinaPagada", .PropinaPagada))
                lo_Fields5.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("PropinaInsoluto", .PropinaInsoluto))
                lo_Fields5.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("GranTotal", .GranTotal))

            End With
            Return CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(Me.m_BookName3, lo_Fields5, Nothing, ConnectionString)

        Catch ex As Exception
            Throw ex
        End Try
    End Function


    Public Function Update3(ByVal Doc As CLS_DoctoRelacionado) As Integer
        Try

            ' OperacionId is not rewritten, so a document cannot be moved to another payment
            ' through this method.
            Dim lo_Fields6 As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
            With Doc

                lo_Fields6.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NUM_DOC", .Id, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Entero))

                lo_Fields6.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("IdDocumento", .IdDocumento))
                lo_Fields6.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Serie", .Serie))
                lo_Fields6.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Folio", .Folio))
                lo_Fields6.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("MonedaDR", .MonedaDR))
                lo_Fields6.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TipoCambioDR", .TipoCambioDR))
                lo_Fields6.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("MetodoDePagoDR", .MetodoDePagoDR))
                lo_Fields6.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NumParcialidad", .NumParcialidad))
                lo_Fields6.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ImpSaldoAnt", .ImpSaldoAnt))
                lo_Fields6.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ImpPagado", .ImpPagado))
                lo_Fields6.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ImpSaldoInsoluto", .ImpSaldoInsoluto))
                lo_Fields6.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("PropinaAnt", .PropinaAnt))
                lo_Fields6.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("PropinaPagada", .PropinaPagada))
                lo_Fields6.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("PropinaInsoluto", .PropinaInsoluto))
                lo_Fields6.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("GranTotal", .GranTotal))


            End With
            ' Unlike Update2, this returns the helper's result itself rather than the document id.
            Return CInt(CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(Me.m_BookName3, lo_Fields6, Nothing, Doc.Id, ConnectionString))
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function Insert4(ByVal Impuestos As CLS_Impuestos) As Integer
        Try

            ' OperacionId must be the payment NUM_DOC. The NUM_DOC returned here becomes the
            ' parent key for Insert5 and Insert6.
            Dim lo_Fields7 As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
            With Impuestos

                lo_Fields7.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TotalImpuestosRetenidos", .TotalImpuestosRetenidos))
                lo_Fields7.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TotalImpuestosTrasladados", .TotalImpuestosTrasladados))
                lo_Fields7.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("OperacionId", .OperacionId, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Entero))

            End With
            Return CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(Me.m_BookName4, lo_Fields7, Nothing, ConnectionString)

        Catch ex As Exception
            Throw ex
        End Try
    End Function


    Public Function Update4(ByVal Impuestos As CLS_Impuestos) As Integer
        Try

            Dim lo_Fields8 As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
            With Impuestos

                lo_Fields8.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NUM_DOC", .Id, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Entero))

                lo_Fields8.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TotalImpuestosRetenidos", .TotalImpuestosRetenidos))
                lo_Fields8.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TotalImpuestosTrasladados", .TotalImpuestosTrasladados))

            End With
            ' Returns the helper's result as is.
            Return CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(Me.m_BookName4, lo_Fields8, Nothing, Impuestos.Id, ConnectionString)
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    Public Function Insert5(ByVal Retencion As CLS_Retencion) As Integer
        Try

            ' OperacionId must be the NUM_DOC of a tax row from Insert4, not a payment id.
            Dim lo_Fields9 As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
            With Retencion

                lo_Fields9.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Impuesto", .Impuesto))
                lo_Fields9.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Importe", .Importe))
                lo_Fields9.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("OperacionId", .OperacionId, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Entero))

            End With
            Return CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(Me.m_BookName5, lo_Fields9, Nothing, ConnectionString)

        Catch ex As Exception
            Throw ex
        End Try
    End Function


    Public Function Update5(ByVal Retencion As CLS_Retencion) As Integer
        Try

            Dim lo_Fields10 As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
            With Retencion

                lo_Fields10.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NUM_DOC", .Id, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Entero))

                lo_Fields10.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Impuesto", .Impuesto))
                lo_Fields10.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Importe", .Importe))


            End With
            ' Only Impuesto and Importe change. The retention stays under its tax row.
            Return CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(Me.m_BookName5, lo_Fields10, Nothing, Retencion.Id, ConnectionString)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function Insert6(ByVal Traslado As CLS_Traslado) As Integer
        Try

            ' OperacionId must be the NUM_DOC of a tax row, as for retentions.
            Dim lo_Fields11 As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
            With Traslado

                lo_Fields11.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Impuesto", .Impuesto))
                lo_Fields11.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TipoFactor", .TipoFactor))
                lo_Fields11.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TasaOCuota", .TasaOCuota))
                lo_Fields11.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Importe", .Importe))
                lo_Fields11.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("OperacionId", .OperacionId, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Entero))

            End With
            Return CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(Me.m_BookName6, lo_Fields11, Nothing, ConnectionString)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function Update6(ByVal Traslado As CLS_Traslado) As Integer
        Try

            Dim lo_Fields12 As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
            With Traslado

                lo_Fields12.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NUM_DOC", .Id, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Entero))

                lo_Fields12.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Impuesto", .Impuesto))
                lo_Fields12.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TipoFactor", .TipoFactor))
                lo_Fields12.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TasaOCuota", .TasaOCuota))
                lo_Fields12.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Importe", .Importe))

            End With
            ' Returns the helper's result as is.
            Return CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(Me.m_BookName6, lo_Fields12, Nothing, Traslado.Id, ConnectionString)
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    'Funcion que actualiza  cambios en registro pago para i/u
    Public Function UpdatePago(ByVal PagoId As Integer, ByVal Pago As CLS_Pago) As Integer
        ' Partial update of the exchange-rate, operation-number, bank and payment-chain fields.
        ' The row is picked by PagoId, and Pago.Id is ignored. Returns PagoId on success, else 0.
        Try
            Dim lo_Fields4 As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
            With Pago
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TipoCambioP", .TipoCambioP))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NumOperacion", .NumOperacion))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("RfcEmisorCtaOrd", .RfcEmisorCtaOrd))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NomBancoOrdExt", .NomBancoOrdExt))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CtaOrdenante", .CtaOrdenante))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("RfcEmisorCtaBen", .RfcEmisorCtaBen))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CtaBeneficiario", .CtaBeneficiario))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TipoCadPago", .TipoCadPago))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CertPago", .CertPago))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CadPago", .CadPago))
                lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("SelloPago", .SelloPago))
            End With
            Return IIf(CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(Me.m_BookName2, lo_Fields4, Nothing, PagoId, ConnectionString) > 0, PagoId, 0)
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    'funcion que actualiza parcialidad en pagos y encabezado para i/u 23/08/2017
    Public Function UpdateParcialidadDoc(DocId As Integer, Doc As CLS_DoctoRelacionado) As Integer
        ' Updates only TipoCambioDR and NumParcialidad of the related document DocId. Returns the
        ' helper's result as is.
        Try
            Dim lo_Fields5 As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)
            With Doc
                lo_Fields5.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("TipoCambioDR", .TipoCambioDR))
                lo_Fields5.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("NumParcialidad", .NumParcialidad))
            End With
            Return CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(Me.m_BookName3, lo_Fields5, Nothing, DocId, ConnectionString)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function UpdatePagoCuenta(ByVal PagoId As Integer, ByVal CuentaPago As String) As Integer
        ' Writes only CuentaPago. Here it is sent with the default field type, whereas Insert2 and
        ' Update2 send it as numeric.
        Try

            Dim lo_Fields4 As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)

            lo_Fields4.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("CuentaPago", CuentaPago))

            Dim cant As Integer = CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(Me.m_BookName2, lo_Fields4, Nothing, PagoId, ConnectionString)

            ' A zero or negative result becomes 0.
            Return CInt(IIf(cant > 0, cant, 0))

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    'Funcion que actualiza campos de pagos para i/u 29-08-2017
    Public Function UpdatePagoGen(ByVal PagoId As Integer, ByVal ComprobanteId As Integer, ByVal ComprobanteBookId As Integer, ByVal OperacionId As Integer) As Integer
        ' Links a payment to its generated comprobante and marks it generated. IsGenerated is
        ' forced to 1, which is what GetComplementoByNumOperacion2 and GetComplementoByRFC filter
        ' on.
        Try

            Dim lo_Fields15 As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)

            lo_Fields15.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("OperacionId", OperacionId, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Entero))
            lo_Fields15.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("IsGenerated", 1))
            lo_Fields15.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ComprobanteId", ComprobanteId))
            lo_Fields15.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ComprobanteBookId", ComprobanteBookId))

            Dim cant As Integer = CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(Me.m_BookName2, lo_Fields15, Nothing, PagoId, ConnectionString)

            ' Returns the updated-row count, or 0 when the helper reports none.
            Return CInt(IIf(cant > 0, cant, 0))

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function UpdatePagoGen(ByVal Pago As CLS_Pago, ByVal ComprobanteId As Integer, ByVal ComprobanteBookId As Integer, ByVal OperacionId As Integer) As Integer
        ' Overload that takes IsGenerated from the payment instead of forcing 1 and also rewrites
        ' Monto. The row is chosen by Pago.Id.
        Try

            Dim lo_Fields15 As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)

            lo_Fields15.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("OperacionId", OperacionId, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Entero))

            lo_Fields15.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("IsGenerated", Pago.IsGenerated))
            lo_Fields15.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ComprobanteId", ComprobanteId))
            lo_Fields15.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("ComprobanteBookId", ComprobanteBookId))
            lo_Fields15.Add(New CoreFoundation.Common.DataLayer.CLS_FieldValues("Monto", Pago.Monto))

            Dim cant As Integer = CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(Me.m_BookName2, lo_Fields15, Nothing, Pago.Id, ConnectionString)

            Return CInt(IIf(cant > 0, cant, 0))

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function VerificaPago(ByRef NoDeControl As String, Optional ConnString As String = "") As Boolean
        Try
            ' True means the control number is still free. It becomes False when a row already
            ' exists that was processed without error for the same NoDeControl.
            Dim valido As Boolean

            valido = True
            ' This table name is used literally, not resolved through CLS_MAESTRA. The query runs
            ' on the ConnString argument rather than on the instance's ConnectionString, and that
            ' argument defaults to "".
            Dim BookName As String = "PagoEncabezado"
            Dim lo_Result As DataTable = CoreFoundation.Common.DataLayer.DataAccess.SQL.SQLDisconectedSchema.ExecuteDatatable(String.Format("Select * From {0} Where FacturakProcesado = 1 And FacturakError = 0 And NoDeControl = '{1}'", BookName, Replace(NoDeControl, "'", "''")), ConnString)

            If lo_Result IsNot Nothing AndAlso lo_Result.Rows.Count > 0 Then
                valido = False
            End If

            Return valido

        Catch ex As Exception
            Throw ex
        End Try
    End Function


    Public Function VerificaCtaContable(ByRef CuentaPagoDefault As String) As String

        ' Returns the CuentaContable mapped to the given key in the RecepcionPagosCuenta book, or
        ' "" when the book does not resolve, the key has no row or the column is null. The ByRef
        ' argument is not modified.
        Dim CtaContable As String = ""
        Try

            Dim BookName As String
            Dim BoMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
            With BoMaestra
                .ConnectionString = ConnectionString
                BookName = .GetHeaderTableName("RecepcionPagosCuenta")
            End With

            If (Not String.IsNullOrEmpty(BookName)) Then
                Dim query As String = String.Format("Select CuentaContable From {0} Where Clave = '{1}'", BookName, Replace(CuentaPagoDefault, "'", "''"))
                Dim lo_result As DataTable = ExecuteDatatable(query)
                If ((Not lo_result Is Nothing)) Then
                    If (lo_result.Rows.Count > 0) Then
                        CtaContable = IIf(IsDBNull(lo_result.Rows(0)("CuentaContable")), "", lo_result.Rows(0)("CuentaContable"))
                    End If
                End If
            End If
            Return CtaContable

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    Public Function GetComprobantesByUUIDs(UUIDs As String) As DataTable
        Dim retVal As DataTable

        Dim maestra As CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA

        Try
            maestra = New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
            maestra.ConnectionString = ConnectionString

            Dim parameters As Hashtable = New Hashtable()

            ' A UUID list made of just two single quotes is replaced by a string of six single
            ' quotes before being passed to the procedure.
            If UUIDs = "''" Then UUIDs = "''''''"

            parameters.Add("@UUID", UUIDs)

            Dim query As String = "exec usp_RPT_VALIDANET_PAGOSRECIBIDAS @UUID"

            ' The list is bound as the @UUID parameter of the stored procedure rather than spliced
            ' into the SQL text.
            retVal = ExecuteDatatable(query, New String() {"@UUID"}, New Object() {UUIDs})

        Catch ex As Exception
            Throw ex
        End Try

        Return retVal
    End Function


    'query que devuelve los comprobantes relacionados con sus pagos para exportar
    Public Function QueryRepPagosRecibidos() As String
        ' Builds and returns T-SQL text without running it. The script reads @UUID without
        ' declaring it, so whoever runs it must supply @UUID as a comma-separated list of quoted
        ' UUIDs.
        Dim Comprobantes As String = Nothing
        Try
            Comprobantes = String.Empty

            Dim sb As New System.Text.StringBuilder
            Dim maestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
            With maestra
                .ConnectionString = ConnectionString
            End With

            ' Three table names are resolved once and spliced into the script. If one resolves
            ' empty, the script contains an empty table reference.
            Dim BookNamePago As String = maestra.GetHeaderTableName(m_BookName2)
            Dim BookNameDocRel As String = maestra.GetHeaderTableName(m_BookName3)
            Dim ViewRFCCuenta As String = maestra.GetHeaderTableName("eFact_SRECPAG09")

            sb.AppendLine("Declare @QUERY NVARCHAR(MAX)")
            sb.AppendLine("Declare @IDDOCUMENTO NVARCHAR(50)")
            sb.AppendLine("Declare @UUID_P NVARCHAR(50)")
            sb.AppendLine("Declare @FECHAPAGO DATETIME")
            sb.AppendLine("Declare @IMPPAGADO FLOAT")
            sb.AppendLine("Declare @FOLIOSERIES NVARCHAR(50)")
            sb.AppendLine("Declare @FOLIONUMBER NVARCHAR(50)")
            sb.AppendLine("Declare @ISCANCELLED BIT")
            ' @FECHAPAGO is set from '', which SQL Server converts to its base datetime. It is
            ' replaced on each cursor fetch.
            sb.AppendLine("Set @QUERY =''")
            sb.AppendLine("Set @IDDOCUMENTO =''")
            sb.AppendLine("Set @UUID_P =''")
            sb.AppendLine("Set @FECHAPAGO =''")
            sb.AppendLine("Set @IMPPAGADO =0")
            sb.AppendLine("Set @FOLIOSERIES =''")
            sb.AppendLine("Set @FOLIONUMBER =''")
            sb.AppendLine("Set @ISCANCELLED =0")
            ' #TEMP holds the comprobante headers, #CONCENTRADO the final rows, and #DOCREL the
            ' payment/related-document pairs for the requested UUIDs.
            sb.AppendLine("CREATE TABLE #TEMP (BOOKID INT, NUM_DOC INT, UUID NVARCHAR(50), INVOICEDATE DATETIME, FOLIOSERIES NVARCHAR(100), FOLIONUMBER NVARCHAR(100), ISCANCELLED BIT)")
            sb.AppendLine("CREATE TABLE #CONCENTRADO (UUID NVARCHAR(50),PUUID NVARCHAR(50),PFECHA DATETIME, PIMPORTE FLOAT,FOLIOSERIES NVARCHAR(50),FOLIONUMBER NVARCHAR(50),ISCANCELLED BIT,PBOOKID INT,PID INT)")
            sb.AppendLine("CREATE TABLE  #DOCREL (IdDocumento NVARCHAR(100),FHA_ALTA DATETIME, ComprobanteId INT, ComprobanteBookId INT,ImpPagado FLOAT,FechaPago  DATETIME)")

            ' Dynamic SQL is needed because @UUID is spliced into an IN list. Null comprobante
            ' keys become 0 so they can be compared as integers.
            sb.AppendLine("Set @QUERY='INSERT INTO #DOCREL SELECT B.IDDOCUMENTO,A.FHA_ALTA, ISNULL(A.COMPROBANTEID, 0) AS COMPROBANTEID, ")

            sb.AppendLine("ISNULL(A.COMPROBANTEBOOKID, 0) AS COMPROBANTEBOOKID, CAST(B.IMPPAGADO AS FLOAT) AS IMPPAGADO,A.FECHAPAGO ")

            ' '+@UUID+' splices the caller's list into the statement text. A list like 'A','B'
            ' yields IN ('A','B'). Negated payments are excluded.
            sb.AppendLine(String.Format("FROM {0} A LEFT JOIN {1} B On A.NUM_DOC = B.OPERACIONID WHERE B.IDDOCUMENTO In ('+@UUID+') AND A.NUM_DOC > 0'", BookNamePago, BookNameDocRel))
            sb.AppendLine("EXECUTE SP_EXECUTESQL @QUERY")
            ' With no related documents for the UUIDs, both cursors are skipped and the final
            ' SELECT returns an empty #CONCENTRADO.
            sb.AppendLine("IF ((SELECT COUNT(*) FROM #DOCREL)>0) BEGIN ")
            sb.AppendLine("Declare @COMPROBANTEBOOKID INT")
            sb.AppendLine("Declare @COMPROBANTEID INT")
            sb.AppendLine("set @COMPROBANTEBOOKID=0")
            sb.AppendLine("Set @COMPROBANTEID =0")
            sb.AppendLine("/*CURSOR PARA OBTENER PAGOS*/")
            ' First cursor: one pass per distinct comprobante book, because each book lives in its
            ' own DBENC<id> table.
            sb.AppendLine("Declare #COMP_BOOKID CURSOR LOCAL")
            sb.AppendLine(vbTab & "For SELECT DISTINCT COMPROBANTEBOOKID FROM #DOCREL")
            sb.AppendLine(vbTab & "OPEN #COMP_BOOKID")
            sb.AppendLine(vbTab & "FETCH #COMP_BOOKID INTO @COMPROBANTEBOOKID")
            sb.AppendLine(vbTab & "While @@FETCH_STATUS=0")
            sb.AppendLine(vbTab & "BEGIN")
            sb.AppendLine(vbTab & vbTab & "IF ((SELECT COUNT(*) FROM #DOCREL WHERE COMPROBANTEBOOKID=@COMPROBANTEBOOKID)>0) BEGIN ")
            ' The book id is embedded both as a literal BOOKID column and in the table name, so
            ' #TEMP rows keep track of which book they came from.
            sb.AppendLine(vbTab & vbTab & vbTab & "SET @QUERY='INSERT INTO #TEMP SELECT '+ CAST(@COMPROBANTEBOOKID AS NVARCHAR(50))+' AS BOOKID, C.NUM_DOC, C.UUID, C.INVOICEDATE, C.FOLIOSERIES, C.FOLIONUMBER, C.ISCANCELLED ")

            ' Only comprobantes referenced by #DOCREL for this book are copied. The left join to
            ' the resolved view adds no columns to the insert.
            sb.AppendLine(String.Format(vbTab & vbTab & "FROM DBENC'+CAST(@COMPROBANTEBOOKID AS NVARCHAR(50))+' C LEFT OUTER JOIN {0} OP ON C.FOLIONUMBER = OP.FOLIONUMBER AND C.FOLIOSERIES= OP.FOLIOSERIE WHERE C.NUM_DOC IN (SELECT COMPROBANTEID FROM #DOCREL WHERE COMPROBANTEBOOKID='+CAST(@COMPROBANTEBOOKID AS NVARCHAR(50))+')'", ViewRFCCuenta))

            sb.AppendLine(vbTab & vbTab & "    EXECUTE SP_EXECUTESQL @QUERY")
            sb.AppendLine(vbTab & vbTab & "END")
            sb.AppendLine(vbTab & "FETCH #COMP_BOOKID INTO @COMPROBANTEBOOKID")
            sb.AppendLine(vbTab & "END")
            sb.AppendLine(vbTab & "CLOSE #COMP_BOOKID")
            sb.AppendLine(vbTab & "DEALLOCATE #COMP_BOOKID")
            sb.AppendLine(vbTab & "/*CURSOR PARA  RELACIONAR PAGOS CON FACTURAS*/")
            ' Second cursor: pairs each related-document row with its comprobante in #TEMP.
            sb.AppendLine("DECLARE #COMP_REL CURSOR LOCAL")
            sb.AppendLine(vbTab & vbTab & "FOR SELECT COMPROBANTEBOOKID,COMPROBANTEID,IDDOCUMENTO,ISNULL(IMPPAGADO,0),FECHAPAGO FROM #DOCREL")
            sb.AppendLine("OPEN #COMP_REL")
            sb.AppendLine("FETCH #COMP_REL INTO @COMPROBANTEBOOKID,@COMPROBANTEID,@IDDOCUMENTO,@IMPPAGADO,@FECHAPAGO")
            sb.AppendLine("WHILE @@FETCH_STATUS=0")
            sb.AppendLine("BEGIN")
            ' Related documents whose comprobante is not in #TEMP (for example book 0 or a missing
            ' row) produce no output row.
            sb.AppendLine(vbTab & "IF ((SELECT COUNT(*) FROM #TEMP WHERE BOOKID=@COMPROBANTEBOOKID And NUM_DOC=@COMPROBANTEID)>0) BEGIN ")
            ' Assigning from a SELECT leaves the variables holding values from one of the matching
            ' rows when several match. Nulls become '' or 0.
            sb.AppendLine(vbTab & vbTab & "SELECT @UUID_P=ISNULL(UUID,''),@FOLIOSERIES=ISNULL(FOLIOSERIES,''),@FOLIONUMBER=ISNULL(FOLIONUMBER,''),@ISCANCELLED=ISNULL(ISCANCELLED,0) FROM #TEMP WHERE BOOKID=@COMPROBANTEBOOKID AND NUM_DOC=@COMPROBANTEID" & vbTab)
            sb.AppendLine(vbTab & vbTab & "INSERT INTO #CONCENTRADO (UUID,PUUID ,PFECHA, PIMPORTE ,FOLIOSERIES ,FOLIONUMBER,ISCANCELLED ,PBOOKID ,PID )")
            sb.AppendLine(vbTab & vbTab & "VALUES (@IDDOCUMENTO,@UUID_P,@FECHAPAGO,@IMPPAGADO,@FOLIOSERIES,@FOLIONUMBER,@ISCANCELLED,@COMPROBANTEBOOKID,@COMPROBANTEID)")
            sb.AppendLine(" END")
            sb.AppendLine(" FETCH #COMP_REL INTO @COMPROBANTEBOOKID,@COMPROBANTEID,@IDDOCUMENTO,@IMPPAGADO,@FECHAPAGO")
            sb.AppendLine("END")
            sb.AppendLine("CLOSE #COMP_REL")
            sb.AppendLine("DEALLOCATE #COMP_REL")
            sb.AppendLine("END")
            ' The result set is selected before the temporary tables are dropped, so the caller
            ' still receives it.
            sb.AppendLine("SELECT * FROM  #CONCENTRADO")
            sb.AppendLine("DROP TABLE #DOCREL")
            sb.AppendLine("DROP TABLE #TEMP")
            sb.AppendLine("DROP TABLE #CONCENTRADO")

            Comprobantes = sb.ToString()

        Catch ex As Exception
            Throw ex
        End Try
        Return Comprobantes
    End Function

    Public Function GetComprobantesPagoByFechas(FHAINI As Date, FHAFIN As Date) As DataTable
        ' Returns the comprobantes of type PAGOS held in every book that has at least one payment
        ' dated within the range.
        Dim retVal As DataTable

        Dim maestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
        Try
            With maestra
                .ConnectionString = ConnectionString
            End With
            Dim BookNamePago As String = maestra.GetHeaderTableName(BookName2)
            Dim BookNameFolio As String = maestra.GetHeaderTableName("efact_Folios")

            Dim sb As New Text.StringBuilder
            sb.AppendLine("DECLARE @OPERTYPE NVARCHAR(50)")
            sb.AppendLine("DECLARE @BOOKOPERTYPE NVARCHAR(50)")
            sb.AppendLine("DECLARE @queryOT NVARCHAR(1000)")
            sb.AppendLine("DECLARE @BookIdPago INT")
            sb.AppendLine("DECLARE @QUERY NVARCHAR(MAX)")
            sb.AppendLine("DECLARE @BookIdRec int")

            sb.AppendLine("CREATE TABLE #PAGO (NUM_DOC INT,FolioSeries NVARCHAR(50),FolioNumber NVARCHAR(50),CertificateSerialNumber NVARCHAR(200),InvoiceDate DATETIME,FechaTimbrado DATETIME ,OperationBookId INT,OperationId INT ,ReceptorRFC NVARCHAR(50),ReceptorName NVARCHAR(4000),UUID NVARCHAR(100), Valido BIT,BookId int)")

            ' Looks up the block keys of the operation-type book and of the received-CFD book. The
            ' received-CFD book is excluded from the cursor below.
            sb.AppendLine("SELECT @BOOKOPERTYPE = CVE_BLOQ FROM DBCONF_BLOQ WHERE DES_BLOQ = 'eFact_OperType'")
            sb.AppendLine("SELECT @BookIdRec = CVE_BLOQ FROM DBCONF_BLOQ WHERE DES_BLOQ = 'eFact_ReceivedCFD'")
            ' The operation-type table is built as dbENC plus its block key, and the PAGOS type id
            ' is read from the resolved folio table through an output parameter.
            sb.AppendLine(String.Format("SET @queryOT = 'SELECT @OPERTYPEOUT = operationType FROM {0} where operationType = (Select NUM_DOC from dbENC' + @BOOKOPERTYPE + ' WHERE TypeDescription = ''PAGOS'')' ", BookNameFolio))

            sb.AppendLine("EXECUTE SP_EXECUTESQL @queryOT,N'@OPERTYPEOUT nvarchar(50) output',@OPERTYPEOUT = @OPERTYPE output")

            sb.AppendLine("SET @BookIdPago=0")

            sb.AppendLine("DECLARE #SeriesPagos CURSOR LOCAL  ")
            ' dateadd(dd, datediff(dd, 0, x), 0) truncates to midnight on both sides, so the range
            ' is inclusive by whole days. A payment at 23:59 on FHAFIN still qualifies. Dates are
            ' written as yyyy-MM-dd text.
            sb.AppendLine(String.Format("FOR SELECT distinct COMPROBANTEBOOKID FROM {0} WHERE ComprobanteBookId <> @BookIdRec and dateadd(dd, datediff(dd, 0, FechaPago), 0) BETWEEN dateadd(dd, datediff(dd, 0,'{1}'), 0) and dateadd(dd, datediff(dd, 0, '{2}'), 0) AND COMPROBANTEID IS NOT NULL AND COMPROBANTEBOOKID IS NOT NULL", BookNamePago, FHAINI.ToString("yyyy-MM-dd"), FHAFIN.ToString("yyyy-MM-dd")))
            sb.AppendLine("OPEN #SeriesPagos ")
            sb.AppendLine("FETCH #SeriesPagos INTO @BookIdPago")

            sb.AppendLine("WHILE @@FETCH_STATUS=0  ")
            sb.AppendLine("BEGIN")

            ' The date range only selects which books are scanned. Inside each book, every live,
            ' non-cancelled PAGOS comprobante with a non-empty UUID is copied, with FHA_ALTA as
            ' InvoiceDate, Valido set to 1 and the book id appended. With the default
            ' null-concatenation setting, a NULL @OPERTYPE makes @QUERY NULL, and nothing is
            ' inserted.
            sb.AppendLine("     SET @QUERY=N'INSERT INTO #PAGO SELECT NUM_DOC,FolioSeries,FolioNumber,CertificateSerialNumber,FHA_ALTA,FechaTimbrado,OperationBookId,OperationId,ReceptorRFC, ReceptorName,UUID,cast((1)as bit) as Valido, '+ CAST(@BookIdPago AS NVARCHAR(10)) +'  FROM DBENC'+ CAST(@BookIdPago AS NVARCHAR(10)) + ' WHERE  OperationType='+ @OPERTYPE + ' and num_doc>0 and IsCancelled =0 and isnull(UUID,'''')<>''''' ")
            sb.AppendLine("     EXECUTE SP_EXECUTESQL @QUERY")

            sb.AppendLine("     FETCH #SeriesPagos INTO @BookIdPago")
            sb.AppendLine("END")
            sb.AppendLine("CLOSE #SeriesPagos")
            sb.AppendLine("DEALLOCATE #SeriesPagos  ")


            sb.AppendLine("SELECT * from #PAGO")
            sb.AppendLine("DROP TABLE #PAGO")

            ' The whole script runs as one batch, and the returned table is the final SELECT from
            ' #PAGO.
            retVal = Me.ExecuteDatatable(sb.ToString)

        Catch ex As Exception
            Throw ex
        End Try

        Return retVal
    End Function

    Public Function GetComplementoByNumDocP(ByVal NumDoc As Integer, ByVal BookId As Integer) As Integer
        Try
            ' Returns the NUM_DOC of one live payment linked to comprobante NumDoc in book BookId,
            ' or 0 when there is none. top 1 without ORDER BY does not fix which payment is
            ' returned when several match.
            Dim docInt As Integer = 0

            Dim BookName As String
            Dim maestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            With maestra
                .ConnectionString = ConnectionString
                BookName = .GetHeaderTableName(Me.m_BookName2)
            End With
            If ((Not String.IsNullOrEmpty(BookName))) Then
                Dim query As String = String.Format("select top 1 * from {0} where ComprobanteId= {1} and ComprobanteBookId={2} and (NUM_DOC>0);", BookName, NumDoc, BookId)
                Dim lo_result As DataTable = ExecuteDatatable(query)
                If ((Not lo_result Is Nothing)) Then
                    If ((lo_result.Rows.Count > 0)) Then
                        docInt = lo_result.Rows(0)("Num_doc")
                    End If
                End If
            End If

            Return docInt
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function GetComplementoByNumDocmMulti(ByVal NumDoc As Integer, ByVal BookId As Integer) As List(Of CLS_Pago)
        ' Unlike the overload above, this one matches by comprobante book and id. It has no
        ' num_doc > 0 filter, so negated payments are included.
        Dim retVal As List(Of CLS_Pago) = New List(Of CLS_Pago)
        Try
            Dim BookName As String
            Dim maestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            With maestra
                .ConnectionString = ConnectionString
                BookName = .GetHeaderTableName(Me.m_BookName2)

            End With
            If ((Not String.IsNullOrEmpty(BookName))) Then
                Dim query As String = String.Format("select * from {0} where ComprobanteBookId={1} and ComprobanteId = {2};", BookName, BookId, NumDoc)
                Dim lo_result As DataTable = ExecuteDatatable(query)
                If ((Not lo_result Is Nothing)) Then

                    If ((lo_result.Rows.Count > 0)) Then
                        For Each row As DataRow In lo_result.Rows
                            retVal.Add(Me.GetEntityObject2(row))
                        Next
                    End If

                End If
            End If


            Return retVal
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function GetStoredProcedurePagAntGuardata(ByVal Anio As String, ByVal Mes As String, RFCEMISOR As String) As DataTable
        'RFCEMISOR distingue pagos recibidos (RFC completo) de pagos emitidos (11 digitos)

        Try
            ' Length decides the report. More than 10 characters selects the received-payments
            ' script, otherwise the emitted-payments script. For example, a 12-character RFC
            ' exports received payments. A Nothing RFCEMISOR throws before any message appears.
            If (RFCEMISOR.Length > 10) Then
                ' A modal message box is shown before the export runs, so the call blocks until it
                ' is dismissed.
                Windows.Forms.MessageBox.Show("Exportando pagos Recibidos")
                Dim Script As String = My.Resources.SP_RPT_PAGOSRECIBIDOSEXCEL_ZALREVIK.ToString

                Dim maestra2 As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
                With maestra2
                    .ConnectionString = ConnectionString
                End With

                ' @AN_ACT and @MES are replaced as plain text, so Anio and Mes are pasted into the
                ' script as given. The replacement also hits any longer token that begins with
                ' those names.
                Return PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(Script.Replace("@AN_ACT", Anio).Replace("@MES", Mes), ConnectionString)
            Else
                Windows.Forms.MessageBox.Show("Exportando pagos Emitidos")
                Return PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(My.Resources.SP_RPT_PAGOSEMITIDOSEXCEL_ZALREVIK.ToString.Replace("@AN_ACT", Anio).Replace("@MES", Mes), ConnectionString)
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    'Funcion para obtener lista de prepagos a emitir. 
    Public Function GetPrepagosXEmitir() As DataTable
        ' Returns the prepayments still to be issued, or Nothing rather than an empty table when
        ' none are found.
        Try

            Dim maestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            With maestra
                .ConnectionString = ConnectionString
            End With
            Dim BookNamePago As String = maestra.GetHeaderTableName(BookName2)
            Dim BookNameFolio As String = maestra.GetHeaderTableName("efact_Folios")

            Dim Comprobantes As String = String.Empty
            Comprobantes += "DECLARE @BOOKNAME AS NVARCHAR(50)" & vbCrLf
            Comprobantes += "DECLARE @OPERTYPE NVARCHAR(50)" & vbCrLf
            Comprobantes += "DECLARE @queryOT NVARCHAR(2000)" & vbCrLf
            Comprobantes += "DECLARE @BookIdPago INT" & vbCrLf
            Comprobantes += "DECLARE @Seriepago nvarchar(20)" & vbCrLf
            Comprobantes += "DECLARE @QUERY AS NVARCHAR(MAX)" & vbCrLf
            Comprobantes += "SET @BookIdPago=0" & vbCrLf
            Comprobantes += "Set @Seriepago=''" & vbCrLf
            Comprobantes += "SET @QUERY=''" & vbCrLf

            Comprobantes += "CREATE TABLE #PREPAGOS(Num_Doc INT,FolioSeries NVARCHAR(50), Fecha DATETIME,RFC NVARCHAR(50),RazonSocial NVARCHAR(1000),CuentaPago NVARCHAR(50),FormaDePagoP NVARCHAR(10),MonedaP NVARCHAR(10),TipoDeCambioP FLOAT,Monto FLOAT,NoControl nvarchar(50))" & vbCrLf
            ' Here the operation-type table name comes from dbMaestra.tab_enc of the active
            ' eFact_OperType block.
            Comprobantes += "SELECT @BOOKNAME=tab_enc FROM dbMaestra m inner join dbconf_bloq b ON m.cve_bloq = b.cve_bloq WHERE b.estatus = 'A' and b.des_bloq = 'eFact_OperType'" & vbCrLf

            ' The PAGOS operation-type id is read from the resolved folio table into @OPERTYPE
            ' through an output parameter.
            Comprobantes += String.Format("SET @queryOT = 'SELECT @OPERTYPEOUT = operationType FROM {0} where operationType = (Select NUM_DOC from ' + @BOOKNAME + ' WHERE TypeDescription = ''PAGOS'')' ", BookNameFolio) & vbCrLf

            Comprobantes += "EXECUTE SP_EXECUTESQL @queryOT,N'@OPERTYPEOUT nvarchar(50) output',@OPERTYPEOUT = @OPERTYPE output" & vbCrLf

            Comprobantes += "DECLARE #SeriesPagos CURSOR LOCAL " & vbCrLf
            ' One cursor pass per active, live folio series of the PAGOS type. @Seriepago is
            ' fetched but not used in the insert.
            Comprobantes += String.Format("FOR SELECT  F.BookId,F.Series FROM {0} F   where F.active=1 and F.num_doc>0 and F.operationType=@OPERTYPE", BookNameFolio) & vbCrLf
            Comprobantes += "OPEN #SeriesPagos " & vbCrLf
            Comprobantes += "FETCH #SeriesPagos INTO @BookIdPago,@Seriepago" & vbCrLf
            Comprobantes += "WHILE @@FETCH_STATUS=0" & vbCrLf
            Comprobantes += "BEGIN  " & vbCrLf

            ' Each comprobante in DBENC<BookId> is left-joined to its payment by book key and
            ' number. When no payment is linked, the payment columns are null, and a null
            ' TipoCambioP becomes 1.
            Comprobantes += String.Format("    SET @QUERY = N'INSERT INTO #PREPAGOS SELECT P.NUM_DOC,P.FolioSerie,P.InvoiceDate,P.RFC,P.RazonSocial,PP.CuentaPago,PP.FormaDePagoP,PP.MonedaP,ISNULL(PP.TipoCambioP,1),PP.Monto,P.NoControl from DBENC'+CAST(@BookIdPago AS NVARCHAR(10)) +' P left outer join {0} PP on PP.ComprobanteBookId=P.CVE_BLOQ and PP.ComprobanteId= P.NUM_DOC", BookNamePago) & vbCrLf

            ' Only comprobantes not yet generated (IsGenerated = 0) and still live are listed.
            Comprobantes += "                 WHERE P.IsGenerated=0 AND P.num_doc>0' " & vbCrLf
            Comprobantes += "    EXECUTE SP_EXECUTESQL @QUERY" & vbCrLf
            Comprobantes += "    FETCH #SeriesPagos INTO @BookIdPago,@Seriepago " & vbCrLf
            Comprobantes += "END" & vbCrLf
            Comprobantes += "CLOSE #SeriesPagos " & vbCrLf
            Comprobantes += "DEALLOCATE #SeriesPagos" & vbCrLf
            Comprobantes += "SELECT * from #PREPAGOS" & vbCrLf
            Comprobantes += "DROP TABLE #PREPAGOS " & vbCrLf


            Dim lo_result As DataTable = ExecuteDatatable(Comprobantes.ToString)
            If lo_result IsNot Nothing AndAlso lo_result.Rows.Count > 0 Then
                Return lo_result
            End If

            Return Nothing

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    'Funcion para eliminar prepagos y pagos asociados a la factura
    Public Function DeletePagosPagoPrepago(ByVal BookId As Integer, ByVal OperacionId As Integer) As Integer
        ' Deletes logically every live payment linked to comprobante OperacionId in book BookId,
        ' then their related documents. Returns 1 when any payment was found and 0 otherwise.
        Try
            Dim BookNamePago As String
            Dim BoMaestra1 As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            With BoMaestra1
                .ConnectionString = ConnectionString
                BookNamePago = .GetHeaderTableName(m_BookName2)
            End With

            Dim ListPagosPago As String = String.Empty
            If Not String.IsNullOrEmpty(BookNamePago) Then
                ' The ids are collected before the update, because after negation num_doc > 0 no
                ' longer finds them.
                Dim query As String = String.Format("Select num_doc From {0} where ComprobanteBookId={1} and ComprobanteId={2} and num_doc>0", BookNamePago, BookId, OperacionId)
                Dim lo_result As DataTable = ExecuteDatatable(query)
                If lo_result IsNot Nothing AndAlso lo_result.Rows.Count > 0 Then
                    For Each row As DataRow In lo_result.Rows()
                        ' Builds a comma-separated id list. For example, payments 4 and 9 give
                        ' "4,9,", and Mid then drops the trailing comma to give "4,9".
                        ListPagosPago += String.Format("{0},", row("num_doc"))
                    Next
                    ListPagosPago = Strings.Mid(ListPagosPago, 1, ListPagosPago.Length - 1)
                    ' Negation marks the payments as deleted. Every num_doc > 0 reader in this
                    ' class then skips them.
                    query = String.Format("update {0} set num_doc=(num_doc*(-1)) where ComprobanteBookId={1} and ComprobanteId={2} and num_doc>0", BookNamePago, BookId, OperacionId)
                    ExecuteNonQuery(query)
                    ' Related documents are negated through their OperacionID, which still holds
                    ' the original positive payment ids captured above.
                    Me.DeleteDocrelPrepagos(ListPagosPago)
                    Return 1
                End If
            End If
            Return 0
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    'Funcion para eliminar docrelacionado ligado a pago eliminado 
    Public Function DeleteDocrelPrepagos(ByVal ListaPagosPago As String) As Integer
        ' Returns the affected-row count from the update, or 0 when the related-document table
        ' does not resolve.
        Dim retVal As Integer
        Try
            Dim BookNameDocRel As String = ""
            Dim BoMaestra2 As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            With BoMaestra2
                .ConnectionString = ConnectionString
                BookNameDocRel = .GetHeaderTableName(m_BookName3)
            End With
            If Not String.IsNullOrEmpty(BookNameDocRel) Then
                ' ListaPagosPago is spliced into IN (...) and must be a comma-separated list of
                ' integers. An empty list makes IN (), which SQL Server rejects, and the error is
                ' rethrown.
                Dim query As String = String.Format("update {0} set num_doc=(num_doc*(-1)) where OperacionID in ({1}) and num_doc>0", BookNameDocRel, ListaPagosPago)
                retVal = ExecuteNonQuery(query)
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return retVal
    End Function


    'Funcion que obtiene lista de objetos pago a partir de prepago
    Public Overloads Function GetComplementoByPrepago(ByVal BookId As Integer, ByVal OperacionId As Integer) As List(Of CLS_Pago)
        ' Returns the live payments of a prepayment comprobante, each fully loaded through
        ' GetEntityObject2. It is an empty list when there are none or the table does not resolve.
        Try
            Dim row As DataRow
            ' This initial instance is replaced for every row, so it is never returned.
            Dim pago As New CLS_Pago
            Dim BookNamePago As String
            Dim BoMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            With BoMaestra
                .ConnectionString = ConnectionString
                BookNamePago = .GetHeaderTableName(m_BookName2)
            End With
            Dim lls_pagos As New List(Of CLS_Pago)
            If Not String.IsNullOrEmpty(BookNamePago) Then
                ' Uses the same filter as DeletePagosPagoPrepago, so it returns exactly the
                ' payments that method would negate.
                Dim query As String = String.Format("select * from {0} where ComprobanteBookId={1} and ComprobanteId={2} and num_doc>0;", BookNamePago, BookId, OperacionId)
                Dim lo_result As DataTable = ExecuteDatatable(query)
                If lo_result IsNot Nothing AndAlso lo_result.Rows.Count > 0 Then
                    For Each row In lo_result.Rows
                        pago = Me.GetEntityObject2(row)
                        lls_pagos.Add(pago)
                    Next
                End If
            End If
            Return lls_pagos
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function UpdateComprobanteBookIdAndComprobanteId(ByVal ID As Integer, ByVal BookId As Integer, ByVal ComprobanteId As Integer) As Boolean
        ' Returns True whenever the update runs without error, even if no live payment had NUM_DOC
        ' = ID. Any exception gives False.
        Try
            Dim BookNamePago As String
            Dim BoMaestra As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            With BoMaestra
                .ConnectionString = ConnectionString
                BookNamePago = .GetHeaderTableName(m_BookName2)
            End With

            ' Only a live payment is changed. A negated ID matches nothing because of num_doc > 0.
            Dim querypp As String = String.Format("update {0} set ComprobanteBookId={1} , ComprobanteId={2} where num_doc>0 and Num_doc={3}", BookNamePago, BookId, ComprobanteId, ID)
            ExecuteNonQuery(querypp)

            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

End Class
End Namespace
