' Registers built-in dashboards and dashboard buttons through the business layer, and runs
' function scripts on the system database. GetOrCreateDefaultDashboard refreshes a dashboard found
' by name from the supplied XML and saves it. It tags the description with the version that
' GetDashVersion reads after GetDecryptData. GetOrCreateProcessIntoDashboard saves a button under
' the Dashboard section, reusing a matched record's Id and icon, and uploads an icon only when
' GetResourceIconPath wrote a new file. CLS_FixesDAL runs a function script as CREATE or ALTER,
' depending on whether the function already exists.
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess

Namespace DataLayer
Public Class CLS_Dashboards_DAL

    ''' <summary>
    ''' Returns the stored dashboard's Id when it has one; otherwise it returns Save's result, or 0
    ''' when UpdateByChk is false and nothing is saved.
    ''' </summary>
    Public Function GetOrCreateDefaultDashboard(dashboardName As String, dashboardData As String, dashboardQuestions As List(Of CLS_DashboardQuestionInfo), Optional dashboardDescription As String = "") As Integer
        Try
            Dim IdDashboard As Integer = 0
            Dim dashboardBAL = New CLS_DashboardBAL()
            Dim dashboardInfo = dashboardBAL.GetEntityObject(dashboardBAL.GetId(dashboardName))
            If dashboardInfo Is Nothing OrElse dashboardInfo.Id <= 0 Then
                dashboardInfo = New CLS_DashboardInfo()
            End If
            dashboardInfo.Name = dashboardName
            ' A description "Sales" on XML tagged v2.1.0 becomes "(v2.1.0) Sales"; Trim drops the
            ' trailing space when no description is given.
            dashboardInfo.Description = $"({GetDashVersion(dashboardData)}) {dashboardDescription}".Trim
            dashboardInfo.XMLName = $"{dashboardName}.xml"
            dashboardInfo.XMLContent = dashboardData
            dashboardInfo.DashboardType = CLS_DashboardInfo.eDashboardType.COMMON
            If dashboardInfo.UpdateByChk Then
                IdDashboard = dashboardBAL.Save(dashboardInfo, dashboardQuestions)
            End If
            If (dashboardInfo.Id > 0) Then
                IdDashboard = dashboardInfo.Id
            End If
            Return IdDashboard
        Catch ex As Exception
            ' Every method here rewraps failures this way, prefixing the message with the class
            ' and method name.
            Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

    Public Function GetOrCreateProcessIntoDashboard(iconName As String, dataInfo As CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo) As Integer
        Try
            Dim idProcess As Integer = 0
            Dim buttonBAL = New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_Button()
            dataInfo.ProgramName = "Minetra"
            dataInfo.ProgramSectionName = "Dashboard"
            ' The match is keyed on configuration Id, prompt, program and section.
            Dim ObjectInfo = New CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_Button().FindBy(New CoreFoundation.eBOOK.EntityObjects.InternalBooks.CLS_ButtonInfo() With {.IdConfiguracion = dataInfo.IdConfiguracion, .Prompt = dataInfo.Prompt, .ProgramName = dataInfo.ProgramName, .ProgramSectionName = dataInfo.ProgramSectionName})
            ' On a match, the caller's data is saved under the found Id and icon. Otherwise it is
            ' saved as a new button.
            Dim process = dataInfo
            If ObjectInfo IsNot Nothing Then
                process.Id = ObjectInfo.First().Id
                process.IconPath = ObjectInfo.First().IconPath
            End If
            process.ExeParameters = $"&USR &PASS {dataInfo.ExeParameters}"
            process.MinetraOptionType = CoreFoundation.Estuder.EntityObjects.CLS_OptionTypeInfo.eMinetraElement.Responsiva
            process.Enabled = True
            ' A changed path means GetResourceIconPath wrote a new file, which is then uploaded
            ' under the Id returned by Save.
            Dim previousIcon = process.IconPath
            Dim currentIcon = GetResourceIconPath(iconName, process.IconPath)
            process.IconPath = currentIcon
            idProcess = buttonBAL.Save(process)
            If currentIcon <> previousIcon Then
                buttonBAL.UploadIconImageFile(idProcess, currentIcon, [GLOBAL].gUsuario.Iniciales)
            End If
            Return idProcess
        Catch ex As Exception
            Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

    ''' <summary>
    ''' A match like Name="VERSION_DASH" Expression="'v1.2.3'" splits on '=' to "'v1.2.3'" with its
    ''' double quotes, and Substring(2, length - 4) leaves v1.2.3. No match gives an empty value
    ''' without an apostrophe, so v1.0.0 is returned.
    ''' </summary>
    Public Function GetDashVersion(Resource As String) As String
        Dim parts = Regex.Match(GetDecryptData(Resource), "Name=""VERSION_DASH""\sExpression=""'[vV]\d{1,}.\d{1,}.\d{1,}'""", RegexOptions.Singleline).Value.Split("="c)
        Dim version = parts.Last
        If Not version.Contains("'") Then Return "v1.0.0"
        Return version.Substring(2, version.Length - 4)
    End Function

    ''' <summary>
    ''' Content that parses as Base64 is treated as AES-256 encrypted and decrypted; anything else
    ''' passes through unchanged.
    ''' </summary>
    Public Function GetDecryptData(Resource As String) As String
        Return If(Not Funciones.IsBase64String(Resource), Resource, PROCNASA.BusinessLayer.CLS_Encryption.AES256_Decrypt(Resource))
    End Function

    ''' <summary>
    ''' Keeps prevPath if that file exists under the current directory. Otherwise it writes the
    ''' resource chosen by btnName and returns a relative path such as G_Icons, the platform
    ''' separator, then PDF_ plus a yyyyMMddHHmmss stamp and .png.
    ''' </summary>
    Public Function GetResourceIconPath(btnName As String, prevPath As String) As String
        Try
            If Not String.IsNullOrEmpty(prevPath) AndAlso File.Exists(Path.Combine(Environment.CurrentDirectory, prevPath)) Then Return prevPath
            Dim dirPath = Path.Combine(Environment.CurrentDirectory, "G_Icons")
            If Not Directory.Exists(dirPath) Then Directory.CreateDirectory(dirPath)
            Dim fileName = $"{btnName}_{Date.Now:yyyyMMddHHmmss}.png"
            Dim filePath = Path.Combine(dirPath, fileName)
            Select Case btnName
                Case "PDF"
                    My.Resources.pdf_v.Save(filePath)
                Case "XML"
                    My.Resources.xml.Save(filePath)
                Case "LUPA"
                    My.Resources.open.Save(filePath)
                Case "CLOUD"
                    My.Resources.sync.Save(filePath)
                Case "CFDI"
                    My.Resources.cfdi.Save(filePath)
                Case "INTERNET"
                    My.Resources.internet.Save(filePath)
                Case "GENERATE"
                    My.Resources.Documents_Search.Save(filePath)
            End Select
            Return $"G_Icons{Path.DirectorySeparatorChar}{fileName}"
        Catch ex As Exception
            Throw New Exception($"{Me.GetType().Name}.{System.Reflection.MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

End Class

''' <summary>
''' ConnectionString stays Nothing when the global configuration lacks a connection string.
''' </summary>
Public Class CLS_FixesDAL
    Public Property ConnectionString As String

    Sub New()
        If [GLOBAL].CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
            ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 without querying when no function header is found; otherwise it returns the result
    ''' of running the rewritten script.
    ''' </summary>
    Public Function CreateOrAlterSQLFunction(query As String) As Integer
        Try
            Dim pattern = "(CREATE|ALTER||\{0\})(\s+|[\n\r]+)FUNCTION(\s+|[\n\r]+)(DBO.)?\w+"
            Dim Regx = New System.Text.RegularExpressions.Regex(pattern, RegexOptions.IgnoreCase Or RegexOptions.Compiled)
            If Not Regx.IsMatch(query) Then Return 0

            ' Collapsing whitespace makes the last token the name: "CREATE  FUNCTION" followed by
            ' a line break and dbo.fnTotal gives dbo.fnTotal. That splits below into schema dbo
            ' and name fnTotal, and a bare name is looked up under DBO.
            Dim sqlSent = Regex.Replace(Regx.Matches(query)(0).Value, "\s+", " ").Split(" "c)
            Dim owner = CStr(IIf(sqlSent.Last.Split("."c).Count = 2, sqlSent.Last.Split("."c).First, "DBO"))
            Dim func = CStr(IIf(sqlSent.Last.Split("."c).Count = 2, sqlSent.Last.Split("."c).Last, sqlSent.Last))
            Dim sqlStatement = $"SELECT COUNT(*) FROM INFORMATION_SCHEMA.ROUTINES WHERE SPECIFIC_SCHEMA = '{owner.Replace("'", "''")}' AND SPECIFIC_NAME = '{func.Replace("'", "''")}' AND ROUTINE_TYPE = 'FUNCTION'"
            Dim hasInDatabase = SqlHelper.ExecuteScalar(sqlStatement, ConnectionString)
            Dim newKeyWord = CStr(IIf(Integer.Parse(hasInDatabase.ToString) > 0, "ALTER", "CREATE"))
            ' Every CREATE, ALTER or {0} before FUNCTION is rewritten, so a templated {0} FUNCTION
            ' header also receives the keyword.
            query = Regex.Replace(query, "(CREATE|ALTER|\{0\})(\s+|[\n\r]+)FUNCTION", $"{newKeyWord} FUNCTION", RegexOptions.IgnoreCase)
            Return SqlHelper.ExecuteNonQuery(query, ConnectionString)
        Catch ex As Exception
            Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

End Class
End Namespace
