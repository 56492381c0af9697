' Business layer for folio series. It passes series queries and next-folio updates to a
' CLS_SerieDAO created in the constructor, and the ConnectionString property exposes that DAO's
' connection string. It also writes folio XML files: a response file that carries a computed
' serial key, and a request file that SendFoliosRequest emails and then deletes.
' FoliosAreValidForSAT checks a series and folio against the SAT folio table. NotifyCantidadFolios
' emails a low-folio warning once usage passes 80 percent and no warning date for today is stored.
' The other methods define the eFact_Folios book template and create, on demand, help lookups and
' filters limited to retention or invoice series; each help creation calls its matching filter
' method first.
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports System.IO
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.Minetra.LTR.BusinessLayer
Imports System.Text
Imports LORVAVEX.PROCNASA.Funciones
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.MINETRA.CoreFoundation.eReport
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks

Namespace BusinessLayer
''' <summary>
''' The only instance state is m_SerieDAO. CreateResponseSerieFile is Shared and works from its
''' arguments and global configuration alone.
''' </summary>
Public Class CLS_SerieBAL
    ''' <summary>
    ''' Assigned only in the constructor, so a connection string set through ConnectionString stays
    ''' in effect for every later DAO call on this instance.
    ''' </summary>
    Private m_SerieDAO As DataLayer.CLS_SerieDAO

    ''' <summary>
    ''' The only blind-copy recipient of the request email built in SendFoliosRequest.
    ''' </summary>
    Private Const LorvavexRequestFoliosMail As String = "solicitudes@folios-cfdi.example"
    ''' <summary>
    ''' Stamped as Template.Version on the book template that GetSeriesBookStructure returns.
    ''' </summary>
    Public Const TemplateVersion As String = "4.4.0.3"


    Public Property ConnectionString As String
        Get
            ' Reads straight from the DAO, so this class keeps no separate copy that could fall
            ' out of sync.
            Return m_SerieDAO.ConnectionString
        End Get
        Set(ByVal value As String)
            m_SerieDAO.ConnectionString = value
        End Set
    End Property

    Public Sub New()
        ' The DAO must exist before ConnectionString is used, because both property accessors
        ' dereference m_SerieDAO.
        m_SerieDAO = New DataLayer.CLS_SerieDAO
    End Sub

    Public Function GetSeriesBySerie(ByVal SerieName As String) As CLS_SerieInfo
        ' Looks up one series by name. What comes back, including the not-found result, is decided
        ' in the DAO.
        Return m_SerieDAO.GetSerieBySerie(SerieName)
    End Function

    Public Sub UpdateGeneraISHFieldFromTable()
        ' This maintenance call and DeleteUnnecessaryFieldsFromTemplate run entirely in the DAO;
        ' this layer adds no checks and imposes no order between them.
        m_SerieDAO.UpdateGeneraISHFieldFromTable()
    End Sub

    Public Sub DeleteUnnecessaryFieldsFromTemplate()
        m_SerieDAO.DeleteUnnecessaryFieldsFromTemplate()
    End Sub

    Public Function GetSeriesTable() As DataTable
        Return m_SerieDAO.GetSeriesTable()
    End Function

    Public Function GetSeriesDetailsTable() As DataTable
        Return m_SerieDAO.GetSeriesDetailsTable()
    End Function

    Public Function GetSeriesListadoTable() As DataTable
        ' Returns the DAO's SAT folio listing (GetFoliosListadoSAT), not the query behind
        ' GetSeriesTable.
        Return m_SerieDAO.GetFoliosListadoSAT()
    End Function

    ''' <summary>
    ''' Delegates to the DAO and returns its result.
    ''' </summary>
    Public Function SetNextFolioTo(ByVal SerieInfo As CLS_SerieInfo, ByVal NextFolio As Long) As Integer
        ' This overload takes the folio as a Long, while SetNextFolioToWithTransact takes an
        ' Integer, so folio values above Integer.MaxValue can only go through this path.
        Return m_SerieDAO.SetNextFolioTo(SerieInfo, NextFolio)
    End Function

    Public Function SetNextFolioToWithTransact(ByVal SerieInfo As CLS_SerieInfo, ByVal NextFolio As Integer,
                                               ByVal CLS_SQLCommandWithTransaction As CLS_SqlCommandWithTransaction) As Integer
        ' Same update as SetNextFolioTo, but it hands the caller's CLS_SqlCommandWithTransaction
        ' to the DAO overload instead of letting the DAO run on its own.
        Return m_SerieDAO.SetNextFolioTo(SerieInfo, NextFolio, CLS_SQLCommandWithTransaction)
    End Function


    Public Shared Function CreateResponseSerieFile(ByVal FileName As String, ByVal SerieInfo As CLS_SerieInfo,
                                                   Optional ByVal idLicencia As Int32 = 0, Optional ByVal idProyecto As Int32 = 0, Optional ByVal FinalPath As String = "") As Integer
        ' Writes the folio response XML for a series and stores the computed serial key back into
        ' SerieInfo.SerialKey, so the caller sees the key after the call. Returns 1 once the file
        ' is written. With a Nothing SerieInfo nothing is written and the function returns its
        ' default 0. Any exception is rethrown.
        Try
            If Not SerieInfo Is Nothing Then
                If Not String.IsNullOrEmpty(FinalPath) Then
                    ' With FinalPath given, hyphens are removed from the whole combined path,
                    ' FinalPath included. The directory check and creation below use FinalPath
                    ' exactly as passed.
                    FileName = Path.Combine(FinalPath, FileName).Replace("-", "")
                    If Not Directory.Exists(FinalPath) Then
                        ' The folder is created before the StreamWriter opens the file, because
                        ' the writer throws on a missing directory.
                        Directory.CreateDirectory(FinalPath)
                    End If
                Else
                    ' The temp directory is concatenated without a separator, so the file lands
                    ' inside it only when the configured value ends with one. In this branch
                    ' hyphens are removed from the file name alone.
                    FileName = gSystemConfig.TempDirectory & Replace(FileName, "-", "")
                    If Not Directory.Exists(gSystemConfig.TempDirectory) Then
                        Directory.CreateDirectory(gSystemConfig.TempDirectory)
                    End If
                End If

                Dim Jar As Char = "-"
                Dim SFile As New Text.StringBuilder

                ' The key input joins eight values with hyphens in a fixed order: RFC, series,
                ' approval number, approval year, first folio, last folio, license id and project
                ' id. For example, RFC AAA010101AAA, series A, approval 123 of 2020 and folios 1
                ' to 500 with default ids give AAA010101AAA-A-123-2020-1-500-0-0 before Codifica_
                ' is applied.
                Dim SP As String = Codifica_(SerieInfo.Rfc & Jar & SerieInfo.Serie & Jar & SerieInfo.ApprovalNumber.ToString & Jar & SerieInfo.ApprovalYear.ToString & Jar & SerieInfo.FirstFolio.ToString & Jar & SerieInfo.LastFolio.ToString & Jar & idLicencia.ToString & Jar & idProyecto.ToString)
                ' SerialKey is set before the XML is built because the SerialKey element below
                ' reads it back from SerieInfo.
                SerieInfo.SerialKey = SP
                SP = Decodifica_(SP)

                ' The XML is assembled by hand. Only the RFC goes through CLS_Xml.XMLScape, so
                ' every other value is written as it stands, with Serie trimmed.
                SFile.Append("<?xml version = ""1.0"" encoding = ""UTF-8""?>")
                SFile.AppendLine()
                SFile.Append("<Folios xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"">")
                SFile.AppendLine()
                SFile.AppendFormat("  <RFC>{0}</RFC>", CLS_Xml.XMLScape(SerieInfo.Rfc))
                SFile.AppendLine()
                SFile.AppendFormat("  <Serie>{0}</Serie>", SerieInfo.Serie.Trim())
                SFile.AppendLine()
                SFile.AppendFormat("  <ApprovalNumber>{0}</ApprovalNumber>", SerieInfo.ApprovalNumber.ToString)
                SFile.AppendLine()
                SFile.AppendFormat("  <ApprovalYear>{0}</ApprovalYear>", SerieInfo.ApprovalYear.ToString)
                SFile.AppendLine()
                SFile.AppendFormat("  <FirstFolio>{0}</FirstFolio>", SerieInfo.FirstFolio.ToString)
                SFile.AppendLine()
                ' NextFolio is written from FirstFolio, so the file records the series as starting
                ' at its first folio.
                SFile.AppendFormat("  <NextFolio>{0}</NextFolio>", SerieInfo.FirstFolio)
                SFile.AppendLine()
                SFile.AppendFormat("  <LastFolio>{0}</LastFolio>", SerieInfo.LastFolio)
                SFile.AppendLine()
                SFile.AppendFormat("  <SerialKey>{0}</SerialKey>", SerieInfo.SerialKey)
                SFile.AppendLine()
                ' License and project ids appear only in this response file; the request file
                ' built in SendFoliosRequest omits them.
                SFile.AppendFormat("  <IdLicencia>{0}</IdLicencia>", idLicencia)
                SFile.AppendLine()
                SFile.AppendFormat("  <IdProyecto>{0}</IdProyecto>", idProyecto)
                SFile.AppendLine()
                SFile.Append("</Folios>")

                ' StreamWriter overwrites any existing file of the same name and writes UTF-8,
                ' matching the declaration. Close flushes the text to disk.
                Dim strWriter As New System.IO.StreamWriter(FileName)
                strWriter.WriteLine(SFile)
                strWriter.Close()
                Return 1
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Builds a folio request XML for the series, emails it as an attachment with a summary body,
    ''' then deletes the file. Returns 1 after sending. A Nothing SerieInfo sends nothing and
    ''' returns the default 0. An email failure is rethrown with a Spanish retry message that
    ''' carries the original error text.
    ''' </summary>
    Public Function SendFoliosRequest(ByVal SerieInfo As CLS_SerieInfo) As Integer
        Dim FileName As String
        Try
            If Not SerieInfo Is Nothing Then
                ' The file name is the RFC plus Request.lf with hyphens removed; an RFC of AB-12
                ' gives AB12Request.lf. It is concatenated onto the temp directory without a
                ' separator.
                FileName = gSystemConfig.TempDirectory & Replace($"{SerieInfo.Rfc}Request.lf", "-", "")

                Dim EstuderCfg As CLS_EstuderConfigurationInfo
                ' SMTP settings come from the client configuration here, whereas
                ' NotifyCantidadFolios receives them from its caller.
                EstuderCfg = (New CLS_ClientConfiguration).GetConfig

                Dim bccList As String() = {LorvavexRequestFoliosMail}
                ' The attachment list points at the file written below. That file must exist when
                ' SendEmailMessage runs, which is why the write comes before the email.
                Dim pathestuder As String() = {FileName} 'ciclo y adjuntar los que sean necesasrios


                If Not Directory.Exists(gSystemConfig.TempDirectory) Then
                    ' Ensures the temp folder exists before the StreamWriter opens the request
                    ' file.
                    Directory.CreateDirectory(gSystemConfig.TempDirectory)
                End If
                ' Company data is read before the file is written; only the company name is used,
                ' in the email body.
                Dim EmpresaInfo As DefaultBooks.CLS_CompaniaInfo = (New CLS_CompaniaBAL).GetCompaniaInfo()

                Dim SFile As New Text.StringBuilder
                SFile.Append("<?xml version = ""1.0"" encoding = ""UTF-8""?>")
                SFile.AppendLine()
                SFile.Append("<Folios xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"">")
                SFile.AppendLine()
                ' Unlike CreateResponseSerieFile, the RFC is trimmed before escaping and Serie is
                ' written untrimmed.
                SFile.AppendFormat("  <RFC>{0}</RFC>", CLS_Xml.XMLScape(SerieInfo.Rfc.ToString.Trim()))
                SFile.AppendLine()
                SFile.AppendFormat("  <Serie>{0}</Serie>", SerieInfo.Serie)
                SFile.AppendLine()
                SFile.AppendFormat("  <ApprovalNumber>{0}</ApprovalNumber>", SerieInfo.ApprovalNumber.ToString)
                SFile.AppendLine()
                SFile.AppendFormat("  <ApprovalYear>{0}</ApprovalYear>", SerieInfo.ApprovalYear.ToString)
                SFile.AppendLine()
                SFile.AppendFormat("  <FirstFolio>{0}</FirstFolio>", SerieInfo.FirstFolio.ToString)
                SFile.AppendLine()
                SFile.AppendFormat("  <NextFolio>{0}</NextFolio>", SerieInfo.FirstFolio)
                SFile.AppendLine()
                SFile.AppendFormat("  <LastFolio>{0}</LastFolio>", SerieInfo.LastFolio)
                SFile.AppendLine()
                ' The method computes no key of its own; it writes whatever SerialKey the series
                ' already carries.
                SFile.AppendFormat("  <SerialKey>{0}</SerialKey>", SerieInfo.SerialKey)
                SFile.AppendLine()
                SFile.Append("</Folios>")

                ' The writer is closed before the email is sent so the attachment holds the full
                ' text.
                Dim strWriter As New System.IO.StreamWriter(FileName)
                strWriter.WriteLine(SFile)
                strWriter.Close()

                Try
                    Dim BodyMsg As New System.Text.StringBuilder
                    ' Each body line ends with both a CRLF and a BR tag, so lines break whether
                    ' the message is shown as text or as HTML.
                    BodyMsg.AppendLine($"Solicitud de Folios para facturación electrónica @Facturak:{vbCrLf} <BR>")
                    BodyMsg.AppendLine($"Razón Social: {EmpresaInfo.RazonSocial} {vbCrLf} <BR>")
                    BodyMsg.AppendLine($"RFC: {SerieInfo.Rfc} {vbCrLf} <BR>")
                    BodyMsg.AppendLine($"Nombre de la Serie: {SerieInfo.Serie} {vbCrLf} <BR>")
                    BodyMsg.AppendLine($"Año de Aprobación: {SerieInfo.ApprovalYear} {vbCrLf} <BR>")
                    BodyMsg.AppendLine($"Número de Aprobación: {SerieInfo.ApprovalNumber} {vbCrLf} <BR>")
                    BodyMsg.AppendLine($"Folio Inicial: {SerieInfo.FirstFolio} {vbCrLf} <BR>")
                    BodyMsg.AppendLine($"Folio Final: {SerieInfo.LastFolio} {vbCrLf} <BR>")
                    CLS_Email.SendEmailMessage(EstuderCfg.SmtpServer, EstuderCfg.SmtpPort, EstuderCfg.SmtpLogin, EstuderCfg.SmtpPass, "notificaciones@folios-cfdi.example", "Facturak", bccList, "Solicitud de Folios", BodyMsg.ToString, False, True, pathestuder, EstuderCfg.SmtpSSL)
                Catch ex As Exception
                    Throw New Exception("Problemas al intentar envio de su solicitud. Intente de nuevo por favor [" & ex.Message & "]")
                End Try

                Try
                    ' Removing the request file is best effort: a failed delete is ignored and the
                    ' method still returns 1.
                    File.Delete(FileName)
                Catch ex As Exception

                End Try
                Return 1
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    'determina si los folios capturados coinciden con lo que se tiene en SAT_Folios
    Public Function FoliosAreValidForSAT(ByVal emisorRFC As String, ByVal numAprobac As String,
                                            ByVal anioAprobac As String, ByVal serie As String, ByVal folio As Integer) As String
        ' An empty string means the folio is valid. Any other value is the Spanish message for the
        ' check that failed.
        Dim msgError As String = ""
        ' Only this RFC's SAT rows are fetched, and the filter below repeats the RFC condition
        ' anyway.
        Dim dt As DataTable = m_SerieDAO.GetFoliosSATbyRFC(emisorRFC)

        ' A Nothing or empty table yields the no-folios-registered message, so validation fails
        ' rather than being skipped.
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then  'Si es nulo no se tiene informacion cargada de SAT y se salta la validacion
            ' Single quotes are doubled so each value forms a valid DataTable.Select string
            ' literal; serie O'X becomes 'O''X'. Inputs are trimmed, but the column values are
            ' compared as stored.
            Dim filter As String = String.Format("RFC='{0}' and NoAprobacion='{1}' and AnoAprobacion='{2}' and Serie='{3}'",
                     emisorRFC.Trim.Replace("'", "''"), numAprobac.Trim.Replace("'", "''"), anioAprobac.Trim.Replace("'", "''"), serie.Trim.Replace("'", "''"))
            Dim rows As DataRow() = dt.Select(filter)
            If Not rows Is Nothing AndAlso rows.Length > 0 Then
                'numAprobac > -1 debe haber coincidencia de serie y rango de folios
                If rows(0).Item("AnoAprobacion").ToString.Trim = anioAprobac Then

                    ' Every matching row is tried. The first row whose folio range contains folio
                    ' returns success at once. If no row does, the message left is the one set by
                    ' the last row.
                    For i As Integer = 0 To rows.Length - 1
                        If rows(i).Item("Serie").ToString.Trim = serie.Trim Then
                            ' Val reads the leading number of each bound and both ends are
                            ' inclusive, so bounds 1 and 500 accept folio 250 and reject 501.
                            If Val(rows(i).Item("FolioInicial").ToString) <= folio And Val(rows(i).Item("FolioFinal").ToString) >= folio Then
                                Return "" 'Si hay coincidencia se sale sin mensaje de error
                            Else
                                msgError = "El Folio está fuera del Rango Folios de este RFC que tiene en el SAT."
                            End If
                        Else
                            msgError = "La Serie no concuerda con el Número de Aprobación de los Folios de este RFC que tiene en el SAT."
                        End If
                    Next

                Else
                    msgError = "El Año de Aprobación no concuerda con el Número de Aprobación de los Folios de este RFC que tiene en el SAT."
                End If
            Else
                msgError = "No se encontró ese Número de Aprobación en los Folios de este RFC que tiene en el SAT."
            End If

        Else
            msgError = "Este RFC no tiene dado de alta ningunos Folios en el SAT."
        End If

        Return msgError

    End Function

    Public Function SatFoliosTableExists() As Boolean
        Return m_SerieDAO.SatFoliosTableExists()
    End Function

    ''' <summary>
    ''' Sends a low-folio warning email when usage exceeds 80 percent and records the send time in
    ''' the project variable Folios/CantidadFolios. Returns True only after the email is sent and
    ''' the variable is saved. Every other path, including a caught failure, returns the default
    ''' False.
    ''' </summary>
    Public Function NotifyCantidadFolios(ByVal NextFolio As Long, ByVal SerieInfo As CLS_SerieInfo, ByVal GeneralCfg As CLS_EstuderConfigurationInfo) As Boolean
        ' The ratio is NextFolio over LastFolio, not over the size of the range. NextFolio 850
        ' with LastFolio 1000 gives 85 and notifies, and a FirstFolio of 500 does not change that.
        ' The Double result is converted to Long, so 80.4 becomes 80 and does not notify.
        Dim porcentaje As Long = (NextFolio / SerieInfo.LastFolio) * 100  'obtiene el valor en porcentaje

        If porcentaje > 80 Then  'Si se ha consumido mas del 80% del total de los folios en esta Serie NOTIFICA
            Dim projvarBAL As CLS_ProjectVariableBAL = New CLS_ProjectVariableBAL
            Dim projvar As CLS_ProjectVariableInfo = projvarBAL.GetProjectVariable("Facturak", "Folios", "CantidadFolios")
            Dim FechaCtrl As Date
            If Not projvar Is Nothing Then
                ' Only the date part is kept so the comparison below ignores the time of day saved
                ' with Now.
                FechaCtrl = New Date(projvar.FechaValue.Year, projvar.FechaValue.Month, projvar.FechaValue.Day)
            End If
            ' A missing variable, or one dated other than today, triggers the email. Once it is
            ' saved with today's date, later calls on the same day skip sending.
            If projvar Is Nothing OrElse FechaCtrl <> New Date(Now.Year, Now.Month, Now.Day) Then 'si el registro no existe o si no es de este dia NOTIFICA
                Try
                    Dim EmpresaInfo As DefaultBooks.CLS_CompaniaInfo = (New CLS_CompaniaBAL).GetCompaniaInfo()

                    ' Recipients are the configured administrator plus a fixed support address.
                    ' The body's remaining count is LastFolio minus NextFolio, e.g. 1000 - 850 =
                    ' 150.
                    Dim toList As String() = {GeneralCfg.AdministratorEmail, "soporte@folios-cfdi.example"}
                    CLS_Email.SendEmailMessage(GeneralCfg.SmtpServer, GeneralCfg.SmtpPort, GeneralCfg.SmtpLogin, GeneralCfg.SmtpPass, GeneralCfg.SmtpLogin,
                                     "FACTURAK", toList, $"Folios {EmpresaInfo.NombreComercial}",
                                     $"IMPORTANTE: Unicamente le restan {SerieInfo.LastFolio - NextFolio} folios. Considere la solicitud de mas folios ya que de lo contrario se puede quedar sin folios.",
                                     True, True, Nothing, GeneralCfg.SmtpSSL)
                    If projvar Is Nothing Then
                        ' On first use the variable is created with type FECHA. It is then saved
                        ' with the current time, which becomes the next call's comparison value.
                        projvar = New CLS_ProjectVariableInfo With {.ProgramName = "Facturak", .SectionName = "Folios", .VariableName = "CantidadFolios", .ValueType = "FECHA"}
                    End If
                    projvar.FechaValue = Now
                    projvarBAL.Save(projvar)
                    Return True
                Catch ex As Exception
                End Try
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds the definition of the eFact_Folios book: book metadata plus a field template
    ''' versioned with TemplateVersion, wrapped in a CLS_BookStructure under the given assembly
    ''' name. Any error is written to the console and rethrown with the method name as a prefix.
    ''' </summary>
    Public Function GetSeriesBookStructure(ByVal _AssemblyName As String) As CLS_BookStructure
        Try
            Dim Description As String = "Book para almacenar los datos de las series y los folios."


            Dim BookInfo As New CLS_BookInfo
            ' A new book starts with both the initial and the current folio at 1.
            BookInfo.ActualFolio = 1
            BookInfo.InitialFolio = 1
            BookInfo.LastUser = gUsuario.Login
            BookInfo.Name = "eFact_Folios"
            BookInfo.Description = "Series/Folios"
            BookInfo.Status = CLS_BookInfo.eStatus.Activo
            BookInfo.IsForModule = True
            ' ModuleName comes from the resources and is independent of the _AssemblyName argument
            ' passed to CLS_BookStructure.
            BookInfo.ModuleName = My.Resources.AssemblyName

            ' Section E fields are stacked at X 5 from Y 5 to Y 165 in steps of 20, with TabIndex
            ' rising from 0 to 31. Letter values A to H are spread across both sections.
            Dim TemplateFields_Collection As New CLS_Template_Field_Collection
            Dim TemplateField As CLS_Template_Fields

            TemplateField = New CLS_Template_Fields
            TemplateField.Coord_X = 5
            TemplateField.Coord_Y = 5
            TemplateField.Description = "RFC"
            TemplateField.Documentation = "RFC usado para esta serie"
            TemplateField.FieldName = "RFC"
            TemplateField.FieldType = "TEXTO"
            TemplateField.isMandatory = True
            TemplateField.Length = 20
            TemplateField.Letter = ""
            TemplateField.Read_Only = False
            TemplateField.SectionType = "E"
            TemplateField.TabIndex = 0
            TemplateField.Width = 112
            TemplateFields_Collection.Add(TemplateField)

            TemplateField = New CLS_Template_Fields
            TemplateField.Coord_X = 5
            TemplateField.Coord_Y = 25
            TemplateField.Description = "Tipo Operacion:"
            TemplateField.Documentation = "Tipo de operacion de la serie"
            TemplateField.FieldName = "OperationType"
            TemplateField.FieldType = "NUMERO"
            TemplateField.isMandatory = True
            TemplateField.Length = 20
            TemplateField.Letter = "A"
            TemplateField.Read_Only = False
            TemplateField.SectionType = "E"
            TemplateField.TabIndex = 5
            TemplateField.Width = 112
            TemplateFields_Collection.Add(TemplateField)

            TemplateField = New CLS_Template_Fields
            TemplateField.Coord_X = 5
            TemplateField.Coord_Y = 45
            TemplateField.Description = "Serie"
            TemplateField.Documentation = "Serie"
            TemplateField.FieldName = "Series"
            TemplateField.FieldType = "TEXTO"
            TemplateField.isMandatory = True
            TemplateField.Length = 10
            TemplateField.Letter = ""
            TemplateField.Read_Only = False
            TemplateField.SectionType = "E"
            TemplateField.TabIndex = 10
            TemplateField.Width = 112
            TemplateFields_Collection.Add(TemplateField)

            TemplateField = New CLS_Template_Fields
            TemplateField.Coord_X = 5
            TemplateField.Coord_Y = 65
            TemplateField.Description = "Sig. Folio"
            TemplateField.Documentation = "Siguente Folio a utilizar"
            TemplateField.FieldName = "NextFolio"
            TemplateField.FieldType = "NUMERO"
            TemplateField.isMandatory = True
            ' No Length is set for NextFolio, Active, BookId, IsRetencion or the numeric section D
            ' fields, so those keep whatever CLS_Template_Fields defaults to.
            TemplateField.Letter = "B"
            TemplateField.Read_Only = False
            TemplateField.SectionType = "E"
            TemplateField.TabIndex = 15
            TemplateField.Width = 112
            TemplateFields_Collection.Add(TemplateField)

            TemplateField = New CLS_Template_Fields
            TemplateField.Coord_X = 5
            TemplateField.Coord_Y = 85
            TemplateField.Description = "Activo"
            TemplateField.Documentation = "Indica si la serie esta activa"
            TemplateField.FieldName = "Active"
            TemplateField.FieldType = "NUMERO"
            TemplateField.isMandatory = True
            TemplateField.Letter = "C"
            TemplateField.Read_Only = False
            TemplateField.SectionType = "E"
            TemplateField.TabIndex = 20
            TemplateField.Width = 112
            TemplateFields_Collection.Add(TemplateField)

            TemplateField = New CLS_Template_Fields
            TemplateField.Coord_X = 5
            TemplateField.Coord_Y = 105
            TemplateField.Description = "BookId"
            TemplateField.Documentation = "Indica el numero de book asignado a la serie"
            TemplateField.FieldName = "BookId"
            TemplateField.FieldType = "NUMERO"
            TemplateField.isMandatory = True
            TemplateField.Letter = "D"
            TemplateField.Read_Only = False
            TemplateField.SectionType = "E"
            TemplateField.TabIndex = 25
            TemplateField.Width = 112
            TemplateFields_Collection.Add(TemplateField)

            TemplateField = New CLS_Template_Fields
            TemplateField.Coord_X = 5
            TemplateField.Coord_Y = 125
            TemplateField.Description = "Es para Retenciones"
            TemplateField.Documentation = "Indica si la serie será para retenciones"
            TemplateField.FieldName = "IsRetencion"
            ' IsRetencion is the field that GetOrCreateFiltroSeriesRetenciones later filters on
            ' with isnull(IsRetencion,0)=1.
            TemplateField.FieldType = "SINO"
            TemplateField.isMandatory = True
            TemplateField.Read_Only = False
            TemplateField.SectionType = "E"
            TemplateField.TabIndex = 29
            TemplateField.Width = 112
            TemplateFields_Collection.Add(TemplateField)

            TemplateField = New CLS_Template_Fields
            TemplateField.Coord_X = 5
            TemplateField.Coord_Y = 145
            TemplateField.Description = "Timbra Factura?"
            TemplateField.Documentation = "Indica si la factura será sellada"
            TemplateField.FieldName = "TimbraFactura"
            TemplateField.FieldType = "TEXTO"
            TemplateField.isMandatory = True
            TemplateField.Length = 10
            TemplateField.Letter = ""
            TemplateField.Read_Only = False
            TemplateField.SectionType = "E"
            TemplateField.TabIndex = 30
            TemplateField.Width = 112
            TemplateFields_Collection.Add(TemplateField)

            TemplateField = New CLS_Template_Fields
            TemplateField.Coord_X = 5
            TemplateField.Coord_Y = 165
            TemplateField.Description = "Omitir Factura?"
            TemplateField.Documentation = "Indica si la factura podra ser Omitida al generar factura"
            TemplateField.FieldName = "OmitirFactura"
            TemplateField.FieldType = "SINO"
            TemplateField.isMandatory = True
            TemplateField.Length = 10
            TemplateField.Letter = ""
            TemplateField.Read_Only = False
            TemplateField.SectionType = "E"
            TemplateField.TabIndex = 31
            ' OmitirFactura is the only field given a DefaultValue (0) and the only one without a
            ' Width.
            TemplateField.DefaultValue = CInt(0)
            TemplateFields_Collection.Add(TemplateField)

            TemplateField = New CLS_Template_Fields
            TemplateField.Coord_X = 20
            TemplateField.Coord_Y = 85
            TemplateField.Description = "Numero Aprovacion"
            TemplateField.Documentation = "Numero de aprovacion SAT"
            TemplateField.FieldName = "ApprovalNumber"
            TemplateField.FieldType = "NUMERO"
            TemplateField.isMandatory = True
            TemplateField.Letter = "E"
            TemplateField.Read_Only = False
            ' ApprovalNumber is the only section D field at X 20; it shares Y 85 with ApprovalYear
            ' at X 5 and has the same TabIndex 31 as OmitirFactura.
            TemplateField.SectionType = "D"
            TemplateField.TabIndex = 31
            TemplateField.Width = 112
            TemplateFields_Collection.Add(TemplateField)

            TemplateField = New CLS_Template_Fields
            TemplateField.Coord_X = 5
            TemplateField.Coord_Y = 85
            TemplateField.Description = "Año Aprobacion"
            TemplateField.Documentation = "Año de aporbacion de la serie"
            TemplateField.FieldName = "ApprovalYear"
            TemplateField.FieldType = "NUMERO"
            TemplateField.isMandatory = True
            TemplateField.Letter = "F"
            TemplateField.Read_Only = False
            TemplateField.SectionType = "D"
            TemplateField.TabIndex = 32
            TemplateField.Width = 112
            TemplateFields_Collection.Add(TemplateField)

            TemplateField = New CLS_Template_Fields
            TemplateField.Coord_X = 5
            TemplateField.Coord_Y = 105
            TemplateField.Description = "Folio Inicial"
            TemplateField.Documentation = "Indica el primer folio de la serie"
            TemplateField.FieldName = "FirstFolio"
            TemplateField.FieldType = "NUMERO"
            TemplateField.isMandatory = True
            TemplateField.Letter = "G"
            TemplateField.Read_Only = False
            TemplateField.SectionType = "D"
            TemplateField.TabIndex = 35
            TemplateField.Width = 112
            TemplateFields_Collection.Add(TemplateField)

            TemplateField = New CLS_Template_Fields
            TemplateField.Coord_X = 5
            TemplateField.Coord_Y = 145
            TemplateField.Description = "Folio Final"
            TemplateField.Documentation = "Indica el ultimo folio de la serie"
            TemplateField.FieldName = "LastFolio"
            TemplateField.FieldType = "NUMERO"
            TemplateField.isMandatory = True
            TemplateField.Letter = "H"
            TemplateField.Read_Only = False
            TemplateField.SectionType = "D"
            TemplateField.TabIndex = 40
            TemplateField.Width = 112
            TemplateFields_Collection.Add(TemplateField)

            TemplateField = New CLS_Template_Fields
            TemplateField.Coord_X = 5
            TemplateField.Coord_Y = 165
            TemplateField.Description = "Serial Key"
            TemplateField.Documentation = "Llave de activacion de la serie"
            TemplateField.FieldName = "SerialKey"
            TemplateField.FieldType = "TEXTO"
            TemplateField.isMandatory = True
            TemplateField.Length = 500
            TemplateField.Letter = ""
            TemplateField.Read_Only = False
            TemplateField.SectionType = "D"
            TemplateField.TabIndex = 45
            TemplateField.Width = 400
            TemplateFields_Collection.Add(TemplateField)

            TemplateField = New CLS_Template_Fields
            TemplateField.Coord_X = 5
            TemplateField.Coord_Y = 185
            TemplateField.Description = "Archivo Folios"
            TemplateField.Documentation = "Archivo de Activacion de Folios"
            TemplateField.FieldName = "XmlFolios"
            TemplateField.FieldType = "TEXTO" ' String
            TemplateField.isMandatory = True
            TemplateField.Length = 1000
            TemplateField.Letter = ""
            TemplateField.Read_Only = False
            TemplateField.SectionType = "D"  'Detalle
            TemplateField.TabIndex = 50
            TemplateField.Width = 400
            TemplateFields_Collection.Add(TemplateField)


            Dim Template As New CLS_Template
            Template.Description = BookInfo.Name
            Template.Fields = TemplateFields_Collection
            Template.Version = TemplateVersion

            Return New CLS_BookStructure(_AssemblyName, BookInfo, Description, Template)
        Catch ex As Exception
            Dim msg As String = "eFact.GetSeriesBookStructure: " & ex.Message
            Console.WriteLine(msg)
            Throw New Exception(msg)
        End Try

    End Function

    ''' <summary>
    ''' Returns the id of the help lookup described as AYUDA-SeriesRetenciones, creating it on first
    ''' use, and returns 0 when no eFact_Folios book exists. The lookup matches on Description
    ''' alone. A new entry gets code AF4- plus the book id (book 12 gives AF4-12), the Series field
    ''' headed Serie, the book's header table and the retention-series filter.
    ''' </summary>
    Public Function GetOrCreateSeriesRetencionesHelp() As Integer
        Dim booId As Integer = New CLS_Book().GetId("eFact_Folios")
        Dim TableName As String = New CLS_MAESTRA().GetHeaderTableName("eFact_Folios")  'Busca el nombre de la Tabla de maestro de Folios
        Dim HelpId As Integer = 0

        If booId > 0 Then
            Dim TabEstDB As New CLS_HELP
            Dim TabComprobanteInfo As New CLS_TabEstInfo With {.Description = "AYUDA-SeriesRetenciones"}
            ' FindBy receives an object that holds only the Description. The same object is then
            ' filled in and inserted, so the new record keeps that description.
            Dim TabEstInfo As List(Of CLS_TabEstInfo) = TabEstDB.FindBy(TabComprobanteInfo)

            If TabEstInfo IsNot Nothing AndAlso TabEstInfo.Count > 0 Then
                HelpId = TabEstInfo.Item(0).Id
            Else
                TabComprobanteInfo.Field1 = "Series"
                TabComprobanteInfo.Code = $"AF4-{booId}"
                TabComprobanteInfo.Header1 = "Serie"
                TabComprobanteInfo.TableName = TableName
                ' The filter is fetched or created before the insert because its id is stored on
                ' the help record.
                TabComprobanteInfo.FilterId = GetOrCreateFiltroSeriesRetenciones()

                ' Insert's return value is taken as the new id and copied back onto the info
                ' object.
                TabComprobanteInfo.Id = TabEstDB.Insert(TabComprobanteInfo)
                HelpId = TabComprobanteInfo.Id
            End If
        End If

        Return HelpId
    End Function

    Public Function GetOrCreateFiltroSeriesRetenciones() As Integer
        ' Returns the id of the template filter described as Solo Series Retenciones, creating it
        ' when FindBy finds none. A new filter belongs to the eFact_Folios template, selects rows
        ' with isnull(IsRetencion,0)=1 and num_doc > 0, and carries one detail, @ftro1, testing
        ' IsRetencion in section E for equality with 1.
        Try
            Dim FilterId As Integer
            ' The book's template id is fetched up front; only the creation branch stores it on
            ' the filter.
            Dim TemplateId As Integer = New CLS_Book().GetBook("eFact_Folios").TemplateId
            Dim TemplateFiltersBal As New CLS_TemplateFilters

            'Si ya existe ese filtro lo envia, si no lo crea y lo envia
            TemplateFiltersBal.FilterDescription = "Solo Series Retenciones"
            ' FindBy is Shared and matches on the description set just above; when several filters
            ' match, the first one is used.
            Dim TemplateFiltersList As List(Of CLS_TemplateFilters) = CLS_TemplateFilters.FindBy(TemplateFiltersBal)
            If Not TemplateFiltersList Is Nothing AndAlso TemplateFiltersList.Count > 0 Then
                Return TemplateFiltersList.Item(0).FilterId
            Else
                TemplateFiltersBal.FilterDescription = "Solo Series Retenciones"
                TemplateFiltersBal.TemplateId = TemplateId
                ' FilterSelection holds the condition text, while the detail row describes the
                ' same test as a field, an operator and a default value.
                TemplateFiltersBal.FilterSelection = "isnull(IsRetencion,0)=1 and num_doc > 0"

                Dim TemplateFiltersDetBal As New CLS_TemplateFilters_Detail
                TemplateFiltersDetBal.VariableName = "@ftro1"
                TemplateFiltersDetBal.Concatena = "Y"
                TemplateFiltersDetBal.FieldName = "IsRetencion"
                TemplateFiltersDetBal.FieldDescription = "Sólo Series de Retenciones"
                TemplateFiltersDetBal.FieldBookType = "NUMERO"
                TemplateFiltersDetBal.SectionType = "E"
                TemplateFiltersDetBal.Operator = "="
                TemplateFiltersDetBal.DefValue = "1"

                TemplateFiltersBal.FilterCollection = New List(Of CLS_TemplateFilters_Detail)
                TemplateFiltersBal.FilterCollection.Add(TemplateFiltersDetBal)
                ' Save's return value is taken as the new filter id.
                FilterId = TemplateFiltersBal.Save
                Return FilterId
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function GetHelpSerie() As Integer
        ' Invoice-series counterpart of GetOrCreateSeriesRetencionesHelp: same lookup and creation
        ' steps, keyed on AYUDA-SeriesFacturacion and using the invoice-series filter. Both help
        ' records get the same AF4- code and differ only in description and filter.
        Dim booId As Integer = New CLS_Book().GetId("eFact_Folios")
        Dim TableName As String = New CLS_MAESTRA().GetHeaderTableName("eFact_Folios")  'Busca el nombre de la Tabla de maestro de Folios
        Dim HelpId As Integer = 0

        If booId > 0 Then
            Dim TabEstDB As New CLS_HELP
            Dim TabComprobanteInfo As New CLS_TabEstInfo With {.Description = "AYUDA-SeriesFacturacion"}
            Dim TabEstInfo As List(Of CLS_TabEstInfo) = TabEstDB.FindBy(TabComprobanteInfo)

            If TabEstInfo IsNot Nothing AndAlso TabEstInfo.Count > 0 Then
                HelpId = TabEstInfo.Item(0).Id
            Else
                TabComprobanteInfo.Field1 = "Series"
                TabComprobanteInfo.Code = $"AF4-{booId}"
                TabComprobanteInfo.Header1 = "Serie"
                TabComprobanteInfo.TableName = TableName
                TabComprobanteInfo.FilterId = GetOrCreateFiltroSeriesFacturacion()

                TabComprobanteInfo.Id = TabEstDB.Insert(TabComprobanteInfo)
                HelpId = TabComprobanteInfo.Id
            End If
        End If

        Return HelpId
    End Function

    'filtro para que aparezcan solo series de facturas (oeration type = 1 de factura)
    Public Function GetOrCreateFiltroSeriesFacturacion() As Integer
        ' Same find-or-create flow as GetOrCreateFiltroSeriesRetenciones, keyed on Solo Series
        ' Facturas. A new filter selects OperationType = 1 and num_doc > 0, with a single detail
        ' testing OperationType for equality with 1.
        Try
            Dim FilterId As Integer
            Dim TemplateId As Integer = New CLS_Book().GetBook("eFact_Folios").TemplateId
            Dim TemplateFiltersBal As New CLS_TemplateFilters

            'Si ya existe ese filtro lo envia, si no lo crea y lo envia
            TemplateFiltersBal.FilterDescription = "Solo Series Facturas"
            Dim TemplateFiltersList As List(Of CLS_TemplateFilters) = CLS_TemplateFilters.FindBy(TemplateFiltersBal)
            If Not TemplateFiltersList Is Nothing AndAlso TemplateFiltersList.Count > 0 Then
                Return TemplateFiltersList.Item(0).FilterId
            Else
                TemplateFiltersBal.FilterDescription = "Solo Series Facturas"
                TemplateFiltersBal.TemplateId = TemplateId
                TemplateFiltersBal.FilterSelection = "OperationType = 1 and num_doc > 0"  'ingreso

                Dim TemplateFiltersDetBal As New CLS_TemplateFilters_Detail
                TemplateFiltersDetBal.VariableName = "@ftro1"
                TemplateFiltersDetBal.Concatena = "Y"
                TemplateFiltersDetBal.FieldName = "OperationType"
                TemplateFiltersDetBal.FieldDescription = "Sólo Series de Facturas"
                TemplateFiltersDetBal.FieldBookType = "NUMERO"
                TemplateFiltersDetBal.SectionType = "E"
                TemplateFiltersDetBal.Operator = "="
                TemplateFiltersDetBal.DefValue = "1"

                TemplateFiltersBal.FilterCollection = New List(Of CLS_TemplateFilters_Detail)
                TemplateFiltersBal.FilterCollection.Add(TemplateFiltersDetBal)
                FilterId = TemplateFiltersBal.Save
                Return FilterId
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function GetSeriesNotasCreditoQueryPart() As String
        ' Returns, as a string, the credit-note series query part built by the DAO.
        Return m_SerieDAO.GetSeriesNotasCreditoQueryPart
    End Function

    'Este metodo se usa para llenar la libreria de series para PAGOS y solo trae ese tipo de Series
    Public Function GetSeriesPAG() As DataTable
        Return m_SerieDAO.GetSeriesPAG
    End Function

End Class
End Namespace
