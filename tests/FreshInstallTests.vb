Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

''' <summary>Jobs on a database made by the module install (CLS_Guardata), with no book made by hand.</summary>
Public Class FreshInstallTests
    Implements IClassFixture(Of InstalledDatabase)
    ''' <summary>
    ''' Connection string of the fixture's database. xUnit builds the fixture once for the class, so
    ''' rows written by one test are still there for the others.
    ''' </summary>
    Private ReadOnly m_Conn As String

    Public Sub New(Db As InstalledDatabase)
        m_Conn = Db.Conn
    End Sub

    <Fact>
    Public Sub SeriesAssignedToAUserAreListedForHim()
        Dim users As New CLS_UserSerieDAO With {.ConnectionString = m_Conn}
        ' Insert returns the new row's id. The expected text is built from that id, so the check
        ' does not depend on which identity value the database hands out.
        Dim id As Integer = users.Insert(New CLS_UserSerieInfo With {.Usuario = "ana", .Serie = "A"})
        ' GetUserSerie takes a raw SQL condition on the AsignadoAUsuario column, not just a user
        ' name.
        Assert.Equal({$"{id} ana A"}, users.GetUserSerie("AsignadoAUsuario = 'ana'").Select(Function(u) $"{u.Id} {u.Usuario} {u.Serie}"))
        Dim series As New CLS_SerieDAO With {.ConnectionString = m_Conn}
        For Each s In {"A", "B"}
            ' Both series share one RFC and book, and only "A" is assigned to the user. The join
            ' below must therefore drop "B".
            series.Insert(New CLS_SerieInfo With {.Serie = s, .Rfc = "AAA010101AAA", .FirstFolio = 1, .NextFolio = 1, .Active = True, .TimbraFactura = "Si", .BookId = 1})
        Next
        ' The filter refers to the alias "us", so it relies on the query joining the user-series
        ' table under that alias. The expected result is only "A".
        Assert.Equal({"A"}, series.GetSeriesComprobantesTables("us.AsignadoAUsuario = 'ana'").Rows.Cast(Of DataRow).Select(Function(r) r("Series").ToString))
    End Sub

    <Fact>
    Public Sub AddendaRfcFieldGetsTheClientsHelp()
        Dim bal As New CLS_AddendaBAL
        ' Must run before the lookup below, because it is what attaches the help to the addenda
        ' book's RFC field.
        bal.VerifyClientHelpInFieldAddenda()
        Dim templateId As Integer = New CLS_Book().GetBook(CLS_AddendaBAL.BookName).TemplateId
        ' The RFC field in section E of the addenda template must carry the same help id that
        ' GetOrCreateRFCHelp returns. Equality shows the call found the existing help rather than
        ' creating another.
        Assert.Equal(Client.GetOrCreateRFCHelp(), CLS_Template_Fields.FindBy(New CLS_Template_Fields With {.FieldName = "RFC", .SectionType = "E"c, .TemplateId = templateId}).Single.HelpId)
    End Sub

    <Fact>
    Public Sub DatabasesOfTheServerAreListed()
        ' The fixture's own database name, read from its connection string, must appear in the
        ' "name" column that GetDatabases returns.
        Assert.Contains(New SqlClient.SqlConnectionStringBuilder(m_Conn).InitialCatalog, New CLS_InterfazSql_BAL().GetDatabases().Rows.Cast(Of DataRow).Select(Function(r) r("name").ToString))
    End Sub
End Class

''' <summary>One database made by the module install, shared by the tests of a class.</summary>
Public Class InstalledDatabase
    ''' <summary>
    ''' Field initializers run before the constructor body, so the database exists before the
    ''' install below runs against it.
    ''' </summary>
    Public ReadOnly Conn As String = TestDb.NewDatabase()

    Public Sub New()
        ' The install runs once per test class. Its return value is ignored here; InstallTests
        ' checks it.
        Call New CLS_Guardata().ExecuteAssemblyBookStructure()
    End Sub
End Class
