Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer.DIOT
Imports LORVAVEX.PROCNASA.BackgroundTask
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>Customs files and the DIOT reports.</summary>
Public Class DiotTests
    ''' <summary>
    ''' This test class works on its own new database.
    ''' </summary>
    Private ReadOnly m_Conn As String = TestDb.NewDatabase()
    ''' <summary>
    ''' Every Progress event from the callbacks of the BALs made by NewBal is collected here. Tests
    ''' find the single "UPDATEFILES" event in this list and clear the list before loading again.
    ''' </summary>
    Private ReadOnly m_Events As New List(Of CLS_BackgroundResponseInfo)

    Private Sub Install(Structure_ As CLS_BookStructure)
        Call New CLS_Book With {.ConnectionString = m_Conn}.CreateBook(Structure_)
    End Sub

    ''' <summary>A book of another module or issue, with only the fields these tests use.</summary>
    Private Sub Book(Name As String, ParamArray Specs() As String)
        Dim t As New CLS_Template With {.Description = Name}
        For Each s In Specs
            ' Each spec has the form "Field:Type" and is split at the colon. A spec without a
            ' colon would fail when element 1 is read.
            t.Fields.Add(New CLS_Template_Fields With {.FieldName = s.Split(":"c)(0), .FieldType = s.Split(":"c)(1)})
        Next
        ' The book name, the book info and the template all share the same name.
        Install(New CLS_BookStructure("Guardata", New CLS_BookInfo With {.Name = Name}, Name, t))
    End Sub

    Private Function Add(BookName As String, ParamArray NameValues() As Object) As Integer
        ' The arguments alternate name and value, and integer division drops an odd last element.
        ' For example, five arguments give 5 \ 2 = 2 pairs. The call returns the new record's id,
        ' which callers use as a foreign key.
        Return Functions.InsertinBook(BookName, Enumerable.Range(0, NameValues.Length \ 2).Select(Function(i) New CLS_FieldValues(CStr(NameValues(2 * i)), NameValues(2 * i + 1))).ToList)
    End Function

    Private Function Count(BookName As String) As Integer
        ' Only header rows with NUM_DOC > 0 are counted.
        Return CInt(SqlHelper.ExecuteScalar("SELECT COUNT(*) FROM " & New CLS_MAESTRA().GetHeaderTableName(BookName) & " WHERE NUM_DOC > 0", m_Conn))
    End Function

    Private Function NewBal() As CLS_DIOT_BAL
        ' LoadFiles and ImportFiles report through this callback. Routing Progress into m_Events
        ' is how these tests see the listed files and the per-row errors.
        Dim cb As New CLS_BackgroundCallBack
        AddHandler cb.Progress, Sub(e) m_Events.Add(e)
        Return New CLS_DIOT_BAL With {.Callback = cb}
    End Function

    <Fact>
    Public Sub CustomsFilesAreListedLoadedAndImported()
        Install(New CLS_DatosGenerales_BAL().GetBookStructure("Guardata"))
        Install(New CLS_Partidas_BAL().GetBookStructure("Guardata"))
        Install(New CLS_Facturas_BAL().GetBookStructure("Guardata"))
        Dim dir As String = Path.Combine(Path.GetTempPath(), "diot_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        ' The folder receives one .asc file and one .zip file, and the listing is expected to
        ' report three types, 501, 505 and 551.
        For Each f In {"pedimentos_501.asc", "pedimentos.zip"}
            File.Copy(Path.Combine("data", "diot", f), Path.Combine(dir, f))
        Next
        Dim bal As CLS_DIOT_BAL = NewBal()

        bal.LoadFiles(dir)
        ' The "UPDATEFILES" event carries the file table, with a Type and a FilePath for each file
        ' found.
        Dim files As DataTable = m_Events.Single(Function(e) e.StepCustom = "UPDATEFILES").TableValue
        Assert.Equal({"501", "505", "551"}, files.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Type"))).OrderBy(Function(t) t).ToArray)

        ' Loading a type 501 file yields exactly the columns that getColumns defines for that
        ' type, with Clave built as patente-pedimento-seccion.
        Dim generales As DataTable = bal.LoadDataFiles(files.Select("Type = '501'")(0)("FilePath"), "501")
        Assert.Equal(bal.getColumns("501").Count, generales.Columns.Count)
        Assert.Equal({"3420-4001234-470", "3420-4001235-470"}, generales.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Clave"))).ToArray)
        Dim lineas As DataTable = bal.LoadDataFiles(files.Select("Type = '551'")(0)("FilePath"), "551")
        Assert.Equal(3, lineas.Rows.Count)

        ' The files are imported, then listed and imported again. The counts below are the same as
        ' after one import, so a repeated import adds no duplicate rows.
        bal.ImportFiles(files)
        m_Events.Clear()
        bal.LoadFiles(dir)
        bal.ImportFiles(m_Events.Single(Function(e) e.StepCustom = "UPDATEFILES").TableValue)
        Assert.Equal(2, Count("gAduana_DatosGenerales"))
        Assert.Equal(3, Count("gAduana_Partidas"))
        Assert.Equal(0, Count("gAduana_Facturas"))
        ' Record 4 fails with an index error. It is reported as an "UPDATEROW" event and the
        ' import goes on until a final "FINISHED" event.
        Assert.Contains(m_Events, Function(e) e.StepCustom = "UPDATEROW" AndAlso e.MssgGral = "Registro: 4 - Error: LoadDataFiles: Index was outside the bounds of the array.")
        Assert.Equal("FINISHED", m_Events.Last.StepCustom)
        ' Only the folder itself matches its name prefix, so importing leaves no extracted sibling
        ' folder beside it.
        Assert.Equal({dir}, Directory.GetDirectories(Path.GetDirectoryName(dir), Path.GetFileName(dir) & "*"))

        Assert.True(bal.GetOrCreateReportPedimentosPartidas() > 0)
        Dim partidas As DataTable = bal.GetReportePartidasPedimentos(2024, 3, "1")
        Assert.Equal({"COMPUTADORAS PORTATILES", "ENRUTADORES"}, partidas.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DescripcionMercancia"))).ToArray)

        ' Saving row 2 of the loaded 551 table adds a fourth partida. EliminarFilas takes an
        ' SQL-quoted Clave list and removes both partidas of that pedimento, so the count goes
        ' from 4 to 2.
        Assert.True(bal.Save(lineas.Rows(2), "551") > 0)
        Assert.Equal(4, Count("gAduana_Partidas"))
        bal.EliminarFilas("'3420-4001235-470'", "551")
        Assert.Equal(2, Count("gAduana_Partidas"))

        ' A 508 file goes to its own book; a 554 file replaces the identifiers, not the 511 observations.
        Install(New CLS_CuentasAduanerasGarantiaPedimento_BAL().GetBookStructure("Guardata"))
        Install(New CLS_ObservacionesPedimento_BAL().GetBookStructure("Guardata"))
        Install(New CLS_IdentificadoresNivelPartida_BAL().GetBookStructure("Guardata"))
        Dim dir2 As String = Directory.CreateDirectory(Path.Combine(dir, "otros")).FullName
        For Each f In {"pedimentos_508.asc", "pedimentos_511.asc", "pedimentos_554.asc"}
            File.Copy(Path.Combine("data", "diot", f), Path.Combine(dir2, f))
        Next
        ' The 508, 511 and 554 files are loaded and imported twice, and each book is still
        ' expected to hold one row.
        For i As Integer = 1 To 2
            m_Events.Clear()
            bal.LoadFiles(dir2)
            bal.ImportFiles(m_Events.Single(Function(e) e.StepCustom = "UPDATEFILES").TableValue)
        Next
        Assert.Equal({1, 1, 1}, {Count("gAduana_CuentasAduanerasGarantiaPedimento"), Count("gAduana_ObservacionesPedimento"), Count("gAduana_IdentificadoresNivelPartida")})
    End Sub
    <Fact>
    Public Sub DiotReportsReadTheMonthsInvoicesAndPayments()
        Dim pagosBal As New CLS_ComplementosPagosBAL
        For Each s In {New CLS_gMaestraBAL().GetBookStructure("Guardata"), New CLS_gComprobanteBAL().GetBookStructure("Guardata"), pagosBal.GetBookStructure2("Guardata"), pagosBal.GetBookStructure3("Guardata")}
            Install(s)
        Next
        ' The PPD invoice has a subtotal of 1000 and IVA of 160, for a total of 1160, and is paid
        ' later by payment complements.
        Add("gMaestra", "UUID", "A1B2C3D4-0000-4000-8000-000000000001", "RFCEmisor", "PNA010101AB1", "RazonSocialEmisor", "PROVEEDOR NACIONAL", "Origen", "Proveedores", "TipoComprobante", "ingreso",
            "FechaFacturacion", #3/5/2024#, "Subtotal", 1000, "Iva", 160, "Total", 1160, "MetodoDePago", "PPD", "FormaDePago", "99")
        ' The PUE invoice of 500 with no IVA comes from a foreign RFC and has no payment rows.
        Add("gMaestra", "UUID", "A1B2C3D4-0000-4000-8000-000000000002", "RFCEmisor", "XEXX010101000", "RazonSocialEmisor", "ACME TECHNOLOGY INC", "Origen", "Proveedores", "TipoComprobante", "ingreso",
            "FechaFacturacion", #3/10/2024#, "Subtotal", 500, "Iva", 0, "Total", 500, "MetodoDePago", "PUE", "FormaDePago", "03")
        ' Each payment creates a "pago" master row, a voucher header linked to it, a payment, and
        ' a related document that points at the PPD invoice's UUID. The amounts are passed as
        ' text.
        For Each p In {New With {.Dia = 20, .Monto = "580"}, New With {.Dia = 25, .Monto = "290"}}
            Dim m As Integer = Add("gMaestra", "UUID", Guid.NewGuid.ToString, "RFCEmisor", "PNA010101AB1", "Origen", "Proveedores", "TipoComprobante", "pago", "FechaFacturacion", New Date(2024, 3, p.Dia))
            Dim pago As Integer = Add("ComplementosPagosPago", "ComprobanteId", CStr(Add("gComprobanteENC", "IdgMaestra", m)), "FechaPago", New Date(2024, 3, p.Dia), "FormaDePagoP", "03", "MonedaP", "MXN", "Monto", p.Monto)
            Add("ComplementosPagosDoctoRelacionado", "IdDocumento", "A1B2C3D4-0000-4000-8000-000000000001", "ImpPagado", p.Monto, "OperacionId", pago)
        Next
        Dim Reports As New CLS_ReportBAL
        Dim bal As CLS_DIOT_BAL = NewBal()

        ' Each Get call returns a report id and creates the report if it is missing. The next two
        ' asserts check that the ids match the reports' names and that a second call returns the
        ' same ids.
        Dim ids As Integer() = {bal.GetPayments(), bal.GetFacturasDIOT(), bal.GetOrCreateReportDIOT(), bal.GetOrCreateReporteDIOT()}
        Assert.Equal(ids, {"Pagos_DIOT", "Facturas_DIOT", "Guardata_DIOT", "Reporte_DIOT"}.Select(Function(n) Reports.GetId(n)))
        Assert.Equal(ids, {bal.GetPayments(), bal.GetFacturasDIOT(), bal.GetOrCreateReportDIOT(), bal.GetOrCreateReporteDIOT()})
        Dim pagos As DataTable = bal.GetPagos(2024, 3, "Guardata")
        Assert.Equal({580.0, 290.0}, pagos.Rows.Cast(Of DataRow).Select(Function(r) CDbl(r("ImpPagado"))).ToArray)
        ' The next month has no payments, so no rows come back.
        Assert.Equal(0, bal.GetPagos(2024, 4, "Guardata").Rows.Count)
        Dim facturas As DataTable = bal.GetFacturas(2024, 3, "Guardata")   ' ImpPagado is text in the payments book
        ' For the PPD invoice, 580 + 290 = 870, which is less than 1160, so it is partly paid. The
        ' PUE invoice counts as fully paid at 500.
        Assert.Equal({"PARCIAL/870", "PAGADO/500"}, facturas.Rows.Cast(Of DataRow).Select(Function(r) $"{r("Pagado")}/{CDbl(r("ImportePagado"))}").ToArray)
        bal.ValidadorFacturas(facturas)
        ' The validator marks the partly paid invoice with HasError "1" and a message, and leaves
        ' the paid one at "0".
        Assert.Equal({"1", "0"}, facturas.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("HasError"))).ToArray)
        Assert.Equal("Pagado parcialmente, ", facturas.Rows(0)("Mensaje"))
        ' Paid in March: 870 of the PPD invoice (1000 + 160 over 1160) and the whole PUE one.
        Assert.Equal({"04/85/PNA010101AB1/750/120", "05/85/XEXX010101000/500/0"}, bal.GetDIOT(2024, 3).Rows.Cast(Of DataRow).Select(Function(r) $"{r("TipoTercero")}/{r("TipoOperacion")}/{r("RFCEmisor")}/{CDbl(r("Base"))}/{CDbl(r("Iva"))}").ToArray)
        ' The report by payment splits each amount in the proportions 1000/1160 and 160/1160. So
        ' 580 becomes 500 + 80 and 290 becomes 250 + 40.
        Assert.Equal({"PNA010101AB1/580/500/80", "PNA010101AB1/290/250/40", "XEXX010101000/500/500/0"}, bal.GetReporteDIOT(2024, 3).Rows.Cast(Of DataRow).Select(Function(r) $"{r("RFCEmisor")}/{CDbl(r("Pagado"))}/{CDbl(r("Base"))}/{CDbl(r("Iva"))}").ToArray)
        Assert.Equal(0, bal.GetDIOT(2024, 4).Rows.Count)
        ' A known code maps to its two-letter code, and an unknown one maps to an empty string.
        Assert.Equal("US", bal.GetCountryCode("USA"))
        Assert.Equal("", bal.GetCountryCode("ZZZ"))
    End Sub

    <Fact>
    Public Sub AccountsCatalogListsTheAccountsNotYetThirdParty()
        Install(New CLS_CuentasTerceros_BAL().GetBookStructure("Guardata"))
        ' Two host books are declared with only the fields that the catalog query reads.
        Book("ContaNET_CatalogoSAT", "CodigoAgrupSAT:TEXTO", "NumCuenta:TEXTO")
        Book("ContaNET_CodAgrupCuentasSAT", "CodigoAgrupadorSAT:TEXTO", "NombreCuentaSAT:TEXTO")
        Add("ContaNET_CodAgrupCuentasSAT", "CodigoAgrupadorSAT", "201.01", "NombreCuentaSAT", "Proveedores nacionales")
        Add("ContaNET_CodAgrupCuentasSAT", "CodigoAgrupadorSAT", "201.02", "NombreCuentaSAT", "Proveedores extranjeros")
        Add("ContaNET_CatalogoSAT", "CodigoAgrupSAT", "201.01", "NumCuenta", "2010-001")
        Add("ContaNET_CatalogoSAT", "CodigoAgrupSAT", "201.02", "NumCuenta", "2010-002")
        Dim cuentas As New CLS_CuentasTerceros_BAL
        Dim t As New DataTable
        For Each c In {"Num_Doc", "NumeroCuenta", "Descripcion", "Origen"} : t.Columns.Add(c) : Next
        ' A DBNull Num_Doc makes the saved account a new record.
        Dim row As DataRow = t.Rows.Add(DBNull.Value, "2010-001", "Proveedores nacionales", "CONTANET")
        Assert.True(cuentas.Save(cuentas.GetEntityObject(row)) > 0)

        ' Of the two catalog accounts, only the one not yet saved as a third-party account is
        ' listed, with its grouping code read as a number and compared to three decimals.
        Dim catalogo As DataTable = NewBal().getCatalogoCuentas("ContaNet")
        Assert.Equal("2010-002", CStr(catalogo.Rows.Cast(Of DataRow).Single()("NumeroCuenta")))
        Assert.Equal(201.02, CDbl(catalogo.Rows(0)("CodigoAgrupador")), 3)
    End Sub

    <Fact>
    Public Sub LayoutFileRules()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "diot_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        ' Four .asc files and one .txt file are written. The listing is expected to show the four
        ' .asc files, with the type taken from the text after the underscore and an empty type for
        ' a name without one.
        For Each f In {"m3420_503.asc", "m3420_Sel.asc", "m3420_Resumen.asc", "leeme.asc", "notas.txt"}
            File.WriteAllText(Path.Combine(dir, f), "")
        Next
        Dim bal As CLS_DIOT_BAL = NewBal()
        bal.LoadFiles(dir)
        Dim files As DataTable = m_Events.Single(Function(e) e.StepCustom = "UPDATEFILES").TableValue
        Assert.Equal({"", "503", "Resumen", "Sel"}, files.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Type"))).OrderBy(Function(t) t).ToArray)
        ' "No" numbers the listed files 0 to 3 in the order they are listed.
        Assert.Equal({"0", "1", "2", "3"}, files.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("No"))).ToArray)

        For Each t In [Enum].GetValues(GetType(LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.DIOT.E_TipoImportar)).Cast(Of Integer)
            ' The layout of every import type starts with Clave.
            Assert.Equal("Clave", bal.getColumns(t.ToString)(0).FieldName)
        Next
        Assert.Equal("NumFolio", bal.getColumns("Resumen")(0).FieldName)
        ' The "Resumen" layout starts with NumFolio instead, and an unknown type returns Nothing.
        Assert.Null(bal.getColumns("999"))

        Dim guias As String = Path.Combine(dir, "m3420_503.asc")
        ' The content has a header line, a blank line, a normal line, and a line with a leading
        ' pipe, a NUL character inside the guide and an extra trailing field. Both data lines are
        ' expected with the same Clave layout, and the guide is expected as "GUIA-2".
        File.WriteAllText(guias, "Patente|Pedimento|Seccion|Guia|Tipo|Fecha|" & vbCrLf & vbCrLf & "3420|4001234|470|GUIA-1|M|2024-03-05 00:00:00|" & vbCrLf &
            "|3420|4001235|470|GU" & ChrW(0) & "IA-2|H|2024-03-12 00:00:00|SOBRA|" & vbCrLf)
        Dim dt As DataTable = bal.LoadDataFiles(guias, "503")
        Assert.Equal({"3420-4001234-470", "3420-4001235-470"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Clave"))).ToArray)
        Assert.Equal({"GUIA-1", "GUIA-2"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("NumeroGuia"))).ToArray)
        Dim resumen As String = Path.Combine(dir, "m3420_Resumen.asc")
        File.WriteAllText(resumen, "Folio|RFC|Inicio|Fin|Ejecucion|Fracciones|Contribuciones" & vbCrLf & "F-01|3420|2024-03-01|2024-03-31|2024-04-01|3|15000|" & vbCrLf)
        ' For a "Resumen" file, the first field of the data line goes into NumFolio.
        Assert.Equal("F-01", bal.LoadDataFiles(resumen, "Resumen").Rows(0)("NumFolio"))
    End Sub
End Class
