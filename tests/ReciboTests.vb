Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

''' <summary>The payroll receipts (gRecibos) and the payments stored from a payment CFDI's XML.</summary>
Public Class ReciboTests
    ''' <summary>
    ''' Each test instance works in its own new database.
    ''' </summary>
    Private ReadOnly m_Conn As String = TestDb.NewDatabase()
    ''' <summary>
    ''' Save receives this UUID with dashes and returns it with the dashes removed, and that
    ''' dashless form is what ends up in ClaveNomina.
    ''' </summary>
    Private Const UuidNomina As String = "11111111-2222-4333-8444-555555555504"

    ''' <summary>
    ''' The assembly's CodeBase URI is turned into a local path, and the data folder beside the
    ''' assembly holds the sample XML files.
    ''' </summary>
    Private Shared Function Data(name As String) As String
        Return Path.Combine(Path.GetDirectoryName(New Uri(GetType(ReciboTests).Assembly.CodeBase).LocalPath), "data", name)
    End Function

    ''' <summary>
    ''' Reads the book's header rows that have a positive num_doc, in num_doc order, and joins the
    ''' chosen columns with spaces into one string per row.
    ''' </summary>
    Private Function Rows(Book As String, ParamArray Columns() As String) As List(Of String)
        Return New CLS_BookDataset(Book, "num_doc > 0 ORDER BY num_doc", Nothing, m_Conn).HeaderTable.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", Columns.Select(Function(c) r(c).ToString))).ToList
    End Function

    <Fact>
    Public Sub SaveStoresOneRowPerPerceptionAndDeduction()
        Dim bal As New CLS_ReciboBAL With {.ConnectionString = m_Conn}
        Call New CLS_Book With {.ConnectionString = m_Conn}.CreateBook(bal.GetBookStructure("Guardata"))
        Dim file_ As String = Data("ioxml/nomina33.xml"), razonSocial As String = Nothing
        ' Save returns the key under which the receipt was stored, here the UUID without dashes.
        Assert.Equal(UuidNomina.Replace("-", ""), bal.Save(file_, cfdv3_2.Comprobante.LoadFromFile(file_), razonSocial, UuidNomina))
        ' One row is stored per perception and one per deduction. Each row repeats the receipt's
        ' employee number, CURP and payment periodicity, and P or D marks the kind.
        Assert.Equal({$"{UuidNomina.Replace("-", "")} E-100 PEPJ800101HNLRRN01 04 P P001 Sueldo", $"{UuidNomina.Replace("-", "")} E-100 PEPJ800101HNLRRN01 04 D D002 ISR"},
                     Rows("gRecibos", "ClaveNomina", "NumEmpleado", "Curp", "PeriodicidadPago", "TipoPercepcion_Deduccion", "Clave", "Concepto"))
    End Sub

    <Fact>
    Public Sub GetNominaObjectReadsTheReceptorPerceptionsAndDeductions()
        ' GetNominaObject reads only the XML file and touches no database.
        Dim n As CFDLib.Entities.NominaEntity = New CLS_ReciboBAL().GetNominaObject(Data("ioxml/nomina33.xml"))
        Assert.Equal({"E-100", "Ventas", "12345678901"}, {n.Receptor.NumEmpleado, n.Receptor.Departamento, n.Receptor.NumSeguridadSocial})
        Assert.Equal({"P001:Sueldo"}, n.PercepcionesEntity.PersepcionEntity.Select(Function(p) $"{p.Clave}:{p.Concepto}"))
        Assert.Equal({"D002:ISR"}, n.DeduccionesEntity.DeduccionEntity.Select(Function(d) $"{d.Clave}:{d.Concepto}"))
        ' The sample has no overtime, so HorasExtraEntity is an empty collection rather than
        ' Nothing.
        Assert.Empty(n.HorasExtraEntity)
    End Sub

    <Fact>
    Public Sub Save3_3PagosStoresThePaymentsAndTheirDocuments()
        Dim cp As New CLS_ComplementosPagosBAL, book As New CLS_Book With {.ConnectionString = m_Conn}
        ' Save3_3Pagos writes to several payment books, so all five structures are created first.
        For Each s In {cp.GetBookStructure2("Guardata"), cp.GetBookStructure3("Guardata"), cp.GetBookStructure4("Guardata"), cp.GetBookStructure5("Guardata"), cp.GetBookStructure6("Guardata")}
            book.CreateBook(s)
        Next
        ' The 5 passed here shows up again as both ComprobanteId and OperacionId of the stored
        ' payment row.
        Call New CLS_ReciboBAL().Save3_3Pagos(File.ReadAllText(Data("ioxml/pago33.xml")), 5, m_Conn, False)
        ' Single fails unless exactly one payment row was stored. Its num_doc is the value the
        ' related documents point back to.
        Dim pago As String = Rows("ComplementosPagosPago", "num_doc").Single
        Assert.Equal({"5 5 03 1740.00"}, Rows("ComplementosPagosPago", "ComprobanteId", "OperacionId", "FormaDePagoP", "Monto"))
        ' Each related document carries the payment's num_doc as OperacionId. The paid amounts add
        ' up to the payment: 580 + 1160 = 1740. The first document still has 1060.00 outstanding
        ' and the second is fully settled at 0.00.
        Assert.Equal({$"{pago} A1B2C3D4-E5F6-4711-8899-AABBCCDDEEFF 580.00 1060.00", $"{pago} 11111111-2222-4333-8444-555555555503 1160.00 0.00"},
                     Rows("ComplementosPagosDoctoRelacionado", "OperacionId", "IdDocumento", "ImpPagado", "ImpSaldoInsoluto"))
    End Sub
End Class
