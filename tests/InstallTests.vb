Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL

''' <summary>The module install (CLS_Guardata) on the host stand-in.</summary>
Public Class InstallTests
    ''' <summary>
    ''' A new, empty database for each test instance.
    ''' </summary>
    Private ReadOnly m_Conn As String = TestDb.NewDatabase()

    <Fact>
    Public Sub DefaultBooksAreListedOnceTaggedGuardata()
        Dim g As New CLS_Guardata
        Dim books As List(Of CLS_BookStructure) = g.GetDefaultBookStruct()
        ' Every default book is tagged with the module's assembly name.
        Assert.All(books, Sub(b) Assert.Equal("Guardata", b.AssemblyName))
        ' Book names are unique when compared in lower case.
        Assert.Equal(books.Count, books.Select(Function(b) b.BookInfo.Name.ToLower).Distinct.Count)
    End Sub

    <Fact>
    Public Sub InstallsOnAnEmptyDatabaseAndAgainWithoutDuplicates()
        ' Produces one comma-joined string of row counts for the host and module tables, plus
        ' stored functions and procedures. The last value adds up the row counts of every table
        ' named in dbmaestra.tab_enc, counted through query_to_xml and read back with xpath.
        Dim q As String = "SELECT (SELECT count(*) FROM dbconf_bloq) || ',' || (SELECT count(*) FROM dbDBFILE01) || ',' || (SELECT count(*) FROM dbRibbonConfiguration) || ',' || (SELECT count(*) FROM host_permissions) || ',' || " &
            "(SELECT count(*) FROM host_integrador_config) || ',' || (SELECT count(*) FROM host_background_images) || ',' || (SELECT count(*) FROM host_reports) || ',' || (SELECT count(*) FROM host_subsets) || ',' || " &
            "(SELECT count(*) FROM sysobjects WHERE xtype IN ('FN', 'P')) || ',' || (SELECT sum(array_to_string(xpath('/row/c/text()', query_to_xml('SELECT count(*) AS c FROM ' || tab_enc, false, true, '')), '')::int) FROM dbmaestra)"
        ' On success the install returns 1.
        Assert.Equal(1, New CLS_Guardata().ExecuteAssemblyBookStructure())
        Dim first As String = SqlHelper.ExecuteScalar(q, m_Conn).ToString
        ' The first count, registered books, equals the module's default books plus the host
        ' books.
        Assert.Equal(New CLS_Guardata().GetDefaultBookStruct().Count + CLS_HostBooks.GetBookStructures().Count, CInt(first.Split(","c)(0)))
        ' Every counted table got at least one row.
        Assert.All(first.Split(","c), Sub(n) Assert.True(CInt(n) > 0))
        Assert.Equal(1, New CLS_Guardata().ExecuteAssemblyBookStructure())
        ' A second run returns 1 again and leaves every count unchanged, so the install does not
        ' duplicate rows.
        Assert.Equal(first, SqlHelper.ExecuteScalar(q, m_Conn).ToString)
    End Sub

    <Fact>
    Public Sub FailureInAMiddleStepRollsEveryStepBack()
        SqlHelper.ExecuteNonQuery("CREATE VIEW dbenc5 AS SELECT 1 AS x", m_Conn)   ' the fifth book's table can't be made
        Assert.ThrowsAny(Of Exception)(Sub() Call New CLS_Guardata().ExecuteAssemblyBookStructure())   ' after four books were made
        ' After the failure no book registration is left.
        Assert.Equal(0, CInt(SqlHelper.ExecuteScalar("SELECT count(*) FROM dbconf_bloq", m_Conn)))
        ' No dbenc base table remains, so tables already made for the first four books were rolled
        ' back. The blocking view dbenc5 is excluded because it is not a base table.
        Assert.Equal(0, CInt(SqlHelper.ExecuteScalar("SELECT count(*) FROM information_schema.tables WHERE table_name LIKE 'dbenc%' AND table_type = 'BASE TABLE'", m_Conn)))
    End Sub

    <Fact>
    Public Sub FuncionesRules()
        ' ParseRfcString drops spaces and hyphens: " AB-12 34 " becomes "AB1234". Nothing gives
        ' Nothing.
        Assert.Equal("AB1234", ParseRfcString(" AB-12 34 "))
        Assert.Null(ParseRfcString(Nothing))
        Dim id As Integer = CreateBook("gPrueba", "Prueba", True, False, 100, m_Conn)
        Assert.True(id > 0)
        ' Creating a book whose name already exists throws.
        Assert.Throws(Of Exception)(Sub() CreateBook("gPrueba", "Prueba", True, False, 100, m_Conn))
        Dim templateId As Integer = New CLS_Book With {.ConnectionString = m_Conn}.GetBook(id).TemplateId
        ' Adding a field that is not yet in the template returns a positive value.
        Assert.True(CheckFieldinTemplate(1, EntityObjects.FieldType.Texto, "Campo", templateId, "", 50) > 0)
        Assert.Equal(0, CheckFieldinTemplate(1, EntityObjects.FieldType.Texto, "Campo", templateId, "", 50))   ' already in the template
        ' Builds the book's tables so the new field appears as a column, which is compared in
        ' lower case below.
        Call New CLS_Book With {.ConnectionString = m_Conn}.CreateNormalBookTables(New CLS_Book With {.ConnectionString = m_Conn}.GetBook(id))
        Assert.Contains("campo", GetHeaderTableSchema("gPrueba").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName.ToLower))
        ' An unknown book gives Nothing rather than an exception.
        Assert.Null(GetHeaderTableSchema("gNoExiste"))
        ' An empty field list still inserts a record and returns its document number, which the
        ' lock below uses.
        Dim numDoc As Integer = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook("gPrueba", New List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues), Nothing, m_Conn)
        Using tr As New CLS_SqlCommandWithTransaction(m_Conn)
            ' The lock updates exactly one row inside the open transaction, which is then
            ' committed.
            Assert.Equal(1, LockBookByUpdate("gPrueba", numDoc, tr))
            tr.CommitTransaction()
        End Using
        AlterColumnVarchar("", "campo", 100)   ' nothing to alter
        ' Project 0 maps to this test's own connection string.
        Assert.Equal(m_Conn, GetProjectConnectionString(0))
        Assert.Null(GetProjectConnectionString(5))   ' refused by the licence service
    End Sub
End Class
