Imports System.Xml
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.StandIns.SAT

''' <summary>Issued and received CFDI, series and folios, operations, QR codes, addenda.</summary>
Public Class ComprobanteTests
    ''' <summary>
    ''' xUnit builds a new instance of this class for every test, so each test gets its own fresh
    ''' database from TestDb.NewDatabase and never sees another test's books or rows.
    ''' </summary>
    Private ReadOnly m_Conn As String = TestDb.NewDatabase()
    ''' <summary>
    ''' A folder unique to this instance, named by a new GUID. Mails, reports and exported XML land
    ''' here, so counts such as Mails().Single, Assert.Empty and Assert.Single see only this test's
    ''' files.
    ''' </summary>
    Private ReadOnly m_Temp As String = Path.Combine(Path.GetTempPath, "gdt4_" & Guid.NewGuid.ToString("N"))
    Private Const Uuid1 As String = "6F1C3D6B-0A5E-4C1E-9B8A-1D2E3F405162"
    Private Const Uuid2 As String = "0B8E5C2A-7D41-4F3B-A6C9-2E1D0F9A8B77"

    Public Sub New()
        Directory.CreateDirectory(m_Temp)
        ' Points the host's MailPickupDirectory setting at the temp folder, where the module's
        ' mail ends up as .eml files that Mails reads back; CONFIG is shared, so each new instance
        ' overwrites the setting.
        CONFIG.Settings("MailPickupDirectory") = m_Temp
    End Sub

    ''' <summary>A book as the host makes it: its fields by kind, names separated by spaces.</summary>
    Private Function MakeBook(Name As String, Numbers As String, Dates As String, Texts As String) As Integer
        ' Each space-separated name becomes a 255-long field typed by its list. MakeBook("x", "A
        ' B", "", "C") gives numbers A and B and text C; RemoveEmptyEntries turns an empty list
        ' into no fields.
        Dim fields As New CLS_Template_Field_Collection
        For Each g In {(Numbers, "NUMERO"), (Dates, "FECHA"), (Texts, "TEXTO")}
            For Each f As String In g.Item1.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                fields.Add(New CLS_Template_Fields With {.FieldName = f, .Description = f, .FieldType = g.Item2, .Length = 255})
            Next
        Next
        ' CreateBook's result is returned as the book's id; the tests compare it with
        ' ComprobanteBookId and store it as a series' BookId.
        Return New CLS_Book With {.ConnectionString = m_Conn}.CreateBook(New CLS_BookStructure("Guardata", New CLS_BookInfo With {.Name = Name, .Description = Name}, Name,
                                                                      New CLS_Template With {.Description = Name, .Fields = fields, .Version = "1"}))
    End Function

    Private Function CfdBook() As Integer
        ' The book name's 202406 matches the June 2024 InvoiceDate that Cfdi sets, and the fields
        ' cover every column the CFDI entity writes.
        Return MakeBook("eFact_Cfds202406", "FolioApprovalNumber FolioApprovalYear FolioNumber OperationType SerieId OperationBookId OperationId SubTotal Descuento TasaIVA IVA IvaRetenido " &
            "IsrRetenido Total IsCancelled IsSent IsPaid IsProgramado Paridad IsInGuardata IsValid IsCancelledInGuardata EstatusRelacion EstadoPagado EstatusCancelacion IDCliente " &
            "AgrupacionId IsCancelledSAT SendToHub PSECFDICAN", "InvoiceDate FechaTimbrado CancelledOn CancelledOnSAT PaidOn",
            "version FolioSeries CertificateSerialNumber OriginalString DigitalSeal CFDXML Email ReceptorRFC ReceptorName ReceptorResponse NoControl NoDeOrden NoRemision " &
            "Pedimento FhaPedimento Aduana UUID EmisorClave EmisorRFC EmisorName Moneda ClaveCliente Departamento PDFFile AcuseCancelado PSECFDI TotalEnLetras CertificadoSAT " &
            "TimbreDigital LugarExpedicion FolioCancelacion Sucursal")
    End Function

    Private Function OperacionBook() As Integer
        Return MakeBook("eFacturas", "IsGenerated IsCancelled IsProgramado IsPaid EstadoPagado ComprobanteId ComprobanteBookId Paridad SubTotal Total Pedido IsCancelledonSAT MontoFolioFiscalOrig",
                        "InvoiceDate PaidOn PDFGeneratedOn CancelledOn CancelledOnSAT FechaFolioFiscalOrig FechaTimbrado", "FolioSerie FolioNumber UUID Moneda cxcFolioPoliza cxcFolioPolizaCanc FolioFiscalOrig SerieFolioFiscalOrig")
    End Function

    Private Function Cfdi(Folio As Integer, Uuid As String, Optional Cancelled As Boolean = False) As CLS_ComprobanteInfo
        ' CFDXML is read from data/cfdi33.xml against the working directory, so that file must sit
        ' beside the test binaries. The seal's last eight characters, KLMNOPQR, reappear as fe in
        ' the QR text at 680.
        Return New CLS_ComprobanteInfo With {.Version = "3.3", .FolioSeries = "A", .FolioNumber = Folio, .UUID = Uuid, .InvoiceDate = New Date(2024, 6, 15, 10, 30, 5),
            .CFDXML = File.ReadAllText("data/cfdi33.xml"), .ReceptorRfc = "XAXX010101000", .ReceptorName = "Publico en General", .EmisorRFC = "AAA010101AAA",
            .SubTotal = 1500, .Iva = 240, .Total = 1640, .OperationType = 1, .Moneda = "MXN", .Paridad = 1, .FolioApprovalYear = 2024, .FolioApprovalNumber = 11,
            .IsCancelled = Cancelled, .SerieId = 1, .DigitalSeal = "abcdefghijKLMNOPQR"}
    End Function

    Private Function Serie(BookId As Integer) As CLS_SerieInfo
        ' The series book must exist before the DAO inserts. The series is then read back through
        ' the BAL by its letter, so callers get what the module reads, not the object built here.
        Install(New CLS_SerieBAL().GetSeriesBookStructure("Guardata"))
        Dim s As New CLS_SerieInfo With {.Serie = "A", .Rfc = "AAA010101AAA", .FirstFolio = 1, .NextFolio = 1, .Active = True, .TimbraFactura = "Si", .BookId = BookId}
        s.Folios.Add(New CLS_FoliosInfo With {.ApprovalNumber = 11, .ApprovalYear = 2024, .FirstFolio = 1, .LastFolio = 100})
        s.Id = New CLS_SerieDAO With {.ConnectionString = m_Conn}.Insert(s)
        Return New CLS_SerieBAL().GetSeriesBySerie("A")
    End Function

    Private Sub Install(Structure_ As CLS_BookStructure)
        ' For books the module defines itself; the new book's id is not needed, so it is dropped.
        Call New CLS_Book With {.ConnectionString = m_Conn}.CreateBook(Structure_)
    End Sub

    ''' <summary>The host's company record.</summary>
    Private Sub Company()
        Dim bal As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.DefaultBooks.CLS_CompaniaBAL
        ' Installs the company book and inserts its single row. The mail tests at 587 and 598 call
        ' this first.
        Install(bal.GetCompanyInfoBookStructure("Guardata"))
        LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(bal.BookName, New List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues) From {
            New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("rfc", "AAA010101AAA"), New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("razonSocial", "Empresa SA"),
            New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("NombreComercial", "Empresa")}, Nothing, m_Conn)
    End Sub

    Private Function Mails() As String()
        ' The full text of every .eml in the temp folder, which the mail tests search for content.
        Return Directory.GetFiles(m_Temp, "*.eml").Select(Function(f) File.ReadAllText(f)).ToArray
    End Function

    ' ---------- Issued and received CFDI ----------

    <Fact>
    Public Sub SaveThenGetComprobanteByIdUuidSerieFolioAndDate()
        Dim bookId As Integer = CfdBook()
        Dim bal As New CLS_ComprobanteBAL
        Dim c As CLS_ComprobanteInfo = Cfdi(7, Uuid1)
        ' The first Save inserts, returns the new id and sets c.ComprobanteBookId to the CFD book,
        ' as 445 checks.
        Dim id As Integer = bal.Save(c)
        Assert.True(id > 0)
        Assert.Equal(bookId, c.ComprobanteBookId)
        ' The transaction overload. The commit must run before End Using, because Dispose only
        ' closes the connection and uncommitted work is rolled back.
        Using tr As New LORVAVEX.PROCNASA.DataAccess.CLS_SqlCommandWithTransaction(m_Conn)
            Assert.True(bal.Save(Cfdi(8, Uuid2), tr) > 0)
            tr.CommitTransaction()
        End Using
        c.Total = 1700
        ' Saving an object that already has an Id updates it and returns the changed row count, 1,
        ' not the id.
        Assert.Equal(1, bal.Save(c))
        Assert.Equal(1700D, bal.GetComprobante(New CLS_ComprobanteInfo With {.Id = id, .ComprobanteBookId = bookId}).Total)
        ' FolioNumber comes back as text, so the expected value is "8" rather than 8.
        Assert.Equal("8", bal.GetComprobante(Uuid2).FolioNumber)
        Assert.Equal(Uuid2, bal.GetComprobanteBySerieFolio("A", "8").UUID)
        Assert.Equal(id, bal.GetComprobanteBySerieFolioFecha("A", "7", c.InvoiceDate).Id)
        Assert.Equal(Uuid1, bal.GetComprobanteByUuidFecha(Uuid1, c.InvoiceDate).UUID)
        ' A series and folio with no CFDI give Nothing rather than an empty entity.
        Assert.Null(bal.GetComprobanteBySerieFolio("A", "9"))
        ' The filter fields left unset on the probe (UUID, totals) do not narrow the search: date,
        ' series and folio alone match exactly one row.
        Assert.Equal(id, bal.FindBy(New CLS_ComprobanteInfo With {.InvoiceDate = c.InvoiceDate, .FolioSeries = "A", .FolioNumber = 7}).Single.Id)
    End Sub

    <Fact>
    Public Sub ExisteComprobanteFindsSerieFolioAndSetsTheId()
        CfdBook()
        Dim bal As New CLS_ComprobanteBAL
        Dim id As Integer = bal.Save(Cfdi(7, Uuid1))
        Dim probe As CLS_ComprobanteInfo = Cfdi(7, Uuid1)
        ' Besides answering True, ExisteComprobante writes the matching row's id into the probe,
        ' as 468 checks.
        Assert.True(bal.ExisteComprobante(probe))
        Assert.Equal(id, probe.Id)
        probe = Cfdi(9, Uuid2)
        ' With no match the probe's Id is left at 0.
        Assert.False(bal.ExisteComprobante(probe))
        Assert.Equal(0, probe.Id)
    End Sub

    <Fact>
    Public Sub SetStatusCancelledMarksTheCfdi()
        Dim bookId As Integer = CfdBook()
        Dim bal As New CLS_ComprobanteBAL
        Dim c As CLS_ComprobanteInfo = Cfdi(7, Uuid1)
        bal.Save(c)
        c.IsCancelled = True : c.CancelledOn = New Date(2024, 6, 20)
        ' Returns the one row updated. The re-read below shows both IsCancelled and CancelledOn
        ' were stored.
        Assert.Equal(1, bal.SetStatusCancelled(c))
        Dim again = bal.GetComprobante(New CLS_ComprobanteInfo With {.Id = c.Id, .ComprobanteBookId = bookId})
        Assert.True(again.IsCancelled)
        Assert.Equal(New Date(2024, 6, 20), again.CancelledOn)
    End Sub

    <Fact>
    Public Sub PagaComprobantePaysTheCfdiAndItsOperation()
        Dim bookId As Integer = CfdBook()
        Dim opBook As Integer = OperacionBook()
        ' The series' BookId names the operations book, so the operation is saved there.
        Dim s As CLS_SerieInfo = Serie(opBook)
        Dim op As New CLS_OperacionInfo With {.FolioSerie = "A", .FolioNumber = "7"}
        Dim opId As Integer = New CLS_OperacionBAL().Save(s, op)
        Dim c As CLS_ComprobanteInfo = Cfdi(7, Uuid1)
        c.OperationBookId = opBook : c.OperationId = opId
        ' Saving folio 6 first gives c the second id, so c's id differs from the row count 1 that
        ' PagaComprobante writes into c.Id; that is why 500 re-reads with the local id.
        Call New CLS_ComprobanteBAL().Save(Cfdi(6, Uuid2))
        Dim id As Integer = New CLS_ComprobanteBAL().Save(c)
        c.IsPaid = True : c.EstadoPagado = 2
        Assert.Equal(1, New CLS_ComprobanteBAL().PagaComprobante(c))   ' the rows the second update changed, also put into c.Id
        Assert.True(New CLS_ComprobanteBAL().GetComprobante(New CLS_ComprobanteInfo With {.Id = id, .ComprobanteBookId = bookId}).IsPaid)
        Dim paid As CLS_OperacionInfo = New CLS_OperacionBAL().GetOperacion(s, opId)
        Assert.True(paid.IsPaid)
        Assert.Equal(2, paid.EstadoPagado)
        ' Compares only the date part of PaidOn, which is set while the test runs.
        Assert.Equal(Now.Date, paid.PaidOn.Date)
    End Sub

    <Fact>
    Public Sub CreateMonthlySatReportWritesOneLinePerCfdi()
        CfdBook()
        ' The operation types book, filled with the default types below, must exist before the
        ' report is written.
        MakeBook("eFact_OperType", "TipoOperacion CFDType CFDDirection EsRetencion", "", "TypeDescription ReportName Report ReportType")
        Call New CLS_TipoComprobanteDAO().VerifyDefaultCFDTypes()
        Dim bal As New CLS_ComprobanteBAL
        bal.Save(Cfdi(8, Uuid2, Cancelled:=True))
        bal.Save(Cfdi(7, Uuid1))
        Dim file_ As String = Path.Combine(m_Temp, "1AAA010101AAA062024.txt")
        ' Each row yields one pipe-separated line: RFC, series, folio, year then approval number
        ' (2024 and 11 give 202411), date as dd/MM/yyyy HH:mm:ss, total and IVA with two decimals,
        ' and a status. The status is 1 for folio 7 and 0 for folio 8, saved cancelled.
        bal.CreateMonthlySatReport(New CLS_ComprobanteDAO().GetComprobantesToReportTable(2024, 6), file_, 2024, 6)
        ' Folio 7 comes first although folio 8 was saved first, so the lines follow folio order,
        ' not insertion order.
        Assert.Equal({"|XAXX010101000|A|7|202411|15/06/2024 10:30:05|1640.00|240.00|1|I||||",
                      "|XAXX010101000|A|8|202411|15/06/2024 10:30:05|1640.00|240.00|0|I||||"}, File.ReadAllLines(file_))
    End Sub

    <Fact>
    Public Sub IsCFDXmlValidChecksTheXmlAgainstTheSchema()
        Dim xsd As String = File.ReadAllText("data/cfdi4/comprobante.xsd")
        Dim msg As String = Nothing
        ' On success msg is set to an empty string, not left as Nothing.
        Assert.True(New CLS_ComprobanteBAL().IsCFDXmlValid(xsd, File.ReadAllText("data/cfdi33.xml"), msg))
        Assert.Equal("", msg)
        ' A schema error gives False and puts a message in msg that starts with the line and
        ' position of the error.
        Assert.False(New CLS_ComprobanteBAL().IsCFDXmlValid(xsd, "<cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/3"" Version=""3.3"" Total=""abc""/>", msg))
        Assert.StartsWith("Line: 1 - Position:", msg)
        ' Rules: undeclared elements are not errors; XML that cannot be parsed throws.
        Assert.True(New CLS_ComprobanteBAL().IsCFDXmlValid(xsd, "<cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/3"" Version=""3.3"" Total=""1""><cfdi:Otro/></cfdi:Comprobante>", msg))
        Assert.Throws(Of XmlException)(Function() New CLS_ComprobanteBAL().IsCFDXmlValid(xsd, "<cfdi:Comprobante", msg))
    End Sub

    <Fact>
    Public Sub SaveToFileWritesTheCfdiXml()
        Dim c As CLS_ComprobanteInfo = Cfdi(7, Uuid1)
        ' The prefix before the XML's start must not stop the file from loading at 540.
        c.CFDXML = "garbage" & c.CFDXML
        ' The path is given without an extension; ".xml" is appended.
        CLS_ComprobanteBAL.SaveToFile(c, Path.Combine(m_Temp, "A7"))
        Dim doc As New XmlDocument
        doc.Load(Path.Combine(m_Temp, "A7.xml"))
        ' Folio 101 comes from the sample file, not from FolioNumber 7, so the file holds the
        ' stored XML text rather than XML rebuilt from the fields.
        Assert.Equal("101", doc.DocumentElement.GetAttribute("Folio"))
    End Sub

    <Fact>
    Public Sub EstatusAnteSATAsksTheSatStandIn()
        Using sat As New CLS_ConsultaCFDIStandIn
            sat.Estados(Uuid1) = "Vigente"
            sat.Estados(Uuid2) = " cancelado "
            Dim bal As New CLS_ComprobanteBAL
            Assert.Equal("VIGENTE", bal.EstatusAnteSAT("AAA010101AAA", "XAXX010101000", 1640, Uuid1))
            Assert.Equal("CANCELADO", bal.EstatusAnteSAT("A&B010101AAA", "XAXX010101000", 0.5, Uuid2))   ' the answer trimmed and upper-cased; an RFC with "&" escaped in the query
        End Using
    End Sub

    ' ---------- Series and folios ----------

    <Fact>
    Public Sub SeriesAreReadBySerieAndAsATable()
        Dim s As CLS_SerieInfo = Serie(5)
        Assert.Equal(5, s.BookId)
        ' The series built in Serie sets no LastFolio; the 100 is the LastFolio of the folio range
        ' inserted with it.
        Assert.Equal(100L, s.LastFolio)
        ' GetSeriesTable exposes the series letter under the column "Series"; with one series
        ' installed it is row 0.
        Assert.Equal("A", New CLS_SerieBAL().GetSeriesTable().Rows(0)("Series").ToString)
    End Sub

    <Fact>
    Public Sub SetNextFolioToStoresTheFolioAndReportsIt()
        Dim s As CLS_SerieInfo = Serie(5)
        ' Returns the one row updated. The re-read shows NextFolio is now 42.
        Assert.Equal(1, New CLS_SerieBAL().SetNextFolioTo(s, 42))
        Assert.Equal(42L, New CLS_SerieBAL().GetSeriesBySerie("A").NextFolio)
    End Sub

    <Fact>
    Public Sub FolioRangeRules()
        ' The table is made by hand with citext columns, so PostgreSQL's citext type must be
        ' available in the test database.
        LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery("CREATE TABLE SATfolios (RFC citext, NoAprobacion citext, AnoAprobacion citext, Serie citext, FolioInicial int, FolioFinal int);" &
            "INSERT INTO SATfolios VALUES ('AAA010101AAA', '11', '2024', 'A', 1, 100)", m_Conn)
        Dim bal As New CLS_SerieBAL
        ' An empty string means valid. Folio 100 is still inside the 1 to 100 range, so the upper
        ' bound is inclusive.
        Assert.Equal("", bal.FoliosAreValidForSAT("AAA010101AAA", "11", "2024", "A", 100))
        ' Folio 101 is one past the range's end.
        Assert.Equal("El Folio está fuera del Rango Folios de este RFC que tiene en el SAT.", bal.FoliosAreValidForSAT("AAA010101AAA", "11", "2024", "A", 101))
        ' A known RFC but an approval number not on record.
        Assert.Equal("No se encontró ese Número de Aprobación en los Folios de este RFC que tiene en el SAT.", bal.FoliosAreValidForSAT("AAA010101AAA", "12", "2024", "A", 5))
        ' An RFC with no rows at all gets its own message.
        Assert.Equal("Este RFC no tiene dado de alta ningunos Folios en el SAT.", bal.FoliosAreValidForSAT("BBB010101BBB", "11", "2024", "A", 5))
    End Sub

    <Fact>
    Public Sub NotifyCantidadFoliosWarnsOncePastEightyPercent()
        Dim cfg As New LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects.CLS_EstuderConfigurationInfo With {.SmtpServer = "localhost", .SmtpLogin = "facturas@empresa.example", .AdministratorEmail = "admin@empresa.example"}
        Dim s As New CLS_SerieInfo With {.Serie = "A", .LastFolio = 100}
        Company()
        Dim bal As New CLS_SerieBAL
        ' With LastFolio 100, folio 80 is exactly 80 percent, which does not warn.
        Assert.False(bal.NotifyCantidadFolios(80, s, cfg))
        ' Folio 85 is past 80 percent and sends the warning; 100 minus 85 leaves the 15 folios
        ' named in the mail.
        Assert.True(bal.NotifyCantidadFolios(85, s, cfg))
        ' A later folio does not warn again, which keeps Mails().Single true at 592.
        Assert.False(bal.NotifyCantidadFolios(86, s, cfg))
        Assert.Contains("Unicamente le restan 15 folios", Mails().Single)
    End Sub

    <Fact>
    Public Sub SendFoliosRequestMailsTheRequest()
        LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer.MOD_General.gSystemConfig.TempDirectory = Path.Combine(m_Temp, "tmp-ana") & Path.DirectorySeparatorChar   ' a hyphen in the folder, as the start script's
        Company()
        Dim s As New CLS_SerieInfo With {.Serie = "A", .Rfc = "AAA010101AAA", .ApprovalNumber = 11, .ApprovalYear = 2024, .FirstFolio = 1, .LastFolio = 100}
        ' Returns 1, and the one mail holds the subject, the recipient and an attachment named
        ' after the RFC followed by Request.lf.
        Assert.Equal(1, New CLS_SerieBAL().SendFoliosRequest(s))
        Dim mail As String = Mails().Single
        Assert.Contains("Solicitud de Folios", mail)
        Assert.Contains("solicitudes@folios-cfdi.example", mail)
        Assert.Contains("AAA010101AAARequest.lf", mail)
    End Sub

    <Fact>
    Public Sub CreateResponseSerieFileStopsAtTheRefusedActivationKey()
        Dim s As New CLS_SerieInfo With {.Serie = "A", .Rfc = "AAA010101AAA", .LastFolio = 100}
        ' The call throws before anything is kept: SerialKey stays Nothing and the folder, empty
        ' since the constructor made it, gets no file.
        Assert.ThrowsAny(Of Exception)(Function() CLS_SerieBAL.CreateResponseSerieFile("A.lf", s, FinalPath:=m_Temp))
        Assert.Null(s.SerialKey)
        Assert.Empty(Directory.GetFiles(m_Temp))
    End Sub

    ' ---------- Operations ----------

    <Fact>
    Public Sub OperacionIsSavedFoundGeneratedAndStamped()
        Dim opBook As Integer = OperacionBook()
        ' A series built only in memory. Operations need just its letter and BookId, so no series
        ' row is installed.
        Dim s As New CLS_SerieInfo With {.Serie = "A", .BookId = opBook}
        Dim bal As New CLS_OperacionBAL
        Dim op As New CLS_OperacionInfo With {.FolioSerie = "A", .FolioNumber = "7", .TotalImporte = 116}
        Dim id As Integer = bal.Save(s, op)
        Assert.True(id > 0)
        op.TotalImporte = 232
        ' Saving the same object again updates it and returns the same id, unlike
        ' CLS_ComprobanteBAL.Save, which returns the row count (451).
        Assert.Equal(id, bal.Save(s, op))
        Assert.Equal(232D, bal.GetOperacion(s, id).TotalImporte)
        Assert.Equal(id, bal.GetOperacionPolizaCXCByFolioNumber(s, "7").Id)
        ' This lookup returns the id as a string, not an entity.
        Assert.Equal(id.ToString, bal.GetOperacionByFolioNumber(s, "7"))
        Assert.True(bal.UpdateStatusGenerado(op))
        op.UUID = Uuid1
        ' ActualizarUUID returns the operation's id once the UUID is stored, and 633 then finds
        ' the operation by that UUID.
        Assert.Equal(id, bal.ActualizarUUID(s, op))
        Assert.Equal(id, bal.GetOperacionPolizaCXCByUUID(s, Uuid1).Id)
        Assert.True(bal.GetOperacionByNumeroControl(s, op).IsGenerated)
        ' Saving after stamping still updates the same row rather than inserting a new one.
        Assert.Equal(id, bal.Save(s, op))
    End Sub

    <Fact>
    Public Sub CopyAndCreateOperationFromComprobanteAddsAnUnstampedCopy()
        Dim bookId As Integer = CfdBook(), opBook As Integer = OperacionBook()
        Dim s As CLS_SerieInfo = Serie(opBook)
        Dim bal As New CLS_OperacionBAL
        Dim op As New CLS_OperacionInfo With {.FolioSerie = "A", .FolioNumber = "7", .TotalImporte = 1640}
        Dim opId As Integer = bal.Save(s, op)
        bal.UpdateStatusGenerado(op) : op.UUID = Uuid1 : bal.ActualizarUUID(s, op)
        Dim c As CLS_ComprobanteInfo = Cfdi(7, Uuid1)
        c.OperationBookId = opBook : c.OperationId = opId
        ' Takes the saved CFDI's id, its book and the series letter, and adds a new operation
        ' copied from the stamped one.
        Assert.True(New CLS_ComprobanteBAL().CopyAndCreateOperationFromComprobante(New CLS_ComprobanteBAL().Save(c), bookId, "A"))
        Dim rows = New CLS_BookDataset("eFacturas", "num_doc > 0 ORDER BY num_doc", Nothing, m_Conn).HeaderTable.Rows.Cast(Of DataRow)
        ' The copy gets the next num_doc and keeps the total, but its series, folio and UUID are
        ' empty and IsGenerated is 0. The three empty fields give the four spaces in the second
        ' string, and 0.## prints 1640.00 as 1640.
        Assert.Equal({$"{opId} A 7 {Uuid1} 1 1640", $"{opId + 1}    0 1640"}, rows.Select(Function(r) $"{r("num_doc")} {r("FolioSerie")} {r("FolioNumber")} {r("UUID")} {CInt(r("IsGenerated"))} {CDec(r("Total")):0.##}"))
    End Sub

    <Fact>
    Public Sub ExportToXML2WritesTheStampedReceiptsXml()
        CfdBook()
        Dim bal As New CLS_ComprobanteBAL, rp As New Complementos.CLS_RecepcionPagosBAL
        Dim pago As CLS_ComprobanteInfo = Cfdi(3, Uuid1), sinTimbre As CLS_ComprobanteInfo = Cfdi(4, "")
        pago.CFDXML = File.ReadAllText("data/ioxml/pago33.xml")
        ' Returns the name of the file written, P3.xml for folio 3.
        Assert.Equal("P3.xml", rp.ExportToXML2(bal.Save(pago), m_Temp, pago.InvoiceDate))
        Dim saved As New XmlDocument, sent As New XmlDocument
        saved.Load(Path.Combine(m_Temp, "P3.xml")) : sent.Load("data/ioxml/pago33.xml")
        ' The stored XML, addenda included, is written unchanged.
        Assert.Equal(sent.DocumentElement.OuterXml, saved.DocumentElement.OuterXml)   ' the stored XML, addenda included
        ' A CFDI with an empty UUID gives an empty name and writes no file, as the Assert.Single
        ' on *.xml confirms.
        Assert.Equal("", rp.ExportToXML2(bal.Save(sinTimbre), m_Temp, sinTimbre.InvoiceDate))
        Assert.Single(Directory.GetFiles(m_Temp, "*.xml"))
    End Sub

    ' ---------- QR codes ----------

    Private Function QrText(Png As Byte()) As String
        Using bmp As New Drawing.Bitmap(New MemoryStream(Png))
            ' ZXing's Decode returns Nothing when no symbol is found, so a blank image fails the
            ' test on .Text.
            Return New ZXing.BarcodeReader().Decode(bmp).Text
        End Using
    End Function

    <Fact>
    Public Sub BuildQRCodeEncodesTheSatVerificationText()
        Dim c As CLS_ComprobanteInfo = Cfdi(7, Uuid1)
        Dim bal As New CLS_QRCodeBAL
        Dim img As Byte() = bal.BuildQRCode(c.Total, c.Paridad, "3.3", c.DigitalSeal, c.EmisorRFC, c.ReceptorRfc, c.UUID, 2)
        ' For version 3.3 the text is the SAT verification address with id, re, rr, the total as
        ' tt with six decimals (1640 gives 1640.000000) and fe, the seal's last eight characters.
        Assert.Equal($"https://verificacfdi.facturaelectronica.sat.gob.mx/default.aspx?id={Uuid1}&re=AAA010101AAA&rr=XAXX010101000&tt=1640.000000&fe=KLMNOPQR", QrText(img))
    End Sub

    <Fact>
    Public Sub QRCodeIsReadAndDeleted()
        Install(New CLS_QRCodeBAL().GetBookStructure("Guardata"))
        ' Runs after the book exists, because it alters that book's table before the image bytes
        ' are inserted.
        CLS_QRCodeBAL.AlterTableFieldQRCode()
        Dim bal As New CLS_QRCodeBAL
        Dim img As Byte() = bal.BuildQRCode(1640, 1, "3.2", "", "AAA010101AAA", "XAXX010101000", Uuid1, 2)
        Dim id As Integer = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(CLS_QRCodeBAL.BookName, New List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues) From {
            New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("ComprobanteId", 3), New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("ComprobanteBookId", 9),
            New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Direction", 0), New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("QRCode", img)}, Nothing, m_Conn)
        ' For version 3.2 the text has no address or fe, and its parameters come in the order re,
        ' rr, tt, id.
        Assert.Equal($"?re=AAA010101AAA&rr=XAXX010101000&tt=1640.000000&id={Uuid1}", QrText(bal.GetEntityObject(id).QRCode))
        ' The row stored with Direction 0 is found under eCFDDirection.FacturasEmitidas. Ids 3 and
        ' 9 need no real CFDI or book.
        Assert.Equal(id, bal.GetEntityObject(3, 9, CLS_ComprobanteInfo.eCFDDirection.FacturasEmitidas).Id)
        ' Deletes by the CFDI's id and book id and returns the one row removed; the lookup by row
        ' id then gives Nothing.
        Assert.Equal(1, bal.DeleteQRCode(New CLS_ComprobanteInfo With {.Id = 3, .ComprobanteBookId = 9}))
        Assert.Null(bal.GetEntityObject(id))
    End Sub

    ' ---------- Addenda ----------

    <Fact>
    Public Sub AddendaIsSavedAndFound()
        Dim bal As New CLS_AddendaBAL
        Install(bal.GetBookStructure("Guardata"))
        Dim a As New CLS_AddendaInfo With {.Rfc = "CLI010101AAA", .NombreComercial = "Cliente", .TipoComprobante = "1", .AddendaXmlFile = "addenda.xml", .AddendaType = 1}
        ' The first Save inserts and returns the new id, which is kept on a so the next Save
        ' updates.
        a.Id = bal.Save(a)
        Assert.True(a.Id > 0)
        a.NombreComercial = "Cliente Uno"
        Assert.Equal(a.Id, bal.Save(a))
        ' GetAddenda matches on RFC and receipt type and sees the updated trade name.
        Assert.Equal("Cliente Uno", bal.GetAddenda(New CLS_AddendaInfo With {.Rfc = "CLI010101AAA", .TipoComprobante = "1"}).NombreComercial)
        Assert.Equal(a.Id, bal.FindBy(New CLS_AddendaInfo With {.Rfc = "CLI010101AAA"}).Single.Id)
        ' An RFC with no addenda gives Nothing.
        Assert.Null(bal.GetAddenda(New CLS_AddendaInfo With {.Rfc = "OTR010101AAA", .TipoComprobante = "1"}))
    End Sub

    <Fact>
    Public Sub AddendaNodeIsFoundAndRemoved()
        Dim bal As New CLS_AddendaBAL
        Dim xml As String = File.ReadAllText("data/cfdi4/addenda.xml")
        ' The addenda sample has an Addenda node whose first child is Pedido; the 3.3 sample has
        ' none.
        Assert.True(bal.CFDXMLAlreadyHasAddenda(xml))
        Assert.False(bal.CFDXMLAlreadyHasAddenda(File.ReadAllText("data/cfdi33.xml")))
        Assert.Equal("Pedido", bal.GetAddendaNode(xml).FirstChild.Name)
        Dim c As New CLS_ComprobanteInfo With {.CFDXML = xml}
        ' RemoveAddendaNode rewrites c.CFDXML in place: the Addenda node goes and the rest, such
        ' as Emisor, stays.
        Assert.True(bal.RemoveAddendaNode(c))
        Assert.DoesNotContain("Addenda", c.CFDXML)
        Assert.Contains("Emisor", c.CFDXML)
    End Sub

    <Fact>
    Public Sub AddendaTemplateIsFilledFromTheData()
        Dim data As New DataSet
        Dim h As DataTable = data.Tables.Add("Header")
        h.Columns.Add("NoDeOrden") : h.Columns.Add("Total", GetType(Double)) : h.Columns.Add("ReceptorName") : h.Columns.Add("Paridad", GetType(Double))
        h.Rows.Add("PO-55", 116.5, "Cliente", 1)
        Dim d As DataTable = data.Tables.Add("Details")
        d.Columns.Add("Codigo") : d.Columns.Add("Cantidad") : d.Columns.Add("ExcluirDelCFD", GetType(Integer))
        d.Rows.Add("X1", "2", 0) : d.Rows.Add("X2", "1", 1) : d.Rows.Add("X3", "5", DBNull.Value)
        Dim bal As New CLS_AddendaBAL
        ' Each [Table.Column] is replaced with the value from that table's row, and an optional
        ' (format) applies a .NET number format, so 116.5 with #0.00 becomes 116.50.
        Assert.Equal("Orden PO-55 por 116.50", bal.PaserStringData("Orden [Header.NoDeOrden] por [Header.Total(#0.00)]", data))
        Dim node As XmlNode = bal.GetAddendaNode(File.ReadAllText("data/cfdi4/addenda.xml")).FirstChild
        ' The template line is repeated once per Details row, leaving out rows whose ExcluirDelCFD
        ' is 1. X2 is dropped, while X1 with 0 and X3 with DBNull stay.
        bal.ParseXmlTable(node, data, "Details", "Details")
        bal.PaserXmlChilds(node, data)
        Assert.StartsWith("<Pedido Numero=""PO-55"" Total=""116.50"" Cliente=""Cliente""><Linea ", node.OuterXml)
        ' The lines are sorted before comparing, so only which rows appear is checked, not their
        ' order.
        Assert.Equal({"X1:2", "X3:5"}, node.SelectNodes("Linea").Cast(Of XmlElement).Select(Function(e) e.GetAttribute("Codigo") & ":" & e.GetAttribute("Cantidad")).OrderBy(Function(x) x).ToArray)
    End Sub
End Class
