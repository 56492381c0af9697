Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess
Imports Complementos = LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Complementos

''' <summary>The gMaestra jobs on imported CFDI: cancellation on the satellite, policies, the payments report, the in-memory books.</summary>
Public Class MaestraTests
    ''' <summary>
    ''' A fresh database per test, as in the other classes.
    ''' </summary>
    Private ReadOnly m_Conn As String = TestDb.NewDatabase()
    ''' <summary>
    ''' Uuid33 is the UUID of cfdi33.xml, and UuidPago that of pago33.xml.
    ''' </summary>
    Private Const Uuid33 As String = "A1B2C3D4-E5F6-4711-8899-AABBCCDDEEFF", UuidPago As String = "11111111-2222-4333-8444-555555555505"

    Private Shared Function Data(name As String) As String
        Return Path.Combine(Path.GetDirectoryName(New Uri(GetType(MaestraTests).Assembly.CodeBase).LocalPath), "data", name)
    End Function

    ''' <summary>The import books, then the given files imported as the import screen does (copies in a new folder).</summary>
    Private Sub Import(ParamArray Files() As String)
        ' Each call copies into a new folder, so the same file names can be imported in another
        ' test without clashing. The assert fails the setup early if any file is not imported.
        BulkImportTests.InstallImportBooks(m_Conn)
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, "gdt_m_" & Guid.NewGuid.ToString("N"))).FullName
        Dim io As New CLS_IoXMLBAL With {.ListXMLImport = New List(Of String), .ListXMLError = New List(Of String)}
        io.ImportarXMLBULK(New LORVAVEX.PROCNASA.BackgroundTask.CLS_BackgroundCallBack, Files.Select(Function(f) New FileInfo(Data(f)).CopyTo(Path.Combine(dir, Path.GetFileName(f)))).ToList, False)
        Assert.Equal(Files.Length, io.ListXMLImport.Count)
    End Sub

    ''' <summary>
    ''' Reads one column of the rows with a positive num_doc, sorted by num_doc. ToString turns a
    ''' DBNull into "".
    ''' </summary>
    Private Function Rows(Book As String, Column As String) As List(Of String)
        Return New CLS_BookDataset(Book, "num_doc > 0 ORDER BY num_doc", Nothing, m_Conn).HeaderTable.Rows.Cast(Of DataRow).Select(Function(r) r(Column).ToString).ToList
    End Function

    <Fact>
    Public Sub CancelOnSatelliteStoresTheAcuse()
        Import("cfdi33.xml", "ioxml/received33.xml")
        Dim bal As New CLS_gMaestraBAL
        ' Loads the gMaestra row of the issued CFDI by UUID. Its ID is used for the lookups below.
        Dim m As CLS_gMaestraInfo = bal.GetEntityObjectsByUUID(Uuid33)
        m.AcuseCancelado = "<Acuse Fecha=""2019-04-02T09:15:00""/>" : m.FechaCancelacion = #2019-04-02 09:15:00#
        ' CancelOnSatellite writes the acuse and the cancellation date, and the flag is read back
        ' below.
        Assert.True(bal.CancelOnSatellite(m, New CLS_gMaestraInfo.FieldNames))
        ' The acuse can be read both by gMaestra id and by UUID.
        Assert.Equal({m.AcuseCancelado, m.AcuseCancelado}, {bal.GetAcuseCancelado(m.ID), bal.GetAcuseCancelado(Uuid33)})
        Dim again As CLS_gMaestraInfo = bal.GetEntityObjects(m.ID)
        Assert.Equal({"True", "Cancelado", "2019-04-02 09:15"}, {again.Cancelado.ToString, again.Informacion, again.FechaCancelacion.ToString("yyyy-MM-dd HH:mm")})
        Assert.Equal({"1", "0"}, Rows("gMaestra", "Cancelado"))   ' the received CFDI is untouched
        ' A row never cancelled gives "" rather than Nothing.
        Assert.Equal("", bal.GetAcuseCancelado(CInt(Rows("gMaestra", "num_doc")(1))))
    End Sub

    <Fact>
    Public Sub PaymentPolicyIsCancelledAndCfdisUnmarked()
        Import("cfdi33.xml", "ioxml/received33.xml")
        ' The host's accounting policies (ePoliza): policy 7 of two lines, policy 8 of one.
        Dim book As New CLS_Book With {.ConnectionString = m_Conn}
        ' FolioPoliza is numeric, so the folio passed as text to the cancellation must match the
        ' stored number.
        book.CreateBook(New CLS_BookStructure("Host", New LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.CLS_BookInfo With {.Name = "ePoliza"}, "", New CLS_Template With {.Fields = New CLS_Template_Field_Collection From {
            New CLS_Template_Fields With {.FieldName = "FolioPoliza", .FieldType = "NUMERO"}, New CLS_Template_Fields With {.FieldName = "CveCtaContable"}}}))
        For Each folio In {7, 7, 8}
            Functions.InsertinBook("ePoliza", New List(Of CLS_FieldValues) From {New CLS_FieldValues("FolioPoliza", folio)}, Nothing, m_Conn)
        Next
        Dim rp As New LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer.Complementos.CLS_RecepcionPagosBAL With {.ConnectionString = m_Conn}
        ' Rows are sorted by the absolute num_doc so they keep their place after cancellation. The
        ' sign of num_doc shows state: -1 for cancelled lines, 1 for live ones.
        Dim signs = Function() String.Join(" ", New CLS_BookDataset("ePoliza", "1 = 1 ORDER BY abs(num_doc)", Nothing, m_Conn).HeaderTable.Rows.Cast(Of DataRow).Select(Function(r) $"{r("FolioPoliza")}:{Math.Sign(CInt(r("num_doc")))}"))
        For Each attempt In {1, 2}   ' a second cancellation leaves the policy cancelled
            ' Both lines of policy 7 are negated together, and policy 8 is untouched.
            Assert.Equal("7", rp.GenerarPolizaPagoCancela_DorlaTix("7"))
            Assert.Equal("7:-1 7:-1 8:1", signs())
        Next

        Dim bal As New CLS_gMaestraBAL
        Dim ids As List(Of String) = Rows("gMaestra", "num_doc")
        For Each id In ids
            Dim m As CLS_gMaestraInfo = bal.GetEntityObjects(CInt(id))
            ' Marks both rows as having a policy before one is unmarked.
            m.PolizaGenerada = True : m.FechaGeneracionPoliza = #2019-06-01#
            bal.Save(m, "", Nothing)
        Next
        ' Unmarking clears the flag and the generation date of the first row only.
        Assert.True(bal.DesmarcarPoliza(New List(Of String) From {ids(0)}))
        Assert.Equal({"False", "True"}, ids.Select(Function(i) bal.GetEntityObjects(CInt(i)).PolizaGenerada.ToString))
        ' The stored date is reformatted as dd/MM/yyyy so the check does not depend on how the
        ' culture prints dates.
        Assert.Equal({"", "01/06/2019"}, Rows("gMaestra", "FechaGeneracionPoliza").Select(Function(f) If(f = "", "", CDate(f).ToString("dd/MM/yyyy"))))

        ' The payment's policy needs its client in the catalog (the import added XAXX010101000) and the accounting system SINF.
        Dim pago = rp.GetListPagosFromXML(File.ReadAllText(Data("ioxml/pago33.xml"))).Single
        pago.RFC = "BBB020202BBB"
        Assert.Equal("No es posible contabilizar este pago debido a que el cliente [BBB020202BBB] no se encuentra en el catalogo.", Assert.ThrowsAny(Of Exception)(Function() rp.GenerarPolizaPago_DorlaTixEntityObject(pago)).Message)
        pago.RFC = "XAXX010101000"
        Assert.Equal("No fue posible encontrar la configuración del sistema contable SINF.", Assert.ThrowsAny(Of Exception)(Function() rp.GenerarPolizaPago_DorlaTixEntityObject(pago)).Message)
        ' The SINF accounting system is added straight to the host table, which clears the last
        ' error.
        SqlHelper.ExecuteNonQuery("INSERT INTO host_accounting_systems (code) VALUES ('SINF')", m_Conn)
        Assert.Equal("", rp.GenerarPolizaPago_DorlaTixEntityObject(pago))   ' the lines are built; no policy folio comes back
    End Sub

    <Fact>
    Public Sub PaymentsReportListsThePaidDocumentsOfTheMonth()
        Import("cfdi33.xml", "ioxml/pago33.xml")
        Dim bal As New CLS_gMaestraBAL
        ' The report is created and its id returned. GetOrCreate then finds the same report
        ' instead of making a second one.
        Dim id As Integer = bal.CreateReportComprobantes_de_Pago()
        Assert.True(id > 0)
        Assert.Equal(id, bal.GetOrCreateReporteComprobantesConPagoLineal())
        Dim sql As String = New CLS_ReportBAL().GetReport("Guardata_ComprobantesConPagoLineal").SQLStatement
        ' Runs the report's stored SQL with the year and month as parameters.
        Dim run = Function(Anio As Integer, Mes As Integer) New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_BaseDataObject With {.ConnectionString = m_Conn}.ExecuteDatatable(sql, {"@ANIO", "@MES"}, {Anio, Mes})
        ' One row per related document, with the payment amount repeated on each: 580 + 1160 =
        ' 1740. The payment falls in May 2019, and June gives no rows.
        Assert.Equal({$"{UuidPago} 1740.00 {Uuid33} 580.00", $"{UuidPago} 1740.00 11111111-2222-4333-8444-555555555503 1160.00"},
                     run(2019, 5).Rows.Cast(Of DataRow).Select(Function(r) $"{r("UUID")} {r("Monto")} {r("IdDocumento")} {r("ImpPagado")}"))
        Assert.Equal(0, run(2019, 6).Rows.Count)
    End Sub

    <Fact>
    Public Sub BooksAreBuiltInMemoryAndInsertedWithTheirLinks()
        BulkImportTests.InstallImportBooks(m_Conn)
        Dim bal As New CLS_gMaestraBAL, dal As New CLS_gMaestraDAL With {.ConnectionString = m_Conn}
        ' Each entry is "book:kind". Kind 2 of gComprobanteENC builds its detail table under the
        ' name gComprobanteDET.
        dal.BooksList = New List(Of CLS_gMaestraDAL.GuardataBooks)
        For Each b In {"gMaestra:1", "gComprobanteENC:1", "gComprobanteENC:2", "gTraslados:1", "gRetenciones:1", "ComplementosPagosPago:1", "ComplementosPagosDoctoRelacionado:1", "gBitacora:1"}
            Dim name As String = b.Split(":"c)(0), kind As String = b.Split(":"c)(1)
            dal.BooksList.Add(dal.AddDTToProcessG(bal.GetTableSchemaG(name, kind), If(kind = "2", "gComprobanteDET", name)))
        Next
        Dim io As New CLS_IoXMLBAL With {.ConnectionString = m_Conn}
        ' Builds the in-memory rows for one 3.3 file. An empty return means success.
        Dim add = Function(File_ As String, Origen As String, Pagos As List(Of Complementos.CLS_Pago), Comprobante As CLS_gComprobanteInfo)
                      Dim c = cfdv3_3.Comprobante.LoadFromFile(Data(File_))
                      Dim m As New CLS_gMaestraInfo With {.uuid = CLS_IoXMLBAL.CreategComprobanteObject(Data(File_), 0, "3.3").UUID, .Origen = Origen, .Total = c.Total}
                      Return dal.BuildDataBooksG(m, Comprobante, dal.GetImpuestosTrasladados33G(c), dal.GetImpuestosRetenidos33G(c), Pagos, Nothing, File_, Nothing, Nothing)
                  End Function
        Assert.Equal("", add("cfdi33.xml", "Clientes", New List(Of Complementos.CLS_Pago), CLS_IoXMLBAL.CreategComprobanteObject(Data("cfdi33.xml"), 0, "3.3")))
        Assert.Equal("", add("ioxml/pago33.xml", "Clientes", dal.GetPagosG(Data("ioxml/pago33.xml")), CLS_IoXMLBAL.CreategComprobanteObject(Data("ioxml/pago33.xml"), 0, "3.3")))
        ' In-memory counters after two files: two gMaestra rows, two headers, and one payment
        ' (only pago33 has one).
        Assert.Equal({2, 2, 1}, {dal.IdMaestra, dal.IdComprobante, dal.IdPago})

        ' InsertBooksG writes every in-memory book to the database and turns the in-memory links
        ' into real num_doc values.
        Assert.Equal("", dal.InsertBooksG())
        Dim maestra As List(Of String) = Rows("gMaestra", "num_doc"), comprobantes As List(Of String) = Rows("gComprobanteENC", "num_doc")
        Assert.Equal({Uuid33, UuidPago}, Rows("gMaestra", "UUID"))
        ' Each header points to its own gMaestra row, in the same order.
        Assert.Equal(maestra, Rows("gComprobanteENC", "IdgMaestra"))
        ' Only the first header (cfdi33) has transferred taxes, and its single row holds the 240
        ' of IVA.
        Assert.Equal({comprobantes(0)}, Rows("gTraslados", "IdComprobante").Distinct)
        Assert.Equal({"240"}, Rows("gTraslados", "Importe").Select(Function(v) CDec(v).ToString("0.##")))
        Assert.Equal({"100"}, Rows("gRetenciones", "Importe").Select(Function(v) CDec(v).ToString("0.##")))
        ' The payment points to the gMaestra row of pago33, and both related documents point to
        ' that single payment.
        Assert.Equal({maestra(1)}, Rows("ComplementosPagosPago", "OperacionId"))
        Assert.Equal({Rows("ComplementosPagosPago", "num_doc").Single, Rows("ComplementosPagosPago", "num_doc").Single}, Rows("ComplementosPagosDoctoRelacionado", "OperacionId"))
        Assert.Equal(maestra, Rows("gBitacora", "IdgMaestra"))
        ' Three detail rows: the two concepts of cfdi33 plus one of pago33.
        Assert.Equal(3, New CLS_BookDataset("gComprobanteENC", "num_doc > 0", Nothing, m_Conn).DetailTable.Rows.Count)
    End Sub
End Class
