Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Namespace BusinessLayer
    Partial Public Class CLS_ReciboBAL
        ''' <summary>
        ''' The id of the print format of the payroll receipts (report GetRecibos over gRecibos),
        ''' made when missing.
        ''' </summary>
        Public Function GetOrCreateDefaultFormatPrint() As Integer
            Dim ReportBAL As New CLS_ReportBAL
            Dim Id As Integer = ReportBAL.GetId("GetRecibos")
            If Id > 0 Then Return Id
            Return ReportBAL.Save(New CLS_ReportInfo With {.Name = "GetRecibos", .Description = "Formato de impresion de recibos", .ReportType = CLS_ReportInfo.eReportType.Usuario,
                .SQLStatement = $"SELECT * FROM {New CLS_MAESTRA().GetHeaderTableName(m_BookName)} WHERE NUM_DOC > 0"}, Nothing)
        End Function

        ''' <summary>
        ''' The payroll reports read the gRecibos book directly: there is no stored procedure to verify.
        ''' </summary>
        Public Sub VerifyDefaultStored()
        End Sub

        ''' <summary>
        ''' The payroll reports use no SQL function of their own: there is none to verify.
        ''' </summary>
        Public Sub VerifyDefaultFunctions()
        End Sub
    End Class
End Namespace
