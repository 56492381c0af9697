Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>gMaestra records imported from another company's database (the Oracle source, served by PostgreSQL here).</summary>
Public Class OracleSourceTests
    <Fact>
    Public Sub ImportsTheCompanysRecordsOnce()
        ' The source database gets a pkg.comprobantes function that returns two fixed rows
        ' whatever its arguments are. The import later reads from that function through the schema
        ' and function names it is given.
        Dim source As String = TestDb.NewDatabase()
        ' The mapped connection string is parsed so that its host, port, database, user and
        ' password can be passed to the import as separate arguments.
        Dim b As New Npgsql.NpgsqlConnectionStringBuilder(PgDb.MapConnectionString(source))
        SqlHelper.ExecuteNonQuery("CREATE SCHEMA pkg; CREATE FUNCTION pkg.comprobantes(fhaini int, fhafin int, tipo text) RETURNS TABLE(uuid text, rfcemisor text, rfcreceptor text, total numeric) " &
            "LANGUAGE sql AS $$ VALUES ('OR-1', 'AAA010101AAA', 'XAXX010101000', 116.0), ('OR-2', 'BBB010101BBB', 'XAXX010101000', 50.0) $$", source)
        Dim conn As String = TestDb.NewDatabase()
        Call New CLS_Book With {.ConnectionString = conn}.CreateBook(New CLS_gMaestraBAL().GetBookStructure("Guardata"))
        Dim bal As New CLS_gMaestraBAL
        ' Wrapping the import in a lambda lets it run twice with the same arguments, so the second
        ' run can be checked against the first.
        Dim Import = Function() bal.ImportarFenreVikGuardata(20240101, 20240131, b.Host, "TCP", CStr(b.Port), "", b.Database, b.Username, b.Password, "Clientes",
                                                              "pkg", "comprobantes", "", 0, "", 0, "", "", "AAA010101AAA")
        ' The function returns two rows and only one is imported: OR-1, whose issuer equals the
        ' RFC passed as the last argument. The second run imports nothing, because OR-1 is already
        ' in the book.
        Assert.Equal("Importados: 1 de 2", Import())
        Assert.Equal("Importados: 0 de 2", Import())
        ' The physical header table name is looked up rather than written out. The num_doc > 0
        ' filter keeps only rows with a positive key.
        Dim table As String = New CLS_MAESTRA With {.ConnectionString = conn}.GetHeaderTableName("gMaestra")
        Assert.Equal("OR-1", SqlHelper.ExecuteScalar($"SELECT uuid FROM {table} WHERE num_doc > 0", conn).ToString)
    End Sub
End Class
