Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer

''' <summary>The field rules of the TXT layout that option GAV reads.</summary>
Public Class ImportTxtFileTests
    ''' <summary>
    ''' A folder unique to this test instance, named with a GUID in "N" form (no hyphens), so tests
    ''' never read each other's layout files.
    ''' </summary>
    Private ReadOnly m_Dir As String = Path.Combine(Path.GetTempPath, "gdt_txt_" & Guid.NewGuid.ToString("N"))

    ''' <summary>
    ''' Builds one pipe-separated layout line. The leading empty string makes the line start with
    ''' "|", so Version is the second field. The line has 26 fields in all.
    ''' </summary>
    Public Shared Function Line(Version As String, Uuid As String, RfcEmisor As String, RfcReceptor As String, Optional Fecha As String = "2024-01-15 10:00:00", Optional Tipo As String = "I", Optional Cancelado As String = "0") As String
        ' Field 8 is Fecha, read back as FechaTimbrado. Subtotal is "1,000.00" with a thousands
        ' comma, which the importer must read as 1000.
        Return String.Join("|", {"", Version, Tipo, "100", "A", Uuid, "Clientes", Fecha, "Emisor SA", "Receptor SA", RfcEmisor, RfcReceptor,
                                 "2024-01-15 09:00:00", "01", "PUE", "MXN", "1", "1,000.00", "160.00", "1160.00", Cancelado, "", "", "", "", ""})
    End Function

    Private Function Import(ParamArray Lines() As String) As List(Of LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.CLS_gMaestraInfo)
        ' The global CONFIG is set before every import, so each test starts from the same
        ' configuration.
        CONFIG = New CLS_Config99("LORVAVEX")
        Directory.CreateDirectory(m_Dir)
        Dim file As String = Path.Combine(m_Dir, "layout.txt")
        IO.File.WriteAllLines(file, Lines)
        ' The two extra paths under the test folder are handed to the importer as its processed
        ' and error destinations.
        Return New CLS_ImportTxtFileBAL().ImportTxtFile(file, Path.Combine(m_Dir, "ok"), Path.Combine(m_Dir, "err"))
    End Function

    <Fact>
    Public Sub ReadsKnownVersionsAndSkipsOthers()
        ' Only the "3.3" line comes back; the "2.0" line is dropped without an error.
        Dim rows = Import(Line("3.3", "U-1", "AAA010101AAA", "XAXX010101000"), Line("2.0", "U-2", "AAA010101AAA", "XAXX010101000"))
        Assert.Equal("U-1", rows.Single.uuid)
        Assert.Equal(1000D, rows.Single.Subtotal)
        Assert.Equal(New Date(2024, 1, 15, 10, 0, 0), rows.Single.FechaTimbrado)
        ' After a successful import the layout file is no longer at its original path.
        Assert.False(File.Exists(Path.Combine(m_Dir, "layout.txt")))
    End Sub

    <Fact>
    Public Sub RejectsShortLinesAndBadDates()
        ' A line with only four fields fails the format check before any field is read.
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() Import("|3.3|I|100|"))
        Assert.Equal("El layout no cuenta con el formato adecuado.", ex.Message)
        ' A date in day/month/year form fails the date conversion, even though every other field
        ' is valid.
        ex = Assert.ThrowsAny(Of Exception)(Function() Import(Line("3.3", "U-3", "AAA010101AAA", "XAXX010101000", "15/01/2024")))
        Assert.Equal("Ha ocurrido un error al transformar la fecha", ex.Message)
        ' On failure the layout file stays where it was written.
        Assert.True(File.Exists(Path.Combine(m_Dir, "layout.txt")))
    End Sub
End Class
