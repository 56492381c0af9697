Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL

''' <summary>Issue 9: the module install (CLS_Guardata) on the host stand-in.</summary>
Public Class InstallTests
    Private ReadOnly m_Conn As String = TestDb.NewDatabase()

    <Fact>
    Public Sub DefaultBooksAreListedOnceTaggedGuardata()
        Dim g As New CLS_Guardata
        Dim books As List(Of CLS_BookStructure) = g.GetDefaultBookStruct()
        Assert.All(books, Sub(b) Assert.Equal("Guardata", b.AssemblyName))
        Assert.Equal(books.Count, books.Select(Function(b) b.BookInfo.Name.ToLower).Distinct.Count)
        Assert.Equal({"Guardata", "", ""}, {g.GetAssemblyName, g.GetAssemblyDescription, g.GetAssemblyUrl})
        Assert.Null(g.GetAssemblyIcon)
    End Sub

    <Fact>
    Public Sub FailureInAMiddleStepRollsEveryStepBack()
        SqlHelper.ExecuteNonQuery("CREATE VIEW dbenc5 AS SELECT 1 AS x", m_Conn)   ' the fifth book's table can't be made
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() Call New CLS_Guardata().ExecuteAssemblyBookStructure())
        Assert.Contains("dbenc5", ex.Message)   ' after four books were made
        Assert.Equal(0, CInt(SqlHelper.ExecuteScalar("SELECT count(*) FROM dbconf_bloq", m_Conn)))
        Assert.Equal(0, CInt(SqlHelper.ExecuteScalar("SELECT count(*) FROM information_schema.tables WHERE table_name LIKE 'dbenc%' AND table_type = 'BASE TABLE'", m_Conn)))
    End Sub
End Class
