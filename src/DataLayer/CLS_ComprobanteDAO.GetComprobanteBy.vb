' Finds one comprobante row in the monthly book header tables and maps it to CLS_ComprobanteInfo
' through GetComprobante(DataRow); one method instead lists every comprobante up to a cutoff date.
' Searches work in one of two ways. Some read every active book whose des_bloq starts with
' m_BookNamePrefix and join one SELECT per tab_enc header table with UNION ALL. Others build a
' single book name from prefix, year and two-digit month and ask CLS_MAESTRA for its header table.
' Every header query requires num_doc > 0, and each lookup maps only the first returned row.
' Transaction overloads run all their queries on the given CLS_SqlCommandWithTransaction.
Option Strict Off
Option Explicit On

Imports System.Xml

Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

Namespace DataLayer

Partial Public Class CLS_ComprobanteDAO
    Inherits CLS_BaseDataObject

    ''' <summary>
    ''' Searches every active book at once for a row with this NoControl and FolioSeries that is not
    ''' cancelled. A Nothing NoControl is rejected, but an empty one is accepted and searched. A
    ''' Nothing SerieName fails on Trim and reaches the caller as the wrapped exception from the
    ''' catch. Returns Nothing when no book has a header table or no row matches.
    ''' </summary>
    Public Function GetComprobanteByNoControl(ByVal SerieName As String, ByVal NoControl As String) As CLS_ComprobanteInfo
        Dim ComprobanteInfo As CLS_ComprobanteInfo = Nothing
        Try
            If NoControl IsNot Nothing Then

                Dim dtXmlResult As New DataTable
                Dim sqlQuery As New Text.StringBuilder

                ' The left outer join keeps books with no dbmaestra entry, so their tab_enc comes
                ' back as DBNull. DBNull.ToString gives an empty string, and the check below skips
                ' those books. Books arrive in descending cve_bloq order, which is the order their
                ' SELECTs are appended.
                Dim dt_BookTables As DataTable = SqlHelper.ExecuteDatatable("select b.des_bloq, m.tab_enc from dbconf_bloq b left outer join dbmaestra m on (b.cve_bloq = m.cve_bloq) where b.des_bloq like '" & m_BookNamePrefix & "%' and b.estatus = 'A' order by b.cve_bloq desc", ConnectionString)
                Dim dr_BookTable As DataRow
                If dt_BookTables IsNot Nothing AndAlso dt_BookTables.Rows.Count > 0 Then
                    For Each dr_BookTable In dt_BookTables.Rows
                        If Not String.IsNullOrEmpty(dr_BookTable("tab_enc").ToString()) Then
                            ' UNION ALL goes only between SELECTs. The builder is still empty for
                            ' the first usable book, so that SELECT gets no prefix. For books A
                            ' and B the text becomes "select ... from A ...", "union all", "select
                            ' ... from B ...".
                            If Not String.IsNullOrEmpty(sqlQuery.ToString.Trim) Then
                                sqlQuery.AppendLine("union all ")
                            End If
                            ' Every branch uses GetComprobanteFieldList(False), so all SELECTs
                            ' return the same column list, which UNION ALL needs. Single quotes in
                            ' the values are doubled before being placed inside the quoted
                            ' literals, so O'N becomes O''N. SerieName is trimmed, but NoControl
                            ' is compared as given.
                            sqlQuery.AppendLine(String.Format("select {0} from {1} where {2} = '{3}' and {4} = '{5}' and num_doc > 0 and iscancelled = 0",
                                GetComprobanteFieldList(False),
                                dr_BookTable("tab_enc").ToString().Trim(),
                                "NoControl",
                                NoControl.Replace("'", "''"),
                                "FolioSeries",
                                SerieName.Trim.Replace("'", "''")))
                        End If
                    Next
                End If

                ' No usable header table means there is no SQL to run, so the method returns
                ' Nothing directly instead of sending an empty command.
                If String.IsNullOrEmpty(sqlQuery.ToString.Trim) Then Return Nothing
                dtXmlResult = SqlHelper.ExecuteDatatable(sqlQuery.ToString, ConnectionString)
                If dtXmlResult IsNot Nothing AndAlso dtXmlResult.Rows.Count > 0 Then
                    ComprobanteInfo = Me.GetComprobante(dtXmlResult.Rows(0))
                End If
            Else
                ' This is thrown inside the Try, so the caller receives it through the catch with
                ' the prefix added: "CLS_ComprobanteDAO.GetComprobanteByNoControl: No recibí los
                ' parámetros ...".
                Throw New System.Exception("No recibí los parámetros necesarios para ejecutar esta función")
            End If
        Catch ex As System.Exception
            ' Every failure, both the parameter check above and database errors, is written to the
            ' console. It is then replaced by a new Exception that carries only the prefixed
            ' message text.
            Dim ErrMsg As String = String.Format("CLS_ComprobanteDAO.GetComprobanteByNoControl: {0}", ex.Message)
            Console.WriteLine(ErrMsg)
            Throw New System.Exception(ErrMsg)
        End Try
        Return ComprobanteInfo
    End Function

#Region "Get Comprobantes('001','5684')"
    ''' <summary>
    ''' Looks only in the book for Fecha's year and month, matching FolioSeries and FolioNumber.
    ''' Cancelled rows are not filtered out here. Only a Nothing SerieName is rejected; a Nothing
    ''' FolioNumber becomes an empty string through If(FolioNumber, String.Empty).
    ''' </summary>
    Public Function GetComprobanteBySerieFolioFecha(ByVal SerieName As String, ByVal FolioNumber As String, ByVal Fecha As DateTime) As CLS_ComprobanteInfo
        Dim ComprobanteInfo As CLS_ComprobanteInfo = Nothing
        Try
            If SerieName IsNot Nothing Then

                Dim dtXmlResult As New DataTable
                Dim sqlQuery As New Text.StringBuilder
                Dim DtBookTablesT As New DataTable
                Dim DrBookTable As DataRow

                ' The book name is compared by equality with prefix, year and zero-padded month.
                ' Fecha 2024-03-15 gives m_BookNamePrefix & "202403", and December gives a name
                ' ending in "12".
                DtBookTablesT = SqlHelper.ExecuteDatatable(String.Format("select b.des_bloq, m.tab_enc from dbconf_bloq b left outer join dbmaestra m on (b.cve_bloq = m.cve_bloq) where b.des_bloq = '" & m_BookNamePrefix & "{0}{1}' and b.estatus = 'A' order by b.cve_bloq desc", Fecha.Year, Fecha.Month.ToString.PadLeft(2, "0"c)), ConnectionString)

                If DtBookTablesT IsNot Nothing AndAlso DtBookTablesT.Rows.Count > 0 Then
                    For Each DrBookTable In DtBookTablesT.Rows
                        If Not String.IsNullOrEmpty(DrBookTable("tab_enc").ToString()) Then
                            If Not String.IsNullOrEmpty(sqlQuery.ToString.Trim) Then
                                sqlQuery.AppendLine("union all ")
                            End If

                            ' isnull(FolioSeries, '') lets an empty SerieName match rows whose
                            ' series is NULL. FolioNumber is turned into nvarchar and compared as
                            ' text, with NULL first turned into 0. So the folio "0" also matches
                            ' rows that have no folio.
                            sqlQuery.AppendLine(String.Format("select {0} from {1} where isnull({2}, '') = '{3}' and convert(nvarchar(50),isnull({4},0)) = '{5}' and num_doc > 0",
                                 GetComprobanteFieldList(False),
                                 DrBookTable("tab_enc").ToString().Trim,
                                 "FolioSeries",
                                 SerieName.Replace("'", "''"),
                                 "FolioNumber",
                                 If(FolioNumber, String.Empty).Replace("'", "''")))
                        End If
                    Next
                End If

                If String.IsNullOrEmpty(sqlQuery.ToString.Trim) Then Return Nothing
                dtXmlResult = SqlHelper.ExecuteDatatable(sqlQuery.ToString, ConnectionString)
                If dtXmlResult IsNot Nothing AndAlso dtXmlResult.Rows.Count > 0 Then
                    ComprobanteInfo = Me.GetComprobante(dtXmlResult.Rows(0))
                End If
            Else
                Throw New System.Exception("No recibí los parámetros necesarios para ejecutar esta función")
            End If
        Catch ex As System.Exception
            Dim ErrMsg As String = String.Format("CLS_ComprobanteDAO.GetComprobanteBySerieFolio: {0}", ex.Message)
            Console.WriteLine(ErrMsg)
            Throw New System.Exception(ErrMsg)
        End Try
        Return ComprobanteInfo
    End Function
#End Region

    ''' <summary>
    ''' Looks in the single book for the billing month and takes the first row (top 1) whose
    ''' FolioSeries and FolioNumber match the given ComprobanteInfo. The optional default #12:00:00
    ''' AM# is the default Date value, which compares equal to Nothing in the check below. Omitting
    ''' Fechafacturacion therefore makes the method use ComprobanteInfo.InvoiceDate. A Nothing
    ''' ComprobanteInfo fails and is rethrown wrapped.
    ''' </summary>
    Public Function GetComprobanteBySerieFolio(ByVal ComprobanteInfo As CLS_ComprobanteInfo _
                                               , Optional ByVal Fechafacturacion As Date = #12:00:00 AM#) As CLS_ComprobanteInfo
        Dim cfdiInfo As CLS_ComprobanteInfo
        Dim dtNotaCredito As DataTable
        Dim drNotaCredito As DataRow
        Dim year As String
        Dim month As String
        Dim book_name As String
        Dim tableName As String

        Dim ComprobanteBookId As String

        cfdiInfo = Nothing

        Try

            If Fechafacturacion <> Nothing Then
                ' Format with "0#" leaves a four-digit year unchanged, so 2024 stays "2024". The
                ' IIf pads single-digit months, so March gives "03" and November "11". IIf
                ' evaluates both branches and returns Object, which Option Strict Off lets the
                ' code assign to a String.
                year = Format(Fechafacturacion.Year, "0#")
                month = IIf(Fechafacturacion.Month < 10, String.Format("0{0}", Fechafacturacion.Month), Fechafacturacion.Month.ToString)
            Else
                year = Format(ComprobanteInfo.InvoiceDate.Year, "0#")
                month = IIf(ComprobanteInfo.InvoiceDate.Month < 10, String.Format("0{0}", ComprobanteInfo.InvoiceDate.Month), ComprobanteInfo.InvoiceDate.Month.ToString)
            End If

            ' For a billing date in March 2024 this is m_BookNamePrefix & "2024" & "03", the same
            ' naming the other single-book lookups use.
            book_name = String.Format("{0}{1}{2}", m_BookNamePrefix, year, month)

            Dim Conf_Bloq_Dao As New CLS_Conf_Bloq
            Conf_Bloq_Dao.ConnectionString = Me.ConnectionString
            ' Both helper objects receive this object's ConnectionString, so the book id and the
            ' header table name come from the same database as the search.
            ComprobanteBookId = Conf_Bloq_Dao.GetBookId(book_name)

            Dim Maestra_Dao As New CLS_MAESTRA
            Maestra_Dao.ConnectionString = ConnectionString
            ' If the returned name is empty, the formatted SQL has no table name and the database
            ' rejects it. That error reaches the caller through the wrapping catch below.
            tableName = Maestra_Dao.GetHeaderTableName(book_name)

            ' Selects all columns rather than GetComprobanteFieldList(False), so
            ' GetComprobante(DataRow) receives the full header row. A Nothing FolioSeries becomes
            ' an empty string through & "", so it matches rows with a NULL series. FolioNumber
            ' goes through ToString, so a Nothing FolioNumber fails and is rethrown wrapped.
            dtNotaCredito = SqlHelper.ExecuteDatatable(String.Format("select top 1 * from {0} where num_doc > 0 and (ISNULL(FolioSeries, '')='{1}') and(FolioNumber='{2}')", tableName, (ComprobanteInfo.FolioSeries & "").Replace("'", "''"), ComprobanteInfo.FolioNumber.ToString.Replace("'", "''")), ConnectionString)

            If Not dtNotaCredito Is Nothing AndAlso dtNotaCredito.Rows.Count > 0 Then
                drNotaCredito = dtNotaCredito.Rows(0)
                cfdiInfo = Me.GetComprobante(drNotaCredito)
                ' The mapped result takes ComprobanteBookId from the caller's ComprobanteInfo
                ' rather than from the row.
                cfdiInfo.ComprobanteBookId = ComprobanteInfo.ComprobanteBookId
            End If

            Return cfdiInfo

        Catch ex As Exception
            ' Unlike the searches that span every book, this wrap does not write to the console.
            Throw New Exception(String.Format("CLS_ComprobanteDAO.GetComprobanteBySerieFolio: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Uses the same single-book approach as the date-based GetComprobanteBySerieFolio. The book is
    ''' always taken from ComprobanteInfo.InvoiceDate and the row is matched by UUID. Returns
    ''' Nothing when the UUID is not in that month's book, even if it exists in another book.
    ''' </summary>
    Public Function GetComprobanteByUUID(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As CLS_ComprobanteInfo
        Dim cfdiInfo As CLS_ComprobanteInfo
        Dim dtNotaCredito As DataTable
        Dim drNotaCredito As DataRow
        Dim year As String
        Dim month As String
        Dim book_name As String
        Dim tableName As String

        Dim ComprobanteBookId As String

        cfdiInfo = Nothing

        Try

            year = Format(ComprobanteInfo.InvoiceDate.Year, "0#")
            month = IIf(ComprobanteInfo.InvoiceDate.Month < 10, String.Format("0{0}", ComprobanteInfo.InvoiceDate.Month), ComprobanteInfo.InvoiceDate.Month.ToString)
            book_name = String.Format("{0}{1}{2}", m_BookNamePrefix, year, month)

            Dim Conf_Bloq_Dao As New CLS_Conf_Bloq
            Conf_Bloq_Dao.ConnectionString = Me.ConnectionString
            ComprobanteBookId = Conf_Bloq_Dao.GetBookId(book_name)

            Dim Maestra_Dao As New CLS_MAESTRA
            Maestra_Dao.ConnectionString = ConnectionString
            tableName = Maestra_Dao.GetHeaderTableName(book_name)

            ' A Nothing UUID becomes an empty string, and ISNULL maps NULL UUIDs to ''. So an
            ' empty or missing UUID matches rows whose UUID is empty or NULL. There is no top 1
            ' here: all matches are read and the first is used.
            dtNotaCredito = SqlHelper.ExecuteDatatable(String.Format("select * from {0} where(num_doc>0)and(ISNULL(UUID, '')='{1}')", tableName, (ComprobanteInfo.UUID & "").Replace("'", "''")), ConnectionString)

            If Not dtNotaCredito Is Nothing AndAlso dtNotaCredito.Rows.Count > 0 Then
                drNotaCredito = dtNotaCredito.Rows(0)
                cfdiInfo = Me.GetComprobante(drNotaCredito)
                cfdiInfo.ComprobanteBookId = ComprobanteInfo.ComprobanteBookId
            End If

            Return cfdiInfo

        Catch ex As Exception
            Throw New Exception(String.Format("CLS_ComprobanteDAO.GetComprobanteByUUID: {0}", ex.Message))
        End Try
    End Function

#Region "Obtener comprobante xml 1.1"
    ''' <summary>
    ''' Searches every active book for this UUID, so the caller needs no date. A null or empty UUID
    ''' is rejected, and cancelled rows are included.
    ''' </summary>
    Public Function GetComprobante(ByVal UUID As String) As CLS_ComprobanteInfo
        Dim ComprobanteInfo As CLS_ComprobanteInfo = Nothing
        Try
            If Not String.IsNullOrEmpty(UUID) Then
                Dim dtXmlResult As New DataTable
                Dim sqlQuery As New Text.StringBuilder

                Dim dt_BookTables As DataTable = SqlHelper.ExecuteDatatable("select b.des_bloq, m.tab_enc from dbconf_bloq b left outer join dbmaestra m on (b.cve_bloq = m.cve_bloq) where b.des_bloq like '" & m_BookNamePrefix & "%' and b.estatus = 'A' order by b.cve_bloq desc", ConnectionString)
                Dim dr_BookTable As DataRow
                If dt_BookTables IsNot Nothing AndAlso dt_BookTables.Rows.Count > 0 Then
                    For Each dr_BookTable In dt_BookTables.Rows
                        If Not String.IsNullOrEmpty(dr_BookTable("tab_enc").ToString()) Then
                            If Not String.IsNullOrEmpty(sqlQuery.ToString.Trim) Then
                                sqlQuery.AppendLine("union all ")
                            End If
                            sqlQuery.AppendLine(String.Format("select {0} from {1} where {2} = '{3}' and num_doc > 0",
                                 GetComprobanteFieldList(False), dr_BookTable("tab_enc").ToString().Trim, "UUID", UUID.Replace("'", "''")))
                        End If
                    Next
                End If

                If String.IsNullOrEmpty(sqlQuery.ToString.Trim) Then Return Nothing
                dtXmlResult = SqlHelper.ExecuteDatatable(sqlQuery.ToString, ConnectionString, 600)
                If dtXmlResult IsNot Nothing AndAlso dtXmlResult.Rows.Count > 0 Then
                    ComprobanteInfo = Me.GetComprobante(dtXmlResult.Rows(0))
                End If
            Else
                Throw New System.Exception("No recibí los parámetros necesarios para ejecutar esta función")
            End If
        Catch ex As System.Exception
            Dim ErrMsg As String = String.Format("CLS_ComprobanteDAO.GetComprobante: {0}", ex.Message)
            Console.WriteLine(ErrMsg)
            Throw New System.Exception(ErrMsg)
        End Try
        Return ComprobanteInfo
    End Function

    ''' <summary>
    ''' Runs the same all-books search as GetComprobante(UUID) but matches num_doc against OpID.
    ''' Because num_doc &gt; 0 is also required, an OpID of "0" or a negative number never finds a
    ''' row, and the method returns Nothing.
    ''' </summary>
    Public Function GetComprobantebyOPID(ByVal OpID As String) As CLS_ComprobanteInfo
        Dim ComprobanteInfo As CLS_ComprobanteInfo = Nothing
        Try
            If Not String.IsNullOrEmpty(OpID) Then
                Dim dtXmlResult As New DataTable
                Dim sqlQuery As New Text.StringBuilder

                Dim dt_BookTables As DataTable = SqlHelper.ExecuteDatatable("select b.des_bloq, m.tab_enc from dbconf_bloq b left outer join dbmaestra m on (b.cve_bloq = m.cve_bloq) where b.des_bloq like '" & m_BookNamePrefix & "%' and b.estatus = 'A' order by b.cve_bloq desc", ConnectionString)
                Dim dr_BookTable As DataRow
                If dt_BookTables IsNot Nothing AndAlso dt_BookTables.Rows.Count > 0 Then
                    For Each dr_BookTable In dt_BookTables.Rows
                        If Not String.IsNullOrEmpty(dr_BookTable("tab_enc").ToString()) Then
                            If Not String.IsNullOrEmpty(sqlQuery.ToString.Trim) Then
                                sqlQuery.AppendLine("union all ")
                            End If
                            sqlQuery.AppendLine(String.Format("select {0} from {1} where {2} = '{3}' and num_doc > 0",
                                 GetComprobanteFieldList(False), dr_BookTable("tab_enc").ToString().Trim, "num_doc", OpID.Replace("'", "''")))
                        End If
                    Next
                End If

                If String.IsNullOrEmpty(sqlQuery.ToString.Trim) Then Return Nothing
                dtXmlResult = SqlHelper.ExecuteDatatable(sqlQuery.ToString, ConnectionString, 600)
                If dtXmlResult IsNot Nothing AndAlso dtXmlResult.Rows.Count > 0 Then
                    ComprobanteInfo = Me.GetComprobante(dtXmlResult.Rows(0))
                End If
            Else
                Throw New System.Exception("No recibí los parámetros necesarios para ejecutar esta función")
            End If
        Catch ex As System.Exception
            Dim ErrMsg As String = String.Format("CLS_ComprobanteDAO.GetComprobantebyOPID: {0}", ex.Message)
            Console.WriteLine(ErrMsg)
            Throw New System.Exception(ErrMsg)
        End Try
        Return ComprobanteInfo
    End Function
#End Region

    ''' <summary>
    ''' This is the transactional twin of GetComprobante(UUID). Both the book list and the union run
    ''' through the caller's CLS_SqlCommandWithTransaction, and ConnectionString is not used. The
    ''' transaction object is not disposed here; the caller keeps it.
    ''' </summary>
    Public Function GetComprobante(ByVal UUID As String, ByVal Transaction As CLS_SqlCommandWithTransaction) As CLS_ComprobanteInfo
        Dim ComprobanteInfo As CLS_ComprobanteInfo = Nothing
        Try
            If Not String.IsNullOrEmpty(UUID) Then
                Dim dtXmlResult As New DataTable
                Dim sqlQuery As New Text.StringBuilder

                Dim dt_BookTables As DataTable = Transaction.ExecuteDatable("select b.des_bloq, m.tab_enc from dbconf_bloq b left outer join dbmaestra m on (b.cve_bloq = m.cve_bloq) where b.des_bloq like '" & m_BookNamePrefix & "%' and b.estatus = 'A' order by b.cve_bloq desc")
                Dim dr_BookTable As DataRow
                If dt_BookTables IsNot Nothing AndAlso dt_BookTables.Rows.Count > 0 Then
                    For Each dr_BookTable In dt_BookTables.Rows
                        If Not String.IsNullOrEmpty(dr_BookTable("tab_enc").ToString()) Then
                            If Not String.IsNullOrEmpty(sqlQuery.ToString.Trim) Then
                                sqlQuery.AppendLine("union all ")
                            End If
                            sqlQuery.AppendLine(String.Format("select {0} from {1} where {2} = '{3}' and num_doc > 0",
                                 GetComprobanteFieldList(False), dr_BookTable("tab_enc").ToString().Trim, "UUID", UUID.Replace("'", "''")))
                        End If
                    Next
                End If

                If String.IsNullOrEmpty(sqlQuery.ToString.Trim) Then Return Nothing
                dtXmlResult = Transaction.ExecuteDatable(sqlQuery.ToString)
                If dtXmlResult IsNot Nothing AndAlso dtXmlResult.Rows.Count > 0 Then
                    ComprobanteInfo = Me.GetComprobante(dtXmlResult.Rows(0))
                End If
            Else
                Throw New System.Exception("No recibí los parámetros necesarios para ejecutar esta función")
            End If
        Catch ex As System.Exception
            Dim ErrMsg As String = String.Format("CLS_ComprobanteDAO.GetComprobante: {0}", ex.Message)
            Console.WriteLine(ErrMsg)
            Throw New System.Exception(ErrMsg)
        End Try
        Return ComprobanteInfo
    End Function

    ''' <summary>
    ''' Looks for the UUID in one named book only, and both arguments must be non-empty. If
    ''' GetHeaderTableName yields an empty name, the method throws rather than returning Nothing.
    ''' The caller then sees "CLS_ComprobanteDAO.GetComprobante: No fue posible encontrar la tabla
    ''' de encabezado del book ...".
    ''' </summary>
    Public Function GetComprobante(ByVal UUID As String, ByVal BookName As String) As CLS_ComprobanteInfo
        Dim ComprobanteInfo As CLS_ComprobanteInfo = Nothing
        Try
            If Not String.IsNullOrEmpty(UUID) AndAlso Not String.IsNullOrEmpty(BookName) Then
                Dim tableName As String

                Dim Maestra_Dao As New CLS_MAESTRA
                Maestra_Dao.ConnectionString = ConnectionString
                tableName = Maestra_Dao.GetHeaderTableName(BookName)

                If Not String.IsNullOrEmpty(tableName) Then
                    Dim sqlQuery As New Text.StringBuilder
                    Dim dtXmlResult As DataTable

                    sqlQuery.AppendLine(String.Format("select {0} from {1} where {2} = '{3}' and num_doc > 0", GetComprobanteFieldList(False), tableName, "UUID", UUID.Replace("'", "''")))

                    dtXmlResult = SqlHelper.ExecuteDatatable(sqlQuery.ToString, ConnectionString)
                    If dtXmlResult IsNot Nothing AndAlso dtXmlResult.Rows.Count > 0 Then
                        ComprobanteInfo = Me.GetComprobante(dtXmlResult.Rows(0))
                    End If
                Else
                    Throw New System.Exception(String.Format("No fue posible encontrar la tabla de encabezado del book {0}.",
                                                             BookName))
                End If
            Else
                Throw New System.Exception("No recibí los parámetros necesarios para ejecutar esta función")
            End If
        Catch ex As System.Exception
            Dim ErrMsg As String = String.Format("CLS_ComprobanteDAO.GetComprobante: {0}", ex.Message)
            Console.WriteLine(ErrMsg)
            Throw New System.Exception(ErrMsg)
        End Try
        Return ComprobanteInfo
    End Function

    ''' <summary>
    ''' Looks in the named book for the row that matches series, folio and issuer RFC together. The
    ''' RFC condition tells apart two issuers that share a series and folio. FolioNumber must be
    ''' set. The query runs through the inherited ExecuteDatatable rather than SqlHelper.
    ''' </summary>
    Public Function GetComprobanteBySerieFolio(ByVal ComprobanteInfo As CLS_ComprobanteInfo _
                                               , ByVal Book_Name As String) As CLS_ComprobanteInfo
        Dim cfdiInfo As CLS_ComprobanteInfo
        Dim notaCreditoSQLQuery As String
        Dim dtNotaCredito As DataTable
        Dim drNotaCredito As DataRow

        Dim ComprobanteBookId As String
        Dim tableName As String

        cfdiInfo = Nothing

        Try

            If ComprobanteInfo.FolioNumber Is Nothing Then
                Throw New Exception("No recibí el numero de folio de la factura.")
            End If
            Dim Conf_Bloq_Dao As New CLS_Conf_Bloq
            Conf_Bloq_Dao.ConnectionString = Me.ConnectionString
            ComprobanteBookId = Conf_Bloq_Dao.GetBookId(Book_Name)

            Dim Maestra_Dao As New CLS_MAESTRA
            Maestra_Dao.ConnectionString = ConnectionString
            tableName = Maestra_Dao.GetHeaderTableName(Book_Name)

            ' FolioSeries goes through & "" and isnull, so a missing series matches rows with a
            ' NULL or empty series. FolioNumber and EmisorRFC must match exactly, with quotes
            ' doubled inside each literal.
            notaCreditoSQLQuery = String.Format("select * from {0} where(num_doc>0)and(isnull(FolioSeries,'')='{1}')and(FolioNumber='{2}')and(EmisorRFC='{3}')",
                                        tableName, (ComprobanteInfo.FolioSeries & "").Replace("'", "''"), ComprobanteInfo.FolioNumber.ToString.Replace("'", "''"), Convert.ToString(ComprobanteInfo.EmisorRFC).Replace("'", "''"))

            dtNotaCredito = ExecuteDatatable(notaCreditoSQLQuery, Nothing, Nothing)

            If Not dtNotaCredito Is Nothing AndAlso dtNotaCredito.Rows.Count > 0 Then
                drNotaCredito = dtNotaCredito.Rows(0)
                cfdiInfo = Me.GetComprobante(drNotaCredito)
                cfdiInfo.ComprobanteBookId = ComprobanteInfo.ComprobanteBookId
            End If

            Return cfdiInfo

        Catch ex As Exception
            Throw New Exception(String.Format("CLS_ComprobanteDAO.GetComprobanteBySerieFolio: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Opens a CLS_SqlCommandWithTransaction on ConnectionString, delegates to the transactional
    ''' overload and disposes the object when the Using block ends. The result is assigned to the
    ''' function name, so it is still returned after End Using.
    ''' </summary>
    Public Function GetComprobanteByUuidFecha(ByVal UUID As String, ByVal Fecha As Date) As CLS_ComprobanteInfo
        Using TRANSACout As New CLS_SqlCommandWithTransaction(Me.ConnectionString)
            GetComprobanteByUuidFecha = GetComprobanteByUuidFecha(UUID, Fecha, TRANSACout)
        End Using
    End Function

    ''' <summary>
    ''' Searches by UUID only in the books for Fecha's month and runs both queries on the given
    ''' transaction.
    ''' </summary>
    Public Function GetComprobanteByUuidFecha(ByVal UUID As String, ByVal Fecha As Date, ByVal Transaction As CLS_SqlCommandWithTransaction) As CLS_ComprobanteInfo
        Dim ComprobanteInfo As CLS_ComprobanteInfo = Nothing
        Try
            If Not String.IsNullOrEmpty(UUID) Then
                Dim dtXmlResult As New DataTable

                ' LIKE with no wildcard in the date part acts as equality here: Fecha 2024-03-09
                ' gives the pattern m_BookNamePrefix & "202403". Any % or _ inside the prefix
                ' would still act as a wildcard.
                Dim stQuery As String = String.Format("select b.des_bloq, m.tab_enc from dbconf_bloq b left outer join dbmaestra m on (b.cve_bloq = m.cve_bloq) where b.des_bloq like '" & m_BookNamePrefix & "{0}{1}' and b.estatus = 'A' order by b.cve_bloq desc", Fecha.Year, Fecha.Month.ToString.PadLeft(2, "0"c))
                Dim dt_BookTables As DataTable = Transaction.ExecuteDatable(stQuery)
                Dim sqlQuery As New Text.StringBuilder
                Dim dr_BookTable As DataRow
                If Not dt_BookTables Is Nothing AndAlso dt_BookTables.Rows.Count > 0 Then
                    For Each dr_BookTable In dt_BookTables.Rows
                        If Not String.IsNullOrEmpty(dr_BookTable("tab_enc").ToString()) Then
                            If Not String.IsNullOrEmpty(sqlQuery.ToString.Trim) Then
                                sqlQuery.AppendLine("union all ")
                            End If
                            sqlQuery.AppendLine(String.Format("select {0} from {1} where {2} = '{3}' and num_doc > 0",
                                            GetComprobanteFieldList(False), dr_BookTable("tab_enc").ToString().Trim, "UUID", UUID.Replace("'", "''")))
                        End If
                    Next
                End If

                If String.IsNullOrEmpty(sqlQuery.ToString.Trim) Then Return Nothing
                dtXmlResult = Transaction.ExecuteDatable(sqlQuery.ToString)
                If Not dtXmlResult Is Nothing AndAlso dtXmlResult.Rows.Count > 0 Then
                    ComprobanteInfo = Me.GetComprobante(dtXmlResult.Rows(0))
                End If
            Else
                Throw New System.Exception("No recibí los parámetros necesarios para ejecutar esta función")
            End If
        Catch ex As System.Exception
            Dim ErrMsg As String = String.Format("CLS_ComprobanteDAO.GetComprobanteByUuidFecha: {0}", ex.Message)
            Console.WriteLine(ErrMsg)
            Throw New System.Exception(ErrMsg)
        End Try
        Return ComprobanteInfo
    End Function

    ''' <summary>
    ''' Looks in the named book for an exact UUID and issuer RFC match. Unlike the date-based
    ''' GetComprobanteByUUID there is no ISNULL. So an empty or missing UUID matches only rows whose
    ''' UUID is empty, not NULL.
    ''' </summary>
    Public Function GetComprobanteByUUID(ByVal ComprobanteInfo As CLS_ComprobanteInfo _
                                               , ByVal Book_Name As String) As CLS_ComprobanteInfo
        Dim CfdiInfo As CLS_ComprobanteInfo
        Dim notaCreditoSQLQuery As String
        Dim dtNotaCredito As DataTable
        Dim drNotaCredito As DataRow

        Dim ComprobanteBookId As String
        Dim tableName As String

        CfdiInfo = Nothing

        Try
            Dim Conf_Bloq_Dao As New CLS_Conf_Bloq
            Conf_Bloq_Dao.ConnectionString = Me.ConnectionString
            ComprobanteBookId = Conf_Bloq_Dao.GetBookId(Book_Name)

            Dim Maestra_Dao As New CLS_MAESTRA
            Maestra_Dao.ConnectionString = ConnectionString
            tableName = Maestra_Dao.GetHeaderTableName(Book_Name)
            notaCreditoSQLQuery = String.Format("select * from {0} where(num_doc>0)and(UUID='{1}')and(EmisorRFC='{2}')",
                                        tableName, (ComprobanteInfo.UUID & "").Replace("'", "''"), Convert.ToString(ComprobanteInfo.EmisorRFC).Replace("'", "''"))
            dtNotaCredito = ExecuteDatatable(notaCreditoSQLQuery, Nothing, Nothing)

            If Not dtNotaCredito Is Nothing AndAlso dtNotaCredito.Rows.Count > 0 Then
                drNotaCredito = dtNotaCredito.Rows(0)
                CfdiInfo = Me.GetComprobante(drNotaCredito)
                CfdiInfo.ComprobanteBookId = ComprobanteInfo.ComprobanteBookId
            End If

            Return CfdiInfo

        Catch ex As Exception
            Throw New Exception(String.Format("CLS_ComprobanteDAO.GetComprobanteByUUID: {0}", ex.Message))
        End Try
    End Function

#Region "Comprobantes Hasta La Fecha de Corte"
    ''' <summary>
    ''' Returns a plain DataTable of every comprobante with num_doc &gt; 0, taken from all active
    ''' books, up to and including the day of FechaCorte. The columns have Spanish aliases, and
    ''' cancelled ones are included and flagged in EstaCancelado. There is no Try, so database
    ''' errors reach the caller unwrapped.
    ''' </summary>
    Public Function GetComprobantesHastaLaFecha(ByVal FechaCorte As Date) As DataTable
        Dim dt_BookTables As DataTable = SqlHelper.ExecuteDatatable("select b.des_bloq, m.tab_enc from dbconf_bloq b left outer join dbmaestra m on (b.cve_bloq = m.cve_bloq) where b.des_bloq like '" & m_BookNamePrefix & "%' and b.estatus = 'A' order by b.cve_bloq desc", ConnectionString)
        Dim sqlQuery As New Text.StringBuilder
        Dim dtXmlResult As DataTable

        Dim dr_BookTable As DataRow
        If dt_BookTables IsNot Nothing AndAlso dt_BookTables.Rows.Count > 0 Then
            For Each dr_BookTable In dt_BookTables.Rows
                If Not String.IsNullOrEmpty(dr_BookTable("tab_enc").ToString()) Then
                    If Not String.IsNullOrEmpty(sqlQuery.ToString.Trim) Then
                        sqlQuery.AppendLine("union all ")
                    End If
                    ' dateadd(dd, datediff(dd, 0, invoicedate), 0) drops the time of day, so the
                    ' whole cutoff day counts. An invoice at 2024-03-15 18:30 truncates to
                    ' 2024-03-15 00:00, which is <= '20240315'. The cutoff is written as yyyyMMdd
                    ' with the invariant culture, a form SQL Server reads the same under any
                    ' language setting.
                    sqlQuery.AppendLine(String.Format("select InvoiceDate as Fecha, FolioSeries as Serie, FolioNumber as Folio, IsCancelled as EstaCancelado, ReceptorRFC as RFC, ReceptorName as RazonSocial, Total, UUID from {0} where dateadd(dd, datediff(dd, 0, invoicedate), 0) <= '{1}' and num_doc > 0", dr_BookTable("tab_enc").ToString().Trim, FechaCorte.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)))
                End If
            Next
        End If

        dtXmlResult = Nothing
        ' An empty builder means no book had a header table, so the method returns Nothing rather
        ' than an empty DataTable.
        If sqlQuery.ToString.Trim = String.Empty Then
            Return Nothing
        Else
            dtXmlResult = SqlHelper.ExecuteDatatable(sqlQuery.ToString, ConnectionString)
        End If

        Return dtXmlResult

    End Function
#End Region
End Class

End Namespace
