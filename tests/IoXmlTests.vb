Imports System.Reflection
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

''' <summary>CFDI XML import, the host-to-Guardata interface, payment complements, additional components.</summary>
Public Class IoXmlTests
    ''' <summary>
    ''' Each test gets its own database, because xUnit builds a new instance of the class for every
    ''' test, so books and rows never carry over between tests.
    ''' </summary>
    Private ReadOnly m_Conn As String = TestDb.NewDatabase()

    ''' <summary>
    ''' Resolves a test file under the "data" folder beside the test assembly. CodeBase is a URI, so
    ''' it goes through Uri.LocalPath before the folder is taken. Names such as "ioxml/x.xml" keep
    ''' their subfolder through Path.Combine.
    ''' </summary>
    Private Shared Function Data(name As String) As String
        Return Path.Combine(Path.GetDirectoryName(New Uri(GetType(IoXmlTests).Assembly.CodeBase).LocalPath), "data", name)
    End Function

    ''' <summary>The company book with the company AAA010101AAA, plus the given module books.</summary>
    Private Sub Install(ParamArray Books() As CLS_BookStructure)
        ' The company row holds the RFC AAA010101AAA. The origin checks below depend on it: files
        ' whose issuer, receiver or payroll receiver is this RFC get an origin, and a file that
        ' names neither is rejected with a message. The module books are created after the company
        ' book, in the order given.
        Dim book As New CLS_Book With {.ConnectionString = m_Conn}
        book.CreateBook(New CLS_CompaniaBAL().GetCompanyInfoBookStructure("Guardata"))
        Functions.InsertinBook(CLS_CompaniaBAL.BookName, New List(Of CLS_FieldValues) From {New CLS_FieldValues("rfc", "AAA010101AAA"), New CLS_FieldValues("razonSocial", "Comercializadora Ejemplo SA de CV")}, Nothing, m_Conn)
        For Each b In Books : book.CreateBook(b) : Next
    End Sub

    ''' <summary>
    ''' Calls the non-public instance method CreateSourceTableAndStatus by reflection to get the
    ''' table that GetXmlFileInfo fills. If that method is renamed or made static, GetMethod returns
    ''' Nothing and the call fails with a NullReferenceException at run time, not at compile time.
    ''' </summary>
    Private Function SourceTable(bal As CLS_IoXMLBAL) As DataTable
        Return GetType(CLS_IoXMLBAL).GetMethod("CreateSourceTableAndStatus", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(bal, Nothing)
    End Function

    ''' <summary>Reads one file; rules: origin classification (issued, received, payroll, another company's file) and invalid files.</summary>
    <Fact>
    Public Sub ReadsOneCfdiFile()
        ' Only the log book is needed besides the company. GetXmlFileInfo reads files and
        ' classifies them, and it writes no CFDI books.
        Install(New CLS_BitacoraBAL().GetBookStructure("Guardata"))
        Dim bal As New CLS_IoXMLBAL, dt As DataTable = SourceTable(bal)
        ' Every call shares the same source table and the same fixed arguments, so only the file
        ' path changes between cases.
        Dim info = Function(f As String) bal.GetXmlFileInfo("Fecha de Facturación", Data(f), "", dt, Nothing)
        Dim row As DataRow = info("ioxml/nomina33.xml")
        ' A payroll receipt is valid ("1"), and its origin is the payroll label rather than
        ' Clientes or Proveedores. Its receiver RFC and total come from the file, not from the
        ' company.
        Assert.Equal({"1", "Recibos de Nómina", "11111111-2222-4333-8444-555555555504", "PEPJ800101AB1", "4500.00"},
                     {row("IsValid"), row("Origen"), row("uuid"), row("RFCReceptor"), row("Total")})
        ' A file issued by the company is Clientes and a received one is Proveedores. Both a 3.3
        ' and a 3.2 file classify the same way.
        Assert.Equal({"Clientes", "Proveedores", "Clientes"}, {info("cfdi33.xml")("Origen"), info("ioxml/received33.xml")("Origen"), info("cfdi32.xml")("Origen")})
        ' A well-formed CFDI that names the company neither as issuer nor as receiver is not
        ' classified; the row carries only this message.
        Assert.Equal("Este comprobante no fue emitido por, ni para esta empresa.", info("ioxml/other33.xml")("ResultMessage"))
        ' A file that is not a CFDI is marked "2", which sets it apart from a valid "1".
        Assert.Equal("2", info("no_cfdi.xml")("IsValid"))
        ' GetUUID reads the UUID straight from the file and does not use the source table.
        Assert.Equal("0F1E2D3C-4B5A-4978-8695-A4B3C2D1E0F9", bal.GetUUID(Data("cfdi32.xml")))
        Dim ret As DataRow = info("ioxml/retencion.xml")
        ' FileName holds the bare name without the "ioxml" folder. ToString turns a DBNull message
        ' into "", so the check passes whether the message is empty or never set.
        Assert.Equal({"retencion.xml", "R-7", ""}, {ret("FileName"), ret("Folio"), ret("ResultMessage").ToString})
        Assert.True(String.IsNullOrEmpty(bal.GetUUID(Data("no_cfdi.xml"))))
    End Sub

    <Fact>
    Public Sub CleansTheXml()
        ' ReadTextFile loads the XML text. The Remove and Conservar methods then edit CFDXML
        ' inside the info object instead of returning new text.
        Dim bal As New CLS_IoXMLBAL
        Dim info As New CLS_ComprobanteInfo With {.CFDXML = bal.ReadTextFile(Data("ioxml/pago33.xml"))}
        Assert.Contains("<cfdi:Addenda>", info.CFDXML)
        ' Returns True when an Addenda node was found and taken out of CFDXML.
        Assert.True(bal.RemoveAddendaNode(info))
        Assert.DoesNotContain("Addenda", info.CFDXML)
        ' This copy is taken after the addenda is removed but before the complements are stripped,
        ' so ConservarPagos still sees the payment complement.
        Dim pagos As New CLS_ComprobanteInfo With {.CFDXML = info.CFDXML}
        bal.RemoveComplementosNode(info)
        ' The trailing space matches only the opening tag with its attributes, not the closing
        ' tag. The stamp (TimbreFiscalDigital) must survive while the payment complement is
        ' removed.
        Assert.DoesNotContain("pago10:Pagos ", info.CFDXML)
        Assert.Contains("tfd:TimbreFiscalDigital", info.CFDXML)
        ' ConservarPagos keeps the payment complement, and the related-document nodes stay in the
        ' XML.
        Assert.True(bal.ConservarPagos(pagos))
        Assert.Contains("pago10:DoctoRelacionado", pagos.CFDXML)
    End Sub
    <Fact>
    Public Sub BuildsObjectsFromFilesAndRows()
        ' The grouping book is installed as well. It is not needed for ReadsOneCfdiFile, so the
        ' object builders may read it.
        Install(New CLS_BitacoraBAL().GetBookStructure("Guardata"), New CLS_AgrupacionesBAL().GetBookStructure("Guardata"))
        Dim bal As New CLS_IoXMLBAL
        ' Builds a gMaestra object from the row that GetXmlFileInfo returns, so its fields follow
        ' the same source-table columns checked above.
        Dim m As CLS_gMaestraInfo = CLS_IoXMLBAL.CreategMaestraObject(bal.GetXmlFileInfo("Fecha de Facturación", Data("cfdi33.xml"), "", SourceTable(bal), Nothing))
        Assert.Equal({"A1B2C3D4-E5F6-4711-8899-AABBCCDDEEFF", "Clientes", "XAXX010101000"}, {m.uuid, m.Origen, m.RFCReceptor})
        Dim got As New List(Of String)
        ' Each entry is "version|file". The version string chooses how CreategComprobanteObject
        ' and the tax readers parse the file; 5 is the gMaestra id, and it shows up as IdgMaestra
        ' in the result.
        For Each v In {"3.3|cfdi33.xml", "3.2|cfdi32.xml", "2.2|cfd22.xml"}
            Dim ver As String = v.Split("|"c)(0), f As String = Data(v.Split("|"c)(1))
            Dim c As CLS_gComprobanteInfo = CLS_IoXMLBAL.CreategComprobanteObject(f, 5, ver)
            Dim t = CLS_IoXMLBAL.ImpuestosTrasladosComprobante(f, 5, ver), r = CLS_IoXMLBAL.ImpuestosRetencionesComprobante(f, 5, ver)
            ' Each line lists the header values, the per-concept values (key, amount, rate, tax,
            ' withholding tax) and then the transferred taxes by rate plus the sum of
            ' withholdings.
            got.Add($"{c.EmisorRFC} {c.ReceptorRFC} {c.InvoiceDate:yyyy-MM-dd HH:mm} {c.Descuento} {c.Total} {c.Iva} {c.UUID} {c.IdgMaestra} | " &
                    String.Join(",", c.Detalle.Select(Function(d) $"{d.NoIdentificacion}:{d.Importe}:{d.Tras_TasaoCuota}:{d.Tras_Importe}:{d.Ret_Impuesto}")) &
                    $" | {String.Join(",", t.Select(Function(x) $"{x.tasa}:{x.importe}"))} {r.Sum(Function(x) x.importe)}")
        Next
        ' The expected figures add up. For 3.3, 1000 + 500 = 1500, IVA is 160 + 80 = 240, withheld
        ' 100, so the total is 1640. For 3.2, 1000 − 50 + 152 = 1102, where 152 = 950 × 0.16. For
        ' 2.2, 200 + 32 = 232. Only 3.3 fills per-concept taxes, and its rate reads 0.160000; the
        ' older versions give 16.00 as a header rate. The 2.2 file has no UUID, which leaves a
        ' double space.
        Assert.Equal({"AAA010101AAA XAXX010101000 2019-03-15 10:30 0 1640 240 A1B2C3D4-E5F6-4711-8899-AABBCCDDEEFF 5 | LAP-01:1000:0.160000:160.00:001,:500:0.160000:80.00: | 0.160000:240 100",
                      "AAA010101AAA XAXX010101000 2016-05-10 12:00 50 1102 152 0F1E2D3C-4B5A-4978-8695-A4B3C2D1E0F9 5 | SIL-02:1000:0:0: | 16.00:152 0",
                      "AAA010101AAA XAXX010101000 2011-08-01 09:00 0 232 32  5 | :200:0:0: | 16.00:32 0"}, got)
        ' Fields that exist only in some versions: UsoCFDI and the related CFDI in 3.3, and the
        ' postal address parts in 3.2 and 2.2.
        Dim c33 As CLS_gComprobanteInfo = CLS_IoXMLBAL.CreategComprobanteObject(Data("cfdi33.xml"), 5, "3.3"), c32 As CLS_gComprobanteInfo = CLS_IoXMLBAL.CreategComprobanteObject(Data("cfdi32.xml"), 5, "3.2")
        Assert.Equal({"G03", "04", "5FB2822E-396D-4725-8521-CDC4BDD20CCF", "Monterrey", "06000", "44130"}, {c33.ReceptorUsoCFDI, c33.CfdiRelacionadoTipoRelacion, c33.CfdiRelacionadoUUID,
                     c32.EmisorMunicipio, c32.ReceptorCodigoPostal, CLS_IoXMLBAL.CreategComprobanteObject(Data("cfd22.xml"), 5, "2.2").EmisorCodigoPostal})
        ' An overload that takes a gMaestra id and the XML text instead of a path and a version.
        ' It yields the same UUID as the file-based overload.
        Assert.Equal("A1B2C3D4-E5F6-4711-8899-AABBCCDDEEFF", CLS_IoXMLBAL.CreategComprobanteObject(7, File.ReadAllText(Data("cfdi33.xml"))).UUID)
    End Sub
End Class

''' <summary>Payment complements (ComplementosPagos) and payment reception (RecepcionPagos).</summary>
Public Class PagosTests
    ''' <summary>
    ''' A fresh database per test, as in IoXmlTests.
    ''' </summary>
    Private ReadOnly m_Conn As String = TestDb.NewDatabase()

    Private Shared Function Data(name As String) As String
        Return Path.Combine(Path.GetDirectoryName(New Uri(GetType(PagosTests).Assembly.CodeBase).LocalPath), "data", name)
    End Function

    ''' <summary>
    ''' Creates the seven payment-complement books and gMaestra, which the payment rows point to
    ''' through ComprobanteId and ComprobanteBookId. It returns the BAL already bound to this
    ''' database.
    ''' </summary>
    Private Function InstallComplementosPagos() As CLS_ComplementosPagosBAL
        Dim bal As New CLS_ComplementosPagosBAL With {.ConnectionString = m_Conn}
        Dim book As New CLS_Book With {.ConnectionString = m_Conn}
        For Each s In {bal.GetBookStructure("Guardata"), bal.GetBookStructure2("Guardata"), bal.GetBookStructure3("Guardata"), bal.GetBookStructure4("Guardata"),
                       bal.GetBookStructure5("Guardata"), bal.GetBookStructure6("Guardata"), bal.GetBookStructure7("Guardata"), New CLS_gMaestraBAL().GetBookStructure("Guardata")}
            book.CreateBook(s)
        Next
        Return bal
    End Function

    <Fact>
    Public Sub ComplementosPagosInsertUpdateAndGet()
        Dim bal As CLS_ComplementosPagosBAL = InstallComplementosPagos()
        Dim out As New List(Of String)
        ' InsertinBook returns the new row's num_doc, and that number is used as the payment's
        ' ComprobanteId. The gMaestra UUID "UUID-P" is what the lookups below join on.
        Dim maestraId As Integer = Functions.InsertinBook("gMaestra", New List(Of CLS_FieldValues) From {New CLS_FieldValues("UUID", "UUID-P")}, Nothing, m_Conn)
        Dim maestraBook As Integer = New CLS_Book With {.ConnectionString = m_Conn}.GetId("gMaestra")
        Dim pago As New CLS_Pago With {.FechaPago = "2019-05-01T11:00:00", .FormaDePagoP = "03", .MonedaP = "MXN", .Monto = "1740.00", .RFC = "XAXX010101000", .ComprobanteId = maestraId, .ComprobanteBookId = maestraBook, .IsGenerated = "0"}
        ' Insert2 stores the payment and returns its id. Each related document, and the tax
        ' header, points back to it through OperacionId.
        pago.Id = bal.Insert2(pago)
        ' The two paid amounts add up to the payment: 580 + 1160 = 1740.
        For Each d In {New CLS_DoctoRelacionado With {.IdDocumento = "UUID-A", .Serie = "A", .Folio = "101", .ImpPagado = "580.00", .OperacionId = pago.Id},
                       New CLS_DoctoRelacionado With {.IdDocumento = "UUID-B", .Serie = "B", .Folio = "9", .ImpPagado = "1160.00", .OperacionId = pago.Id}}
            d.Id = bal.Insert3(d)
        Next
        Dim imp As New CLS_Impuestos With {.TotalImpuestosTrasladados = "240.00", .OperacionId = pago.Id}
        imp.Id = bal.Insert4(imp)
        ' The transfer and withholding rows hang off the tax header (imp.Id), not the payment.
        ' That is why their lookups below take imp.Id.
        bal.Insert6(New CLS_Traslado With {.Impuesto = "002", .TipoFactor = "Tasa", .TasaOCuota = "0.16", .Importe = "240.00", .Base = "1500.00", .OperacionId = imp.Id})
        bal.Insert5(New CLS_Retencion With {.Impuesto = "001", .Importe = "100.00", .OperacionId = imp.Id})
        ' Update2 rewrites the stored payment, and GetComplementoByNumDoc reads back the new
        ' amount.
        pago.Monto = "1800.00" : bal.Update2(pago)
        Assert.Equal("1800.00", bal.GetComplementoByNumDoc(pago.Id).Monto)
        ' Counts per child book: two related documents and one tax header for the payment, then
        ' one transfer and one withholding for the header.
        Assert.Equal({2, 1, 1, 1}, {bal.GetComplementoByOperationId3(pago.Id).Count, bal.GetComplementoByOperationId4(pago.Id).Count, bal.GetComplementoByOperationId6(imp.Id).Count, bal.GetComplementoByOperationId5(imp.Id).Count})
        Assert.Equal("9", bal.GetDocumentsByUUID("UUID-B").Single.Folio)
        ' The row gives the related document's UUID, the UUID of the gMaestra row that holds the
        ' payment, and the amount paid on that document.
        Assert.Equal({"UUID-A", "UUID-P", "580.00"}, bal.GetComprobantesByUUID("UUID-A").Rows(0).ItemArray)
        ' True only for the UUID of a CFDI that carries a payment. A related document's UUID gives
        ' False.
        Assert.True(bal.GetCompPagoByOperationID("UUID-P", m_Conn))
        Assert.False(bal.GetCompPagoByOperationID("UUID-A", m_Conn))
        ' An operation paid at once (PUE). InsPagoInmediato builds a payment from it and returns
        ' the payment id.
        Dim op As New CLS_OperacionInfo With {.FechaFactura = #2019-06-01#, .FormaPago = "01", .Moneda = "MXN", .Paridad = 1, .TotalImporte = 500, .CfdId = maestraId, .CfdBookId = maestraBook, .UUID = "UUID-C", .FolioSerie = "C", .FolioNumber = 5, .MetodoPago = "PUE"}
        op.Receptor = New CLS_CompaniaInfo With {.Rfc = "XAXX010101000"}
        Dim inmediato As CLS_Pago = bal.GetComplementoByNumDoc(bal.InsPagoInmediato(op))
        ' The ids come back as strings, so they are compared with the ToString of the numbers.
        Assert.Equal({maestraId.ToString, maestraBook.ToString}, {inmediato.ComprobanteId, inmediato.ComprobanteBookId})
        Assert.Equal({"UUID-C", "UUID-P", "500"}, bal.GetComprobantesByUUID("UUID-C").Rows(0).ItemArray)
        ' The overload that takes a file path. Each related document carries its previous balance
        ' (ImpSaldoAnt) from the XML.
        Dim xmlPagos = bal.GetListPagosFromXML(Data("ioxml/pago33.xml"), True)
        Assert.Equal("1740.00", xmlPagos.Single.Monto)
        Assert.Equal({"1640.00", "1160.00"}, xmlPagos.Single.Documentos.Select(Function(d) d.ImpSaldoAnt))
    End Sub

    <Fact>
    Public Sub RecepcionPagosSaveGetUpdateExport()
        Dim bal As New Complementos.CLS_RecepcionPagosBAL
        Dim book As New CLS_Book With {.ConnectionString = m_Conn}
        ' Only the RecepcionPagos books are created here, not the ComplementosPagos ones.
        For Each st In {bal.GetBookStructure("Guardata"), bal.GetBookStructure2("Guardata"), bal.GetBookStructure3("Guardata"), bal.GetBookStructure4("Guardata"), bal.GetBookStructure5("Guardata")}
            book.CreateBook(st)
        Next
        Dim cfdBook As Integer = book.CreateBook(New CLS_BookStructure("Guardata", New LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.CLS_BookInfo With {.Name = "eCFDPagos"}, "", New CLS_Template With {.Fields = New CLS_Template_Field_Collection From {
            New CLS_Template_Fields With {.FieldName = "CFDXML", .Length = 4000}, New CLS_Template_Fields With {.FieldName = "UUID"}}}))
        Dim cfdId As Integer = Functions.InsertinBook("eCFDPagos", New List(Of CLS_FieldValues) From {New CLS_FieldValues("CFDXML", File.ReadAllText(Data("ioxml/pago33.xml"))), New CLS_FieldValues("UUID", "11111111-2222-4333-8444-555555555505")}, Nothing, m_Conn)
        ' This overload parses XML text rather than a path. It yields one payment with two related
        ' documents.
        Dim pagos = bal.GetListPagosFromXML(File.ReadAllText(Data("ioxml/pago33.xml")))
        Assert.Equal({"1740.00", "2"}, {pagos.Single.Monto, pagos.Single.Documentos.Count.ToString})
        ' NoDeControl and RFC are set before Save. DuplicatePaymentRules shows that NoDeControl is
        ' the key that decides whether a payment is already stored.
        pagos(0).NoDeControl = "NC-1" : pagos(0).RFC = "XAXX010101000"
        Dim first As Integer = bal.Save(pagos)
        Dim got = bal.GetComplementoByNumDoc(first)
        Assert.Equal({"1740.00", "2"}, {got.Monto, got.Documentos.Count.ToString})
        ' Links the saved payment to the generated CFDI row and book. The test expects one row
        ' updated.
        Assert.Equal(1, bal.UpdatePagoGen(first, cfdId, cfdBook, 0))
        ' A unique temporary folder, so exports from parallel or repeated runs do not collide.
        Dim dir As String = Path.Combine(Path.GetTempPath, "gdt_rp_" & Guid.NewGuid.ToString("N")) : Directory.CreateDirectory(dir)
        ' ExportToXML returns the name of the file it wrote in the folder. The next assert checks
        ' that the file exists.
        Assert.Equal("P3.xml", bal.ExportToXML(first, dir))
        Assert.True(File.Exists(Path.Combine(dir, "P3.xml")))
    End Sub

    ''' <summary>Rules: a payment whose NoDeControl is stored already is not stored again (RecepcionPagos).</summary>
    <Fact>
    Public Sub DuplicatePaymentRules()
        Dim bal As New Complementos.CLS_RecepcionPagosBAL
        Dim book As New CLS_Book With {.ConnectionString = m_Conn}
        ' Books 2 to 5 are enough for Save and for looking up documents; the first structure is
        ' not needed.
        For Each st In {bal.GetBookStructure2("Guardata"), bal.GetBookStructure3("Guardata"), bal.GetBookStructure4("Guardata"), bal.GetBookStructure5("Guardata")}
            book.CreateBook(st)
        Next
        Dim xml As String = File.ReadAllText(Data("ioxml/pago33.xml"))
        ' Three separate parses of the same XML, so each Save gets its own payment objects.
        Dim first = bal.GetListPagosFromXML(xml), second = bal.GetListPagosFromXML(xml), other = bal.GetListPagosFromXML(xml)
        first(0).NoDeControl = "NC-1" : second(0).NoDeControl = "NC-1" : other(0).NoDeControl = "NC-2"
        Dim id As Integer = bal.Save(first)
        ' Same NoDeControl: Save returns the id of the payment already stored and adds nothing.
        Assert.Equal(id, bal.Save(second))
        Assert.NotEqual(id, bal.Save(other))
        ' Only "first" and "other" were stored, and each holds this related document once, so
        ' there are 2.
        Assert.Equal(2, bal.GetDocumentsByUUID("A1B2C3D4-E5F6-4711-8899-AABBCCDDEEFF").Count)
    End Sub
End Class

''' <summary>Additional components fill the host's catalog books from CFDI files.</summary>
Public Class AdditionalComponentsTests
    ''' <summary>
    ''' A fresh database per test, as above.
    ''' </summary>
    Private ReadOnly m_Conn As String = TestDb.NewDatabase()

    Private Shared Function Data(name As String) As String
        Return Path.Combine(Path.GetDirectoryName(New Uri(GetType(AdditionalComponentsTests).Assembly.CodeBase).LocalPath), "data", name)
    End Function

    ''' <summary>The host's catalog books with the columns the module writes (as the host would have them), and the general configuration.</summary>
    Public Shared Sub InstallCatalogs(Conn As String)
        ' Every catalog book gets this same full column set. Whichever columns the module writes
        ' to a given book, they exist.
        Dim cols As String() = {"Referencia", "RFC", "RazonSocial", "NombreComercial", "Calle", "NoExterior", "NoInterior", "Colonia", "Localidad", "Municipio", "Estado", "Pais", "CodigoPostal",
            "CveCtaContable", "DescCtaContable", "Departamento", "DescDepartamento", "Clave", "Descripcion", "Medida", "ValorUnitario", "CodigoProducto", "RFCProveedor", "RazonSocialProveedor", "RFCEmpresa",
            "EstatusMigracionEspirit", "NumEmpleado", "Curp", "Puesto", "Antiguedad", "NumSeguridadSocial", "RiesgoPuesto", "TipoRegimen", "TipoJornada", "TipoContrato", "Sindicalizado",
            "FechaInicioRelLaboral", "PeriodicidadPago", "SalarioBaseCotApor", "SalarioDiarioIntegrado", "CuentaBancaria", "Banco", "ClaveEntFed", "RegistroPatronal", "MetodoDePago", "Nombre"}
        Dim book As New CLS_Book With {.ConnectionString = Conn}
        For Each name In {"eClient", "eSupplier", "eTrabajador", "eProduct", "eProductSupplier", "eProductTrabajador", "eEmployee"}
            Dim t As New CLS_Template
            For Each c In cols : t.Fields.Add(New CLS_Template_Fields With {.FieldName = c}) : Next
            ' The owner is "Host", and the book name doubles as the table name.
            book.CreateBook(New CLS_BookStructure("Host", New LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.CLS_BookInfo With {.Name = name}, name, t))
        Next
        ' The module's general configuration is read when the catalogs are filled.
        book.CreateBook(New CLS_GeneralConfigBAL().GetBookStructure("Guardata"))
    End Sub

    <Fact>
    Public Sub FillsCatalogBooksFromCfdis()
        InstallCatalogs(m_Conn)
        Dim bal As New CLS_AdditionalComponentsBAL
        ' The origin picks the catalogs. Proveedores fills the supplier and supplier-product books
        ' from the issuer; Clientes fills the client and product books from the receiver and the
        ' concepts.
        bal.FillAdditionalBooks("Proveedores", Data("ioxml/received33.xml"))
        bal.FillAdditionalBooks("Clientes", Data("cfdi33.xml"))
        ' The repeat import of the same file must not add rows. The checks below see a single
        ' client and a single LAP-01.
        bal.FillAdditionalBooks("Clientes", Data("cfdi33.xml"))
        ' Joins one column of every header row in stored order. The empty filter takes all rows.
        Dim rows = Function(b As String, c As String) String.Join(",", New CLS_BookDataset(b, "", Nothing, m_Conn).HeaderTable.Rows.Cast(Of DataRow).Select(Function(r) r(c).ToString))
        ' "Sin clasificar" stands for the concept of cfdi33.xml that has no NoIdentificacion (the
        ' empty key in BuildsObjectsFromFilesAndRows).
        Assert.Equal({"BBB020202BBB", "MON-7", "XAXX010101000", "LAP-01,Sin clasificar"}, {rows("eSupplier", "RFC"), rows("eProductSupplier", "Clave"), rows("eClient", "RFC"), rows("eProduct", "Clave")})
        ' The nested per-catalog classes can be called directly with a connection string. The
        ' client already present is not added again, while the 3.2 issuer and the new product
        ' MON-9 are appended.
        Call New CLS_AdditionalComponentsBAL.eClient With {.ConnectionString = m_Conn}.SaveClient(Data("ioxml/issued33b.xml"))
        Call New CLS_AdditionalComponentsBAL.eSupplier With {.ConnectionString = m_Conn}.SaveSupplier(Data("cfdi32.xml"))
        Call New CLS_AdditionalComponentsBAL.eProduct With {.ConnectionString = m_Conn}.SaveProduct(Data("ioxml/issued33b.xml"))
        Assert.Equal({"BBB020202BBB,AAA010101AAA", "XAXX010101000", "LAP-01,Sin clasificar,MON-9"}, {rows("eSupplier", "RFC"), rows("eClient", "RFC"), rows("eProduct", "Clave")})
    End Sub
End Class

''' <summary>Bulk import of CFDI files into the module's books.</summary>
Public Class BulkImportTests
    ''' <summary>
    ''' A fresh database per test, as above.
    ''' </summary>
    Private ReadOnly m_Conn As String = TestDb.NewDatabase()
    ''' <summary>
    ''' A folder unique to this test instance. Copies put into it do not clash with other tests.
    ''' </summary>
    Private ReadOnly m_Dir As String = Path.Combine(Path.GetTempPath, "gdt_bulk_" & Guid.NewGuid.ToString("N"))

    Private Shared Function Data(name As String) As String
        Return Path.Combine(Path.GetDirectoryName(New Uri(GetType(BulkImportTests).Assembly.CodeBase).LocalPath), "data", name)
    End Function

    ''' <summary>The company, the catalogs and every book the import writes.</summary>
    Public Shared Sub InstallImportBooks(Conn As String)
        ' The catalogs come first, because the import also fills them as
        ' FillsCatalogBooksFromCfdis shows. Then the company is added, whose RFC decides each
        ' file's origin.
        AdditionalComponentsTests.InstallCatalogs(Conn)
        Dim book As New CLS_Book With {.ConnectionString = Conn}
        Dim company As New CLS_CompaniaBAL
        book.CreateBook(company.GetCompanyInfoBookStructure("Guardata"))
        Functions.InsertinBook(CLS_CompaniaBAL.BookName, New List(Of CLS_FieldValues) From {New CLS_FieldValues("rfc", "AAA010101AAA"), New CLS_FieldValues("razonSocial", "Comercializadora Ejemplo SA de CV")}, Nothing, Conn)
        Dim cp As New CLS_ComplementosPagosBAL, ce As New CLS_gComercioExteriorBAL
        ' Every book the bulk import writes, including the complements, foreign trade, payroll
        ' receipts and the multi-company log. If one is missing, the import of the file that needs
        ' it would fail.
        For Each s In {New CLS_gMaestraBAL().GetBookStructure("Guardata"), New CLS_gComprobanteBAL().GetBookStructure("Guardata"), New CLS_gTrasladosBAL().GetBookStructure("Guardata"),
                       New CLS_gRetencionesBAL().GetBookStructure("Guardata"), New CLS_BitacoraBAL().GetBookStructure("Guardata"), New CLS_ReciboBAL().GetBookStructure("Guardata"),
                       cp.GetBookStructure("Guardata"), cp.GetBookStructure2("Guardata"), cp.GetBookStructure3("Guardata"), cp.GetBookStructure4("Guardata"), cp.GetBookStructure5("Guardata"),
                       cp.GetBookStructure6("Guardata"), cp.GetBookStructure7("Guardata"), ce.GetBookStructure("Guardata"), ce.GetBookStructure2("Guardata"), ce.GetBookStructure3("Guardata"),
                       New CLS_ImpuestoProducto_BAL().GetBookStructure("Guardata"), New CLS_AgrupacionesBAL().GetBookStructure("Guardata"), New CLS_ComConBAL().GetBookStructure("Guardata"),
                       New Multiempresa.CLS_BitacoraMultiempresa_BAL().GetBookStructure("Guardata")}
            book.CreateBook(s)
        Next
    End Sub

    ''' <summary>Copies of the files in a new folder (the import may move or delete what it reads).</summary>
    Private Function Folder(ParamArray Files() As String) As List(Of FileInfo)
        ' FileInfo.CopyTo without overwrite throws if a file name is copied twice into the folder.
        ' Subfolders are flattened to the bare file name.
        Directory.CreateDirectory(m_Dir)
        Return Files.Select(Function(f) New FileInfo(Data(f)).CopyTo(Path.Combine(m_Dir, Path.GetFileName(f)))).ToList
    End Function

    <Fact>
    Public Sub ImportsAFolderOfCfdis()
        InstallImportBooks(m_Conn)
        ' The caller supplies empty lists, and the import appends the names of the files it
        ' imports or fails.
        Dim bal As New CLS_IoXMLBAL With {.ListXMLImport = New List(Of String), .ListXMLError = New List(Of String)}
        bal.ImportarXMLBULK(New LORVAVEX.PROCNASA.BackgroundTask.CLS_BackgroundCallBack, Folder("cfdi33.xml", "ioxml/ieps33.xml", "ioxml/other33.xml", "ioxml/pago33.xml", "ioxml/nomina33.xml", "no_cfdi.xml", "ioxml/cce33.xml"), False)
        ' other33.xml (another company) and no_cfdi.xml are left out. The order of the rest
        ' follows the input order.
        Assert.Equal({"cfdi33.xml", "ieps33.xml", "pago33.xml", "nomina33.xml", "cce33.xml"}, bal.ListXMLImport)
        ' Only the other-company file is reported as an error, quoted. The non-CFDI file is
        ' skipped silently.
        Assert.Equal("'other33.xml'", bal.XLMErrorImport)
        ' IVA per imported header in import order: cfdi33 240, ieps33 36, payment 0, payroll 0,
        ' foreign trade 240.
        Assert.Equal("240 36 0 0 240", String.Join(" ", Rows("gComprobanteENC", "Iva")))
        ' Row counts per book for the five imported files. There is one payment with its two
        ' related documents, one payroll receipt, and one foreign-trade header with one goods
        ' line.
        Assert.Equal("5 5 4 2 1 2 2 1 1", String.Join(" ", {"gMaestra", "gComprobanteENC", "gTraslados", "gRetenciones", "ComplementosPagosPago", "ComplementosPagosDoctoRelacionado", "gRecibos", "gComercioExterior", "gComercioExteriorMercancia"}.Select(Function(b) Count(b))))
        Assert.Equal({"AAAA800101HNLRRR01", "Av. Juarez", "Main St", "123456789"}, {Rows("gComercioExterior", "EmisorCurp").Single, Rows("gComercioExterior", "EmisorCalle").Single, Rows("gComercioExterior", "ReceptorCalle").Single, Rows("gComercioExterior", "ReceptorNumRegIdTrib").Single})
        ' Index 3 is the fourth imported file, nomina33.xml, because rows are sorted by num_doc in
        ' insertion order.
        Assert.Equal("Recibos de Nómina", Rows("gMaestra", "Origen")(3))
    End Sub

    ''' <summary>
    ''' Reads one column of the rows with a positive num_doc, sorted by num_doc. ToString turns a
    ''' DBNull into "".
    ''' </summary>
    Private Function Rows(Book As String, Column As String) As List(Of String)
        Return New CLS_BookDataset(Book, "num_doc > 0 ORDER BY num_doc", Nothing, m_Conn).HeaderTable.Rows.Cast(Of DataRow).Select(Function(r) r(Column).ToString).ToList
    End Function

    ''' <summary>
    ''' Counts the rows with a positive num_doc by reading their num_doc column.
    ''' </summary>
    Private Function Count(Book As String) As Integer
        Return Rows(Book, "num_doc").Count
    End Function

    <Fact>
    Public Sub ImportsWithStatusAndMultiCompanyLog()
        InstallImportBooks(m_Conn)
        ' Copies of three files, used as the dictionary keys that carry each file's cancellation
        ' flag.
        Dim files = Folder("cfdi33.xml", "ioxml/received33.xml", "ioxml/ieps33.xml")
        Dim bal As New CLS_IoXMLBAL With {.ListXMLImport = New List(Of String), .ListXMLError = New List(Of String)}
        ' A cancellation flag that is neither a number nor a boolean fails that file alone.
        bal.ImportarXMLBULKAndStatus(New LORVAVEX.PROCNASA.BackgroundTask.CLS_BackgroundCallBack, New Dictionary(Of FileInfo, String) From {{files(2), "x"}, {files(0), "1"}, {files(1), "0"}}, False)
        Assert.Equal({"ieps33.xml"}, bal.ListXMLError)
        Assert.Equal(2, bal.ListXMLImport.Count)
        ' cfdi33 is stored as cancelled ("1") and received33 as not ("0"). The order follows the
        ' dictionary order of the two files that succeed.
        Assert.Equal({"1", "0"}, Rows("gMaestra", "Cancelado"))
        Assert.Equal({"Clientes", "Proveedores"}, Rows("gMaestra", "Origen"))
        Dim multi As New CLS_IoXMLBAL With {.ListXMLImport = New List(Of String), .ListXMLError = New List(Of String)}
        ' The multi-company variant imports one more file. It goes into its own folder copy
        ' because Folder is called again with a new name.
        multi.ImportarXMLBULKAndStatusMultiEmpresa(New LORVAVEX.PROCNASA.BackgroundTask.CLS_BackgroundCallBack, New Dictionary(Of FileInfo, String) From {{Folder("ioxml/issued33b.xml").Single, "0"}}, False)
        Assert.Equal(3, Count("gMaestra"))
        Assert.Equal({"AAA010101AAA", "AAA010101AAA"}, Rows("BitacoraMultiempresa", "RFC"))
        ' One log row per call for the same company RFC: 2 files from the earlier status import,
        ' then 1 from this call.
        Assert.Equal({"2", "1"}, Rows("BitacoraMultiempresa", "NumImportados"))
    End Sub

    ''' <summary>Rules: a UUID already imported, or twice in one call, is imported once; a file that is no CFDI is skipped.</summary>
    <Fact>
    Public Sub DuplicateUuidAndInvalidFileRules()
        InstallImportBooks(m_Conn)
        Dim files = Folder("cfdi33.xml", "no_cfdi.xml")
        ' The same two files are imported twice. The first pass imports cfdi33 only, and the
        ' second imports nothing because its UUID is already stored. The non-CFDI file never
        ' counts as an error.
        For Each expected In {1, 0}
            Dim bal As New CLS_IoXMLBAL With {.ListXMLImport = New List(Of String), .ListXMLError = New List(Of String)}
            bal.ImportarXMLBULK(New LORVAVEX.PROCNASA.BackgroundTask.CLS_BackgroundCallBack, files, False)
            Assert.Equal(expected, bal.ListXMLImport.Count)
            Assert.Empty(bal.ListXMLError)
            Assert.Equal(1, Count("gMaestra"))
        Next
        Dim twice = Folder("ioxml/ieps33.xml")
        ' A copy under another name gives the same UUID twice within one call.
        twice.Add(twice(0).CopyTo(Path.Combine(m_Dir, "copia.xml")))
        Call New CLS_IoXMLBAL With {.ListXMLImport = New List(Of String), .ListXMLError = New List(Of String)}.ImportarXMLBULK(New LORVAVEX.PROCNASA.BackgroundTask.CLS_BackgroundCallBack, twice, False)
        ' Only one of the two copies is stored, so gMaestra goes from 1 to 2.
        Assert.Equal(2, Count("gMaestra"))
    End Sub
End Class

''' <summary>A test that needs an X display (the module calls Application.DoEvents, which Mono serves through X): skipped when DISPLAY is unset.</summary>
Public Class XFactAttribute
    Inherits FactAttribute
    Public Sub New()
        ' Setting Skip in the attribute's constructor makes xUnit report the test as skipped
        ' instead of running it.
        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("DISPLAY")) Then Skip = "needs an X display: run the tests under xvfb-run"
    End Sub
End Class

''' <summary>The host-to-Guardata interface (CLS_Interface2GuardataCore) over the host's invoice book.</summary>
Public Class InterfaceTests
    ''' <summary>
    ''' A fresh database per test, as above.
    ''' </summary>
    Private ReadOnly m_Conn As String = TestDb.NewDatabase()

    ''' <summary>
    ''' Uuid1 is the UUID of cfdi33.xml, as read in the IoXmlTests checks.
    ''' </summary>
    Private Const Uuid1 As String = "A1B2C3D4-E5F6-4711-8899-AABBCCDDEEFF", Uuid2 As String = "11111111-2222-4333-8444-555555555503", Uuid3 As String = "11111111-2222-4333-8444-555555555505"

    Private Shared Function Data(name As String) As String
        Return Path.Combine(Path.GetDirectoryName(New Uri(GetType(InterfaceTests).Assembly.CodeBase).LocalPath), "data", name)
    End Function

    ''' <summary>The host's book of issued CFDI, with its fields by kind.</summary>
    Private Sub CfdBook()
        ' The host's invoice book. Fields are grouped by type as space-separated names; each group
        ' is split and every field gets length 255.
        Dim fields As New CLS_Template_Field_Collection
        For Each g In {("FolioApprovalNumber FolioApprovalYear FolioNumber OperationType SerieId OperationBookId OperationId SubTotal Descuento TasaIVA IVA IvaRetenido IsrRetenido Total IsCancelled IsSent IsPaid " &
                        "IsProgramado Paridad IsInGuardata IsValid IsCancelledInGuardata EstatusRelacion EstadoPagado EstatusCancelacion IDCliente AgrupacionId IsCancelledSAT SendToHub PSECFDICAN", "NUMERO"),
                       ("InvoiceDate FechaTimbrado CancelledOn CancelledOnSAT PaidOn", "FECHA"),
                       ("version FolioSeries CertificateSerialNumber OriginalString DigitalSeal CFDXML Email ReceptorRFC ReceptorName ReceptorResponse NoControl NoDeOrden NoRemision Pedimento FhaPedimento Aduana UUID " &
                        "EmisorClave EmisorRFC EmisorName Moneda ClaveCliente Departamento PDFFile AcuseCancelado PSECFDI TotalEnLetras CertificadoSAT TimbreDigital LugarExpedicion FolioCancelacion Sucursal", "TEXTO")}
            For Each f In g.Item1.Split(" "c)
                fields.Add(New CLS_Template_Fields With {.FieldName = f, .Description = f, .FieldType = g.Item2, .Length = 255})
            Next
        Next
        Call New CLS_Book With {.ConnectionString = m_Conn}.CreateBook(New CLS_BookStructure("Host", New LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.CLS_BookInfo With {.Name = "eFact_Cfds201903"}, "", New CLS_Template With {.Fields = fields}))
        Dim types As New CLS_Template
        ' Entries are "name:type", split at the colon.
        For Each f In {"TipoOperacion:NUMERO", "CFDType:NUMERO", "CFDDirection:NUMERO", "EsRetencion:NUMERO", "TypeDescription:TEXTO", "ReportName:TEXTO", "Report:TEXTO", "ReportType:TEXTO"}
            types.Fields.Add(New CLS_Template_Fields With {.FieldName = f.Split(":"c)(0), .FieldType = f.Split(":"c)(1)})
        Next
        Call New CLS_Book With {.ConnectionString = m_Conn}.CreateBook(New CLS_BookStructure("Host", New LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.CLS_BookInfo With {.Name = "eFact_OperType"}, "", types))
        ' These calls fill the default CFD types and groupings. SavesAPaymentFromTheHost reads an
        ' eFact_OperType row with CFDType = 5 that no test code inserts.
        Call New LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.CLS_TipoComprobanteDAO().VerifyDefaultCFDTypes()
        Call New CLS_AgrupacionesBAL().FillDefaulDataBase()
    End Sub

    ''' <summary>
    ''' Every header value is fixed and follows the cfdi33 figures (1500 + 240 = 1640). Only the
    ''' folio, UUID and XML file vary.
    ''' </summary>
    Private Function Cfdi(Folio As Integer, Uuid As String, Xml As String) As CLS_ComprobanteInfo
        Return New CLS_ComprobanteInfo With {.Version = "3.3", .FolioSeries = "A", .FolioNumber = Folio, .UUID = Uuid, .InvoiceDate = New Date(2019, 3, 15, 10, 30, 0), .FechaTimbrado = New Date(2019, 3, 15, 10, 31, 2),
            .CFDXML = File.ReadAllText(Data(Xml)), .ReceptorRfc = "XAXX010101000", .ReceptorName = "Publico en General", .EmisorRFC = "AAA010101AAA", .SubTotal = 1500, .Iva = 240, .Total = 1640,
            .OperationType = 1, .Moneda = "MXN", .Paridad = 1, .SerieId = 1}
    End Function

    <XFact>
    Public Sub ImportsIssuedCfdisFromTheHostAndCancelsOne()
        BulkImportTests.InstallImportBooks(m_Conn)
        CfdBook()
        Dim cb As New CLS_ComprobanteBAL
        ' The host's CLS_ComprobanteBAL stores these rows in the host book, and StartImportation
        ' reads them from there.
        cb.Save(Cfdi(101, Uuid1, "cfdi33.xml"))
        cb.Save(Cfdi(9, Uuid2, "ioxml/issued33b.xml"))
        Dim core As New CLS_IoXMLBAL.CLS_Interface2GuardataCore
        ' UUIDs are joined with ";". An empty result means no error, and both end up in gMaestra
        ' and gComprobanteENC in the given order.
        Assert.Empty(core.StartImportation(Uuid1 & ";" & Uuid2, m_Conn, "Clientes"))
        Assert.Equal({Uuid1, Uuid2}, Rows("gMaestra", "UUID"))
        Assert.Equal({Uuid1, Uuid2}, Rows("gComprobanteENC", "UUID"))
        Dim counter As Integer
        ' The counter is passed ByRef and stays 0 for a CFDI already imported.
        Assert.Empty(core.StartCancelacion(Uuid1, m_Conn, Nothing, "Clientes", counter))
        ' The cancellation is written back to the host's invoice row.
        Assert.True(cb.GetComprobante(Uuid1).IsCancelledInGuardata)
        Assert.Equal(0, counter)   ' counted only for a CFDI not yet in Guardata
    End Sub

    Private Function Rows(Book As String, Column As String) As List(Of String)
        Return New CLS_BookDataset(Book, "num_doc > 0 ORDER BY num_doc", Nothing, m_Conn).HeaderTable.Rows.Cast(Of DataRow).Select(Function(r) r(Column).ToString).ToList
    End Function

    <XFact>
    Public Sub SavesAPaymentFromTheHost()
        BulkImportTests.InstallImportBooks(m_Conn)
        CfdBook()
        Dim rp As New Complementos.CLS_RecepcionPagosBAL, book As New CLS_Book With {.ConnectionString = m_Conn}
        book.CreateBook(rp.GetBookStructure2("Guardata")) : book.CreateBook(rp.GetBookStructure3("Guardata"))
        Dim c As CLS_ComprobanteInfo = Cfdi(3, Uuid3, "ioxml/pago33.xml")
        ' The payment CFDI takes the operation type whose CFDType is 5, and its total is 0.
        c.OperationType = CInt(New CLS_BookDataset("eFact_OperType", "CFDType = 5", Nothing, m_Conn).HeaderTable.Rows(0)("num_doc")) : c.Total = 0
        Call New CLS_ComprobanteBAL().Save(c)
        ' The host's payment row points at the host invoice book through ComprobanteBookId, stored
        ' as text.
        Dim rpId As Integer = Functions.InsertinBook("RecepcionPagosPago", New List(Of CLS_FieldValues) From {New CLS_FieldValues("ComprobanteBookId", book.GetId("eFact_Cfds201903").ToString)}, Nothing, m_Conn)
        Dim core As New CLS_IoXMLBAL.CLS_Interface2GuardataCore
        ' One payment is stored for the gMaestra row of the payment CFDI. Its related documents
        ' are the two UUIDs paid in pago33.xml.
        Assert.Equal(1, core.Save_Pago("Clientes", m_Conn, rpId, Uuid3))
        Dim maestraId As String = Rows("gMaestra", "num_doc").Single
        Assert.Equal({maestraId}, Rows("ComplementosPagosPago", "ComprobanteId"))
        Assert.Equal({Uuid1, Uuid2}, Rows("ComplementosPagosDoctoRelacionado", "IdDocumento"))
        ' Save_Pago_Guardata looks for the payment's UUID among the related documents, so a repeat call stores the payment again.
        Assert.Equal(1, core.Save_Pago_Guardata("Clientes", m_Conn, maestraId, Uuid3, c.CFDXML))
        Assert.Equal({maestraId, maestraId}, Rows("ComplementosPagosPago", "ComprobanteId"))
        ' A non-numeric Num_Doc fails after the commit: the rollback leaves the committed transaction and the job returns 0.
        Assert.Equal(0, core.Save_Pago_Guardata("Clientes", m_Conn, "x", Uuid3, c.CFDXML))
    End Sub
End Class
