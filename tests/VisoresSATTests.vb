Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

''' <summary>SAT viewers, saved reports, dashboards and SQL helper functions on the stand-in.</summary>
Public Class VisoresSATTests
    ''' <summary>
    ''' Each test instance works in its own new database.
    ''' </summary>
    Private ReadOnly m_Conn As String = TestDb.NewDatabase()

    ''' <summary>
    ''' Creates the given book in this test's database.
    ''' </summary>
    Private Sub Install(Structure_ As CLS_BookStructure)
        Call New CLS_Book With {.ConnectionString = m_Conn}.CreateBook(Structure_)
    End Sub

    Private Shared Function Visor(Direccion As String, Tipo As String, Ejercicio As Integer, Optional Periodo As String = "Enero", Optional Total As Double = 0) As CLS_VisoresSATInfo
        Return New CLS_VisoresSATInfo With {.FacturaDireccion = Direccion, .CFDITipo = Tipo, .Regimen = "Todos", .MetodoDePago = "PUE", .ConLeyendaFiscalPODEBI = "No", .Ejercicio = Ejercicio, .Periodo = Periodo, .Total = Total}
    End Function

    <Fact>
    Public Sub VisoresSATAreSavedFoundDeletedAndDestroyed()
        Dim bal As New CLS_VisoresSATBAL
        Install(bal.GetBookStructure("Guardata"))
        Dim fields = bal.GetTemplateFieldCollection().Cast(Of CLS_Template_Fields).ToList
        ' No two template fields map to the same base field.
        Assert.Equal(fields.Count, fields.Select(Function(f) f.BaseField).Distinct.Count)
        Dim v As CLS_VisoresSATInfo = Visor("Emitidas", "Ingreso", 2023)
        v.Vigentes = 3 : v.Total = 1500.5
        ' The two viewers have different directions, so a search by Emitidas can match only the
        ' first.
        Dim id As Integer = bal.Save(v), id2 As Integer = bal.Save(Visor("Recibidas", "Egreso", 2024))
        ' Only FacturaDireccion is set on the search object, so only that field narrows the match.
        Dim found As CLS_VisoresSATInfo = bal.FindBy(New CLS_VisoresSATInfo With {.FacturaDireccion = "Emitidas"}).Single
        Assert.Equal({id, 3}, {found.Id, found.Vigentes.Value})
        Assert.Equal(1500.5, found.Total)
        Assert.Equal(2, bal.GetEntityObjects.Count)

        Assert.Equal(1, bal.Delete(id))
        ' After Delete, only the second viewer is listed.
        Assert.Equal(id2, bal.GetEntityObjects.Single.Id)
        ' DeleteByYear keeps the row but negates its year, 2024 becoming -2024, so
        ' GetEntityObjects still lists it.
        Assert.Equal(1, bal.DeleteByYear(2024))
        Assert.Equal(-2024, bal.GetEntityObjects.Single.Ejercicio)
        ' Destroy is given the negated id and affects one row, so the row removed by Delete is
        ' addressed by -id.
        Assert.Equal(1, bal.Destroy(-id))
        ' DestroyByYear likewise takes the negated year that DeleteByYear left behind.
        Assert.Equal(1, bal.DestroyByYear(-2024))
        bal.Save(Visor("Emitidas", "Pago", 2025))
        ' DestroyAll also removes a row that was never deleted first.
        bal.DestroyAll()
        Assert.Empty(bal.GetEntityObjects)
    End Sub
    <Fact>
    Public Sub VisoresSATSettingsAndEjerciciosAreKept()
        Dim bal As New CLS_VisoresSATBAL
        ' The ANIOS table is built by hand; the year 2024 row gets a negative NUM_DOC.
        LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery("CREATE TABLE ANIOS (NUM_DOC int, NUMEROANIO int); INSERT INTO ANIOS VALUES (1, 2021), (2, 2022), (3, 2023), (-4, 2024)", m_Conn)
        ' GetEjercicios(2022, 2024) returns only 2022 and 2023. 2021 falls below the range, and
        ' 2024 is excluded by its negative NUM_DOC.
        Assert.Equal({2022, 2023}, bal.GetEjercicios(2022, 2024).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("EJERCICIO"))).ToArray)

        ' The six settings get six different ids.
        Dim ids As Integer() = {bal.CreateVarEnvLastUpdate, bal.CreateVarEnvLimitDecimals, bal.CreateVarEnvStyleOfRound, bal.CreateVarEnvTyperRFCRegimenesGeneration, bal.CreateVarEnvYearInitGeneration, bal.CreateVarEnvModuleGeneration}
        Assert.Equal(6, ids.Distinct.Count)
        ' The setter returns the id of the setting it updated.
        Assert.Equal(ids(0), bal.SetVarEnvLastUpdate(#2024-05-31#))
        Assert.Equal(#2024-05-31#, bal.GetVarEnvLastUpdate)
        bal.SetVarEnvLimitDecimals(4) : bal.SetVarEnvStyleOfRound(CLS_VisoresSATInfo.RoundSATEnum.Up)
        bal.SetVarEnvTypeClientRegimenesGeneration(CLS_VisoresSATInfo.TypeClientRegimenGenerationEnum.Book)
        bal.SetVarEnvYearInitGeneration(2022) : bal.SetVarEnvModuleGeneration("Guardata")
        ' Enum settings read back as their names, such as Up and Book.
        Assert.Equal({"4", "Up", "Book", "2022", "Guardata"}, {CStr(bal.GetVarEnvLimitDecimals), bal.GetVarEnvStyleOfRound, bal.GetVarEnvTypeClientRegimenesGeneration, CStr(bal.GetVarEnvYearInitGeneration), bal.GetVarEnvModuleGeneration})
        ' Calling the Create methods again returns the ids they returned the first time.
        Assert.Equal(ids, {bal.CreateVarEnvLastUpdate, bal.CreateVarEnvLimitDecimals, bal.CreateVarEnvStyleOfRound, bal.CreateVarEnvTyperRFCRegimenesGeneration, bal.CreateVarEnvYearInitGeneration, bal.CreateVarEnvModuleGeneration})
    End Sub

    <Fact>
    Public Sub VisoresSATDataIsFoundAndSavedOnce()
        Dim bal As New CLS_VisoresSATDataBAL
        Install(bal.GetBookStructure("Guardata"))
        Dim key As New CLS_VisoresSATDataInfo With {.FacturaDireccion = "Emitidas", .CFDITipo = "Ingreso", .Regimen = "Todos", .MetodoDePago = "PUE", .ConLeyendaFiscalPODEBI = "No", .Ejercicio = 2024, .VisorTipo = "RSC"}
        ' The first object is the key to look up and the second holds the values to write.
        Dim id As Integer = bal.FindAndSave(key, New CLS_VisoresSATDataInfo With {.FechaDeCorte = #2024-06-30#})
        ' A second call with the same key updates the row found, returns the same id, and stores
        ' the later cut date.
        Assert.Equal(id, bal.FindAndSave(key, New CLS_VisoresSATDataInfo With {.FechaDeCorte = #2024-07-31#}))
        Dim row As CLS_VisoresSATDataInfo = bal.GetEntityObjects.Single
        Assert.Equal(#2024-07-31#, row.FechaDeCorte.Value)
        Dim id2 As Integer = bal.Save(New CLS_VisoresSATDataInfo With {.FacturaDireccion = "Recibidas", .CFDITipo = "Egreso", .Regimen = "Todos", .MetodoDePago = "PPD", .ConLeyendaFiscalPODEBI = "No", .Ejercicio = 2023, .VisorTipo = "RSC"})
        Assert.Equal(2, bal.GetEntityObjects.Count)
        ' Delete of the first row leaves only the second listed.
        Assert.Equal(1, bal.Delete(id))
        ' DeleteByYear negates the remaining row's year, 2023 becoming -2023.
        Assert.Equal(1, bal.DeleteByYear(2023))
        Assert.Equal(-2023, bal.GetEntityObjects.Single.Ejercicio)
        ' DeleteAll affects that one row, and afterwards GetEntityObjects lists nothing.
        Assert.Equal(1, bal.DeleteAll)
        Assert.Empty(bal.GetEntityObjects)
        ' The row is still addressable by its negated id after DeleteAll.
        Assert.Equal(1, bal.Destroy(-id2))
    End Sub

    <Fact>
    Public Sub VisorPortalSATIsSavedFoundAndSoftDeleted()
        Dim bal As New CLS_VisorPortalSATBAL
        Install(bal.GetBookStructure("Guardata"))
        Dim id As Integer = bal.Save(New CLS_VisorPortalSATInfo With {.Ejercicio = 2024, .Periodo = "Marzo", .Vigentes = 10, .Cancelados = 1, .Total = 11, .Subtotal = 1000, .Total_Monetario = 1160, .Traslado_IVA = 160})
        Dim info As CLS_VisorPortalSATInfo = bal.GetEntityObject(id)
        Assert.Equal({"Marzo", "10", "160"}, {info.Periodo, CStr(info.Vigentes), CStr(info.Traslado_IVA)})
        info.Vigentes = 12
        ' Saving an object that already carries its id updates that row and returns the same id.
        Assert.Equal(id, bal.Save(info))
        Assert.Equal(12, bal.FindBy(info).Single.Vigentes)
        ' Delete here returns a Boolean rather than a row count.
        Assert.True(bal.Delete(id))
        Assert.Empty(bal.FindBy(info))
        Dim varId As Integer = bal.CreateVarEnvLastUpdate
        Assert.Equal(varId, bal.SetVarEnvLastUpdate(#2024-04-01#))
        Assert.Equal(#2024-04-01#, bal.GetVarEnvLastUpdate)
    End Sub

    ''' <summary>Runs a saved report the way the viewers' data layer does, with NAME=value parameters.</summary>
    Private Shared Function Run(Report As String, ParamArray Params() As String) As DataTable
        ' Each parameter is split on "=", taking the first two parts as name and value, so a value
        ' containing "=" is cut short. A repeated name makes ToDictionary throw.
        Dim host As New CLS_ReportBAL
        Return host.GetReportTableFromStoredProcedure(host.GetReport(Report), New Hashtable(Params.ToDictionary(Function(p) p.Split("="c)(0), Function(p) p.Split("="c)(1))))
    End Function

    ''' <summary>
    ''' Same row formatting as in the receipt report tests: "/" between columns and "0.##" for
    ''' doubles.
    ''' </summary>
    Private Shared Function Rows(t As DataTable, ParamArray Cols() As String) As String()
        Return t.Rows.Cast(Of DataRow).Select(Function(r) String.Join("/", Cols.Select(Function(c) If(TypeOf r(c) Is Double, CDbl(r(c)).ToString("0.##"), r(c).ToString)))).ToArray
    End Function

    <Fact>
    Public Sub SavedReportsAreRegisteredOnceAndRun()
        Dim rpt As New CLS_ReportsBAL, host As New CLS_ReportBAL
        Dim names As String() = {CLS_ReportsBAL.ReportDashboardVisorSATMaster, CLS_ReportsBAL.ReportDashboardVisorSAT, CLS_ReportsBAL.ReportDashboardVisorVersus, CLS_ReportsBAL.ReportDashboardPortalSAT,
            CLS_ReportsBAL.ReportDashboardVisorDetail, CLS_ReportsBAL.ReportDashboardVisorGeneralVersus, CLS_ReportsBAL.ReportDashboardVisorGeneralSATLastUpdate, CLS_ReportsBAL.ReportDashboardVisoresSATMaster,
            CLS_ReportsBAL.ReportDashboardVisoresSATVersus, CLS_ReportsBAL.ReportDashboardVisoresSATDetail, CLS_ReportsBAL.ReportDashboardVisoresSATMonitor, CLS_ReportsBAL.ReportDashboardVisoresSATLastUpdate,
            CLS_ReportsBAL.ReportDashboardVisoresSATRegimenesAplicables, CLS_ReportsBAL.ReportDashboardVisoresSATCGenerateRFCRegimenes}
        Dim visores As New CLS_VisoresSATBAL, data As New CLS_VisoresSATDataBAL, maestra As New CLS_gMaestraBAL
        ' The books these reports read from are created before anything runs.
        For Each s In {maestra.GetBookStructure("Guardata"), visores.GetBookStructure("Guardata"), data.GetBookStructure("Guardata"), New CLS_VisorPortalSATBAL().GetBookStructure("Guardata")}
            Install(s)
        Next
        ' The gMaestra SQL functions are created before the report groups are registered.
        maestra.VerifyDefaultFunctions()
        rpt.GetOrCreateGroupReportsDashboardVisorSAT() : rpt.CreateGroupReportsDashboardVisoresSAT()
        Dim ids As Integer() = names.Select(Function(n) host.GetId(n)).ToArray
        ' Every report name resolves to a non-zero id once the groups are registered.
        Assert.DoesNotContain(0, ids)
        rpt.GetOrCreateGroupReportsDashboardVisorSAT() : rpt.CreateGroupReportsDashboardVisoresSAT()
        ' Registering the groups a second time leaves every report id unchanged.
        Assert.Equal(ids, names.Select(Function(n) host.GetId(n)).ToArray)
        Dim master As CLS_ReportInfo = host.GetReport(CLS_ReportsBAL.ReportDashboardVisorSATMaster)
        Assert.Equal({"usp_RPT_RPT_VISOR_SAT_COMMON", "(v1.0.0) Reporte para el dashboard de VisorVersus (SAT vs Auditanet / Guardata) & VisorSAT"}, {master.StoredProcedure, master.Description})
        ' Registration leaves the VISORESSAT_RFC_REGIMEN table in place and empty.
        Assert.Equal(0, CInt(LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar("SELECT COUNT(*) FROM VISORESSAT_RFC_REGIMEN", m_Conn)))

        ' The module's CFDI of April and May (one cancelled, one 3.3) and the SAT viewers of the same months.
        For Each c In {"E1|Clientes|2024-04-03|1160|0|4.0", "E2|Clientes|2024-04-20|580|1|4.0", "E3|Clientes|2024-05-10|2320|0|3.3", "R1|Proveedores|2024-04-11|928|0|4.0", "R2|Proveedores|2024-05-15|1740|0|4.0"}.Select(Function(x) x.Split("|"c))
            ' Subtotal and VAT are derived from the total. For 1160: 1160 / 1.16 = 1000 and 1000 ×
            ' 0.16 = 160.
            Functions.InsertinBook("gMaestra", New List(Of CLS_FieldValues) From {New CLS_FieldValues("UUID", c(0)), New CLS_FieldValues("Origen", c(1)), New CLS_FieldValues("TipoComprobante", "ingreso"),
                New CLS_FieldValues("FechaFacturacion", CDate(c(2))), New CLS_FieldValues("Subtotal", CDbl(c(3)) / 1.16), New CLS_FieldValues("Iva", CDbl(c(3)) / 1.16 * 0.16), New CLS_FieldValues("Total", CDbl(c(3))), New CLS_FieldValues("Cancelado", CInt(c(4))), New CLS_FieldValues("Version", c(5))})
        Next
        ' SAT totals by month. Emitidas April is 1160, matching the module. Emitidas May is 2400
        ' against the module's 2320. The 2025 viewer lies outside every later year range.
        For Each v In {Visor("Emitidas", "Ingreso", 2024, "Abril", 1160), Visor("Emitidas", "Ingreso", 2024, "Mayo", 2400), Visor("Recibidas", "Ingreso", 2024, "Abril", 928), Visor("Recibidas", "Ingreso", 2024, "Mayo", 1740), Visor("Emitidas", "Ingreso", 2025, "Enero", 1)}
            visores.Save(v)
        Next
        ' Two regimens for Emitidas and one for Recibidas feed GetRegimenesAplicables below.
        For Each r In {"Emitidas|Todos", "Emitidas|General de Ley Personas Morales", "Recibidas|Todos"}.Select(Function(x) x.Split("|"c))
            data.Save(New CLS_VisoresSATDataInfo With {.FacturaDireccion = r(0), .CFDITipo = "Ingreso", .Regimen = r(1), .MetodoDePago = "PUE", .ConLeyendaFiscalPODEBI = "No", .Ejercicio = 2024, .VisorTipo = "REGGENERAL"})
        Next
        Dim Period As String() = {"ORIGEN=Clientes", "TIPO_CFDI=Ingreso", "REGIMEN=Todos", "FECHA_INICIO=2024-04-01", "FECHA_FINAL=2024-05-31", "MODULO=Guardata"}
        ' Detailed mode lists each Clientes CFDI in the period. E2 is cancelled, so it shows 0
        ' current and 0 total.
        Assert.Equal({"E1/1/1160", "E2/0/0", "E3/1/2320"}, Rows(Run(CLS_ReportsBAL.ReportDashboardVisoresSATMaster, Period.Concat({"ES_RESUMIDO=0"}).ToArray), "UUID", "VIGENTES", "TOTAL"))
        ' Summary mode gives one row per month. April counts E1 as current and E2 as cancelled,
        ' with only E1's 1160 in the total; May holds E3's 2320.
        Assert.Equal({"4/1/1/1160", "5/1/0/2320"}, Rows(Run(CLS_ReportsBAL.ReportDashboardVisoresSATMaster, Period.Concat({"ES_RESUMIDO=1"}).ToArray), "MES", "VIGENTES", "CANCELADAS", "TOTAL"))
        ' This regimen value keeps only the version 3.3 CFDI, so only E3 in May remains.
        Period(2) = "REGIMEN=Sin regimen CFDI v 3.3"
        Assert.Equal({"5/2320"}, Rows(Run(CLS_ReportsBAL.ReportDashboardVisoresSATMaster, Period.Concat({"ES_RESUMIDO=1"}).ToArray), "MES", "TOTAL"))
        ' The detail report for Recibidas in Mayo returns only R2.
        Assert.Equal({"R2/1740"}, Rows(Run(CLS_ReportsBAL.ReportDashboardVisoresSATDetail, "FACTURA_DIRECCION=Recibidas", "TIPO_CFDI=Ingreso", "REGIMEN=Todos", "ANIO=2024", "MES=Mayo", "MODULO=Guardata"), "UUID", "TOTAL"))
        ' The versus sets the module's total beside the SAT's for each month; the monitor tells which viewers match.
        Assert.Equal({"Abril/1160/1160/0", "Mayo/2400/2320/80"}, Rows(visores.GetSimpleDatatableVersusVisoresSAT(2024, 2024, CLS_VisoresSATInfo.OrigenSATEnum.Clientes, CLS_VisoresSATInfo.CFDITipoEnum.Ingreso), "PERIODO", "TOTAL", "MODULO_TOTAL", "DIFERENCIA_TOTAL"))
        ' The Proveedores versus also yields one entry per month, Abril and Mayo.
        Assert.Equal({"Abril", "Mayo"}, visores.GetEntityObjectsVersusVisoresSAT(2024, 2024, CLS_VisoresSATInfo.OrigenSATEnum.Proveedores, CLS_VisoresSATInfo.CFDITipoEnum.Ingreso).Select(Function(v) v.Periodo))
        ' Emitidas: SAT 1160 + 2400 = 3560 against module 1160 + 2320 = 3480, so Descuadrado.
        ' Recibidas: 928 + 1740 = 2668 on both sides, so Cuadrado. The 2025 viewer falls outside
        ' 2022–2024.
        Assert.Equal({"Emitidas/3560/3480/Descuadrado", "Recibidas/2668/2668/Cuadrado"}, Rows(visores.GetSimpleDatatableMonitorOfVisoresSAT(2022, 2024), "FACTURA_DIRECCION", "SAT_TOTAL", "MODULO_TOTAL", "ESTATUS"))
        ' This report takes the module as the number 2 rather than a name. April shows one current
        ' CFDI, because E2 is cancelled, and a monetary total of 1160.
        Assert.Equal({"4/1/1160", "5/1/2320"}, Rows(Run(CLS_ReportsBAL.ReportDashboardVisorSAT, "TIPO=Ingreso", "ORIGEN=Clientes", "FHA_INIT=2024-04-01", "FHA_END=2024-05-31", "MODULO=2"), "MES", "VIGENTES", "TOTAL_MONETARIO"))
        Assert.Equal({"Emitidas/Ingreso/General de Ley Personas Morales/1", "Emitidas/Ingreso/Todos/2", "Recibidas/Ingreso/Todos/1"}, Rows(data.GetRegimenesAplicables(), "FACTURA_DIRECCION", "CFDI_TIPO", "REGIMEN", "REGIMEN_INDEX"))
    End Sub

    <Fact>
    Public Sub HelpersThePromptsNameAreRegisteredOnce()
        Dim rpt As New CLS_ReportsBAL, help As New CLS_HELP
        Dim names As String() = {"AYUDA-gOrigenFiltradoSinNomina", "AYUDA-gTipoComprobanteFiltradoIEP", "AYUDA-gTipoComprobanteFiltradoIE", "AYUDA-AniosFiltradoVisorER_IE", "AYUDA-AniosFiltradoVisorER_P"}
        rpt.CreateGroupHelpers()
        Dim ids As Integer() = names.Select(Function(n) help.GetHelpId(n)).ToArray
        Assert.DoesNotContain(0, ids)
        ' A second registration reuses the existing helpers, so their ids stay the same.
        rpt.CreateGroupHelpers()
        Assert.Equal(ids, names.Select(Function(n) help.GetHelpId(n)).ToArray)
        ' Exactly five help entries exist after both registrations.
        Assert.Equal(5, help.FindBy(New CLS_TabEstInfo).Count)
        Dim f As CLS_TemplateFilters = CLS_TemplateFilters.FindBy(New CLS_TemplateFilters With {.FilterDescription = "FiltroAAnioEntreVisorER_IE"}).Single
        ' The year filter runs from 2022 through the current year, as SQL computes it.
        Assert.Equal("NumeroAnio >= 2022 AND NumeroAnio <= YEAR(GETDATE())", f.FilterSelection)
        ' The helper is linked to that filter by FilterId.
        Assert.Equal(f.FilterId, help.FindBy(New CLS_TabEstInfo With {.Description = "AYUDA-AniosFiltradoVisorER_IE"}).Single.FilterId)
        Assert.Equal("Nombre = 'Clientes' OR Nombre = 'Proveedores'", CLS_TemplateFilters.FindBy(New CLS_TemplateFilters With {.FilterDescription = "FiltroAOrigenSN"}).Single.FilterSelection)
    End Sub

    <Fact>
    Public Sub DashboardButtonsAreKeptOnce()
        Dim dash As New CLS_DashboardsBAL
        Dim dir As String = Environment.CurrentDirectory
        ' The button icons are resolved against the current directory, so a new temporary folder
        ' is used. The Finally block restores the original directory.
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "gdt_icons_" & Guid.NewGuid.ToString("N"))).FullName
        Try
            dash.CreateGroupProcessesDashboardsVisoresSAT()
            Dim buttons As List(Of CLS_ButtonInfo) = New CLS_Button().FindBy(New CLS_ButtonInfo With {.ProgramSectionName = "Dashboard"})
            dash.CreateGroupProcessesDashboardsVisoresSAT()
            ' Creating the dashboard group again keeps the same buttons with the same ids.
            Assert.Equal(buttons.Select(Function(b) b.Id), New CLS_Button().FindBy(New CLS_ButtonInfo With {.ProgramSectionName = "Dashboard"}).Select(Function(b) b.Id))
            Dim openVisor As CLS_ButtonInfo = buttons.Single(Function(b) b.Code = "OPENVISORRSC")
            Assert.Equal(Path.Combine("AuditaNet", "AuditaNetWinForms.dll"), openVisor.ExeFullPath)
            Assert.StartsWith("&USR &PASS AN_OPEN_ELEMENT", openVisor.ExeParameters)
            ' The icon file named by the button exists after creation.
            Assert.True(File.Exists(openVisor.IconPath))
        Finally
            ' Restores the directory even when an assertion fails, so later tests resolve paths as
            ' before.
            Environment.CurrentDirectory = dir
        End Try
    End Sub

    <Fact>
    Public Sub SqlFunctionsDecideCreateOrAlterAndRunTheirScript()
        Dim fixes As New CLS_FixesBAL
        For Each job As Func(Of Integer) In New Func(Of Integer)() {AddressOf fixes.CreateSQLFunctionDateFromParts, AddressOf fixes.CreateSQLFunctionEOMonth, AddressOf fixes.CreateSQLFunctionRoundSAT}
            ' The first call creates each function and the second alters it; both paths must leave
            ' a working function.
            job.Invoke() : job.Invoke()   ' CREATE, then ALTER
        Next
        ' The query runs on CONFIG.SystemConnectionString, which TestDb pointed at this test's
        ' database.
        Dim q = Function(sql As String) LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar(sql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
        ' FN_DATEFROMPARTS builds year 2024, month 2, day 10, and FN_EOMONTH moves it to the
        ' month's last day, the 29th, since 2024 is a leap year.
        Assert.Equal(New Date(2024, 2, 29), CDate(q("SELECT dbo.FN_EOMONTH(dbo.FN_DATEFROMPARTS(2024, 2, 10))")))
        ' At two decimals, Up takes 1.231 to 1.24 and Down takes 1.239 to 1.23.
        Assert.Equal({1.24D, 1.23D}, {CDec(q("SELECT dbo.FN_ROUND_SAT(1.231, 2, 'Up')")), CDec(q("SELECT dbo.FN_ROUND_SAT(1.239, 2, 'Down')"))})
    End Sub
End Class
