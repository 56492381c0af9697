Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer.Importacion
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Importacion
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>Importers and outside-source interfaces.</summary>
Public Class ImportersTests
    ''' <summary>
    ''' Two databases per test instance. m_Ext holds the outside source tables, and m_Conn holds the
    ''' module's books.
    ''' </summary>
    Private ReadOnly m_Ext As String = TestDb.NewDatabase()
    Private ReadOnly m_Conn As String = TestDb.NewDatabase()

    Private Shared Function Data(name As String) As String
        ' Finds a file under "data" next to the test assembly. CodeBase is a URI, so LocalPath
        ' turns it into a file system path.
        Return Path.Combine(Path.GetDirectoryName(New Uri(GetType(ImportersTests).Assembly.CodeBase).LocalPath), "data", name)
    End Function

    Private Sub Install(ParamArray Books() As CLS_BookStructure)
        ' Creates each book on m_Conn in the order given, so a book that another depends on should
        ' be passed first.
        For Each b In Books : Call New CLS_Book With {.ConnectionString = m_Conn}.CreateBook(b) : Next
    End Sub

    <Fact>
    Public Sub FieldEquivalences()
        Dim bal As New CLS_FieldsImport_BAL(m_Conn)
        Install(bal.GetBookStructure("Guardata"), New CLS_gMaestraBAL().GetBookStructure("Guardata"), New CLS_BitacoraBAL().GetBookStructure("Guardata"))
        ' ImportarCSV runs twice. The list below still holds exactly two entries, so the second
        ' run adds no duplicates.
        bal.ImportarCSV() : bal.ImportarCSV()
        Dim lst = bal.GetFieldsByProduct("Guardata")
        ' Expected: gMaestra with 20 field rows and gBitacora with 10, each pointing at the header
        ' table name that CLS_MAESTRA gives for its book.
        Assert.Equal({"gMaestra:20:" & New CLS_MAESTRA().GetHeaderTableName("gMaestra"), "gBitacora:10:" & New CLS_MAESTRA().GetHeaderTableName("gBitacora")},
                     lst.Select(Function(i) $"{i.BookOrigen}:{i.Detalle.Count}:{i.BookDestinoInterno}"))
        Dim one As CLS_FieldsImport_Info = bal.GetEntityObject(lst(1).ID)
        ' The fourth field row of the gBitacora entry maps IdgMaestra onto itself as a NUMERO
        ' field.
        Assert.Equal("IdgMaestra>IdgMaestra NUMERO", $"{one.Detalle(3).CampoOrigen}>{one.Detalle(3).CampoDestino} {one.Detalle(3).TipoCampo}")
        one.Producto = "Otro" : one.Detalle.RemoveAt(0)
        ' Saving an entry that already has an id returns 1. After the change, product "Otro" owns
        ' it with 10 − 1 = 9 field rows.
        Assert.Equal(1, bal.Save(one))
        Assert.Equal(9, bal.GetFieldsByProduct("Otro").Single.Detalle.Count)
        ' Details are deleted before the header: 9 detail rows, then the single header row.
        ' GetEntityObject then finds nothing for that id.
        Assert.Equal({9, 1}, {bal.DeleteDetailTable(one.ID), bal.DeleteHeaderTable(one.ID)})
        Assert.Null(bal.GetEntityObject(one.ID))
        ' A new entry gets an id above the deleted one's, so ids are not reused.
        Assert.True(bal.Save(New CLS_FieldsImport_Info With {.Producto = "Otro", .BookOrigen = "x", .BookDestino = "y"}) > lst(1).ID)
    End Sub

    <Fact>
    Public Sub BulkImportV2()
        ' These books are created before the import so that it has company, configuration,
        ' grouping, master, log and field-map tables to work with.
        Install(New CLS_CompaniaBAL().GetCompanyInfoBookStructure("Guardata"), New CLS_GeneralConfigBAL().GetBookStructure("Guardata"), New CLS_AgrupacionesBAL().GetBookStructure("Guardata"),
                New CLS_gMaestraBAL().GetBookStructure("Guardata"), New CLS_BitacoraBAL().GetBookStructure("Guardata"), New CLS_FieldsImport_BAL().GetBookStructure("Guardata"))
        ' Inserts one company row with only its rfc field set and no header data.
        Functions.InsertinBook(CLS_CompaniaBAL.BookName, New List(Of CLS_FieldValues) From {New CLS_FieldValues("rfc", "AAA010101AAA")}, Nothing, m_Conn)
        Call New CLS_AgrupacionesBAL With {.ConnectionString = m_Conn}.FillDefaulDataBase()
        ' Default groupings and field equivalences are loaded before StartImport.
        Call New CLS_FieldsImport_BAL(m_Conn).ImportarCSV()
        Dim imp As New CLS_ImportarCFDIv2(m_Conn) With {.ActiveResume = True}
        ' Three XML files resolved through Data: one at the top of "data" and two under "ioxml".
        Dim result As String = imp.StartImport(False, {"cfdi33.xml", "ioxml/received33.xml", "ioxml/issued33b.xml"}.Select(AddressOf Data).ToList)
        ' The loader read the files (its progress title stands); the batch stopped at ImportBulk's SqlConnection.Open, so nothing was merged.
        Assert.Equal("Leyendo archivos...", imp.Message.Title)
        ' Both the master table and the import summary are still empty.
        Assert.Equal(0, imp.dtMaestra.Rows.Count)
        Assert.Equal(0, imp.GetResumenImport().Rows.Count)
    End Sub

    ''' <summary>A row of a view with the common columns plus Extra (space separated).</summary>
    Private Shared Function ViewRow(Extra As String, ParamArray Values() As Object) As DataRow
        ' Every column is typed Object, so strings and DBNull go in exactly as given with no
        ' conversion.
        Dim dt As New DataTable
        ' The 22 common columns plus the names in Extra, split on single spaces. Values must
        ' follow this order and count.
        For Each c In ("VERSION TIPO_COMPROBANTE FACTURA SERIE UUID ORIGEN FECHA_TIMBRADO NOMBRE_EMISOR NOMBRE_RECEPTOR RFC_EMISOR RFC_RECEPTOR FECHA_FACTURACION " &
                       "FORMA_PAGO METODO_PAGO MONEDA TIPO_CAMBIO SUBTOTAL IVA TOTAL CANCELADO CLAVE_NOMINA TIPO_NOMINA " & Extra).Split(" "c)
            dt.Columns.Add(c, GetType(Object))
        Next
        ' Rows.Add returns the new row, still attached to its table, so the importer can read the
        ' columns by name.
        Return dt.Rows.Add(Values)
    End Function

    <Fact>
    Public Sub RowsOfAView()
        Dim bal As New CLS_ImportTHRowFromViewBAL
        ' The issued view names its extra columns PERIODICIDAD_NOMINA and XML_CADENA. The received
        ' view below uses PERIODICIDAD_PAGO and XML_VALUE instead.
        Dim issued = bal.ImportRowFromView(ViewRow("PERIODICIDAD_NOMINA XML_CADENA", "3.3", "I", "101", "A", "A1B2C3D4-E5F6-4711-8899-AABBCCDDEEFF", "Clientes", "2019-03-15 10:31:02", "Comercializadora Ejemplo SA de CV",
            "Publico en General", "AAA010101AAA", "XAXX010101000", "2019-03-15 10:30:00", "01", "PUE", "MXN", "1", "1500", "240", "1740", "0", DBNull.Value, DBNull.Value, DBNull.Value, "<cfdi/>"), CLS_ImportTHFromView_Info.Vistas.Emitidos)
        Dim received = bal.ImportRowFromView(ViewRow("PERIODICIDAD_PAGO XML_VALUE", "4.0", "I", "7", "B", "11111111-2222-4333-8444-555555555501", "Proveedores", "2024-04-02 09:01:00", "Emisor BBB020202BBB",
            "Comercializadora Ejemplo SA de CV", "BBB020202BBB", "AAA010101AAA", "2024-04-02 09:00:00", "03", "PUE", "USD", "17.5", "1000", "160", "1160", "1", DBNull.Value, DBNull.Value, "04", "<cfdi/>"), CLS_ImportTHFromView_Info.Vistas.Recibidos)
        ' Folio comes from FACTURA, and CANCELADO "0" and "1" become False and True. The 17.5
        ' exchange rate is printed in invariant culture, so the expected text does not depend on
        ' the machine's decimal separator.
        Assert.Equal({"3.3 101 Clientes 1740 False <cfdi/> 2019", "4.0 7 Proveedores 17.5 True 04 BBB020202BBB"},
                     {$"{issued(0).Version} {issued(0).Folio} {issued(0).Origen} {issued(0).Total} {issued(0).Cancelado} {issued(0).XML} {issued(0).FechaFacturacion.Year}",
                      $"{received(0).Version} {received(0).Folio} {received(0).Origen} {received(0).TipoDeCambio.ToString(Globalization.CultureInfo.InvariantCulture)} {received(0).Cancelado} {received(0).PeriodicidadPago} {received(0).RFCEmisor}"})
        ' A row with null dates, empty names and a SUBTOTAL of "abc".
        Dim bad As DataRow = ViewRow("PERIODICIDAD_PAGO XML_VALUE", "4.0", "I", "8", "B", "U", "Proveedores", DBNull.Value, "", "", "", "", DBNull.Value, "", "", "MXN", "1", "abc", "0", "0", "0", "", "", "", "")
        ' ImportRowFromView returns Nothing for that row instead of throwing.
        Assert.Null(bal.ImportRowFromView(bad, CLS_ImportTHFromView_Info.Vistas.Recibidos))
        Dim nomina As DataRow = ViewRow("PERIODICIDAD_NOMINA XML_CADENA", "3.3", "N", "9", "N", "22222222-3333-4444-8555-666666666601", "Recibos de Nómina", "2019-03-15 10:31:02", "Comercializadora Ejemplo SA de CV",
            "Empleado Uno", "AAA010101AAA", "PEPJ800101AB1", "2019-03-15 10:30:00", "99", "PUE", "MXN", "1", "4500", "0", "4500", "0", "001", "O", "04", "<nomina/>")
        ' For the payroll view, PeriodicidadPago comes from PERIODICIDAD_NOMINA ("04") and XML
        ' comes from XML_CADENA.
        Assert.Equal("04 <nomina/>", String.Join(" ", bal.ImportRowFromView(nomina, CLS_ImportTHFromView_Info.Vistas.Recibos).Select(Function(r) $"{r.PeriodicidadPago} {r.XML}")))
    End Sub

    <Fact>
    Public Sub ImportFromVirtualBook()
        Dim obs As New CLS_Template
        ' A bare template with just UUID and Observaciones1, used below to create the
        ' gMaestraObservaciones book.
        For Each c In {"UUID", "Observaciones1"} : obs.Fields.Add(New CLS_Template_Fields With {.FieldName = c}) : Next
        Install(New CLS_gConf_ImportVirtualBAL().GetBookStructure("Guardata"), New CLS_gMaestraBAL().GetBookStructure("Guardata"), New CLS_GeneralConfigBAL().GetBookStructure("Guardata"),
                New CLS_AgrupacionesBAL().GetBookStructure("Guardata"), New CLS_BookStructure("Guardata", New LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.CLS_BookInfo With {.Name = "gMaestraObservaciones"}, "", obs))
        ' The host's registration of virtual book 900: its source, read as server.database.dbo.table (here: this PostgreSQL database, schema public).
        Dim db As New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_BaseDataObject With {.ConnectionString = m_Conn}
        ' The source table's column names are lower case; the mappings below refer to them that
        ' way.
        db.ExecuteNonQuery("CREATE TABLE ventas (folio_uuid text, importe float, tipo text, origen text, fecha timestamp)")
        db.ExecuteNonQuery("INSERT INTO dbCONF_TRANSFVIRTUAL (ucve_bloq, proveedorbd, uservidor, udatabase, utableschema, utable) VALUES (900, 0, @s, 'public', 'dbo', 'ventas')", {"@s"}, {New SqlConnectionStringBuilder(m_Conn).InitialCatalog})
        For Each v In {({"V-1", 1160.0, "I", "CLIENTE"}), ({"V-2", 580.0, "E", "PROVEEDOR"})}
            ' Two sale rows, both dated 2024-01-10, bound to the parameters in order.
            db.ExecuteNonQuery("INSERT INTO ventas VALUES (@u, @i, @t, @o, '2024-01-10')", {"@u", "@i", "@t", "@o"}, v)
        Next
        ' The destination is recorded by both name and book id, so gMaestra's id is looked up
        ' first.
        Dim bal As New CLS_gConf_ImportVirtualBAL, gMaestraId As Integer = New CLS_Book With {.ConnectionString = m_Conn}.GetId("gMaestra")
        ' Two mappings: folio_uuid into UUID and importe into Total. Book 900 matches the
        ' registration inserted above.
        Dim info As New CLS_gConf_ImportVirtualInfo With {.Destination_Book = "gMaestra", .Book_ID_Destino = gMaestraId, .Origin_Book = "Ventas", .Book_ID_Origin = 900, .Procedure_Name = "ImportaVentas",
            .Detalle = New List(Of CLS_gConf_ImportVirtualDETInfo) From {New CLS_gConf_ImportVirtualDETInfo With {.Destination_Field = "UUID", .Origin_Field = "folio_uuid"},
                                                                          New CLS_gConf_ImportVirtualDETInfo With {.Destination_Field = "Total", .Origin_Field = "importe"}}}
        ' Saving without an id inserts the configuration and returns its new id.
        Dim id As Integer = bal.Save(info)
        ' The object and the detail table both hold 2 mappings. The table's second row is the
        ' importe mapping, as is the lookup by destination field "Total", so rows keep their
        ' insertion order.
        Assert.Equal("ImportaVentas 2 2 importe importe", $"{bal.GetEntityObject(id).Procedure_Name} {bal.GetEntityObject(id).Detalle.Count} {bal.GetEntityObjectDETTable(id).Rows.Count} " &
                     $"{bal.GetEntityObjectDET(bal.GetEntityObjectDETTable(id).Rows(1)).Origin_Field} {bal.GetEntityObjectDET(id, "Total").Origin_Field}")
        ' ValidarNombreExistente returns False for a name already in use and True for a free one.
        Assert.Equal({False, True}, {bal.ValidarNombreExistente("ImportaVentas"), bal.ValidarNombreExistente("Otro")})
        ' Reads the source through registration 900 and renames columns to their destination
        ' names, so folio_uuid "V-1" and importe 1160 come back as UUID and Total.
        Assert.Equal({"V-1:1160", "V-2:580"}, bal.GetBookOrigenDB(900, id).Rows.Cast(Of DataRow).Select(Function(r) $"{r("UUID")}:{r("Total")}"))
        For Each p In {"Origen:origen", "TipoComprobante:tipo", "FechaFacturacion:fecha"}
            ' Each pair is split on ":" into destination field and source field.
            info.Detalle.Add(New CLS_gConf_ImportVirtualDETInfo With {.Destination_Field = p.Split(":"c)(0), .Origin_Field = p.Split(":"c)(1)})
        Next
        info.Id = id
        ' Saving again with Id set updates the same configuration, which now has 5 mappings, and
        ' returns its id.
        Assert.Equal(id, bal.Save(info))
        ' Deletes the first mapping by its IdDet and affects one row, leaving 5 − 1 = 4.
        Assert.Equal(1, bal.DeleteDET(id, CInt(bal.GetEntityObjectDETTable(id).Rows(0)("IdDet"))))
        Assert.Equal(4, bal.GetEntityObject(id).Detalle.Count)
        Assert.Equal(1, bal.Delete(id))
        ' After Delete the procedure name counts as free again.
        Assert.True(bal.ValidarNombreExistente("ImportaVentas"))
    End Sub

    <Fact>
    Public Sub ExternalSqlTable()
        Dim ext As New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_BaseDataObject With {.ConnectionString = m_Ext}
        ' The external table lives in m_Ext, apart from the module database. estatus starts as
        ' NULL in every row.
        ext.ExecuteNonQuery("CREATE TABLE cfdi_externos (fecha timestamp, rfc text, origen text, tipocomprobante text, serie text, folio text, uuid text, xml text, estatus text)")
        For i = 1 To 3
            ' Three rows dated the 10th of January, February and March, with folios "1" to "3" and
            ' uuids U-1 to U-3.
            ext.ExecuteNonQuery("INSERT INTO cfdi_externos VALUES (@f, 'AAA010101AAA', 'CLIENTE', 'I', 'A', @n, @u, '<cfdi/>', NULL)", {"@f", "@n", "@u"}, {New Date(2024, i, 10, 8, 0, 0), CStr(i), "U-" & i})
        Next
        Dim cs As New SqlConnectionStringBuilder(m_Ext), key As String = "GuardataDefaultImport", file As String = Path.GetTempFileName
        ' GetTempFileName creates an empty file. Deleting it leaves a free path, so the first
        ' LoadOrSaveFromFile below finds no file and writes the given configuration.
        IO.File.Delete(file)
        Dim binding = CLS_InterfazSql_BAL.GetXmlBindingFields()
        ' Binding column names are lowered to match the table's lower-case columns.
        binding.Field.ForEach(Sub(f) f.BindingFieldName = f.BindingFieldName.ToLowerInvariant)
        ' Maps Observaciones3 to estatus, the column the status updates and DeleteProcessed use
        ' below.
        binding.Field.Add(New CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "Observaciones3", .BindingFieldName = "estatus"})
        ' ConfigId and ConfigKey tie this binding to the server entry with Id 1 and the same key.
        binding.ConfigId = 1 : binding.ConfigKey = key
        Dim cfg As CLS_ExternalTable_Info = New CLS_ExternalTable_Info With {.BindingFields = New List(Of CLS_ExternalTable_InfoBindingFields) From {binding},
            .ServerConfig = New List(Of CLS_ExternalTable_InfoServerConfig) From {New CLS_ExternalTable_InfoServerConfig With {.Id = 1, .Key = key, .Server = cs.DataSource,
                .UserName = cs.UserID, .Password = cs.Password, .DataBaseName = cs.InitialCatalog, .TableName = "cfdi_externos"}}}.LoadOrSaveFromFile(file)
        ' A new, empty object loads the configuration back from the file just written.
        cfg = New CLS_ExternalTable_Info().LoadOrSaveFromFile(file)
        Assert.Equal({True, True}, {CLS_InterfazSql_BAL.ConfigExists(file, 1, key), CLS_InterfazSql_BAL.FindFirstConfigIdByKey(file, key) = 1})
        Dim bal As New CLS_InterfazSql_BAL With {.ConnectionString = m_Ext}
        ' The configuration found by id and key matches the table's columns.
        Assert.True(bal.LayoutCheckConfig(cfg, 1, key))
        Assert.True(bal.CheckColumns("cfdi_externos", binding))
        ' The filter covers 1 February to 31 December 2024, which matches only the February and
        ' March rows.
        Dim filter As String = CLS_InterfazSql_BAL.GetFilterByDateRange("fecha", New Date(2024, 2, 1), New Date(2024, 12, 31))
        ' Passing 1 as the last argument returns a single row, while the count gives both matches.
        ' Without that argument the result has 9 columns, one per binding field, including
        ' estatus.
        Assert.Equal({1, 2, 9}, {bal.GetComprobantes("cfdi_externos", binding, filter, 1).Rows.Count, bal.GetTotalRegisters("cfdi_externos", filter), bal.GetComprobantes("cfdi_externos", binding, filter).Columns.Count})
        ' Ordered by fecha, a start of 1 skips the earliest row (U-1). The bound of 5 reaches past
        ' the three rows, leaving U-2 and U-3.
        Assert.Equal({"U-2", "U-3"}, bal.GetCFDIByRange("cfdi_externos", 1, 5, "", "fecha").Rows.Cast(Of DataRow).Select(Function(r) r("uuid").ToString))
        ' The first call marks U-1 and changes one row. A second status for the same uuid changes
        ' none.
        Assert.Equal({1, 0}, {bal.UpdateExternalImportationStatus("cfdi_externos", binding, "U-1", "PROCESADO"), bal.UpdateExternalImportationStatus("cfdi_externos", binding, "U-1", "OTRO")})
        ' DeleteProcessed removes the one row that has a status, so 3 − 1 = 2 rows remain.
        Assert.Equal({1, 2}, {bal.DeleteProcessed("cfdi_externos", "estatus"), bal.GetTotalRegisters("cfdi_externos", "")})
        Assert.Contains("cfdi_externos", bal.GetTablesName().Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString))
        ' Columns are listed in table order, so fecha, the first one defined, comes first.
        Assert.Equal("fecha", bal.GetColumnsNameByExternalTable("cfdi_externos").Rows(0)("ColumnName"))
        ' Points Folio at a column the table lacks, to make both checks below fail.
        cfg.BindingFields(0).Field.Find(Function(f) f.FieldName = "Folio").BindingFieldName = "numfolio"
        ' CheckColumns names itself and the missing columns in its message.
        Assert.Equal("CheckColumns: La tabla cfdi_externos no contiene las siguientes columnas: numfolio.", Assert.ThrowsAny(Of Exception)(Function() bal.CheckColumns("cfdi_externos", cfg.BindingFields(0))).Message)
        ' LayoutCheckConfig adds the config id and puts the table name in angle brackets.
        Assert.Equal("LayoutCheckConfig(1): La tabla <cfdi_externos> no contiene las siguientes columnas: numfolio.", Assert.ThrowsAny(Of Exception)(Function() bal.LayoutCheckConfig(cfg, 1, key)).Message)
        IO.File.Delete(file)
    End Sub
End Class
