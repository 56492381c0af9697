Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer.Complementos
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.CatalogoSAT
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.Complementos
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.CatalogoSAT
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Complementos
Imports LORVAVEX.PROCNASA.BackgroundTask
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>Foreign trade, third-party accounts, SAT catalogs, groups, product taxes, vouchers and SQL import settings.</summary>
Public Class ForeignTradeAndCatalogTests
    ''' <summary>
    ''' This test class works on its own new database.
    ''' </summary>
    Private ReadOnly m_Conn As String = TestDb.NewDatabase()

    Private Sub Install(Structure_ As CLS_BookStructure)
        Call New CLS_Book With {.ConnectionString = m_Conn}.CreateBook(Structure_)
    End Sub

    ''' <summary>A catalog book of the host (no module class declares it): its header table bears its name.</summary>
    Private Sub Catalog(Name As String, ParamArray Fields() As String)
        ' The fields carry no type, and the header table is named after the catalog, so the
        ' catalog DALs find it by that name.
        Dim t As New CLS_Template With {.Description = Name}
        For Each f In Fields : t.Fields.Add(New CLS_Template_Fields With {.FieldName = f}) : Next
        Install(New CLS_BookStructure("Guardata", New CLS_BookInfo With {.Name = Name, .HeaderTableName = Name}, Name, t))
    End Sub

    <Fact>
    Public Sub ForeignTradeComplementIsSavedReadAndDeleted()
        Dim bal As New CLS_gComercioExteriorBAL With {.ConnectionString = m_Conn}
        ' All three structures the complement saves into are installed before anything is saved.
        Install(bal.GetBookStructure("Guardata")) : Install(bal.GetBookStructure2("Guardata")) : Install(bal.GetBookStructure3("Guardata"))
        Dim ce As New CLS_ComercioExteriorInfo With {.Version = "2.0", .TipoOperacion = "2", .ClaveDePedimento = "A1", .CertificadoOrigen = 0, .Incoterm = "FOB",
            .Subdivision = 0, .TipoCambioUSD = 17.05D, .TotalUSD = 1000D, .OperacionId = 41}
        ce.Emisor.Domicilio.Calle = "AV. REFORMA" : ce.Receptor.NumRegIdTrib = "987654321" : ce.Destinatario.Nombre = "ACME TECHNOLOGY INC"
        ' Save_ComercioExterior stores the complement and fills ce.Id, which the goods below use
        ' as their parent.
        Assert.True(bal.Save_ComercioExterior(ce, 7) > 0)
        ' A second complement with almost no data is expected to throw InvalidOperationException.
        Assert.ThrowsAny(Of InvalidOperationException)(Function() bal.Save_ComercioExterior(New CLS_ComercioExteriorInfo With {.OperacionId = 42}, 7))
        Dim m As New CLS_Mercancia With {.NoIdentificacion = "LAP-01", .FraccionArancelaria = "84713001", .CantidadAduana = 10, .ValorUnitarioAduana = 100, .ValorDolares = 1000, .OperacionId = ce.Id}
        Assert.True(bal.Save_Mercancia(m, ce.Id) > 0)
        Assert.True(bal.Save_DescripcionEspecifica(New CLS_DescripcionEspecifica With {.Marca = "ACME", .Modelo = "X1", .NumeroSerie = "SN-1", .OperacionId = m.Id}, m.Id) > 0)

        ' One read by operation id 41 returns the whole tree: the goods, their specific
        ' descriptions and the issuer's address.
        Dim found As CLS_ComercioExteriorInfo = bal.GetComplementoByOperationId(0, 41).Single()
        Assert.Equal("FOB", found.Incoterm)
        Assert.Equal("LAP-01", found.Mercancias.Single().NoIdentificacion)
        Assert.Equal("ACME", found.Mercancias(0).DescripcionesEspecificas.Single().Marca)
        Assert.Equal("AV. REFORMA", found.Emisor.Domicilio.Calle)
        ' The goods are deleted by the complement id and the complement by the operation id, after
        ' which the lookup returns an empty list.
        bal.DeleteComercioExterior("Mercancia", ce.Id)
        bal.DeleteComercioExterior("ComercioExterior", 41)
        Assert.Empty(bal.GetComplementoByOperationId(0, 41))
    End Sub

    <Fact>
    Public Sub ThirdPartyAccountsAreSavedAndRead()
        ' The BAL is built with an empty string argument.
        Dim bal As New CLS_ACuentaTercerosBAL("")
        Install(bal.GetBookStructure("Guardata"))
        Dim a As New CLS_ACuentaTercerosInfo With {.MaestraId = 7, .RfcACuentaTerceros = "EKU9003173C9", .NombreACuentaTerceros = "ESCUELA KEMPER URGATE", .RegimenFiscalACuentaTerceros = "601", .DomicilioFiscalACuentaTerceros = "26015"}
        ' Saving a new record returns its id. Saving again with that Id set returns the same id,
        ' so the record is updated and not inserted again.
        a.Id = bal.Save(a)
        bal.Save(New CLS_ACuentaTercerosInfo With {.MaestraId = 8, .RfcACuentaTerceros = "XAXX010101000", .NombreACuentaTerceros = "PUBLICO EN GENERAL"})
        a.RegimenFiscalACuentaTerceros = "603"
        Assert.Equal(a.Id, bal.Save(a))

        Assert.Equal(2, bal.GetEntityObjects().Count)
        ' Filtering by MaestraId 7 returns only the updated record, with its new tax regime.
        Assert.Equal("603", bal.GetEntityObjects(7).Single().RegimenFiscalACuentaTerceros)
        Dim row As DataRow = SqlHelper.ExecuteDatatable("SELECT * FROM " & New CLS_MAESTRA().GetHeaderTableName("ACuentaTerceros") & " WHERE NUM_DOC = " & a.Id, m_Conn).Rows(0)
        ' The overload that takes a DataRow maps a raw header row into the entity.
        Assert.Equal("ESCUELA KEMPER URGATE", bal.GetEntityObjects(row).NombreACuentaTerceros)
    End Sub

    <Fact>
    Public Sub SatCatalogsAreUnzippedAndKept()
        Catalog("c_CodigoPostal_ENC", "c_CodigoPostal", "c_Estado", "c_Municipio", "c_Localidad", "EstimuloFranjaFronteriza")
        Catalog("c_Estado_ENC", "c_Estado", "c_Pais", "NombreEstado")
        Catalog("c_Municipio_ENC", "c_Municipio", "c_Estado", "Descripcion")
        Catalog("c_Localidad_ENC", "c_Localidad", "c_Estado", "Descripcion")
        Dim cp As New CLS_CodigoPostalDAL
        ' UnzipCatalogo is expected to extract the CSV files into the "Temp" folder, relative to
        ' the working directory, where Rows reads them.
        Assert.True(cp.UnzipCatalogo())
        ' Rows skips the header line and splits each line on commas, so the fields in these files
        ' must not contain commas.
        Dim Rows = Function(f As String) File.ReadAllLines(Path.Combine("Temp", f)).Skip(1).Select(Function(l) l.Split(","c)).ToList
        For Each r In Rows("c_CodigoPostal.csv")
            ' EstimuloFranjaFronteriza is true only when the fifth column is "1".
            cp.Insert(New CLS_CodigoPostalInfo With {.C_CodigoPostal = r(0), .C_Estado = r(1), .C_Municipio = r(2), .C_Localidad = r(3), .EstimuloFranjaFronteriza = r(4) = "1"})
        Next
        Dim edo As New CLS_EstadoDAL, mun As New CLS_MunicipioDAL, loc As New CLS_LocalidadDAL
        Dim ids As New Dictionary(Of String, Integer)
        ' The ids returned by Insert are kept by state code, because Update and Delete below find
        ' the record by Id.
        For Each r In Rows("c_Estado.csv") : ids(r(0)) = edo.Insert(New CLS_EstadoInfo With {.C_Estado = r(0), .C_Pais = r(1), .NombreEstado = r(2)}) : Next
        For Each r In Rows("c_Municipio.csv") : mun.Insert(New CLS_MunicipioInfo With {.C_Municipio = r(0), .C_Estado = r(1), .Descripcion = r(2)}) : Next
        For Each r In Rows("c_Localidad.csv") : loc.Insert(New CLS_LocalidadInfo With {.C_Localidad = r(0), .C_Estado = r(1), .Descripcion = r(2)}) : Next

        Assert.Equal(4, cp.GetEntityObjects().Count)
        ' FindBy uses the set properties as filters. Exactly one postal code has the border
        ' incentive.
        Assert.Equal("22000", cp.FindBy(New CLS_CodigoPostalInfo With {.EstimuloFranjaFronteriza = True}).Single().C_CodigoPostal)
        Assert.Equal("Tijuana", mun.FindBy(New CLS_MunicipioInfo With {.C_Estado = "BCN"}).Single().Descripcion)
        Assert.Equal("Aguascalientes", loc.GetEntityObjects().Single().Descripcion)
        Dim cdmx As CLS_EstadoInfo = edo.FindBy(New CLS_EstadoInfo With {.C_Estado = "CMX"}).Single()
        Assert.Equal("Ciudad de México", cdmx.NombreEstado)
        cdmx.NombreEstado = "CIUDAD DE MEXICO" : cdmx.Id = ids("CMX")
        ' Update and Delete each report one affected row. After the delete, three states remain.
        Assert.Equal(1, edo.Update(cdmx))
        Assert.Equal("CIUDAD DE MEXICO", edo.FindBy(New CLS_EstadoInfo With {.C_Estado = "CMX"}).Single().NombreEstado)
        Assert.Equal(1, edo.Delete(cdmx.Id))
        Assert.Equal(3, edo.GetEntityObjects().Count)
    End Sub

    <Fact>
    Public Sub GroupsTaxesVouchersAndSqlSettingsAreKept()
        Install(New CLS_GruposComprobantesBAL().GetBookStructure("Guardata")) : Install(New CLS_GruposNombresBAL().GetBookStructure("Guardata"))
        Dim grupos As New CLS_GruposComprobantesDAL
        For Each u In {"U-1", "U-2"}
            ' Two group entries are made for group 3 in the same month and year, with different
            ' master ids and UUIDs.
            Assert.True(grupos.Insert(New CLS_GruposComprobantesInfo With {.gMaestraId = If(u = "U-1", 10, 11), .UUID = u, .GruposNombreId = 3, .Mes = "Marzo", .Año = 2024, .RFC = "PNA010101AB1", .Monto = 1160}) > 0)
        Next
        ' ExistInGroup needs both the UUID and the group id to match.
        Assert.True(grupos.ExistInGroup("U-1", 3))
        Assert.False(grupos.ExistInGroup("U-1", 4))
        Assert.Equal(2, grupos.GetEntityObjectsByMonthYear(2024, "Marzo").Count)
        ' The first entry returned for the month is deleted, which leaves only U-2.
        Assert.Equal(1, CInt(grupos.Delete(grupos.GetEntityObjectsByMonthYear(2024, "Marzo")(0).Id)))
        Assert.Equal("U-2", grupos.GetEntityObjectsByMonthYear(2024, "Marzo").Single().UUID)

        Install(New CLS_gMaestraBAL().GetBookStructure("Guardata")) : Install(New CLS_ImpuestoProducto_BAL().GetBookStructure("Guardata"))
        ' A supplier master row for U-2 in year 2024 is the one GetXMLs is expected to return.
        Functions.InsertinBook("gMaestra", New List(Of CLS_FieldValues) From {New CLS_FieldValues("UUID", "U-2"), New CLS_FieldValues("Anio", 2024), New CLS_FieldValues("Mes", "Marzo"), New CLS_FieldValues("Origen", "Proveedores")})
        Dim impuestos As New CLS_ImpuestoProducto_DAL
        Dim iva As New CLS_ImpuestoProducto_Info With {.IdDetalle = 5, .Tipo = "Traslado", .Impuesto = "002", .TipoFactor = "Tasa", .TasaOCuota = 0.16D, .Base = 1000D, .Importe = 160D}
        ' The tax row is inserted, then updated from 160 to 150.
        iva.Id = impuestos.Insert(iva)
        iva.Importe = 150D
        Assert.Equal(1, impuestos.Update(iva))
        Dim xmls As DataTable = impuestos.GetXMLs(2024, "3", "Proveedores")
        Assert.Equal("U-2", xmls.Rows.Cast(Of DataRow).Single()("UUID"))
        Dim events As New List(Of CLS_BackgroundResponseInfo)
        impuestos.CallBack = New CLS_BackgroundCallBack
        AddHandler impuestos.CallBack.Progress, Sub(e) events.Add(e)
        ' Processing emits a single "ERROR" event. The stored Importe stays at 150, so the failed
        ' processing leaves the existing tax row unchanged.
        impuestos.GuardaImpuestosDeLosProductos(xmls)
        Assert.StartsWith("ProcessData: EjecutaInserciones:", events.Single(Function(e) e.StepCustom = "ERROR").MssgDet)
        Assert.Equal(150.0, CDbl(SqlHelper.ExecuteScalar("SELECT Importe FROM " & New CLS_MAESTRA().GetHeaderTableName("gImpuestoProducto"), m_Conn)))

        Install(New CLS_ValesDeDespensa_BAL().GetBookStructure("Guardata"))
        Dim vales As New CLS_ValesDeDespensa_DAL
        ' The voucher is inserted with its two detail lines. The header and the details are read
        ' back by the returned id, in insertion order.
        Dim id As Integer = vales.Insert(New CLS_ValesDeDespensa_Info With {.version = 1.0, .tipoOperacion = "monedero electrónico", .numeroDeCuenta = "0123456789", .total = 1500, .UUID = "V-1",
            .Detalle = New List(Of CLS_ValesDeDespensaDET_Info) From {New CLS_ValesDeDespensaDET_Info With {.identificador = "T1", .fecha = #3/1/2024#, .rfc = "PEPJ8001019Q8", .curp = "PEPJ800101HDFRRN09", .nombre = "JUAN PEREZ", .importe = 1000},
                                                                     New CLS_ValesDeDespensaDET_Info With {.identificador = "T2", .fecha = #3/1/2024#, .rfc = "LOMA8001019Q8", .curp = "LOMA800101MDFPRR08", .nombre = "ANA LOPEZ", .importe = 500}}})
        Assert.Equal("V-1", vales.GetEntityObject(id).UUID)
        Assert.Equal({1000.0, 500.0}, vales.GetDetalle(id).Select(Function(d) d.importe).ToArray)

        Install(New CLS_Conf_Import_SPBAL().GetBookStructure("Guardata"))
        Dim sp As New CLS_Conf_Import_SPDAL
        ' Insert returns a positive id for the SQL import setting.
        Assert.True(sp.Insert(New CLS_Conf_Import_SPInfo With {.Servidor = "127.0.0.1", .USR = "sa", .DataBase = "ERP", .Origen = "ERP", .Procedimiento = "usp_Facturas", .MultiEmpresa = False}) > 0)
        ' The list read with argument 0 holds the inserted row, while argument 1 returns Nothing.
        Assert.Equal("usp_Facturas", sp.GetEntityObjectList(0).Rows.Cast(Of DataRow).Single()("Procedimiento"))
        Assert.Null(sp.GetEntityObjectList(1))
    End Sub
End Class
