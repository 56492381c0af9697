Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.Classes
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>The host console's start of the module, option GAV, and its error paths.</summary>
Public Class ConsoleStartTests
    ''' <summary>
    ''' Each test instance gets its own new database from TestDb, so the books and rows that Prepare
    ''' creates are not shared with other tests.
    ''' </summary>
    Private ReadOnly m_Conn As String = TestDb.NewDatabase()
    ''' <summary>
    ''' A unique folder under the system temp path serves as the execution directory passed to
    ''' ExecuteOption. The assertions expect the "GuardataTMP" log folder and the "Importacion de
    ''' xml" error folder beneath it.
    ''' </summary>
    Private ReadOnly m_Exec As String = Path.Combine(Path.GetTempPath, "gdt_gav_" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' The branch's import folder lies inside the execution directory. Prepare creates it and
    ''' stores it as the branch's ImportFilePath, so the GAV option reads its .txt files from here.
    ''' </summary>
    Private ReadOnly m_Dir As String = Path.Combine(m_Exec, "sucursal")
    ''' <summary>
    ''' Record id returned when Prepare inserts the branch row. It becomes the last word of the GAV
    ''' command line.
    ''' </summary>
    Private m_Branch As Integer

    ''' <summary>
    ''' Prepare must run before any call to Run. The login check and the branch lookup read the
    ''' user, the company info and the branch that are seeded here, after every book they need has
    ''' been created.
    ''' </summary>
    Private Sub Prepare()
        Dim book As New CLS_Book With {.ConnectionString = m_Conn}
        Dim maestra As New CLS_gMaestraBAL
        ' Every structure in this list is created in m_Conn before any row is inserted, because
        ' InsertinBook writes into these books' tables.
        For Each s In {New DefaultBooks.CLS_CompaniaBAL().GetCompanyInfoBookStructure("Guardata"), New CLS_GeneralConfigBAL().GetBookStructure("Guardata"),
                       maestra.GetBookStructure("Guardata"), maestra.GetBookStructureAud_suc("Guardata"), New CLS_gComprobanteBAL().GetBookStructure("Guardata"),
                       New CLS_BitacoraBAL().GetBookStructure("Guardata"), New CLS_gTrasladosBAL().GetBookStructure("Guardata"),
                       New CLS_gRetencionesBAL().GetBookStructure("Guardata"), New CLS_ComConBAL().GetBookStructure("Guardata")}
            book.CreateBook(s)
        Next
        LORVAVEX.PROCNASA.Classes.CLS_USUARIO.AddUsuario_("ana", "secreto", "Ana")
        ' The company RFC stored here is the one the import compares each receipt against. A
        ' receipt that matches neither as issuer nor as receiver is logged as not belonging to the
        ' company.
        Functions.InsertinBook("eFact_CompanyInfo", New List(Of CLS_FieldValues) From {New CLS_FieldValues("rfc", "AAA010101AAA"), New CLS_FieldValues("razonSocial", "Empresa SA")}, Nothing, m_Conn)
        Directory.CreateDirectory(m_Dir)
        ' InsertinBook returns the new record's id, which is kept as the branch id for the command
        ' line.
        m_Branch = Functions.InsertinBook("aud_sucursales", New List(Of CLS_FieldValues) From {New CLS_FieldValues("ImportFilePath", m_Dir)}, Nothing, m_Conn)
    End Sub

    ''' <summary>
    ''' The argument string follows the order "user password option [branch id]". The response
    ''' carries OK and a Description that the error tests compare word for word.
    ''' </summary>
    Private Function Run(Args As String) As LORVAVEX.PROCNASA.BusinessLayer.CLS_ServerZeroClient.Response
        Return New CLS_Execute().ExecuteOption("1", Args, m_Exec)
    End Function

    <Fact>
    Public Sub GavImportsTheBranchLayouts()
        Prepare()
        ' "uno.txt" mixes a receipt the company issued with one where neither RFC matches the
        ' company. The test expects the first to be stored and the whole file to be copied to the
        ' error folder.
        File.WriteAllLines(Path.Combine(m_Dir, "uno.txt"), {ImportTxtFileTests.Line("3.3", "UUID-EMI-1", "AAA010101AAA", "XAXX010101000"),
                                                         ImportTxtFileTests.Line("3.3", "UUID-OTRA-1", "BBB010101BBB", "XAXX010101000")})
        ' "dos.txt" holds a single received receipt of type "E" marked as cancelled, so the stored
        ' type and cancellation flag can be checked.
        File.WriteAllLines(Path.Combine(m_Dir, "dos.txt"), {ImportTxtFileTests.Line("3.3", "UUID-REC-1", "CCC010101CCC", "AAA010101AAA", Tipo:="E", Cancelado:="1")})
        ' The module takes its temporary log directory from this shared setting. The trailing
        ' separator is appended so that the log is found under m_Exec\GuardataTMP.
        LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer.MOD_General.gSystemConfig.TempDirectory = m_Exec & Path.DirectorySeparatorChar
        Dim r = Run($"ana secreto gav {m_Branch}")
        Assert.True(r.OK, r.Description)

        ' The header table name is looked up from the book name at run time, so the queries work
        ' whatever table the book was created with.
        Dim table As String = New CLS_MAESTRA With {.ConnectionString = m_Conn}.GetHeaderTableName("gMaestra")
        Dim uuids = SqlHelper.ExecuteDatatable($"SELECT uuid FROM {table} WHERE num_doc > 0", m_Conn).Rows.Cast(Of DataRow).Select(Function(x) x(0).ToString.ToUpper).ToList
        Assert.Contains("UUID-EMI-1", uuids)
        Assert.Contains("UUID-REC-1", uuids)
        Assert.DoesNotContain("UUID-OTRA-1", uuids)
        ' With rows ordered by uuid, UUID-EMI-1 ("ingreso", not cancelled) comes before UUID-REC-1
        ' ("egreso", cancelled), which gives "ingreso 0, egreso 1".
        Assert.Equal("ingreso 0, egreso 1", String.Join(", ", SqlHelper.ExecuteDatatable($"SELECT tipocomprobante, cancelado FROM {table} WHERE num_doc > 0 ORDER BY uuid", m_Conn).Rows.Cast(Of DataRow).Select(Function(x) $"{x(0)} {x(1)}")))
        Dim Count = Function(book As String) CInt(SqlHelper.ExecuteScalar($"SELECT count(*) FROM {New CLS_MAESTRA With {.ConnectionString = m_Conn}.GetHeaderTableName(book)} WHERE num_doc > 0", m_Conn))
        ' There is one voucher header for each of the two stored receipts.
        Assert.Equal(2, Count("gComprobanteENC"))
        Assert.Equal(3, Count("gBitacora"))
        Dim log As String = File.ReadAllText(Directory.GetFiles(Path.Combine(m_Exec, "GuardataTMP")).Single)
        Assert.Contains("El comprobante no fue emitido por ni para esta empresa", log)
        ' After a run, no .txt file is left in the branch folder. The file with the rejected line
        ' is expected in a subfolder named with "_yyyyMM" of the current date.
        Assert.Empty(Directory.GetFiles(m_Dir, "*.txt"))
        Assert.True(File.Exists(Path.Combine(m_Exec, "Importacion de xml", "Errores", Format(Now, "_yyyyMM"), "uno.txt")))

        ' This line repeats a UUID that is already stored, to check that a duplicate is logged
        ' instead of stored a second time.
        File.WriteAllLines(Path.Combine(m_Dir, "tres.txt"), {ImportTxtFileTests.Line("3.3", "UUID-EMI-1", "AAA010101AAA", "XAXX010101000")})
        ' The option is accepted in either case: "gav" on the first run and "GAV" here. A run that
        ' only finds duplicates still reports OK.
        Assert.True(Run($"ana secreto GAV {m_Branch}").OK)
        Assert.Contains("Ya existe el comprobante A-100", File.ReadAllText(Directory.GetFiles(Path.Combine(m_Exec, "GuardataTMP")).Single))
    End Sub

    <Fact>
    Public Sub StartErrorsAnswerWithTheModulesMessages()
        Prepare()
        ' Each start error comes back as the response Description, prefixed with the name of the
        ' step that raised it.
        Assert.Equal("PerformImportacionLayoutTxt: No se recibió el Id de la sucursal.", Run("ana secreto GAV").Description)
        Assert.Equal("PerformImportacionLayoutTxt: El Id de sucursal no es válido: [abc]", Run("ana secreto GAV abc").Description)
        ' Contains is used here because the message for an unknown branch id carries more text
        ' around the id.
        Assert.Contains("No se encontró la sucursal con el Id [999]", Run("ana secreto GAV 999").Description)
        Assert.Equal("No se encontró la opción [XYZ].", Run("ana secreto XYZ").Description)
        ' An option that exists but has no implementation answers differently from an unknown
        ' option such as "XYZ".
        Assert.Equal("No implementado. (En desarrollo...)", Run("ana secreto CHK").Description)
        ' A wrong password is reported with the same text as a nonexistent user.
        Assert.Equal("VerifyParameters: Login: El usuario especificado no existe, favor de verificar los datos.", Run("ana mala GAV 1").Description)
        Assert.Equal("VerifyParameters: No se recibió la opción a ejecutar.", Run("ana secreto").Description)
        ' Adding "nodb_" in front of the catalog name points the shared system connection at a
        ' database that does not exist. This is done last because every earlier run needs a
        ' working login.
        LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString = m_Conn.Replace("Initial Catalog=", "Initial Catalog=nodb_")
        Dim r = Run("ana secreto GAV 1")
        Assert.False(r.OK)
        Assert.Equal("VerifyParameters: Login: No fue posible conectarse a la base de datos.", r.Description)
    End Sub
End Class
