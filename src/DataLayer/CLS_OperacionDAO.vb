Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Namespace DataLayer
    ''' <summary>
    ''' Data access for operations: header rows of an operation book (the series' BookId, or the
    ''' operation's own BookId), keyed by NUM_DOC and linked to their CFDI by ComprobanteBookId/ComprobanteId.
    ''' </summary>
    Public Class CLS_OperacionDAO
        Inherits CLS_BaseDataObject

        ''' <summary>
        ''' Reads and writes operation rows in the header table of a book, looking up the table name
        ''' from the book id on every call. Reads go through First, which builds a parameterized
        ''' SELECT over live rows (NUM_DOC &gt; 0) and maps the highest matching row into a
        ''' CLS_OperacionInfo. Whole-record writes pass the Fields list to the host's InsertinBook
        ''' and UpdateinBook. Status and link updates go through SetColumns, which changes only the
        ''' named columns of one row. Every query runs on the instance's ConnectionString, which
        ''' GetOperacionByComprobantePago can replace for all later calls.
        ''' </summary>
        Private Function Table(BookId As Integer) As String
            Return New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookId)
        End Function

        ''' <summary>The first live row (NUM_DOC &gt; 0) of the book matching Where with @p0, @p1 ... as Args.</summary>
        Private Function First(BookId As Integer, Where As String, ParamArray Args() As Object) As CLS_OperacionInfo
            ' Parameter names come from argument positions, so Where must use @p0 for the first
            ' argument, @p1 for the second, and so on; two arguments give the names {"@p0","@p1"}.
            ' The descending order makes the highest NUM_DOC win when several live rows match.
            Dim dt As DataTable = ExecuteDatatable($"SELECT * FROM {Table(BookId)} WHERE NUM_DOC > 0 AND {Where} ORDER BY NUM_DOC DESC",
                Args.Select(Function(a, i) "@p" & i).ToArray, Args)
            If dt.Rows.Count = 0 Then Return Nothing
            Dim r As DataRow = dt.Rows(0)
            ' Gives Nothing when the table lacks the column or the row holds NULL, so each
            ' optional field takes the default in its If. A table without PaidOn yields
            ' Date.MinValue, and one without EstadoPagado yields 0.
            Dim v = Function(c As String) If(dt.Columns.Contains(c) AndAlso Not IsDBNull(r(c)), r(c), Nothing)
            ' The ComprobanteBookId and ComprobanteId columns are read into CfdBookId and CfdId,
            ' the same pair UpdateOperacionComprobante writes back.
            Return New CLS_OperacionInfo With {.Id = r("NUM_DOC"), .BookId = BookId, .IsGenerated = CBool(If(v("IsGenerated"), False)),
                .IsCancelled = CBool(If(v("IsCancelled"), False)), .IsProgramado = CBool(If(v("IsProgramado"), False)), .IsPaid = CBool(If(v("IsPaid"), False)),
                .PaidOn = CDate(If(v("PaidOn"), Date.MinValue)), .EstadoPagado = CInt(If(v("EstadoPagado"), 0)), .FechaFactura = CDate(If(v("InvoiceDate"), Date.MinValue)),
                .FolioSerie = v("FolioSerie"), .FolioNumber = v("FolioNumber"), .UUID = v("UUID"), .CfdId = CInt(If(v("ComprobanteId"), 0)),
                .CfdBookId = CInt(If(v("ComprobanteBookId"), 0)), .Moneda = v("Moneda"), .Paridad = CDec(If(v("Paridad"), 0)),
                .Subtotal = CDec(If(v("SubTotal"), 0)), .TotalImporte = CDec(If(v("Total"), 0))}
        End Function

        ''' <summary>Sets the columns (name, value pairs) of the row NUM_DOC = Id; returns Id when a row changed, else 0.</summary>
        Private Function SetColumns(BookId As Integer, Id As Integer, ParamArray NameValues() As Object) As Integer
            Dim fields As New List(Of CLS_FieldValues)
            ' Pairs are taken two at a time from index 0, and a trailing name without a value is
            ' dropped. Five items give i = 0 and 2, so only two columns are set.
            For i As Integer = 0 To NameValues.Length - 2 Step 2
                fields.Add(New CLS_FieldValues(CStr(NameValues(i)), NameValues(i + 1)))
            Next
            ' Callers get the operation id back on success; any result of UpdateinBook that is not
            ' positive becomes 0.
            Return If(Functions.UpdateinBook(BookId, fields, Nothing, Id, ConnectionString) > 0, Id, 0)
        End Function

        Private Function Fields(Info As CLS_OperacionInfo) As List(Of CLS_FieldValues)
            With Info
                ' An unset FechaFactura (Date.MinValue) is sent as Nothing instead of the minimum
                ' date. The list leaves out the payment, scheduling, PDF and CFDI link columns, so
                ' Insert and Update never touch them; the SetColumns-based methods below write
                ' those.
                Return New List(Of CLS_FieldValues) From {New CLS_FieldValues("IsGenerated", .IsGenerated), New CLS_FieldValues("IsCancelled", .IsCancelled),
                    New CLS_FieldValues("InvoiceDate", If(.FechaFactura = Date.MinValue, Nothing, CObj(.FechaFactura))), New CLS_FieldValues("FolioSerie", .FolioSerie),
                    New CLS_FieldValues("FolioNumber", .FolioNumber), New CLS_FieldValues("UUID", .UUID), New CLS_FieldValues("Moneda", .Moneda),
                    New CLS_FieldValues("Paridad", .Paridad), New CLS_FieldValues("SubTotal", .Subtotal), New CLS_FieldValues("Total", .TotalImporte)}
            End With
        End Function

        Public Function Insert(SerieInfo As CLS_SerieInfo, OperacionInfo As CLS_OperacionInfo) As Integer
            ' The operation takes the series' book id, replacing any BookId the caller set.
            OperacionInfo.BookId = SerieInfo.BookId
            Return Insert(OperacionInfo)
        End Function

        Public Function Insert(OperacionInfo As CLS_OperacionInfo) As Integer
            ' The new NUM_DOC returned by the host is stored on the object as well as returned.
            OperacionInfo.Id = Functions.InsertinBook(OperacionInfo.BookId, Fields(OperacionInfo), Nothing, ConnectionString)
            Return OperacionInfo.Id
        End Function

        Public Function Update(OperacionInfo As CLS_OperacionInfo) As Integer
            ' The row is chosen by OperacionInfo.Id within OperacionInfo.BookId; the result
            ' follows the same id-or-0 rule as SetColumns.
            Return If(Functions.UpdateinBook(OperacionInfo.BookId, Fields(OperacionInfo), Nothing, OperacionInfo.Id, ConnectionString) > 0, OperacionInfo.Id, 0)
        End Function

        Public Function GetOperacion(SerieInfo As CLS_SerieInfo, OperacionInfo As CLS_OperacionInfo) As CLS_OperacionInfo
            ' Searches the series' book, not OperacionInfo.BookId; only OperacionInfo.Id is read
            ' from the second argument.
            Return First(SerieInfo.BookId, "NUM_DOC = @p0", OperacionInfo.Id)
        End Function

        ''' <summary>The operation in its own book (OperacionInfo.BookId) by number; the document type is not a column of the book.</summary>
        Public Function GetOperacion(TipoComprobante As CLS_TipoComprobanteInfo, OperacionInfo As CLS_OperacionInfo) As CLS_OperacionInfo
            ' Only OperacionInfo's BookId and Id are read, so the caller must have set the book
            ' id.
            Return First(OperacionInfo.BookId, "NUM_DOC = @p0", OperacionInfo.Id)
        End Function

        ''' <summary>The operation of the series' book whose number (its control number) is OperacionInfo.Id, cancelled or not.</summary>
        Public Function GetOperacionByNumeroControl(SerieInfo As CLS_SerieInfo, OperacionInfo As CLS_OperacionInfo) As CLS_OperacionInfo
            Return First(SerieInfo.BookId, "NUM_DOC = @p0", OperacionInfo.Id)
        End Function

        Public Function GetOperacionByComprobante(SerieInfo As CLS_SerieInfo, OperationBookId As Integer, OperationId As Integer) As CLS_OperacionInfo
            ' A book id of 0 or less falls back to the series' book. For example, (0, 25) searches
            ' NUM_DOC 25 in SerieInfo.BookId, while (14, 25) searches book 14.
            Return First(If(OperationBookId > 0, OperationBookId, SerieInfo.BookId), "NUM_DOC = @p0", OperationId)
        End Function

        ''' <summary>The payment operation Num_Doc of the eFact_Pagos book, read on ConnString when given.</summary>
        Public Function GetOperacionByComprobantePago(Num_Doc As String, Optional ConnString As String = "") As CLS_OperacionInfo
            ' The replacement stays on this instance, so every later call on it also uses
            ' ConnString.
            If ConnString <> "" Then ConnectionString = ConnString
            ' The payments book id is looked up by name on each call. CInt raises
            ' InvalidCastException when Num_Doc is not numeric text.
            Return First(New CLS_Conf_Bloq With {.ConnectionString = ConnectionString}.GetBookId("eFact_Pagos"), "NUM_DOC = @p0", CInt(Num_Doc))
        End Function

        Public Function GetOperacionPolizaCXCByUUID(SerieInfo As CLS_SerieInfo, UUID As String) As CLS_OperacionInfo
            ' An exact match on the UUID column; when several live rows share the UUID, the
            ' highest NUM_DOC is returned.
            Return First(SerieInfo.BookId, "UUID = @p0", UUID)
        End Function

        Public Function GetOperacionPolizaCXCByFolioNumber(SerieInfo As CLS_SerieInfo, FolioNumber As String) As CLS_OperacionInfo
            ' The folio series comes from SerieInfo.Serie, so a folio number is matched only
            ' within its own series.
            Return First(SerieInfo.BookId, "FolioSerie = @p0 AND FolioNumber = @p1", SerieInfo.Serie, FolioNumber)
        End Function

        ''' <summary>The number of the series' operation with that folio, as text; empty when there is none.</summary>
        Public Function getOperacionByFolioNumber(SerieInfo As CLS_SerieInfo, FolioNumber As String) As String
            Dim o As CLS_OperacionInfo = GetOperacionPolizaCXCByFolioNumber(SerieInfo, FolioNumber)
            Return If(o Is Nothing, "", o.Id.ToString)
        End Function

        ''' <summary>The highest operation number of the series' book; 0 when it has none.</summary>
        Public Function GetLastOperacion(serie As String) As Integer
            Dim s As CLS_SerieInfo = New CLS_SerieDAO With {.ConnectionString = ConnectionString}.GetSerieBySerie(serie)
            ' An unknown series returns 0 without querying any book.
            If s Is Nothing Then Return 0
            ' Soft-deleted rows, whose NUM_DOC is negative, are left out of the maximum.
            Return CInt(If(ExecuteScalar($"SELECT max(NUM_DOC) FROM {Table(s.BookId)} WHERE NUM_DOC > 0"), 0))
        End Function

        Public Function UpdateUUID(OperacionInfo As CLS_OperacionInfo) As Integer
            Return SetColumns(OperacionInfo.BookId, OperacionInfo.Id, "UUID", OperacionInfo.UUID)
        End Function

        ''' <summary>Links the operation to its CFDI: book, id, series, folio, UUID and date.</summary>
        Public Function UpdateOperacionComprobante(OperacionInfo As CLS_OperacionInfo) As Integer
            With OperacionInfo
                ' Writes six columns in one update. As in Fields, an unset FechaFactura is sent as
                ' Nothing rather than Date.MinValue.
                Return SetColumns(.BookId, .Id, "ComprobanteBookId", .CfdBookId, "ComprobanteId", .CfdId, "FolioSerie", .FolioSerie, "FolioNumber", .FolioNumber, "UUID", .UUID,
                                  "InvoiceDate", If(.FechaFactura = Date.MinValue, Nothing, CObj(.FechaFactura)))
            End With
        End Function

        Public Function UpdatePDFFile(OperacionInfo As CLS_OperacionInfo) As Integer
            ' Stamps the row with this machine's local time, not with a value taken from
            ' OperacionInfo.
            Return SetColumns(OperacionInfo.BookId, OperacionInfo.Id, "PDFGeneratedOn", Date.Now)
        End Function

        Public Function UpdateStatusGenerado(OperacionInfo As CLS_OperacionInfo, UUID As String) As Integer
            ' Only ever sets IsGenerated to True. In this class, only Update can write it back to
            ' False, through Fields.
            Return SetColumns(OperacionInfo.BookId, OperacionInfo.Id, "IsGenerated", True)
        End Function

        Public Function UpdateStatusPagado(OperacionInfo As CLS_OperacionInfo) As Integer
            ' PaidOn is written as given, so an unset date is stored as Date.MinValue, unlike
            ' InvoiceDate elsewhere in this class.
            Return SetColumns(OperacionInfo.BookId, OperacionInfo.Id, "IsProgramado", OperacionInfo.IsProgramado, "IsPaid", OperacionInfo.IsPaid, "PaidOn", OperacionInfo.PaidOn)
        End Function

        Public Function UpdateStatusPagado2(OperacionInfo As CLS_OperacionInfo) As Integer
            Return SetColumns(OperacionInfo.BookId, OperacionInfo.Id, "EstadoPagado", OperacionInfo.EstadoPagado)
        End Function

        ''' <summary>Stores the receivables policy folio (the operation's FolioNumber) as issued or, on cancellation, as cancelled.</summary>
        Public Function UpdateFolioPolizaCXC(OperacionInfo As CLS_OperacionInfo, EsCancelacion As Boolean) As Integer
            ' EsCancelacion picks the column. False stores FolioNumber in cxcFolioPoliza and True
            ' stores it in cxcFolioPolizaCanc, so the issue folio stays in place after a
            ' cancellation.
            Return SetColumns(OperacionInfo.BookId, OperacionInfo.Id, If(EsCancelacion, "cxcFolioPolizaCanc", "cxcFolioPoliza"), OperacionInfo.FolioNumber)
        End Function

        ''' <summary>Copies the CFDI of a temporary (TMP) prepayment onto its operation in the series' book.</summary>
        Public Function UpdatePrepagoTEMP(SerieInfo As CLS_SerieInfo, ComprobanteInfo As CLS_ComprobanteInfo) As Integer
            With ComprobanteInfo
                ' The row is found by ComprobanteInfo.OperationId in the series' book, and the
                ' ComprobanteId column receives the comprobante's own Id.
                Return SetColumns(SerieInfo.BookId, .OperationId, "ComprobanteBookId", .ComprobanteBookId, "ComprobanteId", .Id, "UUID", .UUID, "FolioNumber", .FolioNumber)
            End With
        End Function

        Public Function UpdatePedidoPreFactura(OperacionId As Integer, SerieName As String, Pedido As Integer) As Integer
            ' The series name is resolved to its book id before the row is updated.
            Dim s As CLS_SerieInfo = New CLS_SerieDAO With {.ConnectionString = ConnectionString}.GetSerieBySerie(SerieName)
            Return SetColumns(s.BookId, OperacionId, "Pedido", Pedido)
        End Function

        ''' <summary>Gives the payments book's ObservacionesPagos column room for long text.</summary>
        Public Function AlterObservacionesPagos() As Integer
            ' Widens the column in place with ALTER COLUMN; the return value is the count reported
            ' by ExecuteNonQuery.
            Return ExecuteNonQuery($"ALTER TABLE {Table(New CLS_Conf_Bloq With {.ConnectionString = ConnectionString}.GetBookId("eFact_Pagos"))} ALTER COLUMN ObservacionesPagos nvarchar(max)")
        End Function
    End Class
End Namespace
