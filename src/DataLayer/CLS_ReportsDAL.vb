' Registers stored SQL reports through the business layer. GetOrCreateReport finds a report by
' name, refreshes its SQL, description and stored-procedure name, and saves it. The description is
' prefixed with the version that GetQueryVersion reads from a tagged comment line in the SQL text.
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.PROCNASA

Namespace DataLayer
Public Class CLS_ReportsDAL
    Public Const PrefixForReport As String = "usp_RPT_"

    ''' <summary>
    ''' Same as the full overload, with no report questions.
    ''' </summary>
    Public Function GetOrCreateReport(reportName As String, reportData As String, Optional reportDescription As String = "") As Integer
        Return GetOrCreateReport(reportName, reportData, Nothing, reportDescription)
    End Function

    ''' <summary>
    ''' Returns the stored report's Id when it has one; otherwise it returns Save's result, or 0
    ''' when ActualizarPorChk is false and nothing is saved.
    ''' </summary>
    Public Function GetOrCreateReport(reportName As String, reportData As String, reportQuestions As List(Of CLS_ReportQuestionInfo), Optional reportDescription As String = "") As Integer
        Try
            ' A report over the module's CFDI names the gMaestra book as <GMAESTRA>: its table here.
            reportData = reportData.Replace("<GMAESTRA>", New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA().GetHeaderTableName(EntityObjects.CLS_gMaestraInfo.BookName))
            Dim IdReport As Integer = 0
            Dim reportBAL = New CLS_ReportBAL()
            Dim reportInfo = reportBAL.GetReport(reportName)
            If reportInfo Is Nothing OrElse reportInfo.Id <= 0 Then
                reportInfo = New CLS_ReportInfo()
            End If
            reportInfo.Name = reportName
            reportInfo.Description = $"({GetQueryVersion(reportData)}) {reportDescription}".Trim
            reportInfo.ReportType = CLS_ReportInfo.eReportType.Guardata
            reportInfo.SQLStatement = reportData
            ' The procedure name is the prefix plus the report name, so Sales becomes
            ' usp_RPT_Sales.
            reportInfo.StoredProcedure = $"{PrefixForReport}{reportName}"
            If reportInfo.ActualizarPorChk Then
                IdReport = reportBAL.Save(reportInfo, reportQuestions)
            End If
            If reportInfo.Id > 0 Then
                IdReport = reportInfo.Id
            End If
            Return IdReport
        Catch ex As Exception
            Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

    Public Function GetQueryVersion(query As String) As String
        ' Looks for a line starting with a comment such as "--Version: !v2.0.1", and splitting on
        ' '!' leaves v2.0.1. Without such a line the match is empty and v1.0.0 is returned.
        Dim parts = Regex.Match(query, "^--\w*:*\s{0,}![vV]\d{1,}.\d{1,}.\d{1,}\b", RegexOptions.Multiline).Value.Split("!"c)
        Dim version = parts.Last
        If Not String.IsNullOrEmpty(version) Then Return version
        Return "v1.0.0"
    End Function


End Class

End Namespace
