Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Xml
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.OracleDataAccess

Namespace DataLayer
    ''' <summary>
    ''' Data access for the gMaestra book (one row per imported CFDI) and, for the bulk import, its
    ''' sibling books. Tables are resolved from book names; a FieldNames set whose UUID column ends
    ''' in SAT reads the gMaestraSAT book.
    ''' </summary>
    Public Class CLS_gMaestraDAL
        Inherits CLS_BaseDataObject

        ''' <summary>
        ''' Book name that HT resolves to the header table of the main record book. BookName returns
        ''' it, and BookOf appends SAT to it for the twin book. Every query on the main records
        ''' therefore starts from this constant, unless a subclass overrides BookName.
        ''' </summary>
        Public Const m_BookName As String = "gMaestra"
        ''' <summary>
        ''' Book that holds pre-invoice operations. InsertPreFacturas, UpdatePreFacturas,
        ''' GetEntityObjectsByUUIDPreFactura and GetOperaciones resolve its table from this name. It
        ''' takes the same field list as gMaestra; the schema filter drops any entry whose column
        ''' this table lacks.
        ''' </summary>
        Public Const m_BookNameOperacion As String = "gMaestraOperacion"
        ''' <summary>
        ''' Month names indexed from zero, so Meses(0) is month 1. MesNombre and MesNumero convert
        ''' through this array, and month queries compare the Mes column with these texts. A stored
        ''' Mes must hold one of these spellings to be found by month.
        ''' </summary>
        Private Shared ReadOnly Meses() As String = {"Enero", "Febrero", "Marzo", "Abril", "Mayo", "Junio", "Julio", "Agosto", "Septiembre", "Octubre", "Noviembre", "Diciembre"}
        ''' <summary>Housekeeping columns the host's book functions fill themselves.</summary>
        Private Shared ReadOnly Keys() As String = {"NUM_DOC", "IDDET", "CVE_BLOQ", "FHA_ALTA", "USUARIO", "NUMDOCPADRE", "BLQPADRE", "CONT_ENC"}
        ''' <summary>Book.Column=ParentBook: the links InsertBooksG turns from local into real ids.</summary>
        Private Shared ReadOnly Links() As String = {"gComprobanteENC.IdgMaestra=gMaestra", "gTraslados.IdComprobante=gComprobanteENC", "gRetenciones.IdComprobante=gComprobanteENC",
            "gRecibos.ComprobanteId=gComprobanteENC", "gBitacora.IdgMaestra=gMaestra", "ComplementosPagosPago.OperacionId=gMaestra",
            "ComplementosPagosDoctoRelacionado.OperacionId=ComplementosPagosPago", "ComplementosPagosImpuestos.OperacionId=ComplementosPagosPago",
            "ComplementosPagosTraslado.OperacionId=ComplementosPagosImpuestos", "ComplementosPagosRetencion.OperacionId=ComplementosPagosImpuestos",
            "gComercioExterior.OperacionId=gMaestra", "gComercioExteriorMercancia.OperacionId=gComercioExterior", "gMercanciaDescripcionEspecifica.OperacionId=gComercioExteriorMercancia"}
        ''' <summary>
        ''' Default column-name set. Reads fall back on it when no set is passed. GetFieldValues
        ''' always takes its names from here, so writes use these columns even when the record was
        ''' read with another set.
        ''' </summary>
        Private m_FieldName As New CLS_gMaestraInfo.FieldNames
        ''' <summary>
        ''' Per-UUID outcome table of the last ImportarFenreVikGuardata call, with UUID and
        ''' Resultado columns. LoadTableResult hands it out and returns an empty table while this is
        ''' still Nothing.
        ''' </summary>
        Private m_Result As DataTable

        ''' <summary>A book's rows gathered in memory by BuildDataBooksG before InsertBooksG writes them.</summary>
        Public Class GuardataBooks
            Public Property BookName As String
            Public Property DataContent As DataTable
        End Class

        ''' <summary>
        ''' The books that the bulk import fills, in the order InsertBooksG writes them. The caller
        ''' creates the list and adds one GuardataBooks per book, for example a schema from
        ''' GetTableSchemaG wrapped by AddDTToProcessG. AddRow skips a book that is absent or has no
        ''' columns without raising an error, so a missing entry drops that book's rows.
        ''' </summary>
        Public BooksList As List(Of GuardataBooks)
        ''' <summary>Next local (0-based) id of each book in BooksList; local ids equal row indexes.</summary>
        Public IdMaestra, IdComprobante, IdDetalleComprobante, IdImpuestoTras, IdImpuestoRet, IdPago, IdPagoDocto, IdPagoImpuesto, IdPagoRet, IdPagoTras,
            IdRecibo, IdBitacora, IdComercioExterior, IdComercioExteriorMercancia, IdMercanciaDescripcionEspecifica, IdFileAttach, IdImpuestoProducto As Integer

        ''' <summary>
        ''' Overridable. A subclass that returns another name redirects every query built on
        ''' HT(BookName) and BookOf to that book's tables, including the SAT twin, which becomes
        ''' that name plus SAT.
        ''' </summary>
        Public Overridable ReadOnly Property BookName As String
            Get
                Return m_BookName
            End Get
        End Property

        ''' <summary>
        ''' The default column-name set that List, First and every overload without a FieldNames
        ''' argument fall back on.
        ''' </summary>
        Public Overridable ReadOnly Property FieldName As CLS_gMaestraInfo.FieldNames
            Get
                Return m_FieldName
            End Get
        End Property

#Region "Helpers"
        ''' <summary>
        ''' Maps a book name to its header table by asking a new CLS_MAESTRA built on this
        ''' instance's connection string. Every query builder calls it again, so a DAL created with
        ''' another ConnectionString resolves table names in that database.
        ''' </summary>
        Private Function HT(Book As String) As String
            Return New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(Book)
        End Function

        Private Function BookOf(F As CLS_gMaestraInfo.FieldNames) As String
            ' Example: a set whose uuid column is named UUIDSAT reads gMaestraSAT, while one named
            ' UUID reads gMaestra. The suffix test ignores case, and a Nothing set stays on the
            ' base book.
            Return If(F IsNot Nothing AndAlso F.uuid.EndsWith("SAT", StringComparison.OrdinalIgnoreCase), BookName & "SAT", BookName)
        End Function

        Private Function Q(Sql As String, ParamArray nv() As Object) As DataTable
            ' Names and values alternate: Q(sql, "@Id", 5, "@O", "X") binds @Id to 5 and @O to X.
            ' A Nothing value is sent as DBNull. The pair count is Length \ 2, so a trailing name
            ' without a value is dropped. The query runs through the base class's ExecuteDatatable
            ' on ConnectionString.
            Return ExecuteDatatable(Sql, Enumerable.Range(0, nv.Length \ 2).Select(Function(i) CStr(nv(2 * i))).ToArray, Enumerable.Range(0, nv.Length \ 2).Select(Function(i) If(nv(2 * i + 1), DBNull.Value)).ToArray)
        End Function

        Private Function X(Sql As String, ParamArray nv() As Object) As Integer
            ' Same pairing as Q, but runs ExecuteNonQuery and returns the affected-row count. The
            ' Boolean update methods below treat a count above zero as success.
            Return ExecuteNonQuery(Sql, Enumerable.Range(0, nv.Length \ 2).Select(Function(i) CStr(nv(2 * i))).ToArray, Enumerable.Range(0, nv.Length \ 2).Select(Function(i) If(nv(2 * i + 1), DBNull.Value)).ToArray)
        End Function

        ''' <summary>Runs SQL on a connection (and transaction) the caller owns.</summary>
        Private Shared Function Run(Cn As SqlConnection, Tx As SqlTransaction, Sql As String, ParamArray nv() As Object) As DataTable
            ' The command is bound to the caller's connection and, when one is given, to its
            ' transaction. Nothing here opens or closes the connection, so it must already be
            ' open. Session objects such as #TEMP_MAESTRA created through it stay visible to later
            ' calls on the same connection.
            Using Cmd As New SqlCommand(Sql, Cn, Tx)
                ' Steps by two, pairing each name with the value after it. An odd trailing
                ' argument is ignored, and a Nothing value is sent as DBNull.
                For i = 0 To nv.Length - 2 Step 2
                    Cmd.Parameters.AddWithValue(CStr(nv(i)), If(nv(i + 1), DBNull.Value))
                Next
                Dim Dt As New DataTable
                Using R = Cmd.ExecuteReader
                    ' Load reads the whole result before the reader is disposed. Statements that
                    ' return no rows, such as CREATE, DROP, DELETE or SELECT INTO, yield an empty
                    ' table, which callers may ignore.
                    Dt.Load(R)
                End Using
                Return Dt
            End Using
        End Function

        ''' <summary>"@p0,@p1..." for a comma list, quoted or not; adds the names and values to nv.</summary>
        Private Shared Function InList(List As String, nv As List(Of Object), Optional P As String = "@o") As String
            ' Splits on commas and strips spaces and single quotes from each item. So "'A', 'B'"
            ' and "A,B" both give A and B, and blank items such as the one in "A,,B" vanish.
            Dim Items = If(List, "").Split(","c).Select(Function(s) s.Trim.Trim("'"c)).Where(Function(s) s <> "").ToList
            ' An empty or Nothing list still yields one parameter holding an empty string. The
            ' generated IN ( ) is therefore never empty SQL, and it matches only blank values.
            If Items.Count = 0 Then Items.Add("")
            For i = 0 To Items.Count - 1
                ' Each item gets the prefix plus its index: with prefix @o, items A and B become
                ' @o0=A and @o1=B. Two lists in one query need distinct prefixes, which is why
                ' grouping ids use @g and UUID lists use @u.
                nv.Add(P & i) : nv.Add(Items(i))
            Next
            Return String.Join(",", Items.Select(Function(s, i) P & i))
        End Function

        Private Shared Function MesNombre(Mes As String) As String
            ' A numeric text becomes the month name: "3" gives Marzo. Any other text passes
            ' through unchanged. A number outside 1 to 12 indexes past the array and raises an
            ' exception.
            Return If(IsNumeric(Mes), Meses(CInt(Mes) - 1), Mes)
        End Function

        Private Shared Function MesNumero(Mes As String) As Integer
            ' The reverse conversion: Marzo in any case, or "3", gives 3. An unknown name gives
            ' FindIndex -1 plus 1, that is 0. No MONTH() value equals 0, so a query using it
            ' returns no rows.
            Return If(IsNumeric(Mes), CInt(Mes), Array.FindIndex(Meses, Function(m) m.Equals(Mes, StringComparison.OrdinalIgnoreCase)) + 1)
        End Function

        ''' <summary>True when the row has the column and it is not NULL.</summary>
        Friend Shared Function HasField(Row As DataRow, Column As String) As Boolean
            ' Checks the column first, so a FieldNames entry naming a column that the row's table
            ' lacks is skipped instead of throwing.
            Return Row.Table.Columns.Contains(Column) AndAlso Not IsDBNull(Row(Column))
        End Function

        ''' <summary>As HasField, and not blank: a number, date or Yes/No field keeps its default for a blank text.</summary>
        Friend Shared Function HasValue(Row As DataRow, Column As String) As Boolean
            ' Used for numeric, date and Yes/No properties. A blank cell would fail the implicit
            ' conversion to the property's type, so the property keeps its default instead.
            Return HasField(Row, Column) AndAlso Row(Column).ToString.Trim <> String.Empty
        End Function

        ''' <summary>A Yes/No field read from a number (not 0 is Yes) or from a text (TRUE, S or SI is Yes).</summary>
        Friend Shared Function ToBoolean(Value As Object) As Boolean
            ' Numbers: 0 is No and any other value, such as 1, -1 or 2.5, is Yes.
            If IsNumeric(Value) Then Return CDbl(Value) <> 0
            ' Text is trimmed and upper-cased, so " si " is Yes, while NO, N, FALSE and any other
            ' text are No. A Boolean cell holding True ends as Yes whether it takes the number
            ' path or the text path.
            Return {"TRUE", "S", "SI"}.Contains(Value.ToString.Trim.ToUpper)
        End Function

        ''' <summary>
        ''' The values of a record that Table has columns for, as the book functions take them: a value
        ''' left Nothing, an unset date and the housekeeping columns are left out; a date goes as
        ''' yyyy-MM-dd HH:mm:ss.
        ''' </summary>
        Friend Shared Function GetTableFieldValues(Values As List(Of CLS_FieldValues), Table As DataTable) As List(Of CLS_FieldValues)
            Dim Result As New List(Of CLS_FieldValues)
            For Each Value As CLS_FieldValues In Values
                ' Skips values left Nothing, columns the target table lacks, and housekeeping
                ' columns. The Keys test upper-cases the name, so Num_Doc is skipped just like
                ' NUM_DOC.
                If Value.Value Is Nothing OrElse Not Table.Columns.Contains(Value.FieldName) OrElse Keys.Contains(Value.FieldName.ToUpper) Then Continue For
                If TypeOf Value.Value Is Date Then
                    ' Date.MinValue marks a date property that was never set. Leaving it out means
                    ' no value is sent for that column, instead of storing the minimum date.
                    If CDate(Value.Value) = Date.MinValue Then Continue For
                    ' The date is replaced by fixed-format text, so the book functions receive the
                    ' same layout whatever the machine's culture.
                    Value.Value = CDate(Value.Value).ToString("yyyy-MM-dd HH:mm:ss")
                End If
                Result.Add(Value)
            Next
            Return Result
        End Function

        Private Function List(Dt As DataTable, Optional F As CLS_gMaestraInfo.FieldNames = Nothing, Optional IncludeXML As Boolean = True) As List(Of CLS_gMaestraInfo)
            ' Maps each row with the given set, or with FieldName when F is Nothing.
            Dim L = Dt.Rows.Cast(Of DataRow).Select(Function(r) GetEntityObjects(r, If(F, FieldName))).ToList
            ' XML is read and then cleared. Excluding it lightens the returned objects but not the
            ' query, which still selects every column.
            If Not IncludeXML Then L.ForEach(Sub(i) i.XML = Nothing)
            Return L
        End Function

        Private Function First(Dt As DataTable, Optional F As CLS_gMaestraInfo.FieldNames = Nothing) As CLS_gMaestraInfo
            ' Only the first row counts; when several rows match, the others are ignored. An empty
            ' table gives Nothing.
            Return If(Dt.Rows.Count > 0, GetEntityObjects(Dt.Rows(0), If(F, FieldName)), Nothing)
        End Function

        ''' <summary>Rows of the month (name or number) and year, of the listed origins.</summary>
        Private Function ByMes(F As CLS_gMaestraInfo.FieldNames, Mes As String, Anio As Integer, Origen As String, IncludeCancelled As Boolean, Optional Extra As String = "") As DataTable
            ' The month goes through MesNombre because the Mes column holds names, so "3" and
            ' Marzo both query Marzo. The list starts with the month and year, and InList appends
            ' the origin parameters after them.
            Dim nv As New List(Of Object) From {"@Mes", MesNombre(Mes), "@Anio", Anio}
            ' Extra is appended as written and must begin with " AND". When IncludeCancelled is
            ' False, a NULL flag counts as not cancelled. Example: Origen "A,B" binds @o0=A and
            ' @o1=B after @Mes and @Anio.
            Return Q($"SELECT * FROM {HT(BookOf(F))} WHERE NUM_DOC > 0 AND {F.Mes} = @Mes AND {F.Año} = @Anio AND {F.Origen} IN ({InList(Origen, nv)}){If(IncludeCancelled, "", $" AND ISNULL({F.Cancelado}, 0) = 0")}{Extra}", nv.ToArray)
        End Function

        Private Function ByFechas(F As CLS_gMaestraInfo.FieldNames, Campo As String, Ini As Date, Fin As Date, Origen As String, Optional Extra As String = "", Optional nv As List(Of Object) = Nothing) As DataTable
            ' The caller may pass a list that already holds its own parameters, as the grouping
            ' filter does. The dates and origins are appended after those, so all names stay
            ' distinct.
            nv = If(nv, New List(Of Object))
            nv.AddRange({"@Ini", Ini, "@Fin", Fin})
            ' Both date bounds are inclusive. Origen Nothing drops the origin filter entirely. An
            ' empty Origen keeps the filter with one blank parameter and so matches only blank
            ' origins. Campo is a column name and goes into the SQL as given.
            Return Q($"SELECT * FROM {HT(BookOf(F))} WHERE NUM_DOC > 0 AND {Campo} >= @Ini AND {Campo} <= @Fin{If(Origen Is Nothing, "", $" AND {F.Origen} IN ({InList(Origen, nv)})")}{Extra}", nv.ToArray)
        End Function
#End Region

#Region "Entities and CRUD"
        ''' <summary>
        ''' Uses this instance's default column names.
        ''' </summary>
        Public Function GetEntityObjects(Row As DataRow) As CLS_gMaestraInfo
            Return GetEntityObjects(Row, FieldName)
        End Function

        ''' <summary>
        ''' Reads a record from a row of gMaestra or of a table with its columns (the SAT twin, the
        ''' source of an import, a join with the concept lines). A field whose column the row lacks
        ''' or holds NULL keeps its default; texts are trimmed.
        ''' </summary>
        Public Function GetEntityObjects(Row As DataRow, FieldName As CLS_gMaestraInfo.FieldNames) As CLS_gMaestraInfo
            ' Any failure, such as a cell that will not convert to its property's type, is
            ' rethrown as a plain Exception. Its message is prefixed with the method name, and the
            ' original exception type is not kept.
            Try
                Dim gMaestraInfo As New CLS_gMaestraInfo
                With gMaestraInfo
                    ' Numeric, date and Yes/No fields are copied through VB's implicit conversion
                    ' and guarded by HasValue. Text fields use HasField and are trimmed, so an
                    ' empty cell still sets an empty string rather than leaving the default.
                    If HasValue(Row, FieldName.ID) Then .ID = Row(FieldName.ID)
                    If HasValue(Row, FieldName.FechaPago) Then .FechaPago = Row(FieldName.FechaPago)
                    If HasValue(Row, FieldName.FechaFacturacion) Then .FechaFacturacion = Row(FieldName.FechaFacturacion)
                    If HasField(Row, FieldName.PeriodicidadPago) Then .PeriodicidadPago = Row(FieldName.PeriodicidadPago).ToString.Trim
                    If HasField(Row, FieldName.TipoNomina) Then .TipoNomina = Row(FieldName.TipoNomina).ToString.Trim
                    If HasValue(Row, FieldName.IsValid) Then .IsValid = ToBoolean(Row(FieldName.IsValid))
                    If HasValue(Row, FieldName.Cancelado) Then .Cancelado = ToBoolean(Row(FieldName.Cancelado))
                    If HasField(Row, FieldName.AcuseCancelado) Then .AcuseCancelado = Row(FieldName.AcuseCancelado).ToString.Trim
                    If HasField(Row, FieldName.Moneda) Then .Moneda = Row(FieldName.Moneda).ToString.Trim
                    If HasField(Row, FieldName.Informacion) Then .Informacion = Row(FieldName.Informacion).ToString.Trim
                    If HasValue(Row, FieldName.Año) Then .Año = Row(FieldName.Año)
                    If HasField(Row, FieldName.Mes) Then .Mes = Row(FieldName.Mes).ToString.Trim
                    If HasValue(Row, FieldName.AgrupacionId) Then .AgrupacionId = Row(FieldName.AgrupacionId)
                    If HasField(Row, FieldName.TipoComprobante) Then .TipoComprobante = Row(FieldName.TipoComprobante).ToString.Trim
                    If HasValue(Row, FieldName.FechaTimbrado) Then .FechaTimbrado = Row(FieldName.FechaTimbrado)
                    If HasField(Row, FieldName.Origen) Then .Origen = Row(FieldName.Origen).ToString.Trim
                    If HasField(Row, FieldName.uuid) Then .uuid = Row(FieldName.uuid).ToString.Trim
                    If HasField(Row, FieldName.Serie) Then .Serie = Row(FieldName.Serie).ToString.Trim
                    If HasField(Row, FieldName.Folio) Then .Folio = Row(FieldName.Folio).ToString.Trim
                    If HasField(Row, FieldName.RFCEmisor) Then .RFCEmisor = Row(FieldName.RFCEmisor).ToString.Trim
                    If HasField(Row, FieldName.RFCReceptor) Then .RFCReceptor = Row(FieldName.RFCReceptor).ToString.Trim
                    If HasField(Row, FieldName.RazonSocialEmisor) Then .RazonSocialEmisor = Row(FieldName.RazonSocialEmisor).ToString.Trim
                    If HasField(Row, FieldName.RazonSocialReceptor) Then .RazonSocialReceptor = Row(FieldName.RazonSocialReceptor).ToString.Trim
                    If HasValue(Row, FieldName.Subtotal) Then .Subtotal = Row(FieldName.Subtotal)
                    If HasValue(Row, FieldName.Descuento) Then .Descuento = Row(FieldName.Descuento)
                    If HasValue(Row, FieldName.Iva) Then .Iva = Row(FieldName.Iva)
                    If HasValue(Row, FieldName.Total) Then .Total = Row(FieldName.Total)
                    If HasField(Row, FieldName.XML) Then .XML = Row(FieldName.XML).ToString.Trim
                    If HasValue(Row, FieldName.IdPDF) Then .IdPDF = Row(FieldName.IdPDF)
                    If HasValue(Row, FieldName.TipoDeCambio) Then .TipoDeCambio = Row(FieldName.TipoDeCambio)
                    If HasField(Row, FieldName.ClaveNomina) Then .ClaveNomina = Row(FieldName.ClaveNomina).ToString.Trim
                    If HasValue(Row, FieldName.PolizaGenerada) Then .PolizaGenerada = ToBoolean(Row(FieldName.PolizaGenerada))
                    If HasValue(Row, FieldName.FechaGeneracionPoliza) Then .FechaGeneracionPoliza = Row(FieldName.FechaGeneracionPoliza)
                    If HasValue(Row, FieldName.CanceladoContabilizado) Then .CanceladoContabilizado = ToBoolean(Row(FieldName.CanceladoContabilizado))
                    If HasValue(Row, FieldName.ISHPorcentaje) Then .ISHPorcentaje = Row(FieldName.ISHPorcentaje)
                    If HasValue(Row, FieldName.ISHImporte) Then .ISHImporte = Row(FieldName.ISHImporte)
                    If HasValue(Row, FieldName.Sucursal) Then .Sucursal = Row(FieldName.Sucursal)
                    If HasField(Row, FieldName.VersionCFDI) Then .VersionCFDI = Row(FieldName.VersionCFDI).ToString.Trim
                    If HasField(Row, FieldName.Version) Then .Version = Row(FieldName.Version).ToString.Trim
                    If HasField(Row, FieldName.FormaDePago) Then .FormaDePago = Row(FieldName.FormaDePago).ToString.Trim
                    If HasField(Row, FieldName.MetodoDePago) Then .MetodoDePago = Row(FieldName.MetodoDePago).ToString.Trim
                    If HasField(Row, FieldName.EstatusSAT) Then .EstatusSAT = Row(FieldName.EstatusSAT).ToString.Trim
                    If HasField(Row, FieldName.FechaIniSAT) Then .FechaIniSAT = Row(FieldName.FechaIniSAT).ToString.Trim
                    If HasField(Row, FieldName.FechaUltSAT) Then .FechaUltSAT = Row(FieldName.FechaUltSAT).ToString.Trim
                    ' Addenda and SeConvirtioMXN are read by fixed column names, not through the
                    ' FieldNames set, so a twin-book set does not rename them.
                    If HasValue(Row, "Addenda") Then .Addenda = ToBoolean(Row("Addenda"))
                    If HasValue(Row, FieldName.MontoPago) Then .MontoPago = Row(FieldName.MontoPago)
                    If HasValue(Row, FieldName.FechaCancelacion) Then .FechaCancelacion = Row(FieldName.FechaCancelacion)
                    If HasValue(Row, FieldName.FechaCambioEstatus) Then .FechaCambioEstatus = Row(FieldName.FechaCambioEstatus)
                    If HasField(Row, FieldName.LugarExpedicion) Then .LugarExpedicion = Row(FieldName.LugarExpedicion).ToString.Trim
                    If HasValue(Row, "SeConvirtioMXN") Then .SeConvirtioMXN = ToBoolean(Row("SeConvirtioMXN"))
                    ' The concept-line fields are filled from any table that has these columns.
                    ' The detail query of GetEntityObjectsbyMesAño_Detalle_BRADEVIK supplies each
                    ' line's values under these names.
                    If HasValue(Row, FieldName.Cantidad) Then .cantidad = Row(FieldName.Cantidad)
                    If HasValue(Row, FieldName.valorUnitario) Then .valorUnitario = Row(FieldName.valorUnitario)
                    If HasValue(Row, FieldName.Importe) Then .Importe = Row(FieldName.Importe)
                    If HasValue(Row, FieldName.TrasladoTasaoCuota) Then .TrasladoTasaoCuota = Row(FieldName.TrasladoTasaoCuota)
                    If HasValue(Row, FieldName.TrasladoImporte) Then .TrasladoImporte = Row(FieldName.TrasladoImporte)
                    If HasValue(Row, FieldName.IvaTraslado) Then .IvaTraslado = Row(FieldName.IvaTraslado)
                    If HasValue(Row, FieldName.IEPSTraslado) Then .IEPSTraslado = Row(FieldName.IEPSTraslado)
                    If HasValue(Row, FieldName.RetencionBase) Then .RetencionBase = Row(FieldName.RetencionBase)
                    If HasValue(Row, FieldName.RetencionTasaoCuota) Then .RetencionTasaoCuota = Row(FieldName.RetencionTasaoCuota)
                    If HasValue(Row, FieldName.RetencionImporte) Then .RetencionImporte = Row(FieldName.RetencionImporte)
                    If HasValue(Row, FieldName.SubTotal_Mon_Doc) Then .SubTotal_Mon_Doc = Row(FieldName.SubTotal_Mon_Doc)
                    If HasValue(Row, FieldName.Descuento_Mon_Doc) Then .Descuento_Mon_Doc = Row(FieldName.Descuento_Mon_Doc)
                    If HasValue(Row, FieldName.Iva_Mon_Doc) Then .Iva_Mon_Doc = Row(FieldName.Iva_Mon_Doc)
                    If HasValue(Row, FieldName.Total_Mon_Doc) Then .Total_Mon_Doc = Row(FieldName.Total_Mon_Doc)
                    If HasValue(Row, FieldName.TotalMovimiento) Then .TotalMovimiento = Row(FieldName.TotalMovimiento)
                    If HasValue(Row, FieldName.TotalMovimientoMXM) Then .TotalMovimientoMXM = Row(FieldName.TotalMovimientoMXM)
                    If HasValue(Row, FieldName.DeduccionImporteSAT) Then .DeduccionImporteSAT = Row(FieldName.DeduccionImporteSAT)
                    If HasField(Row, FieldName.numOrden) Then .numOrden = Row(FieldName.numOrden).ToString.Trim
                    If HasField(Row, FieldName.Observaciones1) Then .Observaciones1 = Row(FieldName.Observaciones1).ToString.Trim
                    If HasField(Row, FieldName.Observaciones2) Then .Observaciones2 = Row(FieldName.Observaciones2).ToString.Trim
                    If HasField(Row, FieldName.Observaciones3) Then .Observaciones3 = Row(FieldName.Observaciones3).ToString.Trim
                    If HasField(Row, FieldName.Observaciones4) Then .Observaciones4 = Row(FieldName.Observaciones4).ToString.Trim
                    If HasField(Row, FieldName.Observaciones5) Then .Observaciones5 = Row(FieldName.Observaciones5).ToString.Trim
                    If HasField(Row, FieldName.Observaciones6) Then .Observaciones6 = Row(FieldName.Observaciones6).ToString.Trim
                    If HasField(Row, FieldName.Observaciones7) Then .Observaciones7 = Row(FieldName.Observaciones7).ToString.Trim
                    If HasField(Row, FieldName.Observaciones8) Then .Observaciones8 = Row(FieldName.Observaciones8).ToString.Trim
                    If HasField(Row, FieldName.Observaciones9) Then .Observaciones9 = Row(FieldName.Observaciones9).ToString.Trim
                    If HasField(Row, FieldName.Observaciones10) Then .Observaciones10 = Row(FieldName.Observaciones10).ToString.Trim
                    ' ExtraNumerico columns are created as FLOAT by AlterFieldsMaestra, but they
                    ' are read here as trimmed text.
                    If HasField(Row, FieldName.ExtraNumerico1) Then .ExtraNumerico1 = Row(FieldName.ExtraNumerico1).ToString.Trim
                    If HasField(Row, FieldName.ExtraNumerico2) Then .ExtraNumerico2 = Row(FieldName.ExtraNumerico2).ToString.Trim
                    If HasField(Row, FieldName.ExtraNumerico3) Then .ExtraNumerico3 = Row(FieldName.ExtraNumerico3).ToString.Trim
                    If HasField(Row, FieldName.ExtraNumerico4) Then .ExtraNumerico4 = Row(FieldName.ExtraNumerico4).ToString.Trim
                    If HasField(Row, FieldName.ExtraNumerico5) Then .ExtraNumerico5 = Row(FieldName.ExtraNumerico5).ToString.Trim
                    If HasField(Row, FieldName.ExtraNumerico6) Then .ExtraNumerico6 = Row(FieldName.ExtraNumerico6).ToString.Trim
                    If HasField(Row, FieldName.ExtraNumerico7) Then .ExtraNumerico7 = Row(FieldName.ExtraNumerico7).ToString.Trim
                    If HasField(Row, FieldName.ExtraNumerico8) Then .ExtraNumerico8 = Row(FieldName.ExtraNumerico8).ToString.Trim
                    If HasField(Row, FieldName.ExtraNumerico9) Then .ExtraNumerico9 = Row(FieldName.ExtraNumerico9).ToString.Trim
                    If HasField(Row, FieldName.ExtraNumerico10) Then .ExtraNumerico10 = Row(FieldName.ExtraNumerico10).ToString.Trim
                    If HasField(Row, FieldName.ClaveProdServ) Then .ClaveProdServ = Row(FieldName.ClaveProdServ).ToString.Trim
                    If HasField(Row, FieldName.noIdentificacion) Then .noIdentificacion = Row(FieldName.noIdentificacion).ToString.Trim
                    If HasField(Row, FieldName.Descripcion) Then .Descripcion = Row(FieldName.Descripcion).ToString.Trim
                    If HasField(Row, FieldName.unidad) Then .unidad = Row(FieldName.unidad).ToString.Trim
                    If HasField(Row, FieldName.ClaveUnidad) Then .ClaveUnidad = Row(FieldName.ClaveUnidad).ToString.Trim
                    If HasField(Row, FieldName.UUID_ECCombustible) Then .UUID_ECCombustible = Row(FieldName.UUID_ECCombustible).ToString.Trim
                    If HasField(Row, FieldName.TipoOperacion_ECCombustible) Then .TipoOperacion_ECCombustible = Row(FieldName.TipoOperacion_ECCombustible).ToString.Trim
                    If HasField(Row, FieldName.NumeroDeCuenta_ECCombustible) Then .NumeroDeCuenta_ECCombustible = Row(FieldName.NumeroDeCuenta_ECCombustible).ToString.Trim
                    If HasValue(Row, FieldName.SubTotal_ECCombustible) Then .SubTotal_ECCombustible = Row(FieldName.SubTotal_ECCombustible)
                    If HasValue(Row, FieldName.Total_ECCombustible) Then .Total_ECCombustible = Row(FieldName.Total_ECCombustible)
                    If HasValue(Row, FieldName.RET_ISR_ORIGINAL) Then .RET_ISR_ORIGINAL = Row(FieldName.RET_ISR_ORIGINAL)
                    If HasValue(Row, FieldName.RET_IVA_MXM) Then .RET_IVA_MXM = Row(FieldName.RET_IVA_MXM)
                    If HasValue(Row, FieldName.RET_ISR_MXM) Then .RET_ISR_MXM = Row(FieldName.RET_ISR_MXM)
                    If HasValue(Row, FieldName.RET_IVA_ORIGINAL) Then .RET_IVA_ORIGINAL = Row(FieldName.RET_IVA_ORIGINAL)
                    If HasValue(Row, FieldName.RET_IEPS_MXM) Then .RET_IEPS_MXM = Row(FieldName.RET_IEPS_MXM)
                    If HasValue(Row, FieldName.Descuento_MXN) Then .Descuento_MXN = Row(FieldName.Descuento_MXN)
                End With
                Return gMaestraInfo
            Catch ex As Exception
                Throw New Exception(String.Format("GetEntityObjects: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' The values of a record for the columns of gMaestra (or gMaestraOperacion): Yes/No fields as
        ''' 1/0. Version and UUID take VersionCFDI and UUID_ECCombustible when they are Nothing.
        ''' </summary>
        Private Function GetFieldValues(gMaestraInfo As CLS_gMaestraInfo) As List(Of CLS_FieldValues)
            Try
                ' Names always come from m_FieldName, never from a caller's set, so every write
                ' goes to the default columns.
                Dim FN As CLS_gMaestraInfo.FieldNames = m_FieldName
                ' Builds the complete list every time. GetTableFieldValues then removes the
                ' entries whose columns the target book lacks, so one list serves both gMaestra
                ' and gMaestraOperacion.
                Dim Values As New List(Of CLS_FieldValues)
                With gMaestraInfo
                    ' ID is not in the list: the key is NUM_DOC, which the book functions assign
                    ' on insert and receive as a separate argument on update.
                    Values.Add(New CLS_FieldValues(FN.FechaPago, .FechaPago, ModEnums.FieldType.DateTime))
                    Values.Add(New CLS_FieldValues(FN.FechaFacturacion, .FechaFacturacion, ModEnums.FieldType.DateTime))
                    Values.Add(New CLS_FieldValues(FN.PeriodicidadPago, .PeriodicidadPago, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.TipoNomina, .TipoNomina, ModEnums.FieldType.Texto))
                    ' Yes/No fields are stored as 1 or 0. ToBoolean reads them back, treating any
                    ' non-zero value as Yes.
                    Values.Add(New CLS_FieldValues(FN.IsValid, If(.IsValid, 1, 0), ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Cancelado, If(.Cancelado, 1, 0), ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.AcuseCancelado, .AcuseCancelado, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Moneda, .Moneda, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Informacion, .Informacion, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Año, .Año, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Mes, .Mes, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.AgrupacionId, .AgrupacionId, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.TipoComprobante, .TipoComprobante, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.FechaTimbrado, .FechaTimbrado, ModEnums.FieldType.DateTime))
                    Values.Add(New CLS_FieldValues(FN.Origen, .Origen, ModEnums.FieldType.Texto))
                    ' The If falls back only when uuid is Nothing. An empty string is written as
                    ' it is, and UUID_ECCombustible is then not used.
                    Values.Add(New CLS_FieldValues(FN.uuid, If(.uuid, .UUID_ECCombustible), ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Serie, .Serie, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Folio, .Folio, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.RFCEmisor, .RFCEmisor, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.RFCReceptor, .RFCReceptor, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.RazonSocialEmisor, .RazonSocialEmisor, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.RazonSocialReceptor, .RazonSocialReceptor, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Subtotal, .Subtotal, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Descuento, .Descuento, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Iva, .Iva, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Total, .Total, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.XML, .XML, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.IdPDF, .IdPDF, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.TipoDeCambio, .TipoDeCambio, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.ClaveNomina, .ClaveNomina, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.PolizaGenerada, If(.PolizaGenerada, 1, 0), ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.FechaGeneracionPoliza, .FechaGeneracionPoliza, ModEnums.FieldType.DateTime))
                    Values.Add(New CLS_FieldValues(FN.CanceladoContabilizado, If(.CanceladoContabilizado, 1, 0), ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.ISHPorcentaje, .ISHPorcentaje, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.ISHImporte, .ISHImporte, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Sucursal, .Sucursal, ModEnums.FieldType.Numeric))
                    ' The same Nothing-only fallback applies here: Version wins unless it is
                    ' Nothing, and then VersionCFDI is written.
                    Values.Add(New CLS_FieldValues(FN.Version, If(.Version, .VersionCFDI), ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.FormaDePago, .FormaDePago, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.MetodoDePago, .MetodoDePago, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.EstatusSAT, .EstatusSAT, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.FechaIniSAT, .FechaIniSAT, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.FechaUltSAT, .FechaUltSAT, ModEnums.FieldType.Texto))
                    ' Fixed names again, matching the fixed names GetEntityObjects reads for these
                    ' two flags.
                    Values.Add(New CLS_FieldValues("Addenda", If(.Addenda, 1, 0), ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.MontoPago, .MontoPago, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.FechaCancelacion, .FechaCancelacion, ModEnums.FieldType.DateTime))
                    Values.Add(New CLS_FieldValues(FN.FechaCambioEstatus, .FechaCambioEstatus, ModEnums.FieldType.DateTime))
                    Values.Add(New CLS_FieldValues(FN.LugarExpedicion, .LugarExpedicion, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("SeConvirtioMXN", If(.SeConvirtioMXN, 1, 0), ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Cantidad, .cantidad, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.valorUnitario, .valorUnitario, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Importe, .Importe, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.TrasladoTasaoCuota, .TrasladoTasaoCuota, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.TrasladoImporte, .TrasladoImporte, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.IvaTraslado, .IvaTraslado, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.IEPSTraslado, .IEPSTraslado, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.RetencionBase, .RetencionBase, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.RetencionTasaoCuota, .RetencionTasaoCuota, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.RetencionImporte, .RetencionImporte, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.SubTotal_Mon_Doc, .SubTotal_Mon_Doc, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Descuento_Mon_Doc, .Descuento_Mon_Doc, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Iva_Mon_Doc, .Iva_Mon_Doc, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Total_Mon_Doc, .Total_Mon_Doc, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.TotalMovimiento, .TotalMovimiento, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.TotalMovimientoMXM, .TotalMovimientoMXM, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.DeduccionImporteSAT, .DeduccionImporteSAT, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.numOrden, .numOrden, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Observaciones1, .Observaciones1, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Observaciones2, .Observaciones2, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Observaciones3, .Observaciones3, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Observaciones4, .Observaciones4, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Observaciones5, .Observaciones5, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Observaciones6, .Observaciones6, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Observaciones7, .Observaciones7, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Observaciones8, .Observaciones8, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Observaciones9, .Observaciones9, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Observaciones10, .Observaciones10, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.ExtraNumerico1, .ExtraNumerico1, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.ExtraNumerico2, .ExtraNumerico2, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.ExtraNumerico3, .ExtraNumerico3, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.ExtraNumerico4, .ExtraNumerico4, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.ExtraNumerico5, .ExtraNumerico5, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.ExtraNumerico6, .ExtraNumerico6, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.ExtraNumerico7, .ExtraNumerico7, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.ExtraNumerico8, .ExtraNumerico8, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.ExtraNumerico9, .ExtraNumerico9, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.ExtraNumerico10, .ExtraNumerico10, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.ClaveProdServ, .ClaveProdServ, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.noIdentificacion, .noIdentificacion, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Descripcion, .Descripcion, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.unidad, .unidad, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.ClaveUnidad, .ClaveUnidad, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.TipoOperacion_ECCombustible, .TipoOperacion_ECCombustible, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.NumeroDeCuenta_ECCombustible, .NumeroDeCuenta_ECCombustible, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.RET_ISR_ORIGINAL, .RET_ISR_ORIGINAL, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.RET_IVA_MXM, .RET_IVA_MXM, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.RET_ISR_MXM, .RET_ISR_MXM, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.RET_IVA_ORIGINAL, .RET_IVA_ORIGINAL, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.RET_IEPS_MXM, .RET_IEPS_MXM, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Descuento_MXN, .Descuento_MXN, ModEnums.FieldType.Numeric))
                End With
                Return Values
            Catch ex As Exception
                Throw New Exception(String.Format("GetFieldValues: {0}", ex.Message))
            End Try
        End Function

        Public Function GetEntityObjects() As List(Of CLS_gMaestraInfo)
            ' Every live record. NUM_DOC > 0 hides the rows that Delete turned negative, as every
            ' read in this class does.
            Return List(Q($"SELECT * FROM {HT(BookName)} WHERE NUM_DOC > 0"))
        End Function

        Public Function GetEntityObjects(Id As Integer) As CLS_gMaestraInfo
            ' The id is the NUM_DOC. A deleted record, whose NUM_DOC is negative, is not found,
            ' and the result is Nothing.
            Return First(Q($"SELECT * FROM {HT(BookName)} WHERE NUM_DOC > 0 AND NUM_DOC = @Id", "@Id", Id))
        End Function

        Public Function GetEntityObjects(Origen As String) As List(Of CLS_gMaestraInfo)
            Return GetEntityObjects(Origen, FieldName)
        End Function

        Public Function GetEntityObjects(Origen As String, FieldName As CLS_gMaestraInfo.FieldNames) As List(Of CLS_gMaestraInfo)
            ' Exact match on the origin column of the book that BookOf picks. A twin-style set
            ' therefore reads the SAT book with its own column names.
            Return List(Q($"SELECT * FROM {HT(BookOf(FieldName))} WHERE NUM_DOC > 0 AND {FieldName.Origen} = @Origen", "@Origen", Origen), FieldName)
        End Function

        Public Function GetEntityObjectsByUUID(UUID As String) As CLS_gMaestraInfo
            Return GetEntityObjectsByUUID(UUID, FieldName)
        End Function

        Public Function GetEntityObjectsByUUID(UUID As String, FieldName As CLS_gMaestraInfo.FieldNames) As CLS_gMaestraInfo
            ' Equality on the set's uuid column. The first live match wins, and no match gives
            ' Nothing.
            Return First(Q($"SELECT * FROM {HT(BookOf(FieldName))} WHERE NUM_DOC > 0 AND {FieldName.uuid} = @UUID", "@UUID", UUID), FieldName)
        End Function

        Public Function GetEntityObjectsByUUID(UUID As String, conn As String) As CLS_gMaestraInfo
            ' Builds a second DAL on the given connection string. That instance uses its own
            ' default FieldName, not this one's.
            Return New CLS_gMaestraDAL With {.ConnectionString = conn}.GetEntityObjectsByUUID(UUID)
        End Function

        ''' <summary>The host's transaction runs no parameters, so the read goes through the connection string.</summary>
        Public Function GetEntityObjectsByUUID(UUID As String, Transaction As CLS_SqlCommandWithTransaction) As CLS_gMaestraInfo
            Return GetEntityObjectsByUUID(UUID)
        End Function

        ''' <summary>Reads gBookName, or its SAT twin when Satellite is 1.</summary>
        Public Function GetEntityObjectsByUUID(Satellite As Integer, gBookName As String, UUID As String, FieldName As CLS_gMaestraInfo.FieldNames) As CLS_gMaestraInfo
            ' Satellite 1 appends SAT to the book name; any other value reads gBookName itself.
            ' The set must name that table's columns.
            Return First(Q($"SELECT * FROM {HT(gBookName & If(Satellite = 1, "SAT", ""))} WHERE NUM_DOC > 0 AND {FieldName.uuid} = @UUID", "@UUID", UUID), FieldName)
        End Function

        Public Function GetEntityObjectsByUUIDPreFactura(UUID As String) As CLS_gMaestraInfo
            ' Reads the operations book by its literal UUID column, and maps the row with the
            ' default field names.
            Return First(Q($"SELECT * FROM {HT(m_BookNameOperacion)} WHERE NUM_DOC > 0 AND UUID = @UUID", "@UUID", UUID))
        End Function

        Public Function GetEntityObjectsByUUIDFenreVik(UUID As String, ConexionFenreVik As String) As CLS_gMaestraInfo
            Return GetEntityObjectsByUUID(UUID, ConexionFenreVik)
        End Function

        Public Function Insert(gMaestraInfo As CLS_gMaestraInfo) As Integer
            ' GetTableSchemaG(BookName, "1") supplies the header table's columns, so values for
            ' columns the table lacks are dropped. The id returned by the host is stored on the
            ' record before it is returned, so the same object can go on to Update.
            gMaestraInfo.ID = Functions.InsertinBook(BookName, GetTableFieldValues(GetFieldValues(gMaestraInfo), GetTableSchemaG(BookName, "1")), Nothing, ConnectionString)
            Return gMaestraInfo.ID
        End Function

        Public Function Insert(gMaestraInfo As CLS_gMaestraInfo, conn As String) As Integer
            Return New CLS_gMaestraDAL With {.ConnectionString = conn}.Insert(gMaestraInfo)
        End Function

        ''' <summary>The host's book functions take no transaction; the id is also set on the record.</summary>
        Public Function Insert(gMaestraInfo As CLS_gMaestraInfo, Transaction As CLS_SqlCommandWithTransaction) As Integer
            ' The write runs on ConnectionString, outside the caller's transaction, so rolling
            ' that transaction back does not undo it.
            Return Insert(gMaestraInfo)
        End Function

        Public Function Update(gMaestraInfo As CLS_gMaestraInfo) As Integer
            ' Same filtering as Insert, with the record's ID selecting the row. Dates left at
            ' Date.MinValue and values left Nothing are not sent, so those columns are not part of
            ' this update.
            Return Functions.UpdateinBook(BookName, GetTableFieldValues(GetFieldValues(gMaestraInfo), GetTableSchemaG(BookName, "1")), Nothing, gMaestraInfo.ID, ConnectionString)
        End Function

        Public Function Update(gMaestraInfo As CLS_gMaestraInfo, conn As String) As Integer
            Return New CLS_gMaestraDAL With {.ConnectionString = conn}.Update(gMaestraInfo)
        End Function

        Public Function Update(gMaestraInfo As CLS_gMaestraInfo, Transaction As CLS_SqlCommandWithTransaction) As Integer
            ' Like the insert overload, this writes on ConnectionString, independent of the passed
            ' transaction.
            Return Update(gMaestraInfo)
        End Function

        Public Function InsertPreFacturas(gMaestraInfo As CLS_gMaestraInfo) As Integer
            ' Same as Insert but against gMaestraOperacion. The field list is filtered by that
            ' table's own schema.
            gMaestraInfo.ID = Functions.InsertinBook(m_BookNameOperacion, GetTableFieldValues(GetFieldValues(gMaestraInfo), GetTableSchemaG(m_BookNameOperacion, "1")), Nothing, ConnectionString)
            Return gMaestraInfo.ID
        End Function

        Public Function InsertPreFacturas(gMaestraInfo As CLS_gMaestraInfo, Transaction As CLS_SqlCommandWithTransaction) As Integer
            Return InsertPreFacturas(gMaestraInfo)
        End Function

        Public Function UpdatePreFacturas(gMaestraInfo As CLS_gMaestraInfo) As Integer
            ' Updates the operation record whose NUM_DOC equals the record's ID, with the same
            ' schema filtering.
            Return Functions.UpdateinBook(m_BookNameOperacion, GetTableFieldValues(GetFieldValues(gMaestraInfo), GetTableSchemaG(m_BookNameOperacion, "1")), Nothing, gMaestraInfo.ID, ConnectionString)
        End Function

        Public Function UpdatePreFacturas(gMaestraInfo As CLS_gMaestraInfo, Transaction As CLS_SqlCommandWithTransaction) As Integer
            Return UpdatePreFacturas(gMaestraInfo)
        End Function

        ''' <summary>Returns the new id as text.</summary>
        Public Function InsertarNominaWsFenreVik(gMaestra As CLS_gMaestraInfo, ConexionFenreVik As String) As String
            ' The id comes back as text, for example 57 becomes "57".
            Return CStr(Insert(gMaestra, ConexionFenreVik))
        End Function

        ''' <summary>Soft delete: NUM_DOC turns negative. Returns the rows changed.</summary>
        Public Function Delete(Id As Integer) As Integer
            ' Multiplying by -1 hides the record from every NUM_DOC > 0 query while keeping its
            ' data, so id 42 becomes -42. A second call finds nothing, because the WHERE looks for
            ' the positive id, and returns 0.
            Return X($"UPDATE {HT(BookName)} SET NUM_DOC = NUM_DOC * -1 WHERE NUM_DOC = @Id", "@Id", Id)
        End Function

        Public Function GetComprobanteId(UUID As String) As Integer
            ' Looks in the literal UUID column of the default book. A result of 0 means no live
            ' record, and ImportarFenreVikGuardata relies on this as its test for a UUID not yet
            ' imported.
            Dim Dt = Q($"SELECT NUM_DOC FROM {HT(BookName)} WHERE NUM_DOC > 0 AND UUID = @UUID", "@UUID", UUID)
            Return If(Dt.Rows.Count > 0, CInt(Dt.Rows(0)(0)), 0)
        End Function

        ''' <summary>True when the record is cancelled.</summary>
        Public Function GetComprobanteStatus(UUID As String) As Boolean
            Dim Info = GetEntityObjectsByUUID(UUID)
            ' A UUID with no live record reads as not cancelled.
            Return Info IsNot Nothing AndAlso Info.Cancelado
        End Function

        ''' <summary>The storage document id of a UUID's XML is the record's NUM_DOC.</summary>
        Public Function GetGenericXMLId(UUID As String) As Integer
            Return GetComprobanteId(UUID)
        End Function

        Public Function GetUUIDByID(ID As String) As String
            ' There is no NUM_DOC > 0 filter, so a negative id reaches a deleted record. CInt
            ' throws on text that is not a whole number.
            Dim Dt = Q($"SELECT UUID FROM {HT(BookName)} WHERE NUM_DOC = @Id", "@Id", CInt(ID))
            Return If(Dt.Rows.Count > 0, Dt.Rows(0)(0).ToString, String.Empty)
        End Function

        Public Function GetAcuseCancelado(gMaestraID As Integer) As String
            ' When the id is not found or the record is deleted, the result is an empty string,
            ' not Nothing.
            Dim Info = GetEntityObjects(gMaestraID)
            Return If(Info Is Nothing, String.Empty, Info.AcuseCancelado)
        End Function

        Public Function GetAcuseCancelado(UUID As String) As String
            Dim Info = GetEntityObjectsByUUID(UUID)
            Return If(Info Is Nothing, String.Empty, Info.AcuseCancelado)
        End Function

        Public Function GetDtMaestraById(Id As Integer) As DataTable
            ' Unlike GetEntityObjects(Id), this has no live-record filter, so a deleted record's
            ' negative id returns that row.
            Return Q($"SELECT * FROM {HT(BookName)} WHERE NUM_DOC = @Id", "@Id", Id)
        End Function

        Public Function GetEntityObjectsNoContablilizadas() As List(Of CLS_gMaestraInfo)
            ' Loads every live record, XML included, and filters in memory on the policy flag.
            Return GetEntityObjects().Where(Function(i) Not i.PolizaGenerada).ToList
        End Function

        Public Function ExistenFacturas(IdAgrupacion As Integer) As Boolean
            ' Grouping 0 is what resetAgrupacionByIdAgrupacion writes for ungrouped records.
            ' ExistenFacturas(0) is therefore True whenever any live record is ungrouped.
            Return Q($"SELECT NUM_DOC FROM {HT(BookName)} WHERE NUM_DOC > 0 AND AgrupacionId = @Id", "@Id", IdAgrupacion).Rows.Count > 0
        End Function

        ''' <summary>Moves every record of one grouping to another; the host's transaction takes no parameters, so it runs on the connection string.</summary>
        Public Function UpdateIdAgrupaciones(BookName As String, newIdAgrupacion As Integer, oldIdAgrupacion As Integer, transaction As CLS_SqlCommandWithTransaction) As Integer
            ' The BookName parameter shadows the property, so the caller picks the table. There is
            ' no NUM_DOC filter, so deleted rows move as well.
            Return X($"UPDATE {HT(BookName)} SET AgrupacionId = @New WHERE AgrupacionId = @Old", "@New", newIdAgrupacion, "@Old", oldIdAgrupacion)
        End Function

        ''' <summary>Takes the records of a grouping out of it (AgrupacionId 0); returns how many.</summary>
        Public Function resetAgrupacionByIdAgrupacion(IdAgrupacion As Integer) As String
            ' Returns the affected-row count as text, for example "3".
            Return CStr(X($"UPDATE {HT(BookName)} SET AgrupacionId = 0 WHERE AgrupacionId = @Id", "@Id", IdAgrupacion))
        End Function

        Public Sub UpdateStatus(gMaestraId As Integer, estatus As Boolean)
            ' Sets only the flag. FechaCancelacion and Informacion keep their values, unlike
            ' UpdateStatusAndFhaCancel and UpdateStatus_UUIDs. No live-record filter applies.
            X($"UPDATE {HT(BookName)} SET Cancelado = @C WHERE NUM_DOC = @Id", "@C", If(estatus, 1, 0), "@Id", gMaestraId)
        End Sub

        Public Sub UpdateStatusAndFhaCancel(gMaestraId As Integer, estatus As Boolean, FechaCancelacion As DateTime)
            ' Writes the flag and the given cancellation date together, matching on NUM_DOC only.
            X($"UPDATE {HT(BookName)} SET Cancelado = @C, FechaCancelacion = @F WHERE NUM_DOC = @Id", "@C", If(estatus, 1, 0), "@F", FechaCancelacion, "@Id", gMaestraId)
        End Sub

        ''' <summary>Marks the listed UUIDs (a quoted comma list) as cancelled.</summary>
        Public Sub UpdateStatus_UUIDs(UUIDs As String)
            ' The Informacion parameter is placed first, so the UUID parameters that InList
            ' appends (@o0, @o1, ...) follow it in the same list.
            Dim nv As New List(Of Object) From {"@I", "Cancelado"}
            ' An empty list binds one blank parameter, so only records with a blank UUID would
            ' change.
            X($"UPDATE {HT(BookName)} SET Cancelado = 1, Informacion = @I WHERE UUID IN ({InList(UUIDs, nv)})", nv.ToArray)
        End Sub

        Public Function ActualizarFechaCambioEstatus(gMaestraInfo As CLS_gMaestraInfo) As Boolean
            With gMaestraInfo
                ' FechaCambioEstatus is stamped with this machine's current local time (Now), not
                ' taken from the record. The flags are written as 1 or 0, and the result is True
                ' when the id matched a row.
                Return X($"UPDATE {HT(BookName)} SET Cancelado = @C, Informacion = @I, IsValid = @V, FechaCambioEstatus = @F WHERE NUM_DOC = @Id",
                         "@C", If(.Cancelado, 1, 0), "@I", .Informacion, "@V", If(.IsValid, 1, 0), "@F", Now, "@Id", .ID) > 0
            End With
        End Function

        Public Function CancelOnSatellite(MaestraInfo As CLS_gMaestraInfo, FieldName As CLS_gMaestraInfo.FieldNames) As Boolean
            With FieldName
                ' Targets BookOf(FieldName), so a twin-style set cancels in the SAT book using its
                ' column names. An unset FechaCancelacion (Date.MinValue) is replaced by the
                ' current time. Every row with that UUID matches, deleted ones included.
                Return X($"UPDATE {HT(BookOf(FieldName))} SET {.Cancelado} = 1, {.Informacion} = @I, {.AcuseCancelado} = @A, {.FechaCancelacion} = @F WHERE {.uuid} = @U",
                         "@I", "Cancelado", "@A", MaestraInfo.AcuseCancelado, "@F", If(MaestraInfo.FechaCancelacion = Date.MinValue, Now, MaestraInfo.FechaCancelacion), "@U", MaestraInfo.uuid) > 0
            End With
        End Function

        Public Function DesmarcarPoliza(Ids As List(Of String)) As Boolean
            Dim nv As New List(Of Object)
            ' The ids are joined back into a comma list so InList can bind each one as its own
            ' parameter. False means none of them matched a row.
            Return X($"UPDATE {HT(BookName)} SET PolizaGenerada = 0, FechaGeneracionPoliza = NULL WHERE NUM_DOC IN ({InList(String.Join(",", Ids), nv)})", nv.ToArray) > 0
        End Function

        ''' <summary>Writes the XML text to a temporary file and returns its path.</summary>
        Public Function DownloadXml(XML As String) As String
            ' A GUID file name keeps concurrent calls from colliding. The file is left in the temp
            ' folder for the caller to open and remove.
            Dim FilePath = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString & ".xml")
            IO.File.WriteAllText(FilePath, XML)
            Return FilePath
        End Function

        ''' <summary>Gives older tables the columns later versions of the book added.</summary>
        Public Sub AltergMaestra()
            Try
                ' The schema is read once, and each missing column is added in its own statement.
                ' Running this again adds nothing, and a failure partway leaves the columns added
                ' before it.
                Dim TableSchema As DataTable = GetTableSchemaG(BookName, "1")
                Dim TableName As String = TableSchema.TableName
                If Not TableSchema.Columns.Contains("Version") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD Version NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("FormaDePago") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD FormaDePago NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("MetodoDePago") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD MetodoDePago NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("EstatusSAT") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD EstatusSAT NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("FechaIniSAT") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD FechaIniSAT NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("FechaActualizacionSAT") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD FechaActualizacionSAT NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("MontoPago") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD MontoPago FLOAT", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("FechaCancelacion") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD FechaCancelacion DATETIME", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("FechaCambioEstatus") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD FechaCambioEstatus DATETIME", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("LugarExpedicion") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD LugarExpedicion NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("ImportFilePathCancel") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD ImportFilePathCancel NVARCHAR(MAX)", TableName), Nothing, Nothing)
            Catch ex As Exception
                Throw New Exception(String.Format("AltergMaestra: {0}", ex.Message))
            End Try
        End Sub

        Public Sub AlterFieldsMaestra()
            Try
                ' Same pattern as AltergMaestra, for the order number, extra remark and extra
                ' number columns and the deduction amount.
                Dim TableSchema As DataTable = GetTableSchemaG(BookName, "1")
                Dim TableName As String = TableSchema.TableName
                If Not TableSchema.Columns.Contains("numOrden") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD numOrden NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("Observaciones6") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD Observaciones6 NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("Observaciones7") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD Observaciones7 NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("Observaciones8") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD Observaciones8 NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("Observaciones9") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD Observaciones9 NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("Observaciones10") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD Observaciones10 NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("ExtraNumerico1") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD ExtraNumerico1 FLOAT", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("ExtraNumerico2") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD ExtraNumerico2 FLOAT", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("ExtraNumerico3") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD ExtraNumerico3 FLOAT", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("ExtraNumerico4") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD ExtraNumerico4 FLOAT", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("ExtraNumerico5") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD ExtraNumerico5 FLOAT", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("ExtraNumerico6") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD ExtraNumerico6 FLOAT", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("ExtraNumerico7") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD ExtraNumerico7 FLOAT", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("ExtraNumerico8") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD ExtraNumerico8 FLOAT", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("ExtraNumerico9") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD ExtraNumerico9 FLOAT", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("ExtraNumerico10") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD ExtraNumerico10 FLOAT", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("DeduccionImporteSAT") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD DeduccionImporteSAT FLOAT", TableName), Nothing, Nothing)
            Catch ex As Exception
                Throw New Exception(String.Format("AlterFieldsMaestra: {0}", ex.Message))
            End Try
        End Sub

        ''' <summary>Template version the registry holds for aud_sucursales; empty when it holds none.</summary>
        Public Function getVersionAud_Sucursal() As String
            Try
                ' Any error, including a missing registry table, is caught and reported as an
                ' empty version.
                Dim Dt = Q("SELECT VERSION FROM dbCONF_BLOQ WHERE des_bloq = @B", "@B", "aud_sucursales")
                Return If(Dt.Rows.Count > 0, Dt.Rows(0)(0).ToString, String.Empty)
            Catch ex As Exception
                Return String.Empty
            End Try
        End Function

        Public Sub UpdateVersionAud_Suc(version As String)
            ' An empty or Nothing version leaves the registry unchanged.
            If Not String.IsNullOrEmpty(version) Then X("UPDATE dbCONF_BLOQ SET VERSION = @V WHERE des_bloq = @B", "@V", version, "@B", "aud_sucursales")
        End Sub
#End Region

#Region "Queries by period"
        Public Function GetEntityObjectsByFechas(FechaInicial As DateTime, FechaFinal As DateTime) As List(Of CLS_gMaestraInfo)
            Return GetEntityObjectsByFechas(FechaInicial, FechaFinal, FieldName)
        End Function

        Public Function GetEntityObjectsByFechas(FechaInicial As DateTime, FechaFinal As DateTime, FieldName As CLS_gMaestraInfo.FieldNames) As List(Of CLS_gMaestraInfo)
            ' Passes Origen Nothing, so every live record billed in the inclusive range is
            ' returned, whatever its origin.
            Return List(ByFechas(FieldName, FieldName.FechaFacturacion, FechaInicial, FechaFinal, Nothing), FieldName)
        End Function

        Public Function GetEntityObjectsbyFechas2(FechaInicial As DateTime, FechaFinal As DateTime, FieldName As CLS_gMaestraInfo.FieldNames, Origen As String) As List(Of CLS_gMaestraInfo)
            ' Same as above, restricted to the comma list of origins.
            Return List(ByFechas(FieldName, FieldName.FechaFacturacion, FechaInicial, FechaFinal, Origen), FieldName)
        End Function

        Public Function GetRangofechas(FechaInicial As String, FechaFinal As String, MostrarCancelados As Boolean, Origen As String) As DataTable
            ' The date strings go through CDate, which parses them with the current culture. The
            ' cancelled filter uses the literal Cancelado column rather than the set's name.
            Return ByFechas(FieldName, FieldName.FechaFacturacion, CDate(FechaInicial), CDate(FechaFinal), Origen, If(MostrarCancelados, "", " AND ISNULL(Cancelado, 0) = 0"))
        End Function

        Public Function GetEntityObjectsbyMesAño(Mes As String, Anio As Integer, IncludeXML As Boolean, Origen As String) As List(Of CLS_gMaestraInfo)
            Return GetEntityObjectsbyMesAño(Mes, Anio, IncludeXML, FieldName, Origen)
        End Function

        Public Function GetEntityObjectsbyMesAño(Mes As String, Anio As Integer, IncludeXML As Boolean, FieldName As CLS_gMaestraInfo.FieldNames, Origen As String) As List(Of CLS_gMaestraInfo)
            ' Always includes cancelled records; GetEntityObjectsbyMesAño_MISATIX passes False
            ' instead.
            Return List(ByMes(FieldName, Mes, Anio, Origen, True), FieldName, IncludeXML)
        End Function

        ''' <summary>Like GetEntityObjectsbyMesAño, but by the billing date's year and month.</summary>
        Public Function GetEntityObjectsbyMesAño2(Mes As String, Anio As Integer, IncludeXML As Boolean, FieldName As CLS_gMaestraInfo.FieldNames, Origen As String) As List(Of CLS_gMaestraInfo)
            ' The month must become a number here, because it is compared with MONTH() of the
            ' billing date; Marzo and "3" both give 3. The origin parameters follow @M and @A.
            Dim nv As New List(Of Object) From {"@M", MesNumero(Mes), "@A", Anio}
            Return List(Q($"SELECT * FROM {HT(BookOf(FieldName))} WHERE NUM_DOC > 0 AND MONTH({FieldName.FechaFacturacion}) = @M AND YEAR({FieldName.FechaFacturacion}) = @A AND {FieldName.Origen} IN ({InList(Origen, nv)})", nv.ToArray), FieldName, IncludeXML)
        End Function

        ''' <summary>The month's records that are not cancelled.</summary>
        Public Function GetEntityObjectsbyMesAño_MISATIX(Mes As String, Anio As Integer, IncludeXML As Boolean, FieldName As CLS_gMaestraInfo.FieldNames, Origen As String) As List(Of CLS_gMaestraInfo)
            Return List(ByMes(FieldName, Mes, Anio, Origen, False), FieldName, IncludeXML)
        End Function

        ''' <summary>Records cancelled in the month (by FechaCancelacion).</summary>
        Public Function GetCancelledEntityObjectsbyMesAño(Mes As String, Anio As Integer, IncludeXML As Boolean, FieldName As CLS_gMaestraInfo.FieldNames, Origen As String) As List(Of CLS_gMaestraInfo)
            Dim nv As New List(Of Object) From {"@M", MesNumero(Mes), "@A", Anio}
            With FieldName
                ' Requires the flag as well as the date. A record whose FechaCancelacion falls in
                ' the month but whose Cancelado is 0 is left out.
                Return List(Q($"SELECT * FROM {HT(BookOf(FieldName))} WHERE NUM_DOC > 0 AND {.Cancelado} = 1 AND MONTH({ .FechaCancelacion}) = @M AND YEAR({ .FechaCancelacion}) = @A AND {.Origen} IN ({InList(Origen, nv)})", nv.ToArray), FieldName, IncludeXML)
            End With
        End Function

        ''' <summary>CampoFecha names the date column; AgrupacionIdList, when not empty, limits the groupings.</summary>
        Public Function GetEntityObjectsbyMesAño_BRADEVIK(CampoFecha As String, fechainicial As String, fechafinal As String, IncludeXML As Boolean, FieldName As CLS_gMaestraInfo.FieldNames, AgrupacionIdList As List(Of Integer), Origen As String) As List(Of CLS_gMaestraInfo)
            Dim nv As New List(Of Object)
            ' Grouping ids go in first under the @g prefix, so ByFechas can append @Ini, @Fin and
            ' the @o origins to the same list without name clashes. A Nothing or empty list adds
            ' no grouping filter.
            Dim Agr = If(AgrupacionIdList Is Nothing OrElse AgrupacionIdList.Count = 0, "", $" AND {FieldName.AgrupacionId} IN ({InList(String.Join(",", AgrupacionIdList), nv, "@g")})")
            ' CampoFecha is placed into the SQL as a column name. The date strings are parsed by
            ' CDate with the current culture.
            Return List(ByFechas(FieldName, CampoFecha, CDate(fechainicial), CDate(fechafinal), Origen, Agr, nv), FieldName, IncludeXML)
        End Function

        Public Function GetEntityObjectsbyMesAño_Detalle_BRADEVIK(CampoFecha As String, fechainicial As String, fechafinal As String, IncludeXML As Boolean, FieldName As CLS_gMaestraInfo.FieldNames, AgrupacionIdList As List(Of Integer), Origen As String) As List(Of CLS_gMaestraInfo)
            ' Forwards with IsRecibo False, so the given origins apply.
            Return GetEntityObjectsbyMesAño_Detalle_BRADEVIK(False, CampoFecha, fechainicial, fechafinal, IncludeXML, FieldName, AgrupacionIdList, Origen)
        End Function

        ''' <summary>One record per concept line, the line's fields filled in; IsRecibo keeps payroll receipts only.</summary>
        Public Function GetEntityObjectsbyMesAño_Detalle_BRADEVIK(IsRecibo As Boolean, CampoFecha As String, fechainicial As String, fechafinal As String, IncludeXML As Boolean, FieldName As CLS_gMaestraInfo.FieldNames, AgrupacionIdList As List(Of Integer), Origen As String) As List(Of CLS_gMaestraInfo)
            ' Joins each record to its comprobante (c.IdgMaestra = m.NUM_DOC) and to that
            ' comprobante's detail lines (d.NUM_DOC = c.NUM_DOC). A record with three lines
            ' appears three times, and a record without a comprobante or lines does not appear.
            Dim nv As New List(Of Object) From {"@Ini", CDate(fechainicial), "@Fin", CDate(fechafinal)}
            Dim F = FieldName, C As New CLS_gComprobanteInfo.FieldNames
            ' The line columns are selected under the record's field names, so GetEntityObjects
            ' fills cantidad, Importe and the other concept fields from each line.
            Dim Det = $"d.{F.ClaveProdServ}, d.{F.noIdentificacion}, d.{F.Descripcion}, d.{F.Cantidad}, d.{F.valorUnitario}, d.{F.Importe}, d.{F.TrasladoTasaoCuota}, d.{F.TrasladoImporte}, d.{F.IvaTraslado}, d.{F.IEPSTraslado}, " &
                      $"d.{F.RetencionBase}, d.{F.RetencionTasaoCuota}, d.{F.RetencionImporte}, d.{F.unidad}, d.{F.ClaveUnidad}"
            Dim Sql = $"SELECT m.*, {Det} FROM {HT(BookOf(F))} m JOIN {HT(CLS_gComprobanteDAL.m_BookName)} c ON c.{C.IdgMaestra} = m.NUM_DOC JOIN {New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetDetailTableName(CLS_gComprobanteDAL.m_BookName)} d ON d.NUM_DOC = c.NUM_DOC " &
                      $"WHERE m.NUM_DOC > 0 AND m.{CampoFecha} >= @Ini AND m.{CampoFecha} <= @Fin AND m.{F.Origen} IN ({InList(If(IsRecibo, CLS_gMaestraInfo.OrigenDatos.ReciboNET, Origen), nv)})"
            ' The grouping filter is added after the origins, under the @g prefix, so its names
            ' differ from the @o ones. When IsRecibo is True the origin list is only ReciboNET and
            ' Origen is not read.
            If AgrupacionIdList IsNot Nothing AndAlso AgrupacionIdList.Count > 0 Then Sql &= $" AND m.{F.AgrupacionId} IN ({InList(String.Join(",", AgrupacionIdList), nv, "@g")})"
            Return List(Q(Sql, nv.ToArray), F, IncludeXML)
        End Function

        Public Function GetEntityObjectsbyMesAñoDt(Mes As String, Anio As Integer) As DataTable
            Return GetEntityObjectsbyMesAñoDt(Mes, Anio, FieldName)
        End Function

        Public Function GetEntityObjectsbyMesAñoDt(Mes As String, Anio As Integer, FieldName As CLS_gMaestraInfo.FieldNames) As DataTable
            ' Fixed origins: the three OrigenDatos constants are joined with commas, and InList
            ' splits them back into three parameters. Cancelled records are included.
            Return ByMes(FieldName, Mes, Anio, String.Join(",", {CLS_gMaestraInfo.OrigenDatos.Facturak, CLS_gMaestraInfo.OrigenDatos.ValidaNET, CLS_gMaestraInfo.OrigenDatos.ReciboNET}), True)
        End Function

        Public Function GetDTbyMesAño(Mes As String, Anio As Integer, IncludeXML As Boolean) As DataTable
            Dim Dt = GetEntityObjectsbyMesAñoDt(Mes, Anio)
            ' Drops the XML column after the query, so the column was still read from the
            ' database.
            If Not IncludeXML AndAlso Dt.Columns.Contains(FieldName.XML) Then Dt.Columns.Remove(FieldName.XML)
            Return Dt
        End Function

        Public Function GetDTbyMesAño(Mes As String, Anio As Integer, IncludeCancelled As Boolean, FieldName As CLS_gMaestraInfo.FieldNames, Origen As String) As DataTable
            Return ByMes(FieldName, Mes, Anio, Origen, IncludeCancelled)
        End Function

        Public Function GetEntityObjectsbyAño(Anio As Integer) As List(Of CLS_gMaestraInfo)
            Return GetEntityObjectsbyAño(Anio, FieldName)
        End Function

        Public Function GetEntityObjectsbyAño(Anio As Integer, FieldName As CLS_gMaestraInfo.FieldNames) As List(Of CLS_gMaestraInfo)
            ' Builds the objects from the year table below, using the same set for reading.
            Return List(GetDTbyAño(Anio, FieldName), FieldName)
        End Function

        Public Function GetDTbyAño(Anio As Integer) As DataTable
            Return GetDTbyAño(Anio, FieldName)
        End Function

        Public Function GetDTbyAño(Anio As Integer, FieldName As CLS_gMaestraInfo.FieldNames) As DataTable
            ' Filters on the set's Año column, not on a date, and follows BookOf to the twin book
            ' for a SAT-style set.
            Return Q($"SELECT * FROM {HT(BookOf(FieldName))} WHERE NUM_DOC > 0 AND {FieldName.Año} = @Anio", "@Anio", Anio)
        End Function
#End Region

#Region "Taxes"
        ''' <summary>
        ''' Tax lines of the records Where selects: from gTraslados/gRetenciones, or (v33) from the
        ''' concept lines. Kind 0 lines, 1 summed by tax, 2 records with their lines, 3 records with
        ''' their transferred and withheld totals.
        ''' </summary>
        Private Function Impuestos(Where As String, nv As List(Of Object), v33 As Boolean, Kind As Integer) As DataTable
            ' M and C are the record and comprobante header tables. Where must refer to the record
            ' through alias m, because it is inserted into several statements that use that alias.
            Dim M = HT(BookName), C = HT(CLS_gComprobanteDAL.m_BookName)
            Dim Src As String
            ' With v33, the tax amounts come from the transfer and withholding columns of the
            ' concept lines, keeping only lines with a non-zero amount. Otherwise the tax rows
            ' come from gTraslados and gRetenciones.
            If v33 Then
                Dim D = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetDetailTableName(CLS_gComprobanteDAL.m_BookName)
                Src = $"SELECT m.NUM_DOC, m.Origen, 'Traslado' AS Tipo, d.TrasladoImpuesto AS Impuesto, d.TrasladoTasaoCuota AS Tasa, d.TrasladoImporte AS Importe FROM {M} m JOIN {C} c ON c.IdgMaestra = m.NUM_DOC JOIN {D} d ON d.NUM_DOC = c.NUM_DOC WHERE ISNULL(d.TrasladoImporte, 0) <> 0 AND {Where} " &
                      $"UNION ALL SELECT m.NUM_DOC, m.Origen, 'Retencion', d.RetencionImpuesto, d.RetencionTasaoCuota, d.RetencionImporte FROM {M} m JOIN {C} c ON c.IdgMaestra = m.NUM_DOC JOIN {D} d ON d.NUM_DOC = c.NUM_DOC WHERE ISNULL(d.RetencionImporte, 0) <> 0 AND {Where}"
            Else
                ' The withholding table supplies no rate in this source, so Tasa is 0 for every
                ' withholding row.
                Src = $"SELECT m.NUM_DOC, m.Origen, 'Traslado' AS Tipo, t.impuesto AS Impuesto, t.tasa AS Tasa, t.importe AS Importe FROM {M} m JOIN {C} c ON c.IdgMaestra = m.NUM_DOC JOIN {HT("gTraslados")} t ON t.IdComprobante = c.NUM_DOC WHERE {Where} " &
                      $"UNION ALL SELECT m.NUM_DOC, m.Origen, 'Retencion', r.impuesto, 0, r.importe FROM {M} m JOIN {C} c ON c.IdgMaestra = m.NUM_DOC JOIN {HT("gRetenciones")} r ON r.IdComprobante = c.NUM_DOC WHERE {Where}"
            End If
            ' Columns that identify a record in kinds 2 and 3; kind 3 also groups by all of them.
            Const Doc As String = "m.NUM_DOC, m.UUID, m.Serie, m.Folio, m.FechaFacturacion, m.Origen, m.TipoComprobante, m.RFCEmisor, m.RazonSocialEmisor, m.RFCReceptor, m.RazonSocialReceptor, m.Moneda, m.Subtotal, m.Total"
            ' Kind picks one of four statements by array index, and a value outside 0 to 3 raises
            ' an exception. Each one wraps the same Src as derived table x. Kinds 2 and 3 start
            ' from the records and LEFT JOIN the tax rows, so a record without taxes still
            ' appears, with NULL tax columns in kind 2 and zero sums in kind 3.
            Dim Sql = {$"SELECT x.*, m.UUID FROM ({Src}) x JOIN {M} m ON m.NUM_DOC = x.NUM_DOC",
                       $"SELECT x.Origen, x.Tipo, x.Impuesto, x.Tasa, SUM(x.Importe) AS Importe FROM ({Src}) x GROUP BY x.Origen, x.Tipo, x.Impuesto, x.Tasa",
                       $"SELECT {Doc}, x.Tipo, x.Impuesto, x.Tasa, x.Importe FROM {M} m LEFT JOIN ({Src}) x ON x.NUM_DOC = m.NUM_DOC WHERE m.NUM_DOC > 0 AND {Where}",
                       $"SELECT {Doc}, SUM(CASE WHEN x.Tipo = 'Traslado' THEN x.Importe ELSE 0 END) AS Trasladados, SUM(CASE WHEN x.Tipo = 'Retencion' THEN x.Importe ELSE 0 END) AS Retenidos " &
                       $"FROM {M} m LEFT JOIN ({Src}) x ON x.NUM_DOC = m.NUM_DOC WHERE m.NUM_DOC > 0 AND {Where} GROUP BY {Doc}"}(Kind)
            ' Where appears both inside Src and on the outer records, and its parameters serve
            ' every occurrence. Example for kind 3: a record with a 160 transfer and a 10.67
            ' withholding gives Trasladados 160 and Retenidos 10.67.
            Return Q(Sql, nv.ToArray)
        End Function

        Private Function ImpuestosMes(Mes As String, Anio As Integer, Origen As String, v33 As Boolean, Kind As Integer) As DataTable
            ' The month name and year are bound first, then the origins. The condition uses the
            ' literal Mes, Anio and Origen columns, not a FieldNames set.
            Dim nv As New List(Of Object) From {"@Mes", MesNombre(Mes), "@Anio", Anio}
            Return Impuestos($"m.Mes = @Mes AND m.Anio = @Anio AND m.Origen IN ({InList(Origen, nv)})", nv, v33, Kind)
        End Function

        Public Function GetImpuestosbyMesAño(Mes As String, Anio As Integer, Origen As String) As DataTable
            Return ImpuestosMes(Mes, Anio, Origen, False, 0)
        End Function

        Public Function GetImpuestosbyMesAño3_3(Mes As String, Anio As Integer, Origen As String) As DataTable
            Return ImpuestosMes(Mes, Anio, Origen, True, 0)
        End Function

        Public Function GetImpuestosbyMesAñoSum(Mes As String, Anio As Integer, Origen As String) As DataTable
            Return ImpuestosMes(Mes, Anio, Origen, False, 1)
        End Function

        Public Function GetImpuestosbyMesAñoSum3_3(Mes As String, Anio As Integer, Origen As String) As DataTable
            Return ImpuestosMes(Mes, Anio, Origen, True, 1)
        End Function

        Public Function GetFacturasAndImpuestosbyMesAño(Mes As String, Anio As Integer, Origen As String) As DataTable
            Return ImpuestosMes(Mes, Anio, Origen, False, 2)
        End Function

        Public Function GetFacturasAndImpuestosbyMesAño3_3(Mes As String, Anio As Integer, Origen As String) As DataTable
            Return ImpuestosMes(Mes, Anio, Origen, True, 2)
        End Function

        Public Function GetFacturasAndImpuestosbyMesAñoSum(Mes As String, Anio As Integer, Origen As String) As DataTable
            Return ImpuestosMes(Mes, Anio, Origen, False, 3)
        End Function

        Public Function GetFacturasAndImpuestosbyMesAñoSum3_3(Mes As String, Anio As Integer, Origen As String) As DataTable
            Return ImpuestosMes(Mes, Anio, Origen, True, 3)
        End Function

        ''' <summary>Taxes of the records billed between the dates, summed by origin and tax.</summary>
        Public Function GetTaxes(FechaInicial As DateTime, FechaFinal As DateTime) As DataTable
            ' No origin or cancelled filter: every record billed in the inclusive range, summed
            ' per origin, type, tax and rate (kind 1).
            Return Impuestos("m.FechaFacturacion >= @Ini AND m.FechaFacturacion <= @Fin", New List(Of Object) From {"@Ini", FechaInicial, "@Fin", FechaFinal}, False, 1)
        End Function

        ''' <summary>The month's records that carry transferred (TipoImpuesto 1) or withheld (2) taxes.</summary>
        Public Function GetComprobantesByMesAñoAndImpuestos(Mes As String, Anio As Integer, FieldName As CLS_gMaestraInfo.FieldNames, TipoImpuesto As Integer, Origen As String) As DataTable
            ' TipoImpuesto 2 means withheld. Any other value, not only 1, means transferred.
            Dim T = HT(If(TipoImpuesto = 2, "gRetenciones", "gTraslados"))
            ' The subquery lists the records whose comprobante has at least one row in that tax
            ' table, so a record without a comprobante never qualifies. Cancelled records are
            ' included.
            Return ByMes(FieldName, Mes, Anio, Origen, True, $" AND NUM_DOC IN (SELECT c.IdgMaestra FROM {HT(CLS_gComprobanteDAL.m_BookName)} c JOIN {T} t ON t.IdComprobante = c.NUM_DOC)")
        End Function
#End Region

#Region "Credit notes and calculated tables (caller's connection)"
        Private Function NCSql(Fm As CLS_gMaestraInfo.FieldNames, Fc As CLS_gComprobanteInfo.FieldNames, UUIDs As String) As String
            ' UUIDs goes into the SQL as text, either an InList parameter list or a subquery, and
            ' both fit inside IN ( ). The comprobante table takes the SAT suffix whenever BookOf
            ' chose the twin book. Only the types Egreso and E count, matched on the related-CFDI
            ' UUID of their comprobante.
            Return $"SELECT m.{Fm.ID} AS Num_Doc, m.{Fm.uuid} AS UUID, m.{Fm.Serie} AS Serie, m.{Fm.Folio} AS Folio, m.{Fm.FechaFacturacion} AS FechaFacturacion, m.{Fm.Origen} AS Origen, " &
                   $"m.{Fm.TipoComprobante} AS TipoComprobante, m.{Fm.RFCEmisor} AS RFCEmisor, m.{Fm.RFCReceptor} AS RFCReceptor, m.{Fm.Moneda} AS Moneda, m.{Fm.TipoDeCambio} AS TipoCambio, " &
                   $"m.{Fm.Subtotal} AS Subtotal, m.{Fm.Iva} AS Iva, m.{Fm.Total} AS Total, m.{Fm.Cancelado} AS Cancelado, c.{Fc.CfdiRelacionadoTipoRelacion} AS TipoRelacion, " &
                   $"c.{Fc.CfdiRelacionadoUUID} AS CfdiRelacionadoUUID " &
                   $"FROM {HT(BookOf(Fm))} m JOIN {HT(CLS_gComprobanteDAL.m_BookName & If(BookOf(Fm) = BookName, "", "SAT"))} c ON c.{Fc.IdgMaestra} = m.NUM_DOC " &
                   $"WHERE m.NUM_DOC > 0 AND m.{Fm.TipoComprobante} IN ('Egreso', 'E') AND m.{Fm.Año} = @Anio AND m.{Fm.Mes} = @Mes AND c.{Fc.CfdiRelacionadoUUID} IN ({UUIDs})"
        End Function

        ''' <summary>Credit notes of the month related to the listed UUIDs.</summary>
        Public Function GetNCDtByUUIDs(Anio As Integer, Mes As Integer, UUIDs As String, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames) As DataTable
            ' The month arrives as a number and becomes its name for the Mes column, so 3 gives
            ' Marzo. The UUID parameters use the @u prefix and follow @Anio and @Mes.
            Dim nv As New List(Of Object) From {"@Anio", Anio, "@Mes", MesNombre(CStr(Mes))}
            Return Q(NCSql(FieldsMaestra, FieldsComprobante, InList(UUIDs, nv, "@u")), nv.ToArray)
        End Function

        ''' <summary>As GetNCDtByUUIDs, the UUIDs taken from the UUID column of TableName on the caller's connection.</summary>
        Public Function GetNCDtByUUIDs2(Anio As Integer, Mes As Integer, TableName As String, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames, ByRef Connection As SqlConnection) As DataTable
            ' The subquery reads TableName on the caller's connection, which lets a session temp
            ' table such as #TEMP_MAESTRA supply the UUIDs.
            Return Run(Connection, Nothing, NCSql(FieldsMaestra, FieldsComprobante, $"SELECT UUID FROM {TableName}"), "@Anio", Anio, "@Mes", MesNombre(CStr(Mes)))
        End Function

        Public Function GetNCDtByUUIDsCalculado(Anio As Integer, Mes As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames, ByRef Connection As SqlConnection) As DataTable
            ' Needs GetDTbyMesAñoCalculado to have filled #TEMP_MAESTRA first on the same open
            ' connection. SQL Server local temp tables exist only in the session that created
            ' them.
            Return GetNCDtByUUIDs2(Anio, Mes, "#TEMP_MAESTRA", FieldsMaestra, FieldsComprobante, Connection)
        End Function

        ''' <summary>Leaves the month's records in #TEMP_MAESTRA (plain column names) on the caller's connection.</summary>
        Public Function GetDTbyMesAñoCalculado(Mes As String, Anio As Integer, IncludeCancelled As Boolean, Origen As String, FieldName As CLS_gMaestraInfo.FieldNames, ByRef Connection As SqlConnection) As Boolean
            ' The month is bound as its name and the year as given; the origins follow as @o
            ' parameters.
            Dim nv As New List(Of Object) From {"@Mes", MesNombre(Mes), "@Anio", Anio}
            With FieldName
                ' SELECT INTO creates #TEMP_MAESTRA. A second call on the same connection fails
                ' while that table exists, so it must be dropped or a new session used first. The
                ' columns get plain names, so later steps need no FieldNames set.
                Run(Connection, Nothing, $"SELECT m.NUM_DOC, m.{.uuid} AS UUID, m.{.Version} AS Version, m.{.Serie} AS Serie, m.{.Folio} AS Folio, m.{.FechaFacturacion} AS FechaFacturacion, m.{.FechaTimbrado} AS FechaTimbrado, " &
                    $"m.{.Origen} AS Origen, m.{.TipoComprobante} AS TipoComprobante, m.{.RFCEmisor} AS RFCEmisor, m.{.RazonSocialEmisor} AS RazonSocialEmisor, m.{.RFCReceptor} AS RFCReceptor, m.{.RazonSocialReceptor} AS RazonSocialReceptor, " &
                    $"m.{.Moneda} AS Moneda, m.{.TipoDeCambio} AS TipoCambio, m.{.Subtotal} AS Subtotal, m.{.Descuento} AS Descuento, m.{.Iva} AS Iva, m.{.Total} AS Total, m.{.Cancelado} AS Cancelado, m.{.Mes} AS Mes, m.{.Año} AS Anio" &
                    $" INTO #TEMP_MAESTRA FROM {HT(BookOf(FieldName))} m WHERE m.NUM_DOC > 0 AND m.{.Mes} = @Mes AND m.{.Año} = @Anio AND m.{.Origen} IN ({InList(Origen, nv)})" &
                    If(IncludeCancelled, "", $" AND ISNULL(m.{ .Cancelado}, 0) = 0"), nv.ToArray)
            End With
            ' Always True; any failure surfaces as an exception from Run.
            Return True
        End Function

        Public Function GetDtTotalesCalculado(ByRef Connection As SqlConnection) As DataTable
            ' Reads the temp table left by GetDTbyMesAñoCalculado on this connection. It returns
            ' one row per origin and type, with the count and the sums.
            Return Run(Connection, Nothing, "SELECT Origen, TipoComprobante, COUNT(*) AS Comprobantes, SUM(Subtotal) AS Subtotal, SUM(Descuento) AS Descuento, SUM(Iva) AS Iva, SUM(Total) AS Total FROM #TEMP_MAESTRA GROUP BY Origen, TipoComprobante")
        End Function

        ''' <summary>#UUIDExistentes holds the records an overwriting import replaces.</summary>
        Public Sub CreateTableUUIDS_TMP(ByRef transacConnection As SqlTransaction)
            ' Order on one transaction: create this table, let the caller fill it with NUM_DOC and
            ' UUID pairs, call ExecDeleteUUIDs, then DROPTableUUIDS_TMP. Running everything under
            ' the transaction keeps the table in the same session.
            Run(transacConnection.Connection, transacConnection, "CREATE TABLE #UUIDExistentes (NUM_DOC INT, UUID NVARCHAR(100))")
        End Sub

        Public Sub DROPTableUUIDS_TMP(ByRef transacConnection As SqlTransaction)
            ' Raises an error if the table was not created in this session.
            Run(transacConnection.Connection, transacConnection, "DROP TABLE #UUIDExistentes")
        End Sub

        ''' <summary>Deletes the records listed in #UUIDExistentes with their comprobante and its lines.</summary>
        Public Sub ExecDeleteUUIDs(ByRef transacConnection As SqlTransaction)
            ' Table names are resolved through this instance's ConnectionString, while the deletes
            ' run on the transaction's connection. Both must point at the same database for the
            ' names to match.
            Dim M = HT(BookName), C = HT(CLS_gComprobanteDAL.m_BookName), D = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetDetailTableName(CLS_gComprobanteDAL.m_BookName)
            ' Children go first: the comprobantes' detail lines, then the comprobantes, then the
            ' records. This leaves no line or comprobante pointing at a removed record. These are
            ' real deletes, not the negative-NUM_DOC soft delete.
            Run(transacConnection.Connection, transacConnection, $"DELETE FROM {D} WHERE NUM_DOC IN (SELECT NUM_DOC FROM {C} WHERE IdgMaestra IN (SELECT NUM_DOC FROM #UUIDExistentes)); " &
                $"DELETE FROM {C} WHERE IdgMaestra IN (SELECT NUM_DOC FROM #UUIDExistentes); DELETE FROM {M} WHERE NUM_DOC IN (SELECT NUM_DOC FROM #UUIDExistentes)")
        End Sub

        ''' <summary>Next free folio of a book (dbCONF_BLOQ.fol_act).</summary>
        Public Function GetFolioOnly(Book As String, Connection As SqlConnection, transacConnection As SqlTransaction) As Integer
            ' Inside the caller's transaction, UPDLOCK holds the book's registry row until commit,
            ' so two concurrent GetFolio calls cannot read the same fol_act. Only an active entry
            ' (estatus A) counts.
            Dim Dt = Run(Connection, transacConnection, "SELECT fol_act FROM dbCONF_BLOQ WITH (UPDLOCK) WHERE des_bloq = @B AND estatus = 'A'", "@B", Book)
            ' No active row, or a NULL fol_act, gives 1.
            Return If(Dt.Rows.Count > 0 AndAlso Not IsDBNull(Dt.Rows(0)(0)), CInt(Dt.Rows(0)(0)), 1)
        End Function

        ''' <summary>Reserves Count folios of a book and returns the first.</summary>
        Public Function GetFolio(Book As String, Count As Integer, Connection As SqlConnection, transacConnection As SqlTransaction) As Integer
            Dim Folio = GetFolioOnly(Book, Connection, transacConnection)
            ' Example: fol_act 120 with Count 5 returns 120 and stores 125, reserving 120 to 124.
            ' When no active row exists, 1 is returned and the UPDATE changes nothing.
            Run(Connection, transacConnection, "UPDATE dbCONF_BLOQ SET fol_act = @F WHERE des_bloq = @B AND estatus = 'A'", "@F", Folio + Count, "@B", Book)
            Return Folio
        End Function

        Public Function GetNextId(TableName As String, Connection As SqlConnection, transacConnection As SqlTransaction) As Integer
            ' MAX(IdDet) plus 1, where an empty table gives 1. It reads on the caller's connection
            ' and transaction.
            Return CInt(Run(Connection, transacConnection, $"SELECT ISNULL(MAX(IdDet), 0) + 1 FROM {TableName}").Rows(0)(0))
        End Function
#End Region

#Region "Bulk import (BooksList)"
        ''' <summary>Empty table with the columns of a book's header (tipo 1) or detail (2) table, or of table Book (3); TableName holds the table.</summary>
        Public Function GetTableSchemaG(Book As String, tipo As String) As DataTable
            ' tipo "1" selects the header table and "2" the detail table. Any other value takes
            ' Book itself as the table name.
            Dim T = If(tipo = "1", HT(Book), If(tipo = "2", New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetDetailTableName(Book), Book))
            ' An unresolved book yields a table with no columns, named after the book. AddRow
            ' skips such a book, so none of its rows are built.
            If String.IsNullOrEmpty(T) Then Return New DataTable(Book)
            ' WHERE 1 = 0 returns the columns and no rows.
            Dim Dt = Q($"SELECT * FROM {T} WHERE 1 = 0")
            Dt.TableName = T
            For Each C As DataColumn In Dt.Columns
                ' Unlocks every column and allows NULL, so rows can be built with only the values
                ' a CFDI carries. Database constraints still apply when the rows are inserted.
                C.ReadOnly = False : C.AllowDBNull = True
            Next
            Return Dt
        End Function

        Public Function AddDTToProcessG(DataContent As DataTable, BookName As String) As GuardataBooks
            ' Only pairs the name with the table; the caller adds the result to BooksList.
            Return New GuardataBooks With {.BookName = BookName, .DataContent = DataContent}
        End Function

        ''' <summary>Copy of row Index whose NUM_DOC is the next local id (Index + 1).</summary>
        Public Function AddGenericRowG(DataContent As DataTable, Index As Integer) As DataRow
            Dim R = DataContent.NewRow
            ' ItemArray copies every value of row Index, then NUM_DOC is overwritten, so Index 0
            ' gives NUM_DOC 1. The row is returned, not added; the caller adds it.
            R.ItemArray = DataContent.Rows(Index).ItemArray
            R("NUM_DOC") = Index + 1
            Return R
        End Function

        Private Sub AddRow(Book As String, Values As List(Of CLS_FieldValues), Id As Integer, Added As List(Of DataRow), Optional Link As String = Nothing, Optional LinkId As Integer = 0)
            ' The book name must match a BooksList entry exactly.
            Dim B = BooksList.Find(Function(x) x.BookName = Book)
            ' A book absent from BooksList, or without columns, is skipped without error, while
            ' the caller's counters still advance.
            If B Is Nothing OrElse B.DataContent Is Nothing OrElse B.DataContent.Columns.Count = 0 Then Exit Sub
            Dim R = B.DataContent.NewRow
            ' GetTableFieldValues keeps only the values whose columns this book has, and formats
            ' dates.
            For Each Value As CLS_FieldValues In GetTableFieldValues(Values, B.DataContent)
                R(Value.FieldName) = Value.Value
            Next
            ' NUM_DOC carries the local id. For detail lines the caller passes the parent
            ' comprobante's id, which is how InsertBooksG finds a comprobante's lines.
            R("NUM_DOC") = Id
            ' Set after the values, so the parent's local id overrides any link value the entity
            ' carried. InsertBooksG later replaces it with the real id through Links.
            If Link IsNot Nothing AndAlso R.Table.Columns.Contains(Link) Then R(Link) = LinkId
            ' Fills the housekeeping columns so the in-memory row is complete. RowValues leaves
            ' these columns out when writing, so the host assigns its own.
            If R.Table.Columns.Contains("CVE_BLOQ") Then R("CVE_BLOQ") = 0
            If R.Table.Columns.Contains("FHA_ALTA") Then R("FHA_ALTA") = Now
            If R.Table.Columns.Contains("USUARIO") Then R("USUARIO") = gUsuario.Iniciales
            B.DataContent.Rows.Add(R)
            ' Added records every row of the current CFDI, so BuildDataBooksG can remove exactly
            ' those rows if a later step fails.
            Added.Add(R)
        End Sub

        ''' <summary>
        ''' Columns of the transfers book. IdComprobante here is overwritten by AddRow's link to the
        ''' comprobante's local id.
        ''' </summary>
        Private Function GetFieldValues(Traslado As CLS_gTrasladosInfo) As List(Of CLS_FieldValues)
            Try
                Dim FN As New CLS_gTrasladosInfo.FieldNames
                Dim Values As New List(Of CLS_FieldValues)
                With Traslado
                    Values.Add(New CLS_FieldValues(FN.IdComprobante, .IdComprobante, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Clave_Impuesto, .Clave_Impuesto, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.impuesto, .impuesto, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.TipoFactor, .TipoFactor, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.tasa, .tasa, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.importe, .importe, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Base, .Base, ModEnums.FieldType.Numeric))
                End With
                Return Values
            Catch ex As Exception
                Throw New Exception(String.Format("GetFieldValues: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Columns of the withholdings book. As with transfers, AddRow's link overrides
        ''' IdComprobante.
        ''' </summary>
        Private Function GetFieldValues(Retencion As CLS_gRetencionesInfo) As List(Of CLS_FieldValues)
            Try
                Dim FN As New CLS_gRetencionesInfo.FieldNames
                Dim Values As New List(Of CLS_FieldValues)
                With Retencion
                    Values.Add(New CLS_FieldValues(FN.IdComprobante, .IdComprobante, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Clave_Impuesto, .Clave_Impuesto, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.impuesto, .impuesto, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.importe, .importe, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Base, .Base, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.TipoFactor, .TipoFactor, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.TasaOCuota, .TasaOCuota, ModEnums.FieldType.Numeric))
                End With
                Return Values
            Catch ex As Exception
                Throw New Exception(String.Format("GetFieldValues: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>The payment's own columns; its related documents and taxes go to their books.</summary>
        Private Function GetFieldValues(Pago As EntityObjects.Complementos.CLS_Pago) As List(Of CLS_FieldValues)
            ' Column names are literal. OperacionId is replaced by AddRow's link to the record's
            ' local id.
            Try
                Dim Values As New List(Of CLS_FieldValues)
                With Pago
                    Values.Add(New CLS_FieldValues("CuentaPago", .CuentaPago, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("FechaPago", .FechaPago, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("FormaDePagoP", .FormaDePagoP, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("MonedaP", .MonedaP, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("TipoCambioP", .TipoCambioP, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Monto", .Monto, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("NumOperacion", .NumOperacion, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("RfcEmisorCtaOrd", .RfcEmisorCtaOrd, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("NomBancoOrdExt", .NomBancoOrdExt, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("CtaOrdenante", .CtaOrdenante, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("RfcEmisorCtaBen", .RfcEmisorCtaBen, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("CtaBeneficiario", .CtaBeneficiario, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("TipoCadPago", .TipoCadPago, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("CertPago", .CertPago, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("CadPago", .CadPago, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("SelloPago", .SelloPago, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("OperacionId", .OperacionId, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues("RFC", .RFC, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("IsGenerated", .IsGenerated, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("ComprobanteId", .ComprobanteId, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("ComprobanteBookId", .ComprobanteBookId, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("TotalPropina", .TotalPropina, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("GranTotalPago", .GranTotalPago, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("NoDeControl", .NoDeControl, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Observaciones", .Observaciones, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Observaciones2", .Observaciones2, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Observaciones3", .Observaciones3, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Observaciones4", .Observaciones4, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Observaciones5", .Observaciones5, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Observaciones6", .Observaciones6, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Observaciones7", .Observaciones7, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Observaciones8", .Observaciones8, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Observaciones9", .Observaciones9, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Observaciones10", .Observaciones10, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Extranumerico", .Extranumerico, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues("Extranumerico2", .Extranumerico2, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues("Extranumerico3", .Extranumerico3, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues("Extranumerico4", .Extranumerico4, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues("Extranumerico5", .Extranumerico5, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues("Extranumerico6", .Extranumerico6, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues("Extranumerico7", .Extranumerico7, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues("Extranumerico8", .Extranumerico8, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues("Extranumerico9", .Extranumerico9, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues("Extranumerico10", .Extranumerico10, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues("TipoRelacionCFDIRelacionado", .TipoRelacionCFDIRelacionado, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("UUIDCFDIRelacionado", .UUIDCFDIRelacionado, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("IDCliente", .IDCliente, ModEnums.FieldType.Numeric))
                End With
                Return Values
            Catch ex As Exception
                Throw New Exception(String.Format("GetFieldValues: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' OperacionId is replaced by the link to the payment's local id.
        ''' </summary>
        Private Function GetFieldValues(Documento As EntityObjects.Complementos.CLS_DoctoRelacionado) As List(Of CLS_FieldValues)
            Try
                Dim Values As New List(Of CLS_FieldValues)
                With Documento
                    Values.Add(New CLS_FieldValues("IdDocumento", .IdDocumento, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Serie", .Serie, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Folio", .Folio, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("MonedaDR", .MonedaDR, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("TipoCambioDR", .TipoCambioDR, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("MetodoDePagoDR", .MetodoDePagoDR, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("NumParcialidad", .NumParcialidad, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("ImpSaldoAnt", .ImpSaldoAnt, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("ImpPagado", .ImpPagado, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("ImpSaldoInsoluto", .ImpSaldoInsoluto, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("OperacionId", .OperacionId, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues("NoControl", .NoControl, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("ResidenciaFiscal", .ResidenciaFiscal, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("NumRegIdTrib", .NumRegIdTrib, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("TipoCambioFactura", .TipoCambioFactura, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues("PropinaAnt", .PropinaAnt, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("GranTotal", .GranTotal, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("PropinaPagada", .PropinaPagada, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("PropinaInsoluto", .PropinaInsoluto, ModEnums.FieldType.Texto))
                End With
                Return Values
            Catch ex As Exception
                Throw New Exception(String.Format("GetFieldValues: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' OperacionId becomes the payment's local id through AddRow.
        ''' </summary>
        Private Function GetFieldValues(Impuestos As EntityObjects.Complementos.CLS_Impuestos) As List(Of CLS_FieldValues)
            Try
                Dim Values As New List(Of CLS_FieldValues)
                With Impuestos
                    Values.Add(New CLS_FieldValues("TotalImpuestosRetenidos", .TotalImpuestosRetenidos, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("TotalImpuestosTrasladados", .TotalImpuestosTrasladados, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("OperacionId", .OperacionId, ModEnums.FieldType.Numeric))
                End With
                Return Values
            Catch ex As Exception
                Throw New Exception(String.Format("GetFieldValues: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' OperacionId becomes the local id of the payment's tax group.
        ''' </summary>
        Private Function GetFieldValues(Traslado As EntityObjects.Complementos.CLS_Traslado) As List(Of CLS_FieldValues)
            Try
                Dim Values As New List(Of CLS_FieldValues)
                With Traslado
                    Values.Add(New CLS_FieldValues("Impuesto", .Impuesto, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("TipoFactor", .TipoFactor, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("TasaOCuota", .TasaOCuota, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Importe", .Importe, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("OperacionId", .OperacionId, ModEnums.FieldType.Numeric))
                End With
                Return Values
            Catch ex As Exception
                Throw New Exception(String.Format("GetFieldValues: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' OperacionId becomes the local id of the payment's tax group, as for transfers.
        ''' </summary>
        Private Function GetFieldValues(Retencion As EntityObjects.Complementos.CLS_Retencion) As List(Of CLS_FieldValues)
            Try
                Dim Values As New List(Of CLS_FieldValues)
                With Retencion
                    Values.Add(New CLS_FieldValues("Impuesto", .Impuesto, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("Importe", .Importe, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues("OperacionId", .OperacionId, ModEnums.FieldType.Numeric))
                End With
                Return Values
            Catch ex As Exception
                Throw New Exception(String.Format("GetFieldValues: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>The foreign-trade header with its issuer, owner, receiver and addressee (and their addresses) in their prefixed columns.</summary>
        Private Function GetFieldValues(ComercioExterior As EntityObjects.Complementos.CLS_ComercioExteriorInfo) As List(Of CLS_FieldValues)
            ' Each party is optional: a Nothing party adds none of its columns. An address that is
            ' Nothing adds nothing, because the address overloads return an empty list.
            Try
                Dim FN As New EntityObjects.Complementos.CLS_ComercioExteriorInfo.FieldNames
                Dim Values As New List(Of CLS_FieldValues)
                With ComercioExterior
                    Values.Add(New CLS_FieldValues(FN.Version, .Version, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.MotivoTraslado, .MotivoTraslado, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.TipoOperacion, .TipoOperacion, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.ClaveDePedimento, .ClaveDePedimento, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.CertificadoOrigen, .CertificadoOrigen, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.NumCertificadoOrigen, .NumCertificadoOrigen, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.NumeroExportadorConfiable, .NumeroExportadorConfiable, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Incoterm, .Incoterm, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Subdivision, .Subdivision, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Observaciones, .Observaciones, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.TipoCambioUSD, .TipoCambioUSD, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.TotalUSD, .TotalUSD, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.OperacionId, .OperacionId, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.OperacionBookId, .OperacionBookId, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.OperacionGenericId, .OperacionGenericId, ModEnums.FieldType.Numeric))
                    If .Emisor IsNot Nothing Then
                        Values.Add(New CLS_FieldValues(New EntityObjects.Complementos.CLS_Emisor.FieldNames().Curp, .Emisor.Curp, ModEnums.FieldType.Texto))
                        ' Each party's address uses its own FieldNames class; the Domicilio's type
                        ' picks the overload.
                        Values.AddRange(GetFieldValues(.Emisor.Domicilio))
                    End If
                    If .Propietario IsNot Nothing Then
                        Dim FNPropietario As New EntityObjects.Complementos.CLS_Propietario.FieldNames
                        Values.Add(New CLS_FieldValues(FNPropietario.PropietarioNumRegIdTrib, .Propietario.NumRegIdTrib, ModEnums.FieldType.Texto))
                        Values.Add(New CLS_FieldValues(FNPropietario.ResidenciaFiscal, .Propietario.ResidenciaFiscal, ModEnums.FieldType.Texto))
                    End If
                    If .Receptor IsNot Nothing Then
                        Dim FNReceptor As New EntityObjects.Complementos.CLS_Receptor.FieldNames
                        Values.Add(New CLS_FieldValues(FNReceptor.Curp, .Receptor.Curp, ModEnums.FieldType.Texto))
                        Values.Add(New CLS_FieldValues(FNReceptor.NumRegIdTrib, .Receptor.NumRegIdTrib, ModEnums.FieldType.Texto))
                        Values.AddRange(GetFieldValues(.Receptor.Domicilio))
                    End If
                    If .Destinatario IsNot Nothing Then
                        Dim FNDestinatario As New EntityObjects.Complementos.CLS_Destinatario.FieldNames
                        Values.Add(New CLS_FieldValues(FNDestinatario.NumRegIdTrib, .Destinatario.NumRegIdTrib, ModEnums.FieldType.Texto))
                        Values.Add(New CLS_FieldValues(FNDestinatario.Rfc, .Destinatario.Rfc, ModEnums.FieldType.Texto))
                        Values.Add(New CLS_FieldValues(FNDestinatario.Curp, .Destinatario.Curp, ModEnums.FieldType.Texto))
                        Values.Add(New CLS_FieldValues(FNDestinatario.Nombre, .Destinatario.Nombre, ModEnums.FieldType.Texto))
                        Values.AddRange(GetFieldValues(.Destinatario.Domicilio))
                    End If
                End With
                Return Values
            Catch ex As Exception
                Throw New Exception(String.Format("GetFieldValues: {0}", ex.Message))
            End Try
        End Function

        Private Function GetFieldValues(Domicilio As EntityObjects.Complementos.CLS_DomicilioEmisor) As List(Of CLS_FieldValues)
            Try
                Dim FN As New EntityObjects.Complementos.CLS_DomicilioEmisor.FieldNames
                Dim Values As New List(Of CLS_FieldValues)
                ' A missing address gives an empty list.
                If Domicilio Is Nothing Then Return Values
                With Domicilio
                    Values.Add(New CLS_FieldValues(FN.Calle, .Calle, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.NumeroExterior, .NumeroExterior, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.NumeroInterior, .NumeroInterior, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Colonia, .Colonia, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Localidad, .Localidad, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Referencia, .Referencia, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Municipio, .Municipio, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Estado, .Estado, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Pais, .Pais, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.CodigoPostal, .CodigoPostal, ModEnums.FieldType.Texto))
                End With
                Return Values
            Catch ex As Exception
                Throw New Exception(String.Format("GetFieldValues: {0}", ex.Message))
            End Try
        End Function

        Private Function GetFieldValues(Domicilio As EntityObjects.Complementos.CLS_DomicilioReceptor) As List(Of CLS_FieldValues)
            Try
                Dim FN As New EntityObjects.Complementos.CLS_DomicilioReceptor.FieldNames
                Dim Values As New List(Of CLS_FieldValues)
                If Domicilio Is Nothing Then Return Values
                With Domicilio
                    Values.Add(New CLS_FieldValues(FN.Calle, .Calle, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.NumeroExterior, .NumeroExterior, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.NumeroInterior, .NumeroInterior, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Colonia, .Colonia, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Localidad, .Localidad, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Referencia, .Referencia, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Municipio, .Municipio, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Estado, .Estado, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Pais, .Pais, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.CodigoPostal, .CodigoPostal, ModEnums.FieldType.Texto))
                End With
                Return Values
            Catch ex As Exception
                Throw New Exception(String.Format("GetFieldValues: {0}", ex.Message))
            End Try
        End Function

        Private Function GetFieldValues(Domicilio As EntityObjects.Complementos.CLS_DomicilioDestinatario) As List(Of CLS_FieldValues)
            Try
                Dim FN As New EntityObjects.Complementos.CLS_DomicilioDestinatario.FieldNames
                Dim Values As New List(Of CLS_FieldValues)
                If Domicilio Is Nothing Then Return Values
                With Domicilio
                    Values.Add(New CLS_FieldValues(FN.Calle, .Calle, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.NumeroExterior, .NumeroExterior, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.NumeroInterior, .NumeroInterior, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Colonia, .Colonia, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Localidad, .Localidad, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Referencia, .Referencia, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Municipio, .Municipio, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Estado, .Estado, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Pais, .Pais, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.CodigoPostal, .CodigoPostal, ModEnums.FieldType.Texto))
                End With
                Return Values
            Catch ex As Exception
                Throw New Exception(String.Format("GetFieldValues: {0}", ex.Message))
            End Try
        End Function

        Private Function GetFieldValues(Mercancia As EntityObjects.Complementos.CLS_Mercancia) As List(Of CLS_FieldValues)
            Try
                Dim FN As New EntityObjects.Complementos.CLS_Mercancia.FieldNames
                Dim Values As New List(Of CLS_FieldValues)
                ' OperacionId is replaced by the link to the foreign-trade header's local id.
                With Mercancia
                    Values.Add(New CLS_FieldValues(FN.NoIdentificacion, .NoIdentificacion, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.FraccionArancelaria, .FraccionArancelaria, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.CantidadAduana, .CantidadAduana, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.UnidadAduana, .UnidadAduana, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.ValorUnitarioAduana, .ValorUnitarioAduana, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.ValorDolares, .ValorDolares, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.OperacionId, .OperacionId, ModEnums.FieldType.Numeric))
                End With
                Return Values
            Catch ex As Exception
                Throw New Exception(String.Format("GetFieldValues: {0}", ex.Message))
            End Try
        End Function

        Private Function GetFieldValues(Descripcion As EntityObjects.Complementos.CLS_DescripcionEspecifica) As List(Of CLS_FieldValues)
            Try
                Dim FN As New EntityObjects.Complementos.CLS_DescripcionEspecifica.FieldNames
                Dim Values As New List(Of CLS_FieldValues)
                ' OperacionId is replaced by the link to the goods row's local id.
                With Descripcion
                    Values.Add(New CLS_FieldValues(FN.Marca, .Marca, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Modelo, .Modelo, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.SubModelo, .SubModelo, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.NumeroSerie, .NumeroSerie, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.OperacionId, .OperacionId, ModEnums.FieldType.Numeric))
                End With
                Return Values
            Catch ex As Exception
                Throw New Exception(String.Format("GetFieldValues: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Adds one CFDI to the books of BooksList under local ids (the Id* counters): the gMaestra
        ''' row, its comprobante and lines, taxes, payments, foreign-trade parts and a log row.
        ''' Returns an empty string, or the error, in which case nothing of this CFDI stays.
        ''' FileName goes to the log row; the addenda and vouchers arguments are not used here.
        ''' </summary>
        Public Function BuildDataBooksG(Maestra As CLS_gMaestraInfo, Comprobante As CLS_gComprobanteInfo, Traslados As List(Of CLS_gTrasladosInfo), Retenciones As List(Of CLS_gRetencionesInfo),
                                        Pagos As List(Of EntityObjects.Complementos.CLS_Pago), ComercioExterior As List(Of EntityObjects.Complementos.CLS_ComercioExteriorInfo),
                                        FileName As String, Addenda As Object, Vales As Object) As String
            ' MemberwiseClone makes a shallow copy whose Integer counters are independent values,
            ' recording where every Id counter stood before this CFDI. BooksList itself is shared,
            ' not copied. Added collects this CFDI's rows for rollback.
            Dim Snap As CLS_gMaestraDAL = MemberwiseClone(), Added As New List(Of DataRow)
            Try
                Dim gComprobanteDAL As New CLS_gComprobanteDAL
                ' M is this record's local id, fixed before any counter moves. Every direct child
                ' of the record links to it.
                Dim M = IdMaestra
                AddRow(BookName, GetFieldValues(Maestra), M, Added)
                If Comprobante IsNot Nothing Then
                    ' The comprobante row takes the current IdComprobante and links to the record
                    ' through IdgMaestra.
                    AddRow(CLS_gComprobanteDAL.m_BookName, gComprobanteDAL.GetFieldValues(Comprobante), IdComprobante, Added, "IdgMaestra", M)
                    For Each D In If(Comprobante.Detalle, New List(Of CLS_gComprobanteDetalleInfo))
                        ' Every detail line takes the comprobante's local id as its NUM_DOC, not
                        ' an id of its own. This lets InsertBooksG select a comprobante's lines
                        ' with NUM_DOC equal to its id. IdDetalleComprobante only counts the
                        ' lines.
                        AddRow(CLS_gComprobanteDAL.m_BookDetailName, gComprobanteDAL.GetFieldValues(D), IdComprobante, Added) : IdDetalleComprobante += 1
                    Next
                End If
                For Each T In If(Traslados, New List(Of CLS_gTrasladosInfo))
                    ' Transfers and withholdings link to IdComprobante, which still holds this
                    ' CFDI's comprobante id because that counter advances only at the end.
                    AddRow("gTraslados", GetFieldValues(T), IdImpuestoTras, Added, "IdComprobante", IdComprobante) : IdImpuestoTras += 1
                Next
                For Each T In If(Retenciones, New List(Of CLS_gRetencionesInfo))
                    AddRow("gRetenciones", GetFieldValues(T), IdImpuestoRet, Added, "IdComprobante", IdComprobante) : IdImpuestoRet += 1
                Next
                For Each P In If(Pagos, New List(Of EntityObjects.Complementos.CLS_Pago))
                    ' Example on the first CFDI: a payment gets id 0 and links to M. Its two
                    ' documents get ids 0 and 1, both with OperacionId 0. IdPago then becomes 1
                    ' for the next payment.
                    AddRow("ComplementosPagosPago", GetFieldValues(P), IdPago, Added, "OperacionId", M)
                    For Each D In If(P.Documentos, New List(Of EntityObjects.Complementos.CLS_DoctoRelacionado))
                        AddRow("ComplementosPagosDoctoRelacionado", GetFieldValues(D), IdPagoDocto, Added, "OperacionId", IdPago) : IdPagoDocto += 1
                    Next
                    For Each I In If(P.Impuestos, New List(Of EntityObjects.Complementos.CLS_Impuestos))
                        ' A tax group links to its payment, and its transfers and withholdings
                        ' link to the group's id. The group counter advances only after its
                        ' children are added.
                        AddRow("ComplementosPagosImpuestos", GetFieldValues(I), IdPagoImpuesto, Added, "OperacionId", IdPago)
                        For Each T In If(I.Traslados, New List(Of EntityObjects.Complementos.CLS_Traslado))
                            AddRow("ComplementosPagosTraslado", GetFieldValues(T), IdPagoTras, Added, "OperacionId", IdPagoImpuesto) : IdPagoTras += 1
                        Next
                        For Each T In If(I.Retenciones, New List(Of EntityObjects.Complementos.CLS_Retencion))
                            AddRow("ComplementosPagosRetencion", GetFieldValues(T), IdPagoRet, Added, "OperacionId", IdPagoImpuesto) : IdPagoRet += 1
                        Next
                        IdPagoImpuesto += 1
                    Next
                    IdPago += 1
                Next
                For Each CE In If(ComercioExterior, New List(Of EntityObjects.Complementos.CLS_ComercioExteriorInfo))
                    ' Same nesting for foreign trade: header, goods, specific descriptions. Each
                    ' level links to its parent's current counter value.
                    AddRow("gComercioExterior", GetFieldValues(CE), IdComercioExterior, Added, "OperacionId", M)
                    For Each Mer In If(CE.Mercancias, New List(Of EntityObjects.Complementos.CLS_Mercancia))
                        AddRow("gComercioExteriorMercancia", GetFieldValues(Mer), IdComercioExteriorMercancia, Added, "OperacionId", IdComercioExterior)
                        For Each De In If(Mer.DescripcionesEspecificas, New List(Of EntityObjects.Complementos.CLS_DescripcionEspecifica))
                            AddRow("gMercanciaDescripcionEspecifica", GetFieldValues(De), IdMercanciaDescripcionEspecifica, Added, "OperacionId", IdComercioExteriorMercancia) : IdMercanciaDescripcionEspecifica += 1
                        Next
                        IdComercioExteriorMercancia += 1
                    Next
                    IdComercioExterior += 1
                Next
                Dim Bitacora As New List(Of CLS_FieldValues)
                Bitacora.Add(New CLS_FieldValues("Message", "Importado ok", ModEnums.FieldType.Texto))
                Bitacora.Add(New CLS_FieldValues("FechaImportacion", Now, ModEnums.FieldType.DateTime))
                ' The log row names the file, or the UUID when no file name was given.
                Bitacora.Add(New CLS_FieldValues("FileName", If(String.IsNullOrEmpty(FileName), Maestra.uuid, FileName), ModEnums.FieldType.Texto))
                Bitacora.Add(New CLS_FieldValues("Origen", Maestra.Origen, ModEnums.FieldType.Texto))
                AddRow("gBitacora", Bitacora, IdBitacora, Added, "IdgMaestra", M)
                IdBitacora += 1
                ' Parent counters advance last, after all children used them as link values.
                ' IdComprobante advances only when a comprobante was added.
                If Comprobante IsNot Nothing Then IdComprobante += 1
                IdMaestra += 1
                ' An empty string means success.
                Return String.Empty
            Catch ex As Exception
                ' Removes only this CFDI's rows from their tables and restores every counter. The
                ' next CFDI reuses the same local ids, and earlier CFDIs in BooksList stay as they
                ' were.
                Added.ForEach(Sub(r) r.Table.Rows.Remove(r))
                IdMaestra = Snap.IdMaestra
                IdComprobante = Snap.IdComprobante
                IdDetalleComprobante = Snap.IdDetalleComprobante
                IdImpuestoTras = Snap.IdImpuestoTras
                IdImpuestoRet = Snap.IdImpuestoRet
                IdPago = Snap.IdPago
                IdPagoDocto = Snap.IdPagoDocto
                IdPagoImpuesto = Snap.IdPagoImpuesto
                IdPagoRet = Snap.IdPagoRet
                IdPagoTras = Snap.IdPagoTras
                IdRecibo = Snap.IdRecibo
                IdBitacora = Snap.IdBitacora
                IdComercioExterior = Snap.IdComercioExterior
                IdComercioExteriorMercancia = Snap.IdComercioExteriorMercancia
                IdMercanciaDescripcionEspecifica = Snap.IdMercanciaDescripcionEspecifica
                IdFileAttach = Snap.IdFileAttach
                IdImpuestoProducto = Snap.IdImpuestoProducto
                ' The error text is returned rather than thrown, so the caller decides whether to
                ' go on with the next CFDI.
                Return ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Writes the rows of BooksList book by book (parents first, as listed) through the host's
        ''' InsertinBook, turning local ids and links into the real ones; gComprobanteDET rows go in
        ''' as the lines of their comprobante. Returns an empty string, or the error.
        ''' </summary>
        Public Function InsertBooksG() As String
            Try
                ' Map holds, per book, local id to real id for the rows already written. A child
                ' can translate a link only when its parent book comes earlier in BooksList.
                Dim Map As New Dictionary(Of String, Dictionary(Of Integer, Integer))
                ' The detail book is looked up separately, because its rows are written together
                ' with their comprobante rather than on their own.
                Dim Det = BooksList.Find(Function(x) x.BookName = CLS_gComprobanteDAL.m_BookDetailName)
                ' Skips empty books and three books that are not written as standalone rows here:
                ' the comprobante detail lines, ValesDeDespensaDET and dbFILESATTACH.
                For Each B In BooksList.Where(Function(x) x.DataContent IsNot Nothing AndAlso x.DataContent.Rows.Count > 0 AndAlso Not {CLS_gComprobanteDAL.m_BookDetailName, "ValesDeDespensaDET", "dbFILESATTACH"}.Contains(x.BookName))
                    Dim Ids As New Dictionary(Of Integer, Integer)
                    Map(B.BookName) = Ids
                    For Each R As DataRow In B.DataContent.Rows
                        ' Parses this book's Links entries. For gTraslados,
                        ' "gTraslados.IdComprobante=gComprobanteENC" gives L = {IdComprobante,
                        ' gComprobanteENC}.
                        For Each L In Links.Where(Function(s) s.StartsWith(B.BookName & ".")).Select(Function(s) s.Substring(B.BookName.Length + 1).Split("="c))
                            ' Replaces the local link with the real id: a local IdComprobante 3,
                            ' with Map(gComprobanteENC)(3) = 1057, becomes 1057. A link whose
                            ' parent book or id is not in Map keeps its local value.
                            If R.Table.Columns.Contains(L(0)) AndAlso Not IsDBNull(R(L(0))) AndAlso Map.ContainsKey(L(1)) AndAlso Map(L(1)).ContainsKey(CInt(R(L(0)))) Then R(L(0)) = Map(L(1))(CInt(R(L(0))))
                        Next
                        ' Local is read before NUM_DOC is overwritten below, and the detail lines
                        ' are matched against it.
                        Dim Local = CInt(R("NUM_DOC")), Lines As List(Of List(Of CLS_FieldValues)) = Nothing
                        If B.BookName = CLS_gComprobanteDAL.m_BookName AndAlso Det IsNot Nothing AndAlso Det.DataContent IsNot Nothing Then
                            ' This comprobante's lines are the detail rows carrying its local id
                            ' as NUM_DOC, converted to value lists for InsertinBook.
                            Lines = Det.DataContent.Select($"NUM_DOC = {Local}").Select(Function(d) RowValues(d)).ToList
                        End If
                        ' InsertinBook returns the real id, and recording it lets later books
                        ' translate their links.
                        Ids(Local) = Functions.InsertinBook(B.BookName, RowValues(R), Lines, ConnectionString)
                        ' NUM_DOC now holds the real id. A second InsertBooksG over the same
                        ' BooksList would treat these real ids as local ones, so it runs once per
                        ' filled list.
                        R("NUM_DOC") = Ids(Local)
                    Next
                Next
                Return String.Empty
            Catch ex As Exception
                ' Writing stops at the first failing row and the message is returned. Rows written
                ' before it keep their real ids in NUM_DOC.
                Return ex.Message
            End Try
        End Function

        ''' <summary>The values a book row holds, housekeeping columns left out; a date goes as yyyy-MM-dd HH:mm:ss.</summary>
        Private Shared Function RowValues(R As DataRow) As List(Of CLS_FieldValues)
            Dim Values As New List(Of CLS_FieldValues)
            For Each C As DataColumn In R.Table.Columns
                ' NULL cells and housekeeping columns are left out, so the host fills NUM_DOC and
                ' the other housekeeping columns itself.
                If IsDBNull(R(C)) OrElse Keys.Contains(C.ColumnName.ToUpper) Then Continue For
                ' The field type follows the value's runtime type. Dates go as fixed-format text,
                ' strings as text, and everything else, numbers and Booleans alike, as numeric.
                If TypeOf R(C) Is Date Then
                    Values.Add(New CLS_FieldValues(C.ColumnName, CDate(R(C)).ToString("yyyy-MM-dd HH:mm:ss"), ModEnums.FieldType.DateTime))
                ElseIf TypeOf R(C) Is String Then
                    Values.Add(New CLS_FieldValues(C.ColumnName, R(C), ModEnums.FieldType.Texto))
                Else
                    Values.Add(New CLS_FieldValues(C.ColumnName, R(C), ModEnums.FieldType.Numeric))
                End If
            Next
            Return Values
        End Function

        ''' <summary>UUIDs of the quoted list already in gMaestra (column UUID).</summary>
        Public Function GetListaUUIDG(UUIDList As String) As DataTable
            Dim nv As New List(Of Object)
            ' Returns only the UUIDs found among live records; comparing the result with the input
            ' shows which are new. Each UUID is bound as an @u parameter.
            Return Q($"SELECT UUID FROM {HT(BookName)} WHERE NUM_DOC > 0 AND UUID IN ({InList(UUIDList, nv, "@u")})", nv.ToArray)
        End Function

        ''' <summary>As GetListaUUIDG, with the cancelled flag (0/1) as second column.</summary>
        Public Function GetListaUUIDGStatus(UUIDList As String) As DataTable
            Dim nv As New List(Of Object)
            ' ISNULL turns a NULL flag into 0 before the cast, so every row shows 0 or 1.
            Return Q($"SELECT UUID, CAST(ISNULL(Cancelado, 0) AS INT) AS Cancelado FROM {HT(BookName)} WHERE NUM_DOC > 0 AND UUID IN ({InList(UUIDList, nv, "@u")})", nv.ToArray)
        End Function
#End Region

#Region "CFDI reading"
        Private Shared Function NombreImpuesto(Clave As String) As String
            ' The code's position in the first array picks the name from the parallel array, so
            ' "002" gives IVA. A code not in the list comes back unchanged.
            Dim I = Array.IndexOf({"001", "002", "003"}, Clave)
            Return If(I < 0, Clave, {"ISR", "IVA", "IEPS"}(I))
        End Function

        Public Function GetImpuestosTrasladados33G(Comprobante As EntityObjects.cfdv3_3.Comprobante) As List(Of CLS_gTrasladosInfo)
            ' Expects the comprobante to have Impuestos with a Traslados list; a missing one
            ' raises an exception. Clave_Impuesto keeps the code and impuesto the name.
            Return Comprobante.Impuestos.Traslados.Select(Function(t) New CLS_gTrasladosInfo With {.Clave_Impuesto = t.Impuesto, .impuesto = NombreImpuesto(t.Impuesto), .TipoFactor = t.TipoFactor, .tasa = t.TasaOCuota, .importe = t.Importe}).ToList
        End Function

        Public Function GetImpuestosRetenidos33G(Comprobante As EntityObjects.cfdv3_3.Comprobante) As List(Of CLS_gRetencionesInfo)
            ' Withholdings carry no rate or factor here, only the code, name and amount.
            Return Comprobante.Impuestos.Retenciones.Select(Function(r) New CLS_gRetencionesInfo With {.Clave_Impuesto = r.Impuesto, .impuesto = NombreImpuesto(r.Impuesto), .importe = r.Importe}).ToList
        End Function

        Public Function GetImpuestosTrasladados32G(Comprobante As EntityObjects.cfdv3_2.Comprobante) As List(Of CLS_gTrasladosInfo)
            ' The 3.2 entries already hold the tax name, so it fills both fields, and the factor
            ' is fixed as Tasa.
            Return Comprobante.Impuestos.Traslados.Select(Function(t) New CLS_gTrasladosInfo With {.Clave_Impuesto = t.impuesto, .impuesto = t.impuesto, .TipoFactor = "Tasa", .tasa = t.tasa, .importe = t.importe}).ToList
        End Function

        Public Function GetImpuestosRetenidos32G(Comprobante As EntityObjects.cfdv3_2.Comprobante) As List(Of CLS_gRetencionesInfo)
            Return Comprobante.Impuestos.Retenciones.Select(Function(r) New CLS_gRetencionesInfo With {.Clave_Impuesto = r.impuesto, .impuesto = r.impuesto, .importe = r.importe}).ToList
        End Function

        ''' <summary>
        ''' The elements a list part holds: its children when each is an item of it (Mercancia in
        ''' Mercancias, Traslado in Traslados), else the element itself (DoctoRelacionado, Impuestos).
        ''' </summary>
        Private Shared Function GetItemsG(Element As XmlElement) As List(Of XmlElement)
            Dim Items As New List(Of XmlElement)
            ' Only element children count; text and comment nodes are ignored.
            For Each Child As XmlNode In Element.ChildNodes
                If TypeOf Child Is XmlElement Then
                    ' Example: "Mercancias" starts with "Mercancia", so its children are the
                    ' items. "Impuestos" does not start with "Retenciones", so the element itself
                    ' is returned at the first child that does not fit.
                    If Not Element.LocalName.StartsWith(Child.LocalName) Then Return New List(Of XmlElement) From {Element}
                    Items.Add(CType(Child, XmlElement))
                End If
            Next
            ' An element with no child elements, such as a DoctoRelacionado, is its own single
            ' item.
            If Items.Count = 0 Then Items.Add(Element)
            Return Items
        End Function

        ''' <summary>A payment of the payment complement with its related documents and taxes; texts are trimmed.</summary>
        Private Shared Function GetPagoG(Element As XmlElement) As EntityObjects.Complementos.CLS_Pago
            Try
                Dim Pago As New EntityObjects.Complementos.CLS_Pago
                With Pago
                    ' Attributes are copied only when present, so absent ones keep the object's
                    ' defaults. All values stay trimmed text.
                    If Element.HasAttribute("FechaPago") Then .FechaPago = Element.GetAttribute("FechaPago").Trim
                    If Element.HasAttribute("FormaDePagoP") Then .FormaDePagoP = Element.GetAttribute("FormaDePagoP").Trim
                    If Element.HasAttribute("MonedaP") Then .MonedaP = Element.GetAttribute("MonedaP").Trim
                    If Element.HasAttribute("TipoCambioP") Then .TipoCambioP = Element.GetAttribute("TipoCambioP").Trim
                    If Element.HasAttribute("Monto") Then .Monto = Element.GetAttribute("Monto").Trim
                    If Element.HasAttribute("NumOperacion") Then .NumOperacion = Element.GetAttribute("NumOperacion").Trim
                    If Element.HasAttribute("RfcEmisorCtaOrd") Then .RfcEmisorCtaOrd = Element.GetAttribute("RfcEmisorCtaOrd").Trim
                    If Element.HasAttribute("NomBancoOrdExt") Then .NomBancoOrdExt = Element.GetAttribute("NomBancoOrdExt").Trim
                    If Element.HasAttribute("CtaOrdenante") Then .CtaOrdenante = Element.GetAttribute("CtaOrdenante").Trim
                    If Element.HasAttribute("RfcEmisorCtaBen") Then .RfcEmisorCtaBen = Element.GetAttribute("RfcEmisorCtaBen").Trim
                    If Element.HasAttribute("CtaBeneficiario") Then .CtaBeneficiario = Element.GetAttribute("CtaBeneficiario").Trim
                    If Element.HasAttribute("TipoCadPago") Then .TipoCadPago = Element.GetAttribute("TipoCadPago").Trim
                    If Element.HasAttribute("CertPago") Then .CertPago = Element.GetAttribute("CertPago").Trim
                    If Element.HasAttribute("CadPago") Then .CadPago = Element.GetAttribute("CadPago").Trim
                    If Element.HasAttribute("SelloPago") Then .SelloPago = Element.GetAttribute("SelloPago").Trim
                    ' Children are chosen by local name, so any namespace prefix works. GetItemsG
                    ' decides whether the child is itself the item or holds the items.
                    For Each Child As XmlNode In Element.ChildNodes
                        If Child.LocalName = "DoctoRelacionado" Then
                            For Each Item As XmlElement In GetItemsG(CType(Child, XmlElement))
                                .Documentos.Add(GetDoctoRelacionadoG(Item))
                            Next
                        ElseIf Child.LocalName = "Impuestos" Then
                            For Each Item As XmlElement In GetItemsG(CType(Child, XmlElement))
                                .Impuestos.Add(GetImpuestosG(Item))
                            Next
                        End If
                    Next
                End With
                Return Pago
            Catch ex As Exception
                Throw New Exception(String.Format("GetPagoG: {0}", ex.Message))
            End Try
        End Function

        Private Shared Function GetDoctoRelacionadoG(Element As XmlElement) As EntityObjects.Complementos.CLS_DoctoRelacionado
            Dim Documento As New EntityObjects.Complementos.CLS_DoctoRelacionado
            With Documento
                If Element.HasAttribute("IdDocumento") Then .IdDocumento = Element.GetAttribute("IdDocumento").Trim
                If Element.HasAttribute("Serie") Then .Serie = Element.GetAttribute("Serie").Trim
                If Element.HasAttribute("Folio") Then .Folio = Element.GetAttribute("Folio").Trim
                If Element.HasAttribute("MonedaDR") Then .MonedaDR = Element.GetAttribute("MonedaDR").Trim
                If Element.HasAttribute("TipoCambioDR") Then .TipoCambioDR = Element.GetAttribute("TipoCambioDR").Trim
                If Element.HasAttribute("MetodoDePagoDR") Then .MetodoDePagoDR = Element.GetAttribute("MetodoDePagoDR").Trim
                If Element.HasAttribute("NumParcialidad") Then .NumParcialidad = Element.GetAttribute("NumParcialidad").Trim
                If Element.HasAttribute("ImpSaldoAnt") Then .ImpSaldoAnt = Element.GetAttribute("ImpSaldoAnt").Trim
                If Element.HasAttribute("ImpPagado") Then .ImpPagado = Element.GetAttribute("ImpPagado").Trim
                If Element.HasAttribute("ImpSaldoInsoluto") Then .ImpSaldoInsoluto = Element.GetAttribute("ImpSaldoInsoluto").Trim
            End With
            Return Documento
        End Function

        ''' <summary>The taxes of a payment (complement 1.0) with their withholdings and transfers.</summary>
        Private Shared Function GetImpuestosG(Element As XmlElement) As EntityObjects.Complementos.CLS_Impuestos
            Dim Impuestos As New EntityObjects.Complementos.CLS_Impuestos
            With Impuestos
                If Element.HasAttribute("TotalImpuestosRetenidos") Then .TotalImpuestosRetenidos = Element.GetAttribute("TotalImpuestosRetenidos").Trim
                If Element.HasAttribute("TotalImpuestosTrasladados") Then .TotalImpuestosTrasladados = Element.GetAttribute("TotalImpuestosTrasladados").Trim
                ' Retenciones and Traslados children are each passed through GetItemsG, so their
                ' individual Retencion and Traslado items are read one by one.
                For Each Child As XmlNode In Element.ChildNodes
                    If Child.LocalName = "Retenciones" Then
                        For Each Item As XmlElement In GetItemsG(CType(Child, XmlElement))
                            Dim Retencion As New EntityObjects.Complementos.CLS_Retencion
                            If Item.HasAttribute("Impuesto") Then Retencion.Impuesto = Item.GetAttribute("Impuesto").Trim
                            If Item.HasAttribute("Importe") Then Retencion.Importe = Item.GetAttribute("Importe").Trim
                            .Retenciones.Add(Retencion)
                        Next
                    ElseIf Child.LocalName = "Traslados" Then
                        For Each Item As XmlElement In GetItemsG(CType(Child, XmlElement))
                            Dim Traslado As New EntityObjects.Complementos.CLS_Traslado
                            If Item.HasAttribute("Impuesto") Then Traslado.Impuesto = Item.GetAttribute("Impuesto").Trim
                            If Item.HasAttribute("TipoFactor") Then Traslado.TipoFactor = Item.GetAttribute("TipoFactor").Trim
                            If Item.HasAttribute("TasaOCuota") Then Traslado.TasaOCuota = Item.GetAttribute("TasaOCuota").Trim
                            If Item.HasAttribute("Importe") Then Traslado.Importe = Item.GetAttribute("Importe").Trim
                            .Traslados.Add(Traslado)
                        Next
                    End If
                Next
            End With
            Return Impuestos
        End Function

        ''' <summary>
        ''' A foreign-trade complement with its issuer, owner, receiver, addressee (each with its
        ''' address) and goods; texts are trimmed, a blank number is 0.
        ''' </summary>
        Private Shared Function GetComercioExteriorG(Element As XmlElement) As EntityObjects.Complementos.CLS_ComercioExteriorInfo
            Try
                Dim ComercioExterior As New EntityObjects.Complementos.CLS_ComercioExteriorInfo
                With ComercioExterior
                    If Element.HasAttribute("Version") Then .Version = Element.GetAttribute("Version").Trim
                    If Element.HasAttribute("MotivoTraslado") Then .MotivoTraslado = Element.GetAttribute("MotivoTraslado").Trim
                    If Element.HasAttribute("TipoOperacion") Then .TipoOperacion = Element.GetAttribute("TipoOperacion").Trim
                    If Element.HasAttribute("ClaveDePedimento") Then .ClaveDePedimento = Element.GetAttribute("ClaveDePedimento").Trim
                    ' Numeric attributes: a blank value gives 0, and other text is parsed with
                    ' InvariantCulture, so 17.50 reads with a dot on any machine. Text that is not
                    ' a number raises an exception, which is rethrown with the method name.
                    If Element.HasAttribute("CertificadoOrigen") Then .CertificadoOrigen = If(Element.GetAttribute("CertificadoOrigen").Trim = "", 0, Convert.ToInt32(Element.GetAttribute("CertificadoOrigen"), CultureInfo.InvariantCulture))
                    If Element.HasAttribute("NumCertificadoOrigen") Then .NumCertificadoOrigen = Element.GetAttribute("NumCertificadoOrigen").Trim
                    If Element.HasAttribute("NumeroExportadorConfiable") Then .NumeroExportadorConfiable = Element.GetAttribute("NumeroExportadorConfiable").Trim
                    If Element.HasAttribute("Incoterm") Then .Incoterm = Element.GetAttribute("Incoterm").Trim
                    If Element.HasAttribute("Subdivision") Then .Subdivision = If(Element.GetAttribute("Subdivision").Trim = "", 0, Convert.ToInt32(Element.GetAttribute("Subdivision"), CultureInfo.InvariantCulture))
                    If Element.HasAttribute("Observaciones") Then .Observaciones = Element.GetAttribute("Observaciones").Trim
                    If Element.HasAttribute("TipoCambioUSD") Then .TipoCambioUSD = If(Element.GetAttribute("TipoCambioUSD").Trim = "", 0, Convert.ToDecimal(Element.GetAttribute("TipoCambioUSD"), CultureInfo.InvariantCulture))
                    If Element.HasAttribute("TotalUSD") Then .TotalUSD = If(Element.GetAttribute("TotalUSD").Trim = "", 0, Convert.ToDecimal(Element.GetAttribute("TotalUSD"), CultureInfo.InvariantCulture))
                    For Each Child As XmlNode In Element.ChildNodes
                        ' Non-element children are skipped. Parts are chosen by local name, so any
                        ' namespace prefix works.
                        Dim Part As XmlElement = TryCast(Child, XmlElement)
                        If Part Is Nothing Then Continue For
                        Select Case Part.LocalName
                            Case "Emisor"
                                ' Writes into the existing Emisor object. Its address is filled by
                                ' the SetDomicilioG overload that matches its type.
                                If Part.HasAttribute("Curp") Then .Emisor.Curp = Part.GetAttribute("Curp").Trim
                                For Each Domicilio As XmlNode In Part.ChildNodes
                                    If Domicilio.LocalName = "Domicilio" Then SetDomicilioG(.Emisor.Domicilio, CType(Domicilio, XmlElement))
                                Next
                            Case "Propietario"
                                If Part.HasAttribute("NumRegIdTrib") Then .Propietario.NumRegIdTrib = Part.GetAttribute("NumRegIdTrib").Trim
                                If Part.HasAttribute("ResidenciaFiscal") Then .Propietario.ResidenciaFiscal = Part.GetAttribute("ResidenciaFiscal").Trim
                            Case "Receptor"
                                If Part.HasAttribute("Curp") Then .Receptor.Curp = Part.GetAttribute("Curp").Trim
                                If Part.HasAttribute("NumRegIdTrib") Then .Receptor.NumRegIdTrib = Part.GetAttribute("NumRegIdTrib").Trim
                                For Each Domicilio As XmlNode In Part.ChildNodes
                                    If Domicilio.LocalName = "Domicilio" Then SetDomicilioG(.Receptor.Domicilio, CType(Domicilio, XmlElement))
                                Next
                            Case "Destinatario"
                                If Part.HasAttribute("NumRegIdTrib") Then .Destinatario.NumRegIdTrib = Part.GetAttribute("NumRegIdTrib").Trim
                                If Part.HasAttribute("Rfc") Then .Destinatario.Rfc = Part.GetAttribute("Rfc").Trim
                                If Part.HasAttribute("Curp") Then .Destinatario.Curp = Part.GetAttribute("Curp").Trim
                                If Part.HasAttribute("Nombre") Then .Destinatario.Nombre = Part.GetAttribute("Nombre").Trim
                                For Each Domicilio As XmlNode In Part.ChildNodes
                                    If Domicilio.LocalName = "Domicilio" Then SetDomicilioG(.Destinatario.Domicilio, CType(Domicilio, XmlElement))
                                Next
                            Case "Mercancias"
                                ' GetItemsG turns Mercancias into its individual Mercancia
                                ' children.
                                For Each Item As XmlElement In GetItemsG(Part)
                                    .Mercancias.Add(GetMercanciaG(Item))
                                Next
                        End Select
                    Next
                End With
                Return ComercioExterior
            Catch ex As Exception
                Throw New Exception(String.Format("GetComercioExteriorG: {0}", ex.Message))
            End Try
        End Function

        Private Shared Function GetMercanciaG(Element As XmlElement) As EntityObjects.Complementos.CLS_Mercancia
            Dim Mercancia As New EntityObjects.Complementos.CLS_Mercancia
            With Mercancia
                If Element.HasAttribute("NoIdentificacion") Then .NoIdentificacion = Element.GetAttribute("NoIdentificacion").Trim
                If Element.HasAttribute("FraccionArancelaria") Then .FraccionArancelaria = Element.GetAttribute("FraccionArancelaria").Trim
                ' Same rule as the header's numbers: blank gives 0, and anything else is parsed
                ' with InvariantCulture.
                If Element.HasAttribute("CantidadAduana") Then .CantidadAduana = If(Element.GetAttribute("CantidadAduana").Trim = "", 0, Convert.ToDecimal(Element.GetAttribute("CantidadAduana"), CultureInfo.InvariantCulture))
                If Element.HasAttribute("UnidadAduana") Then .UnidadAduana = Element.GetAttribute("UnidadAduana").Trim
                If Element.HasAttribute("ValorUnitarioAduana") Then .ValorUnitarioAduana = If(Element.GetAttribute("ValorUnitarioAduana").Trim = "", 0, Convert.ToDecimal(Element.GetAttribute("ValorUnitarioAduana"), CultureInfo.InvariantCulture))
                If Element.HasAttribute("ValorDolares") Then .ValorDolares = If(Element.GetAttribute("ValorDolares").Trim = "", 0, Convert.ToDecimal(Element.GetAttribute("ValorDolares"), CultureInfo.InvariantCulture))
                For Each Child As XmlNode In Element.ChildNodes
                    If Child.LocalName = "DescripcionesEspecificas" Then
                        For Each Item As XmlElement In GetItemsG(CType(Child, XmlElement))
                            Dim Descripcion As New EntityObjects.Complementos.CLS_DescripcionEspecifica
                            If Item.HasAttribute("Marca") Then Descripcion.Marca = Item.GetAttribute("Marca").Trim
                            If Item.HasAttribute("Modelo") Then Descripcion.Modelo = Item.GetAttribute("Modelo").Trim
                            If Item.HasAttribute("SubModelo") Then Descripcion.SubModelo = Item.GetAttribute("SubModelo").Trim
                            If Item.HasAttribute("NumeroSerie") Then Descripcion.NumeroSerie = Item.GetAttribute("NumeroSerie").Trim
                            .DescripcionesEspecificas.Add(Descripcion)
                        Next
                    End If
                Next
            End With
            Return Mercancia
        End Function

        Private Shared Sub SetDomicilioG(Domicilio As EntityObjects.Complementos.CLS_DomicilioEmisor, Element As XmlElement)
            With Domicilio
                ' The three overloads make the same attribute-by-attribute copy; the address type
                ' picks the overload.
                If Element.HasAttribute("Calle") Then .Calle = Element.GetAttribute("Calle").Trim
                If Element.HasAttribute("NumeroExterior") Then .NumeroExterior = Element.GetAttribute("NumeroExterior").Trim
                If Element.HasAttribute("NumeroInterior") Then .NumeroInterior = Element.GetAttribute("NumeroInterior").Trim
                If Element.HasAttribute("Colonia") Then .Colonia = Element.GetAttribute("Colonia").Trim
                If Element.HasAttribute("Localidad") Then .Localidad = Element.GetAttribute("Localidad").Trim
                If Element.HasAttribute("Referencia") Then .Referencia = Element.GetAttribute("Referencia").Trim
                If Element.HasAttribute("Municipio") Then .Municipio = Element.GetAttribute("Municipio").Trim
                If Element.HasAttribute("Estado") Then .Estado = Element.GetAttribute("Estado").Trim
                If Element.HasAttribute("Pais") Then .Pais = Element.GetAttribute("Pais").Trim
                If Element.HasAttribute("CodigoPostal") Then .CodigoPostal = Element.GetAttribute("CodigoPostal").Trim
            End With
        End Sub

        Private Shared Sub SetDomicilioG(Domicilio As EntityObjects.Complementos.CLS_DomicilioReceptor, Element As XmlElement)
            With Domicilio
                If Element.HasAttribute("Calle") Then .Calle = Element.GetAttribute("Calle").Trim
                If Element.HasAttribute("NumeroExterior") Then .NumeroExterior = Element.GetAttribute("NumeroExterior").Trim
                If Element.HasAttribute("NumeroInterior") Then .NumeroInterior = Element.GetAttribute("NumeroInterior").Trim
                If Element.HasAttribute("Colonia") Then .Colonia = Element.GetAttribute("Colonia").Trim
                If Element.HasAttribute("Localidad") Then .Localidad = Element.GetAttribute("Localidad").Trim
                If Element.HasAttribute("Referencia") Then .Referencia = Element.GetAttribute("Referencia").Trim
                If Element.HasAttribute("Municipio") Then .Municipio = Element.GetAttribute("Municipio").Trim
                If Element.HasAttribute("Estado") Then .Estado = Element.GetAttribute("Estado").Trim
                If Element.HasAttribute("Pais") Then .Pais = Element.GetAttribute("Pais").Trim
                If Element.HasAttribute("CodigoPostal") Then .CodigoPostal = Element.GetAttribute("CodigoPostal").Trim
            End With
        End Sub

        Private Shared Sub SetDomicilioG(Domicilio As EntityObjects.Complementos.CLS_DomicilioDestinatario, Element As XmlElement)
            With Domicilio
                If Element.HasAttribute("Calle") Then .Calle = Element.GetAttribute("Calle").Trim
                If Element.HasAttribute("NumeroExterior") Then .NumeroExterior = Element.GetAttribute("NumeroExterior").Trim
                If Element.HasAttribute("NumeroInterior") Then .NumeroInterior = Element.GetAttribute("NumeroInterior").Trim
                If Element.HasAttribute("Colonia") Then .Colonia = Element.GetAttribute("Colonia").Trim
                If Element.HasAttribute("Localidad") Then .Localidad = Element.GetAttribute("Localidad").Trim
                If Element.HasAttribute("Referencia") Then .Referencia = Element.GetAttribute("Referencia").Trim
                If Element.HasAttribute("Municipio") Then .Municipio = Element.GetAttribute("Municipio").Trim
                If Element.HasAttribute("Estado") Then .Estado = Element.GetAttribute("Estado").Trim
                If Element.HasAttribute("Pais") Then .Pais = Element.GetAttribute("Pais").Trim
                If Element.HasAttribute("CodigoPostal") Then .CodigoPostal = Element.GetAttribute("CodigoPostal").Trim
            End With
        End Sub

        ''' <summary>Payments of the payment complement of a CFDI file.</summary>
        Public Function GetPagosG(FileName As String) As List(Of EntityObjects.Complementos.CLS_Pago)
            Dim Doc As New XmlDocument
            ' Loads the whole file into memory. A missing or malformed file raises the XmlDocument
            ' exception.
            Doc.Load(FileName)
            Dim Pagos As New List(Of EntityObjects.Complementos.CLS_Pago)
            ' The "*" namespace matches Pago elements in any namespace. Only those directly under
            ' a Pagos element are taken as payments.
            For Each Pago As XmlElement In Doc.GetElementsByTagName("Pago", "*")
                If Pago.ParentNode.LocalName = "Pagos" Then Pagos.Add(GetPagoG(Pago))
            Next
            Return Pagos
        End Function

        ''' <summary>Foreign-trade complements (ComercioExterior) of a CFDI.</summary>
        Public Function GetComercioExterior(Comprobante As EntityObjects.cfdv3_3.Comprobante) As List(Of EntityObjects.Complementos.CLS_ComercioExteriorInfo)
            Dim Complementos As New List(Of EntityObjects.Complementos.CLS_ComercioExteriorInfo)
            ' Scans the Any elements of Complemento; other complements are ignored. Complemento
            ' must be present.
            For Each Complemento As XmlElement In Comprobante.Complemento.Any
                If Complemento.LocalName = "ComercioExterior" Then Complementos.Add(GetComercioExteriorG(Complemento))
            Next
            Return Complementos
        End Function
#End Region

#Region "Other company's database (Oracle source)"
        ''' <summary>Rows of PaqueteOracle.FuncionProveedores(FHAINI, FHAFIN, TipoComprobante) (dates as yyyymmdd) of the company database.</summary>
        Public Function GetComprobantesOracle(FHAINI As Integer, FHAFIN As Integer, m_Servidor As String, m_protocolo As String, m_puerto As String, m_Service_Name As String,
                                              m_database As String, m_usuario As String, m_password As String, PaqueteOracle As String, FuncionProveedores As String, TipoComprobante As String) As DataTable
            ' OracleHelper builds the connection from the given parts; this DAL's SQL connection
            ' is not used.
            Dim Cs = OracleHelper.BuildConnectionString(m_Servidor, m_protocolo, m_puerto, m_Service_Name, m_database, m_usuario, m_password)
            ' The package and function names become part of the SQL text. The two dates and the
            ' type are bound as named parameters.
            Return OracleHelper.ExecuteDatatable($"SELECT * FROM TABLE({PaqueteOracle}.{FuncionProveedores}(:FHAINI, :FHAFIN, :TIPO))", Cs, {"FHAINI", "FHAFIN", "TIPO"}, {FHAINI, FHAFIN, TipoComprobante})
        End Function

        ''' <summary>Preview of the rows ImportarFenreVikGuardata would import.</summary>
        Public Function ImportarFenreVikGuardataTest(FHAINI As Integer, FHAFIN As Integer, m_Servidor As String, m_protocolo As String, m_puerto As String, m_Service_Name As String, m_database As String, m_usuario As String,
                                                     m_password As String, Origen As String, PaqueteOracle As String, FuncionProveedores As String, Procedimiento As String, MultiEmpresa As Integer, LicenciaM As String, Id_proyecto As Integer,
                                                     ConexionStringNuevo As String, TablaActiva As String, RFC_Empresa As String) As DataTable
            ' Returns the source rows without writing anything; the Origen argument is what is
            ' sent as the type filter.
            Return GetComprobantesOracle(FHAINI, FHAFIN, m_Servidor, m_protocolo, m_puerto, m_Service_Name, m_database, m_usuario, m_password, PaqueteOracle, FuncionProveedores, Origen)
        End Function

        ''' <summary>
        ''' Imports the source rows of Origen (columns named as gMaestra's) into gMaestra, of the
        ''' company ConexionStringNuevo when MultiEmpresa is 1: records of RFC_Empresa only, a UUID
        ''' already there is skipped. Then runs Procedimiento (@FHAINI, @FHAFIN) when given. The per
        ''' UUID outcome stays in LoadTableResult; returns a summary.
        ''' </summary>
        Public Function ImportarFenreVikGuardata(FHAINI As Integer, FHAFIN As Integer, m_Servidor As String, m_protocolo As String, m_puerto As String, m_Service_Name As String, m_database As String, m_usuario As String,
                                                 m_password As String, Origen As String, PaqueteOracle As String, FuncionProveedores As String, Procedimiento As String, MultiEmpresa As Integer, LicenciaM As String, Id_proyecto As Integer,
                                                 ConexionStringNuevo As String, TablaActiva As String, RFC_Empresa As String) As String
            ' Origen is sent as the type filter to the source function, and it is also stamped on
            ' each imported record.
            Dim Src = GetComprobantesOracle(FHAINI, FHAFIN, m_Servidor, m_protocolo, m_puerto, m_Service_Name, m_database, m_usuario, m_password, PaqueteOracle, FuncionProveedores, Origen)
            ' The destination is ConexionStringNuevo when MultiEmpresa is 1 and that string is
            ' given; otherwise it is this DAL's connection.
            Dim Dest As New CLS_gMaestraDAL With {.ConnectionString = If(MultiEmpresa = 1 AndAlso Not String.IsNullOrEmpty(ConexionStringNuevo), ConexionStringNuevo, ConnectionString)}
            m_Result = New DataTable("Resultado")
            m_Result.Columns.Add("UUID") : m_Result.Columns.Add("Resultado")
            For Each R As DataRow In Src.Rows
                ' Reads each source row with this instance's default column names, so the source
                ' must name its columns as gMaestra does.
                Dim Info = GetEntityObjects(R)
                ' ID is reset so the insert creates a new record, and the given origin replaces
                ' the source's.
                Info.ID = 0 : Info.Origen = Origen
                ' Outcome per row: not the company's when RFC_Empresa is set and neither RFC
                ' matches it; already there when the destination has a live record with the UUID;
                ' otherwise imported. A UUID repeated in the source is imported once, then
                ' reported as already there.
                Dim Msg = If(Not String.IsNullOrEmpty(RFC_Empresa) AndAlso Info.RFCEmisor <> RFC_Empresa AndAlso Info.RFCReceptor <> RFC_Empresa, "No es de la empresa",
                          If(Dest.GetComprobanteId(Info.uuid) > 0, "Ya existe", "Importado"))
                ' An exception here ends the import, and m_Result keeps the rows processed up to
                ' that point.
                If Msg = "Importado" Then Dest.Insert(Info)
                m_Result.Rows.Add(Info.uuid, Msg)
            Next
            ' The procedure runs once, after all rows, on the destination connection, with the
            ' same two dates.
            If Not String.IsNullOrEmpty(Procedimiento) Then SqlHelper.GetTableFromStoredProcedure(Procedimiento, New Hashtable From {{"@FHAINI", FHAINI}, {"@FHAFIN", FHAFIN}}, Dest.ConnectionString)
            ' Example: 10 source rows of which 7 were new gives "Importados: 7 de 10".
            Return $"Importados: {m_Result.Select("Resultado = 'Importado'").Length} de {Src.Rows.Count}"
        End Function

        Public Function LoadTableResult() As DataTable
            Return If(m_Result, New DataTable("Resultado"))
        End Function

        ''' <summary>Records of Origen and RFC_Empresa in TablaActiva (else MaestraTable) of ConexionNueva (else this database).</summary>
        Public Function GetResultados(MaestraTable As String, Origen As String, RFC_Empresa As String, TablaActiva As String, ConexionNueva As String) As DataTable
            Dim Dal As New CLS_gMaestraDAL With {.ConnectionString = If(String.IsNullOrEmpty(ConexionNueva), ConnectionString, ConexionNueva)}
            ' TablaActiva, when given, replaces MaestraTable. The literal Origen, RFCEmisor and
            ' RFCReceptor columns are used, and a record matches if the company is on either side.
            Return Dal.Q($"SELECT * FROM {If(String.IsNullOrEmpty(TablaActiva), MaestraTable, TablaActiva)} WHERE NUM_DOC > 0 AND Origen = @O AND (RFCEmisor = @R OR RFCReceptor = @R)", "@O", Origen, "@R", RFC_Empresa)
        End Function

        ''' <summary>How many UUIDs stand more than once among those records.</summary>
        Public Function GetResultadosDuplicados(MaestraTable As String, Origen As String, RFC_Empresa As String, TablaActiva As String, ConexionNueva As String) As Integer
            ' Example: UUID A on three rows, B on two and C on one gives 2.
            Return GetResultados(MaestraTable, Origen, RFC_Empresa, TablaActiva, ConexionNueva).Rows.Cast(Of DataRow).GroupBy(Function(r) r("UUID").ToString).Count(Function(g) g.Count > 1)
        End Function
#End Region

#Region "Indexes"
        Public Function BuidQueryAnioMesOrigenIndex() As String
            ' The index is created only when no index of that name exists, so the script can be
            ' rerun. The name embeds the resolved table name.
            Return String.Format("IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'idx_{0}_AnioMesOrigen') CREATE INDEX [idx_{0}_AnioMesOrigen] ON [dbo].[{0}] (Anio, Mes, Origen)", HT(BookName))
        End Function

        Public Function BuildQueryResumenAnualIndex() As String
            Return String.Format("IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'idx_{0}_ResumenAnual') CREATE INDEX [idx_{0}_ResumenAnual] ON [dbo].[{0}] (Anio, Origen, Cancelado)", HT(BookName))
        End Function

        Public Function BuildQueryComprobantesImportadosIndex() As String
            Return String.Format("IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'idx_{0}_UUID') CREATE INDEX [idx_{0}_UUID] ON [dbo].[{0}] (UUID)", HT(BookName))
        End Function

        Public Function BuildQueryComprobantesConPagoIndex() As String
            ' Indexes the payment documents' table on IdDocumento, the column the
            ' invoice-with-payments report joins on.
            Return String.Format("IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'idx_{0}_IdDocumento') CREATE INDEX [idx_{0}_IdDocumento] ON [dbo].[{0}] (IdDocumento)", HT("ComplementosPagosDoctoRelacionado"))
        End Function

        Public Function CreateAnioMesOrigenIndex() As Boolean
            Return CreateIndex(BuidQueryAnioMesOrigenIndex())
        End Function

        Public Function CreateResumenAnualIndex() As Boolean
            Return CreateIndex(BuildQueryResumenAnualIndex())
        End Function

        Public Function CreateComprobantesImportadosIndex() As Boolean
            Return CreateIndex(BuildQueryComprobantesImportadosIndex())
        End Function

        Public Function CreateComprobantesConPagoIndex() As Boolean
            Return CreateIndex(BuildQueryComprobantesConPagoIndex())
        End Function

        Friend Function CreateIndex(Sql As String) As Boolean
            ' Runs on ConnectionString with 900 passed to the helper. It returns True whenever no
            ' exception is raised.
            SqlHelper.ExecuteNonQuery(Sql, ConnectionString, 900)
            Return True
        End Function
#End Region

#Region "Report scripts (text the host's reports run with the @ parameters they ask for)"
        ''' <summary>
        ''' Satellite 1 selects a book's SAT twin; any other value selects the book itself.
        ''' </summary>
        Private Function Tbl(Satellite As Integer, Book As String) As String
            Return HT(Book & If(Satellite = 1, "SAT", ""))
        End Function

        Private Function DetTbl(Satellite As Integer) As String
            ' The detail table of the comprobante book, or of its twin.
            Return New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetDetailTableName(CLS_gComprobanteDAL.m_BookName & If(Satellite = 1, "SAT", ""))
        End Function

        ''' <summary>gMaestra m joined to gComprobanteENC c and, with Fd, to the lines d.</summary>
        Private Function Joins(Sat As Integer, Fc As CLS_gComprobanteInfo.FieldNames, Optional Fd As CLS_gComprobanteDetalleInfo.FieldNames = Nothing) As String
            ' A Nothing comprobante set falls back to the default names.
            Fc = If(Fc, New CLS_gComprobanteInfo.FieldNames)
            ' Inner joins: records without a comprobante, or, when Fd is given, without lines,
            ' drop out of every report built on this.
            Return $"FROM {Tbl(Sat, BookName)} m JOIN {Tbl(Sat, CLS_gComprobanteDAL.m_BookName)} c ON c.{Fc.IdgMaestra} = m.NUM_DOC" & If(Fd Is Nothing, "", $" JOIN {DetTbl(Sat)} d ON d.{Fd.ComprobanteId} = c.NUM_DOC")
        End Function

        Private Shared Function Vigente(Fm As CLS_gMaestraInfo.FieldNames) As String
            ' A NULL Cancelado counts as valid.
            Return $"m.NUM_DOC > 0 AND ISNULL(m.{Fm.Cancelado}, 0) = 0"
        End Function

        Private Shared Function Entre(Fm As CLS_gMaestraInfo.FieldNames, Ini As String, Fin As String) As String
            ' Ini and Fin are parameter names placed into the SQL, not values, and both bounds are
            ' inclusive.
            Return $"m.{Fm.FechaFacturacion} >= {Ini} AND m.{Fm.FechaFacturacion} <= {Fin}"
        End Function

        Private Shared Function Con(Origen As String) As String
            ' Only OrigenDatos.ValidaNET maps to 'Proveedores'. Any other value, Nothing included,
            ' gives 'Clientes'.
            Return If(Origen = CLS_gMaestraInfo.OrigenDatos.ValidaNET, "'Proveedores'", "'Clientes'")
        End Function

        ''' <summary>Totals per counterpart or product, with share and running share (80/20), largest first.</summary>
        Private Shared Function Pareto(Inner As String) As String
            ' Example: totals 50, 30 and 20 give shares of 50, 30 and 20 and running shares of 50,
            ' 80 and 100. NULLIF turns a zero grand total into NULL instead of a division error.
            Return $"SELECT t.*, 100.0 * t.Total / NULLIF(SUM(t.Total) OVER (), 0) AS Porcentaje, 100.0 * SUM(t.Total) OVER (ORDER BY t.Total DESC ROWS UNBOUNDED PRECEDING) / NULLIF(SUM(t.Total) OVER (), 0) AS Acumulado FROM ({Inner}) t ORDER BY t.Total DESC"
        End Function

        Private Shared Function Persona(Fm As CLS_gMaestraInfo.FieldNames, Receptor As Boolean) As String
            ' The callers group by RFC, so MAX picks one name when an RFC appears under different
            ' names.
            Return If(Receptor, $"m.{Fm.RFCReceptor} AS RFC, MAX(m.{Fm.RazonSocialReceptor}) AS Nombre", $"m.{Fm.RFCEmisor} AS RFC, MAX(m.{Fm.RazonSocialEmisor}) AS Nombre")
        End Function

        Public Function GetRecibosDuplicados(Satellite As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames, FieldsRecibo As CLS_ReciboInfo.FieldNames) As String
            Dim Fm = FieldsMaestra, R = FieldsRecibo
            ' Receipts of one receiver for the same pay period that occur more than once. Two
            ' valid receipts for the same RFC and period give a row with Recibos 2 and their
            ' summed total.
            Return $"SELECT m.{Fm.RFCReceptor} AS RFC, MAX(m.{Fm.RazonSocialReceptor}) AS Nombre, r.{R.FechaInicialPago} AS FechaInicialPago, r.{R.FechaFinalPago} AS FechaFinalPago, COUNT(*) AS Recibos, SUM(m.{Fm.Total}) AS Total " &
                   $"{Joins(Satellite, FieldsComprobante)} JOIN {Tbl(Satellite, "gRecibos")} r ON r.{R.ComprobanteId} = c.NUM_DOC WHERE {Vigente(Fm)} AND m.{Fm.Origen} = 'Recibos de Nómina' AND {Entre(Fm, "@FHAINI", "@FHAFIN")} " &
                   $"GROUP BY m.{Fm.RFCReceptor}, r.{R.FechaInicialPago}, r.{R.FechaFinalPago} HAVING COUNT(*) > 1"
        End Function

        Public Function GetNominaExcel(Satellite As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames, FieldsRecibo As CLS_ReciboInfo.FieldNames) As String
            Dim Fm = FieldsMaestra
            ' One row per valid payroll receipt billed between @FECHA_I and @FECHA_F, ordered by
            ' receiver name.
            Return $"SELECT m.{Fm.uuid} AS UUID, m.{Fm.Serie} AS Serie, m.{Fm.Folio} AS Folio, m.{Fm.FechaFacturacion} AS FechaFacturacion, m.{Fm.RFCReceptor} AS RFCReceptor, " &
                   $"m.{Fm.RazonSocialReceptor} AS RazonSocialReceptor, m.{Fm.Subtotal} AS Subtotal, m.{Fm.Descuento} AS Descuento, m.{Fm.Total} AS Total, " &
                   $"r.{FieldsRecibo.NumEmpleado} AS NumEmpleado, r.{FieldsRecibo.CURP} AS CURP, r.{FieldsRecibo.Departamento} AS Departamento, r.{FieldsRecibo.Puesto} AS Puesto, " &
                   $"r.{FieldsRecibo.FechaPago} AS FechaPago, r.{FieldsRecibo.FechaInicialPago} AS FechaInicialPago, r.{FieldsRecibo.FechaFinalPago} AS FechaFinalPago, " &
                   $"r.{FieldsRecibo.NumDiasPagados} AS NumDiasPagados " &
                   $"{Joins(Satellite, FieldsComprobante)} JOIN {Tbl(Satellite, "gRecibos")} r ON r.{FieldsRecibo.ComprobanteId} = c.NUM_DOC WHERE {Vigente(Fm)} AND m.{Fm.Origen} = 'Recibos de Nómina' AND {Entre(Fm, "@FECHA_I", "@FECHA_F")} ORDER BY m.{Fm.RazonSocialReceptor}"
        End Function

        Private Function PagosFrom(Satellite As Integer, Fm As CLS_gMaestraInfo.FieldNames, Fp As CLS_Pago.FieldNames, Fd As CLS_DoctoRelacionado.FieldNames) As String
            ' m is the payment CFDI. p links to it through OperacionId = m.NUM_DOC, and d links
            ' through OperacionId = p.NUM_DOC, the same links BuildDataBooksG writes.
            Return $"FROM {Tbl(Satellite, BookName)} m JOIN {Tbl(Satellite, "ComplementosPagosPago")} p ON p.{Fp.OperacionId} = m.NUM_DOC JOIN {Tbl(Satellite, "ComplementosPagosDoctoRelacionado")} d ON d.{Fd.OperacionId} = p.NUM_DOC"
        End Function

        ''' <summary>Year @AN_ACT and month @MES of the payment date (@PORFECHAPAGO = 'S') or of the billing date; cancelled ones only with @VERCANCELADOS = 'S'.</summary>
        Private Shared Function PagosWhere(Fm As CLS_gMaestraInfo.FieldNames, Fp As CLS_Pago.FieldNames) As String
            ' FechaPago is stored as text, hence the CONVERT. @PORFECHAPAGO 'S' filters by payment
            ' date and anything else by billing date. Cancelled payments are shown only with
            ' @VERCANCELADOS 'S'.
            Return $"m.NUM_DOC > 0 AND ((@PORFECHAPAGO = 'S' AND YEAR(CONVERT(DATETIME, p.{Fp.FechaPago})) = @AN_ACT AND MONTH(CONVERT(DATETIME, p.{Fp.FechaPago})) = @MES) OR " &
                   $"(@PORFECHAPAGO <> 'S' AND YEAR(m.{Fm.FechaFacturacion}) = @AN_ACT AND MONTH(m.{Fm.FechaFacturacion}) = @MES)) AND (@VERCANCELADOS = 'S' OR ISNULL(m.{Fm.Cancelado}, 0) = 0)"
        End Function

        Public Function GetPagosProveedoresClientes(Satellite As Integer, Origen As String, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsPagosPago As CLS_Pago.FieldNames, FieldsDocumenRel As CLS_DoctoRelacionado.FieldNames) As String
            Dim Fm = FieldsMaestra, Fp = FieldsPagosPago, Fd = FieldsDocumenRel
            ' One row per related document of each payment, ordered by payment date. Con turns the
            ' origin argument into the origin text.
            Return $"SELECT m.{Fm.uuid} AS UUID, m.{Fm.Serie} AS Serie, m.{Fm.Folio} AS Folio, m.{Fm.RFCEmisor} AS RFCEmisor, m.{Fm.RazonSocialEmisor} AS RazonSocialEmisor, " &
                   $"m.{Fm.RFCReceptor} AS RFCReceptor, m.{Fm.RazonSocialReceptor} AS RazonSocialReceptor, m.{Fm.Cancelado} AS Cancelado, p.{Fp.FechaPago} AS FechaPago, " &
                   $"p.{Fp.FormaDePagoP} AS FormaDePagoP, p.{Fp.MonedaP} AS MonedaP, p.{Fp.TipoCambioP} AS TipoCambioP, p.{Fp.Monto} AS Monto, " &
                   $"d.{Fd.IdDocumento} AS IdDocumento, d.{Fd.Serie} AS Serie, d.{Fd.Folio} AS Folio, d.{Fd.NumParcialidad} AS NumParcialidad, d.{Fd.ImpSaldoAnt} AS ImpSaldoAnt, " &
                   $"d.{Fd.ImpPagado} AS ImpPagado, " &
                   $"d.{Fd.ImpSaldoInsoluto} AS ImpSaldoInsoluto {PagosFrom(Satellite, Fm, Fp, Fd)} WHERE m.{Fm.Origen} = {Con(Origen)} AND {PagosWhere(Fm, Fp)} ORDER BY p.{Fp.FechaPago}"
        End Function

        Public Function GetFacturasPagosProveedoresClientesScript(Satellite As Integer, Origen As String, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsPagosPago As CLS_Pago.FieldNames, FieldsDocumenRel As CLS_DoctoRelacionado.FieldNames) As String
            Dim Fm = FieldsMaestra, Fp = FieldsPagosPago, Fd = FieldsDocumenRel
            ' f is the paid invoice, found by its UUID equal to the document's IdDocumento. The
            ' origin filter applies to f, while the period and cancelled filters apply to the
            ' payment m.
            Return $"SELECT f.{Fm.uuid} AS UUID, f.{Fm.Serie} AS Serie, f.{Fm.Folio} AS Folio, f.{Fm.FechaFacturacion} AS FechaFacturacion, f.{Fm.RFCEmisor} AS RFCEmisor, " &
                   $"f.{Fm.RazonSocialEmisor} AS RazonSocialEmisor, f.{Fm.RFCReceptor} AS RFCReceptor, f.{Fm.RazonSocialReceptor} AS RazonSocialReceptor, f.{Fm.Moneda} AS Moneda, " &
                   $"f.{Fm.Total} AS Total, d.{Fd.NumParcialidad} AS NumParcialidad, d.{Fd.ImpSaldoAnt} AS ImpSaldoAnt, d.{Fd.ImpPagado} AS ImpPagado, " &
                   $"d.{Fd.ImpSaldoInsoluto} AS ImpSaldoInsoluto, " &
                   $"m.{Fm.uuid} AS UUIDPago, p.{Fp.FechaPago} AS FechaPago, p.{Fp.Monto} AS Monto, m.{Fm.Cancelado} AS PagoCancelado {PagosFrom(Satellite, Fm, Fp, Fd)} JOIN {Tbl(Satellite, BookName)} f ON f.{Fm.uuid} = d.{Fd.IdDocumento} " &
                   $"WHERE f.NUM_DOC > 0 AND f.{Fm.Origen} = {Con(Origen)} AND {PagosWhere(Fm, Fp)} ORDER BY f.{Fm.FechaFacturacion}"
        End Function

        Public Function GetGenericScriptComprobantes(Satellite As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames) As String
            Dim Fm = FieldsMaestra, Fc = FieldsComprobante
            ' Includes cancelled records, since only NUM_DOC > 0 is tested. @SELLOS 'S' returns
            ' the seals, otherwise empty text. CHARINDEX matches when the record's origin appears
            ' inside @ORIGEN, so 'Clientes,Proveedores' selects both.
            Return $"SELECT m.{Fm.Origen} AS Origen, m.{Fm.TipoComprobante} AS TipoComprobante, m.{Fm.uuid} AS UUID, m.{Fm.Serie} AS Serie, m.{Fm.Folio} AS Folio, " &
                   $"m.{Fm.FechaFacturacion} AS FechaFacturacion, m.{Fm.FechaTimbrado} AS FechaTimbrado, m.{Fm.RFCEmisor} AS RFCEmisor, m.{Fm.RazonSocialEmisor} AS RazonSocialEmisor, " &
                   $"m.{Fm.RFCReceptor} AS RFCReceptor, m.{Fm.RazonSocialReceptor} AS RazonSocialReceptor, m.{Fm.Moneda} AS Moneda, m.{Fm.TipoDeCambio} AS TipoCambio, " &
                   $"m.{Fm.Subtotal} AS Subtotal, m.{Fm.Descuento} AS Descuento, m.{Fm.Iva} AS Iva, m.{Fm.Total} AS Total, m.{Fm.Cancelado} AS Cancelado, " &
                   $"c.{Fc.FormaDePago} AS FormaDePago, c.{Fc.CondicionesDePago} AS CondicionesDePago, c.{Fc.NoCertificadoSAT} AS NoCertificadoSAT, CASE WHEN @SELLOS = 'S' THEN c.{Fc.SelloCFD} ELSE '' END AS SelloCFD, CASE WHEN @SELLOS = 'S' THEN c.{Fc.SelloSAT} ELSE '' END AS SelloSAT " &
                   $"{Joins(Satellite, Fc)} WHERE m.NUM_DOC > 0 AND {Entre(Fm, "@FHAINI", "@FHAFIN")} AND CHARINDEX(m.{Fm.Origen}, @ORIGEN) > 0 ORDER BY m.{Fm.FechaFacturacion}"
        End Function

        Public Function GetFacturasDetallado(Satellite As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames, FieldsComprobanteDet As CLS_gComprobanteDetalleInfo.FieldNames) As String
            Dim Fm = FieldsMaestra
            ' One row per concept line of each valid record in the range, with its tax amounts.
            Return $"SELECT m.{Fm.Origen} AS Origen, m.{Fm.TipoComprobante} AS TipoComprobante, m.{Fm.uuid} AS UUID, m.{Fm.Serie} AS Serie, m.{Fm.Folio} AS Folio, " &
                   $"m.{Fm.FechaFacturacion} AS FechaFacturacion, m.{Fm.RFCEmisor} AS RFCEmisor, m.{Fm.RazonSocialEmisor} AS RazonSocialEmisor, m.{Fm.RFCReceptor} AS RFCReceptor, " &
                   $"m.{Fm.RazonSocialReceptor} AS RazonSocialReceptor, m.{Fm.Moneda} AS Moneda, m.{Fm.TipoDeCambio} AS TipoCambio, " &
                   $"d.{FieldsComprobanteDet.ClaveProdServ} AS ClaveProdServ, d.{FieldsComprobanteDet.NoIdentificacion} AS noIdentificacion, " &
                   $"d.{FieldsComprobanteDet.Descripcion} AS Descripcion, d.{FieldsComprobanteDet.Cantidad} AS Cantidad, d.{FieldsComprobanteDet.Unidad} AS unidad, " &
                   $"d.{FieldsComprobanteDet.valorUnitario} AS valorUnitario, d.{FieldsComprobanteDet.Importe} AS Importe, d.{FieldsComprobanteDet.DescuentoC} AS DescuentoConcepto, " &
                   $"d.{FieldsComprobanteDet.Tras_Importe} AS TrasladoImporte, d.{FieldsComprobanteDet.Ret_Importe} AS RetencionImporte " &
                   $"{Joins(Satellite, FieldsComprobante, FieldsComprobanteDet)} WHERE {Vigente(Fm)} AND {Entre(Fm, "@FECHA_I", "@FECHA_F")} AND CHARINDEX(m.{Fm.Origen}, @ORIGEN) > 0 ORDER BY m.{Fm.FechaFacturacion}"
        End Function

        Public Function GetReporteFacturasResumen(Satellite As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames) As String
            Dim Fm = FieldsMaestra
            ' Counts and sums per origin and type. Only records with a comprobante row count,
            ' because of the inner join.
            Return $"SELECT m.{Fm.Origen} AS Origen, m.{Fm.TipoComprobante} AS TipoComprobante, COUNT(*) AS Comprobantes, SUM(m.{Fm.Subtotal}) AS Subtotal, SUM(m.{Fm.Descuento}) AS Descuento, SUM(m.{Fm.Iva}) AS Iva, SUM(m.{Fm.Total}) AS Total " &
                   $"{Joins(Satellite, FieldsComprobante)} WHERE {Vigente(Fm)} AND {Entre(Fm, "@FECHA_I", "@FECHA_F")} AND CHARINDEX(m.{Fm.Origen}, @ORIGEN) > 0 GROUP BY m.{Fm.Origen}, m.{Fm.TipoComprobante}"
        End Function

        Private Function PorPersona(Satellite As Integer, Fm As CLS_gMaestraInfo.FieldNames, Origen As String, Ini As String, Fin As String) As String
            ' For ValidaNET it groups by issuer, otherwise by receiver, matching the RFC that
            ' Persona selects.
            Return $"SELECT {Persona(Fm, Origen <> CLS_gMaestraInfo.OrigenDatos.ValidaNET)}, COUNT(*) AS Comprobantes, SUM(m.{Fm.Subtotal}) AS Subtotal, SUM(m.{Fm.Total}) AS Total FROM {Tbl(Satellite, BookName)} m " &
                   $"WHERE {Vigente(Fm)} AND m.{Fm.Origen} = {Con(Origen)} AND {Entre(Fm, Ini, Fin)} GROUP BY m.{If(Origen = CLS_gMaestraInfo.OrigenDatos.ValidaNET, Fm.RFCEmisor, Fm.RFCReceptor)}"
        End Function

        Private Function PorProducto(Satellite As Integer, Fm As CLS_gMaestraInfo.FieldNames, Fd As CLS_gComprobanteDetalleInfo.FieldNames, Origen As String, Ini As String, Fin As String) As String
            ' Nothing falls back to the default detail names, and the same set drives the line
            ' join in Joins.
            Fd = If(Fd, New CLS_gComprobanteDetalleInfo.FieldNames)
            ' Grouping by both code and description puts a product whose description varies into
            ' separate rows.
            Return $"SELECT d.{Fd.NoIdentificacion} AS Clave, d.{Fd.Descripcion} AS Producto, SUM(d.{Fd.Cantidad}) AS Cantidad, SUM(d.{Fd.Importe}) AS Total {Joins(Satellite, Nothing, Fd)} " &
                   $"WHERE {Vigente(Fm)} AND m.{Fm.Origen} = {Con(Origen)} AND {Entre(Fm, Ini, Fin)} GROUP BY d.{Fd.NoIdentificacion}, d.{Fd.Descripcion}"
        End Function

        Public Function GetReporteGetVentasCliente_100(Satellite As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames) As String
            ' The origin is passed as text and Con turns it into the origin value. This method
            ' appends the ordering to the unordered inner query.
            Return PorPersona(Satellite, FieldsMaestra, "Clientes", "@FECHAINICIAL", "@FECHAFINAL") & " ORDER BY Total DESC"
        End Function

        Public Function GetReporteGetComprasProveedor_100(Satellite As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames) As String
            Return PorPersona(Satellite, FieldsMaestra, "Proveedores", "@FECHAINICIAL", "@FECHAFINAL") & " ORDER BY Total DESC"
        End Function

        Public Function GetReporteGetComprasProducto_100(Satellite As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames, FieldsComprobanteDet As CLS_gComprobanteDetalleInfo.FieldNames) As String
            Return PorProducto(Satellite, FieldsMaestra, FieldsComprobanteDet, "Proveedores", "@FECHAINICIAL", "@FECHAFINAL") & " ORDER BY Total DESC"
        End Function

        Public Function GetReporteGetVentasProducto_100(Satellite As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames) As String
            Return PorProducto(Satellite, FieldsMaestra, Nothing, "Clientes", "@FECHAINICIAL", "@FECHAFINAL") & " ORDER BY Total DESC"
        End Function

        ''' <summary>Issuer, series and folio that stand on more than one valid record.</summary>
        Public Function GetReporteGetFacturasDuplicadas(Satellite As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames) As String
            Dim Fm = FieldsMaestra
            ' Example: one issuer's series A, folio 10, on two valid records gives Veces 2.
            Return $"SELECT m.{Fm.RFCEmisor} AS RFCEmisor, m.{Fm.Serie} AS Serie, m.{Fm.Folio} AS Folio, COUNT(*) AS Veces, SUM(m.{Fm.Total}) AS Total FROM {Tbl(Satellite, BookName)} m " &
                   $"WHERE {Vigente(Fm)} AND {Entre(Fm, "@FECHAINICIAL", "@FECHAFINAL")} GROUP BY m.{Fm.RFCEmisor}, m.{Fm.Serie}, m.{Fm.Folio} HAVING COUNT(*) > 1"
        End Function

        Private Function Anual(Satellite As Integer, Fm As CLS_gMaestraInfo.FieldNames, Origen As String) As String
            ' Mes holds names, which sort alphabetically, putting Abril before Enero. NumMes,
            ' taken from the billing date, restores calendar order.
            Return $"SELECT m.{Fm.Mes} AS Mes, MIN(MONTH(m.{Fm.FechaFacturacion})) AS NumMes, COUNT(*) AS Comprobantes, SUM(m.{Fm.Subtotal}) AS Subtotal, SUM(m.{Fm.Iva}) AS Iva, SUM(m.{Fm.Total}) AS Total FROM {Tbl(Satellite, BookName)} m " &
                   $"WHERE {Vigente(Fm)} AND m.{Fm.Origen} = {Con(Origen)} AND m.{Fm.Año} = @ANIO GROUP BY m.{Fm.Mes} ORDER BY NumMes"
        End Function

        Public Function GerReporteVentasAnualScript(Satellite As Integer, FieldMaestra As CLS_gMaestraInfo.FieldNames, FieldComprobante As CLS_gComprobanteInfo.FieldNames) As String
            Return Anual(Satellite, FieldMaestra, "Clientes")
        End Function

        Public Function GerReporteComprasAnualScript(Satellite As Integer, FieldMaestra As CLS_gMaestraInfo.FieldNames, FieldComprobante As CLS_gComprobanteInfo.FieldNames) As String
            Return Anual(Satellite, FieldMaestra, "Proveedores")
        End Function

        Public Function GerReporteVentasClientes8020GenericScript(Satellite As Integer, FieldMaestra As CLS_gMaestraInfo.FieldNames) As String
            ' The inner query has no ORDER BY; Pareto orders the outer result by total.
            Return Pareto(PorPersona(Satellite, FieldMaestra, "Clientes", "@FechaInicial", "@FechaFinal"))
        End Function

        Public Function GerReporteComprasProveedores8020GenericScript(Satellite As Integer, FieldMaestra As CLS_gMaestraInfo.FieldNames, FieldComprobante As CLS_gComprobanteInfo.FieldNames) As String
            Return Pareto(PorPersona(Satellite, FieldMaestra, "Proveedores", "@FechaInicial", "@FechaFinal"))
        End Function

        Public Function GerReporteComprasProductos8020GenericScript(Satellite As Integer, FieldMaestra As CLS_gMaestraInfo.FieldNames, FieldComprobante As CLS_gComprobanteInfo.FieldNames, FieldsComprobanteDet As CLS_gComprobanteDetalleInfo.FieldNames) As String
            Return Pareto(PorProducto(Satellite, FieldMaestra, FieldsComprobanteDet, "Proveedores", "@FechaInicial", "@FechaFinal"))
        End Function

        Public Function GerReporteVentasProductos8020GenericScript(Satellite As Integer, FieldMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobanteDet As CLS_gComprobanteDetalleInfo.FieldNames) As String
            Return Pareto(PorProducto(Satellite, FieldMaestra, FieldsComprobanteDet, "Clientes", "@FechaInicial", "@FechaFinal"))
        End Function

        ''' <summary>Products by month of year @ANIO for origin @ORIGEN.</summary>
        Public Function GerReporteProductsAnual2GenericScript(Satellite As Integer, FieldMaestra As CLS_gMaestraInfo.FieldNames, FieldComprobante As CLS_gComprobanteInfo.FieldNames, FieldsComprobanteDet As CLS_gComprobanteDetalleInfo.FieldNames) As String
            Dim Fm = FieldMaestra, Fd = FieldsComprobanteDet
            ' @ORIGEN is compared for equality here, not through Con or CHARINDEX.
            Return $"SELECT m.{Fm.Mes} AS Mes, d.{Fd.NoIdentificacion} AS Clave, d.{Fd.Descripcion} AS Producto, SUM(d.{Fd.Cantidad}) AS Cantidad, SUM(d.{Fd.Importe}) AS Total {Joins(Satellite, FieldComprobante, Fd)} " &
                   $"WHERE {Vigente(Fm)} AND m.{Fm.Año} = @ANIO AND m.{Fm.Origen} = @ORIGEN GROUP BY m.{Fm.Mes}, d.{Fd.NoIdentificacion}, d.{Fd.Descripcion}"
        End Function

        ''' <summary>Totals by counterpart and month of year @ANIO for origin @ORIGEN.</summary>
        Public Function GerReporteClientSuplierGenericScript(Satellite As Integer, FieldMaestra As CLS_gMaestraInfo.FieldNames) As String
            Dim Fm = FieldMaestra
            ' The counterpart is the issuer for 'Proveedores' records and the receiver otherwise.
            ' The same expression is used in the select and the grouping.
            Dim Rfc = $"CASE WHEN m.{Fm.Origen} = 'Proveedores' THEN m.{Fm.RFCEmisor} ELSE m.{Fm.RFCReceptor} END"
            Return $"SELECT {Rfc} AS RFC, MAX(CASE WHEN m.{Fm.Origen} = 'Proveedores' THEN m.{Fm.RazonSocialEmisor} ELSE m.{Fm.RazonSocialReceptor} END) AS Nombre, m.{Fm.Mes} AS Mes, COUNT(*) AS Comprobantes, SUM(m.{Fm.Total}) AS Total " &
                   $"FROM {Tbl(Satellite, BookName)} m WHERE {Vigente(Fm)} AND m.{Fm.Año} = @ANIO AND m.{Fm.Origen} = @ORIGEN GROUP BY {Rfc}, m.{Fm.Mes}"
        End Function

        ''' <summary>Month totals of year @ANIO and origin @ORIGEN in gMaestra against gMaestraSAT (whose columns end in SAT).</summary>
        Public Function GetReporteEmpresaVsSATAnualGenericScript() As String
            ' UNION ALL puts company totals in one column and twin-book totals in the other, and
            ' summing per month lines them up. For example, 1000 against 900 gives Diferencia 100.
            ' The twin book's columns carry the SAT suffix.
            Return $"SELECT x.Mes, SUM(x.Empresa) AS Empresa, SUM(x.SAT) AS SAT, SUM(x.Empresa) - SUM(x.SAT) AS Diferencia FROM (" &
                   $"SELECT Mes, Total AS Empresa, 0 AS SAT FROM {HT(BookName)} WHERE NUM_DOC > 0 AND ISNULL(Cancelado, 0) = 0 AND Anio = @ANIO AND Origen = @ORIGEN UNION ALL " &
                   $"SELECT MesSAT, 0, TotalSAT FROM {HT(BookName & "SAT")} WHERE NUM_DOC > 0 AND ISNULL(CanceladoSAT, 0) = 0 AND AnioSAT = @ANIO AND OrigenSAT = @ORIGEN) x GROUP BY x.Mes"
        End Function

        ''' <summary>Pre-invoice operations (gMaestraOperacion) billed in year @ANIO, month @MES.</summary>
        Public Function GetOperaciones() As String
            ' Uses the literal columns of gMaestraOperacion and filters by the billing date's year
            ' and month.
            Return $"SELECT NUM_DOC, UUID, Serie, Folio, FechaFacturacion, RFCReceptor, RazonSocialReceptor, Moneda, Subtotal, Iva, Total, Informacion FROM {HT(m_BookNameOperacion)} " &
                   "WHERE NUM_DOC > 0 AND YEAR(FechaFacturacion) = @ANIO AND MONTH(FechaFacturacion) = @MES ORDER BY FechaFacturacion"
        End Function
#End Region

    End Class
End Namespace
