Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess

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
        ''' Creates the payroll receipt procedures (receipt, perceptions, deductions, withholdings) over the
        ''' gRecibos book, or alters them when they exist.
        ''' </summary>
        Public Sub VerifyDefaultStored()
            Try
                VerifyDefaultObject("RPT_USP_GetReciboZalrevik", My.Resources.RPT_USP_GetReciboZalrevik, "PROCEDURE")
                VerifyDefaultObject("RPT_USP_GetPercepcionesZalrevik", My.Resources.RPT_USP_GetPercepcionesZalrevik, "PROCEDURE")
                VerifyDefaultObject("RPT_USP_GetDeduccionesZalrevik", My.Resources.RPT_USP_GetDeduccionesZalrevik, "PROCEDURE")
                VerifyDefaultObject("usp_RPT_ZalrevikRetenciones", My.Resources.usp_RPT_ZalrevikRetenciones, "PROCEDURE")
            Catch ex As Exception
                Throw New Exception(String.Format("VerifyDefaultStored: {0}", ex.Message))
            End Try
        End Sub

        ''' <summary>
        ''' Creates the functions giving a receipt's total perceptions and deductions, or alters them when they exist.
        ''' </summary>
        Public Sub VerifyDefaultFunctions()
            Try
                VerifyDefaultObject("GetPercepciones_Zalrevik", My.Resources.GetPercepciones_Zalrevik, "FUNCTION")
                VerifyDefaultObject("GetDeducciones_Zalrevik", My.Resources.GetDeducciones_Zalrevik, "FUNCTION")
            Catch ex As Exception
                Throw New Exception(String.Format("VerifyDefaultFunctions: {0}", ex.Message))
            End Try
        End Sub

        ''' <summary>
        ''' Runs the script with the book's table in place of &lt;GRECIBOS&gt;, its CREATE turned into ALTER when the object
        ''' exists. Nothing is made while the book has no table.
        ''' </summary>
        Private Sub VerifyDefaultObject(Name As String, Script As String, Kind As String)
            Dim TableName As String = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)
            If String.IsNullOrEmpty(TableName) Then Return
            Script = Script.Replace("<GRECIBOS>", TableName)
            If SqlHelper.StoreProcedureExists(Name) Then Script = Script.Replace("CREATE " & Kind, "ALTER " & Kind)
            SqlHelper.ExecuteNonQuery(Script, ConnectionString)
        End Sub
    End Class
End Namespace
