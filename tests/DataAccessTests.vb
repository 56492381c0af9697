Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

''' <summary>The module's own SQL on the host's data access stand-in.</summary>
Public Class DataAccessTests
    ''' <summary>
    ''' This test class also works on its own new database.
    ''' </summary>
    Private ReadOnly m_Conn As String = TestDb.NewDatabase()

    ''' <summary>
    ''' CreateBook makes the tables for a book structure in this test's database before its DAL or
    ''' BAL is used.
    ''' </summary>
    Private Sub Install(Structure_ As CLS_BookStructure)
        Call New CLS_Book With {.ConnectionString = m_Conn}.CreateBook(Structure_)
    End Sub

    <Fact>
    Public Sub GeneralConfigIsCreatedSavedAndSoftDeleted()
        Dim bal As New CLS_GeneralConfigBAL
        Install(bal.GetBookStructure("Guardata"))
        ' Right after the book is installed, with no row inserted, the read is expected to return
        ' a record with a positive Id and the default TipoFecha.
        Dim cfg As CLS_GeneralConfigInfo = bal.GetGeneralConfig()
        Assert.True(cfg.Id > 0)
        Assert.Equal("Fecha de Facturación", cfg.TipoFecha)

        cfg.TipoFecha = "Fecha de Timbrado"
        cfg.MostrarImpuestos = True
        bal.Save(cfg)
        ' A new BAL reads the record back, so the check covers what reached the database and not
        ' the object that was saved.
        Dim again As CLS_GeneralConfigInfo = New CLS_GeneralConfigBAL().GetGeneralConfig()
        Assert.Equal(cfg.Id, again.Id)
        Assert.Equal("Fecha de Timbrado", again.TipoFecha)
        Assert.True(again.MostrarImpuestos)

        ' Delete reports one affected row, and afterwards the DAL's read returns Nothing.
        Assert.Equal(1, CInt(bal.Delete(cfg.Id)))
        Assert.Null(New CLS_GeneralConfigDAL().GetEntityObjects())
    End Sub

    <Fact>
    Public Sub SeriesKeepTheirFolioRanges()
        Install(New CLS_SerieBAL().GetSeriesBookStructure("Guardata"))
        Dim dao As New CLS_SerieDAO With {.ConnectionString = m_Conn}
        ' "O'B" contains an apostrophe, which checks that both insert and lookup by serie keep a
        ' quote inside the value.
        For Each name As String In {"A", "O'B"}
            Dim serie As New CLS_SerieInfo With {.Serie = name, .Rfc = "AAA010101AAA", .FirstFolio = 1, .Active = True, .TimbraFactura = "Si"}
            serie.Folios.Add(New CLS_FoliosInfo With {.ApprovalNumber = 11, .ApprovalYear = 2024, .FirstFolio = 1, .LastFolio = 100})
            serie.Folios.Add(New CLS_FoliosInfo With {.ApprovalNumber = 12, .ApprovalYear = 2025, .FirstFolio = 101, .LastFolio = 200})
            Assert.True(dao.Insert(serie) > 0)
        Next

        Dim found As CLS_SerieInfo = dao.GetSerieBySerie("O'B")
        Assert.Equal("O'B", found.Serie)
        ' Both folio ranges are read back. ApprovalNumber 11 comes from the first range and
        ' LastFolio 200 from the second.
        Assert.Equal({1L, 101L}, found.Folios.Select(Function(f) f.FirstFolio).OrderBy(Function(f) f).ToArray())
        Assert.Equal(11, found.ApprovalNumber)
        Assert.Equal(200L, found.LastFolio)
        ' An unknown serie returns Nothing rather than an empty object.
        Assert.Null(dao.GetSerieBySerie("ZZ"))
    End Sub

    <Fact>
    Public Sub BooksAreFoundUnderAnyCaseOfTheirName()
        Dim id As Integer = New CLS_Book With {.ConnectionString = m_Conn}.CreateBook(New CLS_GeneralConfigBAL().GetBookStructure("Guardata"))
        ' The header table can be looked up by book id, and by name in lower or upper case; all
        ' three lookups must agree.
        Dim table As String = MOD_Funciones.GetHeaderTableNameConcentrador(id, m_Conn)
        Assert.False(String.IsNullOrEmpty(table))
        Assert.Equal(table, MOD_Funciones.GetHeaderTableNameConcentrador("ggeneralconfig", m_Conn))
        Assert.Equal(id, MOD_Funciones.GetBookIdConcentrador("GGENERALCONFIG", m_Conn))
    End Sub
End Class
