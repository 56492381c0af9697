' Turns rows of the document tables into CLS_ComprobanteInfo entities, either from a row the
' caller already holds or by querying the database for one. GetComprobante(DataRow) is where every
' lookup ends: each lookup runs its query, takes the first returned row and hands it to that
' mapper. Most lookups first read the active books from dbconf_bloq joined to dbmaestra, keep
' those whose des_bloq starts with eFact_Cfds, and join one select per header table (tab_enc) into
' a single UNION ALL query. If no book supplies a table name, or the query returns no rows, the
' lookup returns Nothing. The query-based lookups write a failure's message to the console and
' rethrow it as a new exception prefixed with the method name.
Namespace DataLayer
Partial Public Class CLS_ComprobanteDAO
    Inherits DataLayer.CLS_BaseDataObject


    ''' <summary>
    ''' Copies one row into a new entity. Columns read with no Columns.Contains check must exist in
    ''' the row's table, or Row.Item throws. Columns guarded by IsDBNull leave the entity's own
    ''' default when the value is null. Columns read through ToString turn a null into an empty
    ''' string. Only FechaActualizacionSAT, EstatusSAT, EstatusRelacion, Sucursal and
    ''' LugarExpedicion may be missing from the table entirely.
    ''' </summary>
    Public Function GetComprobante(ByVal Row As DataRow) As Core.EntityObjects.CLS_ComprobanteInfo
        Try
            Dim ComprobanteInfo As New Core.EntityObjects.CLS_ComprobanteInfo
            ' num_doc has no null guard, so every mapped row must carry it; the lookups below only
            ' select rows with num_doc > 0.
            ComprobanteInfo.Id = Row.Item("num_doc")

            If Not IsDBNull(Row.Item("cve_bloq")) Then
                ComprobanteInfo.ComprobanteBookId = Row.Item("cve_bloq")
            End If
            ' ToString on a DBNull gives an empty string, so a null version becomes "" rather than
            ' failing.
            ComprobanteInfo.Version = Row.Item("version").ToString
            ComprobanteInfo.FolioApprovalNumber = Row.Item("FolioApprovalNumber")
            ComprobanteInfo.FolioApprovalYear = Row.Item("FolioApprovalYear")
            ComprobanteInfo.FolioSeries = Row.Item("FolioSeries").ToString

            If Not IsDBNull(Row.Item("FolioNumber")) Then
                ComprobanteInfo.FolioNumber = Row.Item("FolioNumber")
            End If

            ComprobanteInfo.CertificateSerialNumber = Row.Item("CertificateSerialNumber").ToString
            ComprobanteInfo.OriginalString = Row.Item("OriginalString").ToString
            ComprobanteInfo.DigitalSeal = Row.Item("DigitalSeal").ToString
            ' Trimming first means leading whitespace cannot hide a leading "?" from the check
            ' below.
            ComprobanteInfo.CFDXML = Row.Item("CFDXML").ToString.Trim

            'Comenzamos a revisar si el leer la columna CFDXML por cada documento, 
            'al momento de recuperar se rompe el XML.
            '2016.09.19.10:38
            'En teoría, el XML cabecero no debe ser parte de la extracción de datos

            If ComprobanteInfo.CFDXML.StartsWith("?") Then
                ' Drops only the first character: "?<xml...>" becomes "<xml...>", while
                ' "??<xml...>" still keeps one "?".
                ComprobanteInfo.CFDXML = ComprobanteInfo.CFDXML.Remove(0, 1)
            End If

            ' These four columns are assigned with no null guard, so a null in any of them reaches
            ' the property unchanged.
            ComprobanteInfo.InvoiceDate = Row.Item("InvoiceDate")
            ComprobanteInfo.CreatedOn = Row.Item("fha_alta")
            ComprobanteInfo.OperationType = Row.Item("OperationType")
            ComprobanteInfo.SerieId = Row.Item("SerieId")

            If Not IsDBNull(Row.Item("OperationBookId")) Then
                ComprobanteInfo.OperationBookId = Row.Item("OperationBookId")
            End If

            ComprobanteInfo.OperationId = Row.Item("OperationId")

            If Not IsDBNull(Row.Item("IsSent")) Then
                ComprobanteInfo.IsSent = Row.Item("IsSent")
            End If

            ComprobanteInfo.Email = Row.Item("Email").ToString
            ComprobanteInfo.IsCancelled = Row.Item("IsCancelled")
            ' A null CancelledOn yields Nothing, which sets the property to its type's default
            ' value.
            ComprobanteInfo.CancelledOn = IIf(Not IsDBNull(Row.Item("CancelledOn")), Row.Item("CancelledOn"), Nothing)

            If Not IsDBNull(Row.Item("IsCancelledSAT")) Then
                ComprobanteInfo.isCancelledSAT = Row.Item("IsCancelledSAT")
            End If

            ' A date is kept only when it is non-null, reads as a date and is strictly after
            ' 1900-01-01. A stored 1900-01-01 fails the strict comparison, so the property keeps
            ' its default.
            If Not IsDBNull(Row.Item("CancelledOnSAT")) AndAlso IsDate(Row.Item("CancelledOnSAT")) AndAlso Row.Item("CancelledOnSAT") > New Date(1900, 1, 1) Then
                ComprobanteInfo.CancelledOnSAT = Row.Item("CancelledOnSAT")
            End If

            ' Null flags fall back to False instead of being left untouched.
            ComprobanteInfo.IsProgramado = IIf(Not IsDBNull(Row.Item("IsProgramado")), Row.Item("IsProgramado"), False)
            ComprobanteInfo.IsPaid = IIf(Not IsDBNull(Row.Item("IsPaid")), Row.Item("IsPaid"), False)

            ' Same filter as CancelledOnSAT: null, non-date and values up to 1900-01-01 leave
            ' PaidOn at its default.
            If Not IsDBNull(Row.Item("PaidOn")) AndAlso IsDate(Row.Item("PaidOn")) AndAlso Row.Item("PaidOn") > New Date(1900, 1, 1) Then
                ComprobanteInfo.PaidOn = Row.Item("PaidOn")
            End If


            ' The entity property name differs from the column it reads (NoControl).
            ComprobanteInfo.NumeroControl = Row.Item("NoControl").ToString
            ComprobanteInfo.ReceptorRfc = Row.Item("ReceptorRfc").ToString
            ComprobanteInfo.ReceptorName = Row.Item("ReceptorName").ToString
            ComprobanteInfo.SubTotal = Row.Item("SubTotal")
            ComprobanteInfo.Iva = Row.Item("IVA")

            If Not IsDBNull(Row.Item("IvaRetenido")) Then
                ComprobanteInfo.IvaRetenido = Row.Item("IvaRetenido")
            End If

            If Not IsDBNull(Row.Item("IsrRetenido")) Then
                ComprobanteInfo.IsrRetenido = Row.Item("IsrRetenido")
            End If

            ComprobanteInfo.Total = Row.Item("Total")
            ComprobanteInfo.UUID = Row.Item("UUID").ToString.Trim

            If Not IsDBNull(Row.Item("FechaTimbrado")) Then
                ComprobanteInfo.FechaTimbrado = Row.Item("FechaTimbrado")
            End If

            ComprobanteInfo.EmisorClave = Row.Item("EmisorClave").ToString.Trim
            ComprobanteInfo.EmisorRFC = Row.Item("EmisorRFC").ToString.Trim
            ComprobanteInfo.EmisorName = Row.Item("EmisorName").ToString.Trim
            ' An empty or null currency, or exactly "PESOS", becomes "MXN", and any other value is
            ' kept. The comparison is case-sensitive, so "pesos" stays "pesos" and "USD" stays
            ' "USD".
            ComprobanteInfo.Moneda = IIf(String.IsNullOrEmpty(Row.Item("Moneda").ToString) OrElse Row.Item("Moneda").ToString = "PESOS", "MXN", Row.Item("Moneda").ToString)

            If Not IsDBNull(Row.Item("Paridad")) Then
                ComprobanteInfo.Paridad = Row.Item("Paridad")
            End If

            If Not IsDBNull(Row.Item("Departamento")) Then
                ComprobanteInfo.Departamento = Row.Item("Departamento")
            End If

            If Not IsDBNull(Row.Item("IsInGuardata")) Then
                ComprobanteInfo.IsInGuardata = Row.Item("IsInGuardata")
            End If

            If Not IsDBNull(Row.Item("IsValid")) Then
                ComprobanteInfo.IsValid = Row.Item("IsValid")
            End If

            If Not IsDBNull(Row.Item("IsCancelledInGuardata")) Then
                ComprobanteInfo.IsCancelledInGuardata = Row.Item("IsCancelledInGuardata")
            End If

            If Not IsDBNull(Row.Item("PDFFile")) Then
                ComprobanteInfo.PDFFile = Row.Item("PDFFile")
            End If

            If Not IsDBNull(Row.Item("ClaveCliente")) Then
                ComprobanteInfo.ClaveCliente = Row.Item("ClaveCliente")
            End If

            If Not IsDBNull(Row.Item("AcuseCancelado")) Then
                ComprobanteInfo.AcuseCancelado = Row.Item("AcuseCancelado")
            End If

            If Not IsDBNull(Row.Item("PSECFDI")) Then
                ComprobanteInfo.PSECFDI = Row.Item("PSECFDI").ToString
            End If

            If Not IsDBNull(Row.Item("TotalEnLetras")) Then
                ComprobanteInfo.TotalEnLetras = Row.Item("TotalEnLetras").ToString
            End If

            If Not IsDBNull(Row.Item("CertificadoSAT")) Then
                ComprobanteInfo.CertificadoSAT = Row.Item("CertificadoSAT").ToString
            End If

            If Not IsDBNull(Row.Item("TimbreDigital")) Then
                ComprobanteInfo.TimbreDigital = Row.Item("TimbreDigital").ToString
            End If

            ' Columns from here to LugarExpedicion are optional. The Contains check lets rows from
            ' queries that do not select them still map, and those properties keep their defaults.
            If Row.Table.Columns.Contains("FechaActualizacionSAT") Then
                If Not IsDBNull(Row.Item("FechaActualizacionSAT")) Then
                    ComprobanteInfo.FechaActualizacionSAT = CDate(Row.Item("FechaActualizacionSAT"))
                End If
            End If

            If Row.Table.Columns.Contains("EstatusSAT") Then
                If Not IsDBNull(Row.Item("EstatusSAT")) Then
                    ComprobanteInfo.EstatusSAT = CStr(Row.Item("EstatusSAT"))
                End If
            End If

            If Row.Table.Columns.Contains("EstatusRelacion") Then
                If Not IsDBNull(Row.Item("EstatusRelacion")) Then
                    ComprobanteInfo.EstatusRelacion = CBool(Row.Item("EstatusRelacion"))
                End If
            End If

            If Row.Table.Columns.Contains("Sucursal") Then
                If Not IsDBNull(Row.Item("Sucursal")) Then
                    ComprobanteInfo.Sucursal = CStr(Row.Item("Sucursal"))
                End If
            End If

            If Row.Table.Columns.Contains("LugarExpedicion") Then
                If Not IsDBNull(Row.Item("LugarExpedicion")) Then
                    ComprobanteInfo.LugarExpedicion = Row.Item("LugarExpedicion")
                End If
            End If

            ' From here the columns are again required to exist. Only a null value is tolerated.
            If Not IsDBNull(Row.Item("EstadoPagado")) Then
                ComprobanteInfo.EstadoPagado = Row.Item("EstadoPagado")
            End If

            If Not IsDBNull(Row.Item("EstatusCancelacion")) Then
                ComprobanteInfo.EstatusCancelacion = Row.Item("EstatusCancelacion")
            End If

            If Not IsDBNull(Row.Item("PSECFDICAN")) Then
                ComprobanteInfo.PSECFDICAN = Row.Item("PSECFDICAN")
            End If

            If Not IsDBNull(Row.Item("FolioCancelacion")) Then
                ComprobanteInfo.FolioCancelacion = Row.Item("FolioCancelacion")
            End If

            If Not IsDBNull(Row.Item("IDCliente")) Then
                ComprobanteInfo.IDCliente = Row.Item("IDCliente")
            End If


            If Not IsDBNull(Row.Item("AgrupacionId")) Then
                ComprobanteInfo.AgrupacionId = Row.Item("AgrupacionId")
            End If

            Return ComprobanteInfo

        Catch ex As Exception
            ' Any mapping failure, such as a missing column or a failed conversion, goes back to
            ' the caller unchanged.
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Re-reads a stored comprobante. GetComprobanteAsTable supplies the table, and only its first
    ''' row is mapped. Returns Nothing when the table is Nothing or empty.
    ''' </summary>
    Public Function GetComprobante(ByVal ComprobanteInfo As Core.EntityObjects.CLS_ComprobanteInfo) As Core.EntityObjects.CLS_ComprobanteInfo
        Try
            Dim LocalComprobanteInfo As Core.EntityObjects.CLS_ComprobanteInfo = Nothing
            Dim ComprobanteTable As DataTable

            ComprobanteTable = Me.GetComprobanteAsTable(ComprobanteInfo)

            If Not ComprobanteTable Is Nothing AndAlso ComprobanteTable.Rows.Count > 0 Then
                Dim ComprobanteRow As DataRow = ComprobanteTable.Rows(0)

                LocalComprobanteInfo = Me.GetComprobante(ComprobanteRow)
                ' The caller's book id replaces whatever cve_bloq the row supplied, so the result
                ' keeps the book the caller asked about.
                LocalComprobanteInfo.ComprobanteBookId = ComprobanteInfo.ComprobanteBookId

            End If

            Return LocalComprobanteInfo
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Extrae el comprobante cuando se busca por ID de la operación y la serie
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetComprobante(ByVal SerieName As String, ByVal OperationId As Integer) As Core.EntityObjects.CLS_ComprobanteInfo
        ' Searches every active eFact_Cfds book for the comprobante with the given series and
        ' operation id. Returns the first matching row mapped, or Nothing.
        Try
            Dim LocalComprobanteInfo As Core.EntityObjects.CLS_ComprobanteInfo = Nothing

            ' A Nothing series is rejected, but an empty one is allowed. OperationId must be
            ' positive.
            If SerieName Is Nothing OrElse OperationId <= 0 Then
                Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función")
            End If

            Dim BookTable As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("select b.des_bloq, m.tab_enc from dbconf_bloq b left outer join dbmaestra m on (b.cve_bloq = m.cve_bloq) where b.des_bloq like 'eFact_Cfds%' and b.estatus = 'A' order by b.cve_bloq desc", ConnectionString, 90)
            Dim ComprobanteQuery As New System.Text.StringBuilder
            Dim BookRow As DataRow

            If Not BookTable Is Nothing AndAlso BookTable.Rows.Count > 0 Then
                For Each BookRow In BookTable.Rows
                    ' Books with no dbmaestra match get a null tab_enc from the left outer join
                    ' and are skipped.
                    If Not String.IsNullOrEmpty(BookRow.Item("tab_enc").ToString) Then
                        ' The builder is empty until the first select, so "union all" goes before
                        ' every select except the first.
                        If Not String.IsNullOrEmpty(ComprobanteQuery.ToString.Trim) Then
                            ComprobanteQuery.AppendLine("union all ")
                        End If
                        ' For books T1 and T2, series "A" and operation 15, this gives "select
                        ' <fields> from T1 where IsNull(FolioSeries,'') = 'A' and OperationId =
                        ' '15' and num_doc > 0", then "union all", then the same select on T2.
                        ' Quotes in the series are doubled, so O'B becomes 'O''B'. IsNull lets an
                        ' empty series match rows whose FolioSeries is NULL.
                        ComprobanteQuery.AppendLine(String.Format("select {0} from {1} where IsNull({2},'') = '{3}' and {4} = '{5}' and num_doc > 0", GetComprobanteFieldList(False), BookRow.Item("tab_enc").ToString.Trim, "FolioSeries", SerieName.Replace("'", "''"), "OperationId", OperationId))
                    End If
                Next
            End If

            ' No usable book table means there is nothing to query.
            If String.IsNullOrEmpty(ComprobanteQuery.ToString.Trim) Then
                Return Nothing
            End If

            Dim ComprobanteTable As DataTable
            ComprobanteTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(ComprobanteQuery.ToString, ConnectionString, 90)

            If Not ComprobanteTable Is Nothing AndAlso ComprobanteTable.Rows.Count > 0 Then
                ' Only the first row is mapped. Any further matches from other books are ignored.
                LocalComprobanteInfo = Me.GetComprobante(ComprobanteTable.Rows(0))
            End If

            Return LocalComprobanteInfo
        Catch ex As Exception
            ' The new exception keeps only the original message, prefixed with the method name.
            Dim Message As String = String.Format("CLS_ComprobanteDAO.GetComprobante: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New Exception(Message)
        End Try
    End Function

    ''' <summary>
    ''' PARA GUARDATA Segmentado
    ''' Extrae el comprobante cuando se busca por Num_Doc y BookId
    ''' </summary>
    ''' <returns></returns>
    Public Function GetComprobanteByBookIdNum_Doc(ByVal Num_Doc As String, ByVal BookId As String) As Core.EntityObjects.CLS_ComprobanteInfo
        ' Reads straight from the header table named dbENC plus BookId, with no book catalog
        ' lookup. Returns the first row with that num_doc, or Nothing.
        Try
            Dim LocalComprobanteInfo As Core.EntityObjects.CLS_ComprobanteInfo = Nothing

            Dim BookNumber As Long
            ' NumberStyles.None accepts digits only, with no sign or spaces. "12" passes, while "
            ' 12", "+12" and "0" are rejected. The original text, not the parsed number, becomes
            ' part of the table name, so "0012" selects dbENC0012.
            If Num_Doc Is Nothing OrElse Not Long.TryParse(BookId, Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, BookNumber) OrElse BookNumber <= 0 Then
                Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función")
            End If

            Dim ComprobanteQuery As String
            Dim ComprobanteTable As DataTable

            ' select * returns every column, so the optional columns reach the mapper whenever the
            ' table has them. The num_doc > 0 condition keeps zero and negative document numbers
            ' out.
            ComprobanteQuery = (String.Format("select * from dbENC{0} where {1} = '{2}' and {1} > 0", BookId, "num_doc", Num_Doc.Replace("'", "''")))
            ComprobanteTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(ComprobanteQuery, ConnectionString, 90)

            If Not ComprobanteTable Is Nothing AndAlso ComprobanteTable.Rows.Count > 0 Then
                LocalComprobanteInfo = Me.GetComprobante(ComprobanteTable.Rows(0))
            End If

            Return LocalComprobanteInfo
        Catch ex As Exception
            Dim Message As String = String.Format("CLS_ComprobanteDAO.GetComprobante: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New Exception(Message)
        End Try
    End Function


    Public Function GetComprobante(ByVal SerieName As String, ByVal OperationId As Integer, ByVal MesesConsulta As Integer) As Core.EntityObjects.CLS_ComprobanteInfo
        ' Same search as the two-argument overload, but limited to at most MesesConsulta books
        ' whose des_bloq sorts at or before the current month's name.
        Try
            Dim LocalComprobanteInfo As Core.EntityObjects.CLS_ComprobanteInfo = Nothing

            If SerieName Is Nothing OrElse OperationId <= 0 Then
                Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función")
            End If

            ' The year is padded to four digits and the month to two, so month 3 gives
            ' "eFact_Cfds" followed by the year and "03". The fixed width lets the string
            ' comparison below order names by year and then month.
            Dim _nombre_libro_inicial As String = String.Format("eFact_Cfds{0}{1}", Now.Year.ToString("0000"), Now.Month.ToString("00"))
            ' top limits the number of books, taken in descending cve_bloq order, and does not
            ' count calendar months. MesesConsulta = 0 returns no books, so the method returns
            ' Nothing.
            Dim BookTable As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("select top({0}) b.des_bloq, m.tab_enc from dbconf_bloq b left outer join dbmaestra m on (b.cve_bloq = m.cve_bloq) where b.des_bloq <= '{1}' and b.des_bloq like 'eFact_Cfds%' and b.estatus = 'A' order by b.cve_bloq desc", MesesConsulta, _nombre_libro_inicial), ConnectionString, 90)
            Dim ComprobanteQuery As New System.Text.StringBuilder
            Dim BookRow As DataRow

            If Not BookTable Is Nothing AndAlso BookTable.Rows.Count > 0 Then
                For Each BookRow In BookTable.Rows
                    If Not String.IsNullOrEmpty(BookRow.Item("tab_enc").ToString) Then
                        If Not String.IsNullOrEmpty(ComprobanteQuery.ToString.Trim) Then
                            ComprobanteQuery.AppendLine("union all ")
                        End If
                        ' Unlike the unbounded overload, FolioSeries is compared without IsNull,
                        ' so rows with a NULL series never match, even for an empty SerieName.
                        ComprobanteQuery.AppendLine(String.Format("select {0} from {1} where {2} = '{3}' and {4} = '{5}' and num_doc > 0", GetComprobanteFieldList(False), BookRow.Item("tab_enc").ToString.Trim, "FolioSeries", SerieName.Replace("'", "''"), "OperationId", OperationId))
                    End If
                Next
            End If

            If String.IsNullOrEmpty(ComprobanteQuery.ToString.Trim) Then
                Return Nothing
            End If

            Dim ComprobanteTable As DataTable
            ComprobanteTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(ComprobanteQuery.ToString, ConnectionString, 90)

            If Not ComprobanteTable Is Nothing AndAlso ComprobanteTable.Rows.Count > 0 Then
                LocalComprobanteInfo = Me.GetComprobante(ComprobanteTable.Rows(0))
            End If

            Return LocalComprobanteInfo
        Catch ex As Exception
            Dim Message As String = String.Format("CLS_ComprobanteDAO.GetComprobante: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New Exception(Message)
        End Try
    End Function

    Public Function GetComprobanteBySerieFolio(ByVal SerieName As String, ByVal FolioNumber As String) As Core.EntityObjects.CLS_ComprobanteInfo
        ' Searches every active book for the comprobante with the given series and folio number.
        ' Returns the first match mapped, or Nothing.
        Try
            Dim LocalComprobanteInfo As Core.EntityObjects.CLS_ComprobanteInfo = Nothing

            ' Only the series is required. A Nothing folio is turned into an empty string in the
            ' query.
            If SerieName Is Nothing Then
                Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función")
            End If

            ' This query and the one below pass no third argument to ExecuteDatatable, unlike the
            ' lookups by operation id.
            Dim BookTable As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("select b.des_bloq, m.tab_enc from dbconf_bloq b left outer join dbmaestra m on (b.cve_bloq = m.cve_bloq) where b.des_bloq like 'eFact_Cfds%' and b.estatus = 'A' order by b.cve_bloq desc", ConnectionString)
            Dim ComprobanteQuery As New System.Text.StringBuilder
            Dim BookRow As DataRow

            If Not BookTable Is Nothing AndAlso BookTable.Rows.Count > 0 Then
                For Each BookRow In BookTable.Rows
                    If Not String.IsNullOrEmpty(BookRow.Item("tab_enc").ToString) Then
                        If Not String.IsNullOrEmpty(ComprobanteQuery.ToString.Trim) Then
                            ComprobanteQuery.AppendLine("union all ")
                        End If
                        ' The folio is compared as text after converting the column to
                        ' nvarchar(50), with NULL read as 0. So "120" matches 120, "0120" does
                        ' not, and "0" matches rows with no folio. An empty folio text never
                        ' equals the converted value, so it matches nothing.
                        ComprobanteQuery.AppendLine(String.Format("select {0} from {1} where isnull({2}, '') = '{3}' and convert(nvarchar(50),isnull({4},0)) = '{5}' and num_doc > 0", GetComprobanteFieldList(False), BookRow.Item("tab_enc").ToString.Trim, "FolioSeries", SerieName.Replace("'", "''"), "FolioNumber", If(FolioNumber, "").Replace("'", "''")))
                    End If
                Next
            End If

            If String.IsNullOrEmpty(ComprobanteQuery.ToString.Trim) Then
                Return Nothing
            End If

            Dim ComprobanteTable As DataTable
            ComprobanteTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(ComprobanteQuery.ToString, ConnectionString)

            If Not ComprobanteTable Is Nothing AndAlso ComprobanteTable.Rows.Count > 0 Then
                LocalComprobanteInfo = Me.GetComprobante(ComprobanteTable.Rows(0))
            End If

            Return LocalComprobanteInfo
        Catch ex As Exception
            Dim Message As String = String.Format("CLS_ComprobanteDAO.GetComprobanteBySerieFolio: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New Exception(Message)
        End Try
    End Function

    Public Function GetComprobanteByUUID(ByVal UUID As String) As Core.EntityObjects.CLS_ComprobanteInfo
        ' Searches every active book for the comprobante with the given UUID. Returns the first
        ' match mapped, or Nothing.
        Try
            Dim LocalComprobanteInfo As Core.EntityObjects.CLS_ComprobanteInfo = Nothing

            ' Only Nothing is rejected. An empty UUID still builds a query, which matches only
            ' rows whose UUID is empty.
            If UUID Is Nothing Then
                Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función")
            End If

            Dim BookTable As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable("select b.des_bloq, m.tab_enc from dbconf_bloq b left outer join dbmaestra m on (b.cve_bloq = m.cve_bloq) where b.des_bloq like 'eFact_Cfds%' and b.estatus = 'A' order by b.cve_bloq desc", ConnectionString)
            Dim ComprobanteQuery As New System.Text.StringBuilder
            Dim BookRow As DataRow

            If Not BookTable Is Nothing AndAlso BookTable.Rows.Count > 0 Then
                For Each BookRow In BookTable.Rows
                    If Not String.IsNullOrEmpty(BookRow.Item("tab_enc").ToString) Then
                        If Not String.IsNullOrEmpty(ComprobanteQuery.ToString.Trim) Then
                            ComprobanteQuery.AppendLine("union all ")
                        End If
                        ' The UUID is compared exactly as passed, with no trimming, although the
                        ' mapper trims the UUID it reads back.
                        ComprobanteQuery.AppendLine(String.Format("select {0} from {1} where {2} = '{3}' and num_doc > 0", GetComprobanteFieldList(False), BookRow.Item("tab_enc").ToString.Trim, "UUID", UUID.Replace("'", "''")))
                    End If
                Next
            End If

            If String.IsNullOrEmpty(ComprobanteQuery.ToString.Trim) Then
                Return Nothing
            End If

            Dim ComprobanteTable As DataTable
            ComprobanteTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(ComprobanteQuery.ToString, ConnectionString)

            If Not ComprobanteTable Is Nothing AndAlso ComprobanteTable.Rows.Count > 0 Then
                LocalComprobanteInfo = Me.GetComprobante(ComprobanteTable.Rows(0))
            End If

            Return LocalComprobanteInfo
        Catch ex As Exception
            ' Same wrapping as the other lookups, prefixed with this method's name.
            Dim Message As String = String.Format("CLS_ComprobanteDAO.GetComprobanteByUUID: {0}", ex.Message)
            Console.WriteLine(Message)
            Throw New Exception(Message)
        End Try
    End Function

End Class
End Namespace
