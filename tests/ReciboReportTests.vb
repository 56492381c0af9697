Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

''' <summary>The payroll receipt procedures and functions over the gRecibos book.</summary>
Public Class ReciboReportTests
    ''' <summary>
    ''' Each test instance gets its own new database, so the procedures see only the receipt lines
    ''' inserted here.
    ''' </summary>
    Private ReadOnly m_Conn As String = TestDb.NewDatabase()

    ''' <summary>
    ''' Joins the chosen columns of each row with "/". Double values are formatted with "0.##", so
    ''' 11000.0 prints as 11000 and 1.5 stays 1.5; every other value uses ToString.
    ''' </summary>
    Private Shared Function Rows(t As DataTable, ParamArray Cols() As String) As String()
        Return t.Rows.Cast(Of DataRow).Select(Function(r) String.Join("/", Cols.Select(Function(c) If(TypeOf r(c) Is Double, CDbl(r(c)).ToString("0.##"), r(c).ToString)))).ToArray
    End Function

    <Fact>
    Public Sub ReceiptProceduresAndFunctionsReadTheReceiptsBook()
        Dim bal As New CLS_ReciboBAL
        ' The gRecibos book has to exist before InsertinBook can write receipt lines into it.
        Call New CLS_Book With {.ConnectionString = m_Conn}.CreateBook(bal.GetBookStructure("Guardata"))
        ' Receipt lines: ClaveNomina, paid on, P(erception)/D(eduction), key, concept, taxed, exempt, deducted, cancelled.
        For Each l In {"A1|2024-04-15|P|001|Sueldo|10000|0|0|0", "A1|2024-04-15|P|019|Horas extra|500|500|0|0", "A1|2024-04-15|D|002|ISR|0|0|1500|0", "A1|2024-04-15|D|001|IMSS|0|0|300|0",
                       "B1|2024-04-30|P|001|Sueldo|10000|0|0|0", "B1|2024-04-30|D|002|ISR|0|0|1500|0", "C1|2024-05-15|D|002|ISR|0|0|999|1"}.Select(Function(x) x.Split("|"c))
            ' Each pipe-separated line becomes one receipt row, all for the same RFC and employee
            ' number. The text fields are converted to a date, doubles and an integer before
            ' insertion.
            Functions.InsertinBook("gRecibos", New List(Of CLS_FieldValues) From {New CLS_FieldValues("ClaveNomina", l(0)), New CLS_FieldValues("RFC", "PEPJ800101AB1"), New CLS_FieldValues("NumEmpleado", "7"),
                New CLS_FieldValues("FechaPago", CDate(l(1))), New CLS_FieldValues("TipoPercepcion_Deduccion", l(2)), New CLS_FieldValues("Clave", l(3)), New CLS_FieldValues("Concepto", l(4)),
                New CLS_FieldValues("ImporteGravado", CDbl(l(5))), New CLS_FieldValues("ImporteExento", CDbl(l(6))), New CLS_FieldValues("DeduccionImporte", CDbl(l(7))), New CLS_FieldValues("IsCanceled", CInt(l(8)))})
        Next
        ' Running both verifiers twice means the first pass creates the SQL functions and
        ' procedures and the second meets them already present. The reports must work after either
        ' path.
        For i As Integer = 1 To 2   ' created, then altered
            bal.VerifyDefaultFunctions()
            bal.VerifyDefaultStored()
        Next
        Dim Run = Function(Name As String, Param As String, Value As Object) SqlHelper.GetTableFromStoredProcedure(Name, New Hashtable From {{Param, Value}}, m_Conn)
        ' Totals for receipt A1: perceptions are 10000 + 500 taxed + 500 exempt = 11000,
        ' deductions are 1500 + 300 = 1800, and the net is 11000 - 1800 = 9200. Lines of B1 and C1
        ' do not count.
        Assert.Equal({"A1/PEPJ800101AB1/11000/1800/9200"}, Rows(Run("RPT_USP_GetReciboZalrevik", "@CLAVENOMINA", "A1"), "ClaveNomina", "RFC", "TotalPercepciones", "TotalDeducciones", "NetoPagado"))
        ' The overtime line shows 1000 because its taxed and exempt amounts are added together.
        Assert.Equal({"001/Sueldo/10000", "019/Horas extra/1000"}, Rows(Run("RPT_USP_GetPercepcionesZalrevik", "@CLAVENOMINA", "A1"), "Clave", "Concepto", "Importe"))
        Assert.Equal({"001/300", "002/1500"}, Rows(Run("RPT_USP_GetDeduccionesZalrevik", "@CLAVENOMINA", "A1"), "Clave", "Importe"))
        ' For 2024, key 001 is withheld on one receipt (300) and key 002 on two, A1 and B1 (1500 +
        ' 1500 = 3000). C1's 999 is left out, since its cancelled flag is 1.
        Assert.Equal({"PEPJ800101AB1/001/1/300", "PEPJ800101AB1/002/2/3000"}, Rows(Run("usp_RPT_ZalrevikRetenciones", "@ANIO", 2024), "RFC", "Clave", "Recibos", "Retenido"))
        ' The two scalar functions give the same A1 totals as the receipt procedure.
        Assert.Equal({"11000/1800"}, Rows(SqlHelper.ExecuteDatatable("SELECT dbo.GetPercepciones_Zalrevik('A1') AS P, dbo.GetDeducciones_Zalrevik('A1') AS D", m_Conn), "P", "D"))
    End Sub
End Class
