' Business logic for the DIOT module. It creates or refreshes saved query reports whose SQL comes
' from embedded scripts, with table-name placeholders filled in. It wraps data-layer queries for
' payments, invoices and customs reports, and it flags invoice rows whose payment method, form of
' payment and paid status disagree. Customs text files are imported in two calls: LoadFiles scans
' a folder, unpacking each .zip into a sibling folder, and tags each .asc file with a type taken
' from its name; ImportFiles then reads each listed file, deletes stored rows with the same keys
' and saves every row through the per-type class chosen by the matching Select blocks. Progress
' and results reach the caller only through Callback events, so Callback must be assigned before
' either import call.
Imports System.IO
Imports System.Linq
Imports System.Text
Imports System.Windows.Forms
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.DIOT
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.DIOT
Imports LORVAVEX.PROCNASA.BackgroundTask
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

Namespace BusinessLayer.DIOT
    ''' <summary>
    ''' Holds one data-layer object, one country catalog and the import file list for the life of
    ''' the instance, so one instance serves a whole scan-then-import cycle.
    ''' </summary>
    Public Class CLS_DIOT_BAL

        ''' <summary>
        ''' Only the Guardata name is compared by GetPagos and GetFacturas. Every other origin
        ''' string, including ContaNet, an empty string or an unknown value, falls through to the
        ''' AuditaNet queries.
        ''' </summary>
        Enum Origen
            Guardata
            AuditaNet
            ContaNet
        End Enum

#Region " Propiedades "

        ''' <summary>
        ''' Created in the constructor and never replaced, so ConnectionString and every query
        ''' method read and write this one object.
        ''' </summary>
        Private DIOTDAL As CLS_DIOT_DAL
        ''' <summary>
        ''' Country catalog read from the workbook in the constructor. GetCountryCode reads only its
        ''' first table.
        ''' </summary>
        Private dtPaises As DataSet
        ''' <summary>
        ''' The path is relative, so it resolves against the process's current directory, the same
        ''' base the constructor uses to create the Temp folder.
        ''' </summary>
        Private FileNameCatalogoPaises As String = "Temp/CatalogosPaises.xlsx"

        ''' <summary>
        ''' Shared instance used by getColumns and Save for the general-data type. getEntityObject
        ''' builds its own local instance instead.
        ''' </summary>
        Private DatosGeneralesBAL As CLS_DatosGenerales_BAL
        ''' <summary>
        ''' Used only by EliminarFilas to turn a logical book name into the physical table name to
        ''' delete from.
        ''' </summary>
        Private MaestraDal As CLS_MAESTRA

        ''' <summary>
        ''' Holds the table name that EliminarFilas resolved most recently. It is overwritten on
        ''' each call and not read anywhere else here.
        ''' </summary>
        Private BookName As String
        Private counter As Integer

        Public Const FilePath As String = "ConfigurationDIOT<0>.xml"

        ''' <summary>
        ''' Receives every progress, file-list, finish and error event. LoadFiles, ImportFiles, and
        ''' LoadDataFiles when called with Num of zero or more all dereference it without a check.
        ''' </summary>
        Public Property Callback As CLS_BackgroundCallBack

        ''' <summary>
        ''' Forwards to DIOTDAL with no copy of its own, so a value set here is the one the data
        ''' layer and the stored-procedure checks in this class use.
        ''' </summary>
        Public Property ConnectionString() As String
            Get
                Return DIOTDAL.ConnectionString
            End Get
            Set(ByVal value As String)
                DIOTDAL.ConnectionString = value
            End Set
        End Property

        ''' <summary>
        ''' Filled by LoadFiles and LoadFiles_ with the columns No, Directorio, FilePath, FileName,
        ''' Type and Status; it is the shape ImportFiles expects back from the caller.
        ''' </summary>
        Private dtFiles As New DataTable
        ''' <summary>
        ''' Running file number shared by LoadFiles and LoadFiles_. LoadFiles resets it to 0, so
        ''' numbers continue across the root folder and every unpacked zip of one scan.
        ''' </summary>
        Private No As Integer = 0

#End Region

#Region " Constructores "

        ''' <summary>
        ''' Prepares the country catalog before any other member needs it. Any failure in the
        ''' catalog step is rethrown with the prefix "New:", and the instance is then not created.
        ''' </summary>
        Public Sub New()
            Try
                DIOTDAL = New CLS_DIOT_DAL

                ' The Temp folder must exist before WriteFile writes the catalog into it.
                Dim Directory As String = Path.Combine(System.Environment.CurrentDirectory, "Temp")
                If Not System.IO.Directory.Exists(Directory) Then
                    System.IO.Directory.CreateDirectory(Directory)
                End If

                ' The embedded workbook is written only when the file is absent, so a file left
                ' from an earlier run is reused as it stands and is not refreshed.
                If Not System.IO.File.Exists(FileNameCatalogoPaises) Then
                    CLS_FileAccess.WriteFile(FileNameCatalogoPaises, My.Resources.CatalogoPaises)
                End If

                dtPaises = New DataSet
                ' Replaces the empty DataSet created on the line above with the sheets read from
                ' the workbook.
                dtPaises = CLS_Excel.GetExcelDataSet(FileNameCatalogoPaises)

            Catch ex As Exception
                Throw New Exception(String.Format("New: {0}", ex.Message))
            End Try

            ' These two are created outside the Try, so they exist only when the catalog step
            ' succeeded.
            DatosGeneralesBAL = New CLS_DatosGenerales_BAL
            MaestraDal = New CLS_MAESTRA
        End Sub

#End Region

        ''' <summary>
        ''' Thin pass-through to the data layer. Any error is rethrown with the method name prefixed
        ''' so the source shows in the message.
        ''' </summary>
        Public Function GetDIOT(ByVal Year As Integer, ByVal Month As Integer) As DataTable
            Try
                Return DIOTDAL.GetDIOT(Year, Month)
            Catch ex As Exception
                Throw New Exception(String.Format("GetDIOT: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Ensures the saved query report "Pagos_DIOT" exists and returns its Id. The SQL comes
        ''' from an embedded script whose placeholders are replaced by the physical names of the
        ''' master, payment-complement and invoice-header tables. It returns 0 when no master table
        ''' name is configured.
        ''' </summary>
        Public Function GetPayments() As Integer
            Try
                Dim objMaestra As New CLS_MAESTRA
                Dim HeaderAuxiliar As String = objMaestra.GetHeaderTableName("gMaestra")
                Dim gMaestra As String = objMaestra.GetHeaderTableName("gMaestra")
                Dim ComplementosPagosDoctoRelacionado As String = objMaestra.GetHeaderTableName("ComplementosPagosDoctoRelacionado")
                Dim ComplementosPagosPago As String = objMaestra.GetHeaderTableName("ComplementosPagosPago")

                Dim gComprobanteENC As String = objMaestra.GetHeaderTableName("gComprobanteENC")

                ' With no master table configured, no report is created or saved and the caller
                ' gets 0.
                If String.IsNullOrEmpty(HeaderAuxiliar) Then Return 0

                ' Each Replace swaps one literal placeholder for a table name. A placeholder
                ' missing from the script is simply left alone, and a name that comes back empty
                ' removes the placeholder from the text.
                Dim SQLStatement As String = My.Resources.scr_PagosDIOT.ToString()
                SQLStatement = SQLStatement.Replace("<GMAESTRA>", gMaestra)
                SQLStatement = SQLStatement.Replace("<COMPLEMENTOSPAGOSDOCTORELACIONADO>", ComplementosPagosDoctoRelacionado)
                SQLStatement = SQLStatement.Replace("<COMPLEMENTOSPAGOSPAGO>", ComplementosPagosPago)
                SQLStatement = SQLStatement.Replace("<GCOMPROBANTEENC>", gComprobanteENC)

                Dim bllReport As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL
                ' Looked up by name, so repeated calls reuse the same report record instead of
                ' adding a new one each time.
                Dim ReportInfoREP As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo = bllReport.GetReport("Pagos_DIOT")
                ' A missing report, or one with no valid Id, is replaced by a new, unsaved report
                ' object.
                If ReportInfoREP Is Nothing OrElse ReportInfoREP.Id <= 0 Then
                    ReportInfoREP = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo
                End If

                With ReportInfoREP
                    .SQLStatement = SQLStatement
                    .Name = "Pagos_DIOT"
                    .ReportType = LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.Consulta
                    .Description = "Reporte de pagos DIOT"

                    ' Two required numeric prompts, year then month, bound to the @ANIO and @MES
                    ' parameters. Each carries the Id of a help list looked up by name.
                    Dim ListQuestion As New List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo)
                    Dim HelpBLL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_HELP
                    Dim templateRepQ As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo
                    templateRepQ.FilterName = "@ANIO"
                    templateRepQ.FilterPrompt = "Año"
                    templateRepQ.HelpId = HelpBLL.GetHelpId("AYUDA-Anios-")
                    templateRepQ.FieldType = "NUMERO"
                    templateRepQ.CompareOperator = "="
                    templateRepQ.Obligatorio = True
                    ListQuestion.Add(templateRepQ)

                    templateRepQ = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo
                    templateRepQ.FilterName = "@MES"
                    templateRepQ.FilterPrompt = "Mes"
                    templateRepQ.HelpId = HelpBLL.GetHelpId("AYUDA-Meses-")
                    templateRepQ.FieldType = "NUMERO"
                    templateRepQ.CompareOperator = "="
                    templateRepQ.Obligatorio = True
                    ListQuestion.Add(templateRepQ)

                    ' A new report always gets the update flag, so it is always saved the first
                    ' time.
                    If ReportInfoREP.Id <= 0 Then
                        ReportInfoREP.ActualizarPorChk = True
                    End If

                    ' An existing report is re-saved with the fresh SQL and prompts only when its
                    ' stored update flag is set. Otherwise the values assigned above stay on this
                    ' in-memory object and the stored Id is returned unchanged.
                    If ReportInfoREP.ActualizarPorChk Then
                        Return bllReport.Save(ReportInfoREP, ListQuestion)
                    Else
                        If ReportInfoREP.Id > 0 Then
                            Return ReportInfoREP.Id
                        End If
                    End If
                End With
            Catch ex As Exception
                Throw New Exception(String.Format("GetPayment: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Same create-or-refresh flow as GetPayments, for the report "Facturas_DIOT". Its script
        ''' also takes the invoice detail table and the product-tax table.
        ''' </summary>
        Public Function GetFacturasDIOT() As Integer
            Try
                Dim objMaestra As New CLS_MAESTRA
                Dim HeaderAuxiliar As String = objMaestra.GetHeaderTableName("gMaestra")
                Dim gMaestra As String = objMaestra.GetHeaderTableName("gMaestra")
                Dim ComplementosPagosDoctoRelacionado As String = objMaestra.GetHeaderTableName("ComplementosPagosDoctoRelacionado")
                Dim ComplementosPagosPago As String = objMaestra.GetHeaderTableName("ComplementosPagosPago")
                Dim gComprobanteENC As String = objMaestra.GetHeaderTableName("gComprobanteENC")
                ' The detail table is resolved from the invoice-header book name, through
                ' GetDetailTableName rather than GetHeaderTableName.
                Dim gComprobanteDET As String = objMaestra.GetDetailTableName("gComprobanteENC")
                Dim gImpuestoProducto As String = objMaestra.GetHeaderTableName("gImpuestoProducto")

                If String.IsNullOrEmpty(HeaderAuxiliar) Then Return 0

                Dim SQLStatement As String = My.Resources.scr_FacturasDIOT.ToString()
                SQLStatement = SQLStatement.Replace("<GMAESTRA>", gMaestra)
                SQLStatement = SQLStatement.Replace("<COMPLEMENTOSPAGOSDOCTORELACIONADO>", ComplementosPagosDoctoRelacionado)
                SQLStatement = SQLStatement.Replace("<COMPLEMENTOSPAGOSPAGO>", ComplementosPagosPago)
                SQLStatement = SQLStatement.Replace("<GCOMPROBANTEENC>", gComprobanteENC)
                SQLStatement = SQLStatement.Replace("<GCOMPROBANTEENCDET>", gComprobanteDET)
                SQLStatement = SQLStatement.Replace("<GIMPUESTOSPRODUCTOS>", gImpuestoProducto)

                Dim bllReport As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL
                Dim ReportInfoREP As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo = bllReport.GetReport("Facturas_DIOT")
                If ReportInfoREP Is Nothing OrElse ReportInfoREP.Id <= 0 Then
                    ReportInfoREP = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo
                End If

                With ReportInfoREP
                    .SQLStatement = SQLStatement
                    .Name = "Facturas_DIOT"
                    .ReportType = LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.Consulta
                    .Description = "Reporte de Facturas DIOT"

                    Dim ListQuestion As New List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo)
                    Dim HelpBLL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_HELP
                    Dim templateRepQ As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo
                    templateRepQ.FilterName = "@ANIO"
                    templateRepQ.FilterPrompt = "Año"
                    templateRepQ.HelpId = HelpBLL.GetHelpId("AYUDA-Anios-")
                    templateRepQ.FieldType = "NUMERO"
                    templateRepQ.CompareOperator = "="
                    templateRepQ.Obligatorio = True
                    ListQuestion.Add(templateRepQ)

                    templateRepQ = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo
                    templateRepQ.FilterName = "@MES"
                    templateRepQ.FilterPrompt = "Mes"
                    templateRepQ.HelpId = HelpBLL.GetHelpId("AYUDA-Meses-")
                    templateRepQ.FieldType = "NUMERO"
                    templateRepQ.CompareOperator = "="
                    templateRepQ.Obligatorio = True
                    ListQuestion.Add(templateRepQ)

                    ' As in GetPayments, a report with no Id is forced to save, and an existing
                    ' one is re-saved only if its update flag is set.
                    If .Id <= 0 Then .ActualizarPorChk = True

                    If .ActualizarPorChk Then
                        Return bllReport.Save(ReportInfoREP, ListQuestion)
                    Else
                        If .Id > 0 Then
                            Return .Id
                        End If
                    End If
                End With
            Catch ex As Exception
                Throw New Exception(String.Format("GetFacturasDIOT: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Create-or-refresh for "Reporte_PedimentosYPartidas_DIOT". Unlike the invoice and payment
        ''' reports, its script is used with no placeholder replacement and no check for a master
        ''' table.
        ''' </summary>
        Public Function GetOrCreateReportPedimentosPartidas() As Integer
            Try
                ' No table names are substituted, so this script has to work as embedded.
                Dim SQLStatement As String = My.Resources.scr_PartidasPedimentos_DIOT.ToString()

                Dim bllReport As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL
                Dim ReportInfoREP As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo = bllReport.GetReport("Reporte_PedimentosYPartidas_DIOT")
                If ReportInfoREP Is Nothing OrElse ReportInfoREP.Id <= 0 Then
                    ReportInfoREP = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo
                End If

                With ReportInfoREP
                    .SQLStatement = SQLStatement
                    .Name = "Reporte_PedimentosYPartidas_DIOT"
                    .ReportType = LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.Consulta
                    .Description = "Reporte de Pedimentos y partidas - DIOT"

                    Dim ListQuestion As New List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo)
                    Dim HelpBLL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_HELP
                    Dim templateRepQ As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo
                    templateRepQ.FilterName = "@ANIO"
                    templateRepQ.FilterPrompt = "Año"
                    templateRepQ.HelpId = HelpBLL.GetHelpId("AYUDA-Anios-")
                    templateRepQ.FieldType = "NUMERO"
                    templateRepQ.CompareOperator = "="
                    templateRepQ.Obligatorio = True
                    ListQuestion.Add(templateRepQ)

                    templateRepQ = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo
                    templateRepQ.FilterName = "@MES"
                    templateRepQ.FilterPrompt = "Mes"
                    templateRepQ.HelpId = HelpBLL.GetHelpId("AYUDA-Meses-")
                    templateRepQ.FieldType = "NUMERO"
                    templateRepQ.CompareOperator = "="
                    templateRepQ.Obligatorio = True
                    ListQuestion.Add(templateRepQ)

                    ' A third required prompt for @TIPO. It is free text with no help list, unlike
                    ' the year and month prompts.
                    templateRepQ = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo
                    templateRepQ.FilterName = "@TIPO"
                    templateRepQ.FilterPrompt = "Tipo"
                    templateRepQ.FieldType = "TEXTO"
                    templateRepQ.CompareOperator = "="
                    templateRepQ.Obligatorio = True
                    ListQuestion.Add(templateRepQ)

                    If ReportInfoREP.Id <= 0 Then
                        ReportInfoREP.ActualizarPorChk = True
                    End If

                    If ReportInfoREP.ActualizarPorChk Then
                        Return bllReport.Save(ReportInfoREP, ListQuestion)
                    Else
                        If ReportInfoREP.Id > 0 Then
                            Return ReportInfoREP.Id
                        End If
                    End If
                End With
            Catch ex As Exception
                Throw New Exception(String.Format("GetPayment: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Creates or refreshes the "Guardata_DIOT" query report (per supplier, the base and VAT paid
        ''' in the month) the way GetFacturasDIOT does, and returns its Id.
        ''' </summary>
        Public Function GetOrCreateReportDIOT() As Integer
            Try
                ' The report name comes from a constant on the data-layer class, so the name saved
                ' here and the name the data layer queries by come from one source.
                Return SaveReportDIOT(CLS_DIOT_DAL.ReportDIOT, My.Resources.scr_GuardataDIOT, "Reporte DIOT por proveedor")
            Catch ex As Exception
                Throw New Exception(String.Format("GetOrCreateReportDIOT: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' The same for "Reporte_DIOT": each invoice paid in the month, with its supplier's DIOT keys.
        ''' </summary>
        Public Function GetOrCreateReporteDIOT() As Integer
            Try
                ' Shares SaveReportDIOT with GetOrCreateReportDIOT and differs only in name,
                ' script and description.
                Return SaveReportDIOT(CLS_DIOT_DAL.ReporteDIOT, My.Resources.scr_ReporteDIOT, "Reporte de pagos DIOT por proveedor")
            Catch ex As Exception
                Throw New Exception(String.Format("GetOrCreateReporteDIOT: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Shared create-or-refresh used by the two report methods above. It returns 0 when no
        ''' master table is configured, the stored Id when the existing report's update flag is off,
        ''' and otherwise the result of Save.
        ''' </summary>
        Private Function SaveReportDIOT(ByVal Name As String, ByVal SQLStatement As String, ByVal Description As String) As Integer
            Dim objMaestra As New CLS_MAESTRA
            Dim gMaestra As String = objMaestra.GetHeaderTableName("gMaestra")
            ' The master table is resolved before any lookup so that, without it, nothing is read
            ' from or written to the report store.
            If String.IsNullOrEmpty(gMaestra) Then Return 0
            SQLStatement = SQLStatement.Replace("<GMAESTRA>", gMaestra)
            ' Only these three placeholders are filled here. A script that uses the invoice header
            ' or detail placeholders keeps them as literal text.
            SQLStatement = SQLStatement.Replace("<COMPLEMENTOSPAGOSDOCTORELACIONADO>", objMaestra.GetHeaderTableName("ComplementosPagosDoctoRelacionado"))
            SQLStatement = SQLStatement.Replace("<COMPLEMENTOSPAGOSPAGO>", objMaestra.GetHeaderTableName("ComplementosPagosPago"))

            Dim bllReport As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL
            Dim ReportInfoREP As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo = bllReport.GetReport(Name)
            ' A new report object starts with the update flag set, so the check below lets it
            ' through to Save.
            If ReportInfoREP Is Nothing OrElse ReportInfoREP.Id <= 0 Then
                ReportInfoREP = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo With {.ActualizarPorChk = True}
            End If
            ' The flag is checked before the object is changed, so an existing report whose update
            ' flag is off is returned exactly as stored.
            If Not ReportInfoREP.ActualizarPorChk Then Return ReportInfoREP.Id

            With ReportInfoREP
                .SQLStatement = SQLStatement
                .Name = Name
                .ReportType = LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.Consulta
                .Description = Description
            End With
            Dim HelpBLL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_HELP
            ' The prompt list is the same required year and month pair that the other report
            ' methods build line by line.
            Return bllReport.Save(ReportInfoREP, New List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo) From {
                New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo With {.FilterName = "@ANIO", .FilterPrompt = "Año", .HelpId = HelpBLL.GetHelpId("AYUDA-Anios-"), .FieldType = "NUMERO", .CompareOperator = "=", .Obligatorio = True},
                New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo With {.FilterName = "@MES", .FilterPrompt = "Mes", .HelpId = HelpBLL.GetHelpId("AYUDA-Meses-"), .FieldType = "NUMERO", .CompareOperator = "=", .Obligatorio = True}})
        End Function

        ''' <summary>
        ''' Asks the database whether an object with this name exists in sysobjects. Any object type
        ''' counts, not only procedures.
        ''' </summary>
        Private Function VerifyIfStoredExist(ByVal StoredName As String) As Boolean
            Try
                Dim script As New StringBuilder
                ' The name is put into the script as a string literal, with each single quote
                ' doubled so a quote inside the name cannot end the literal early.
                script.AppendLine("IF EXISTS (SELECT * FROM sysobjects WHERE name='" & Replace(StoredName, "'", "''") & "') BEGIN")
                script.AppendLine("SELECT 1")
                script.AppendLine("END")
                script.AppendLine("ELSE BEGIN")
                script.AppendLine("SELECT 0")
                script.AppendLine("END")

                ' The scalar 1 or 0 is converted to the Boolean return value, so 1 gives True.
                Return SqlHelper.ExecuteScalar(script.ToString(), ConnectionString)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Installs or updates two stored procedures from embedded scripts, but only in a database
        ''' that has a GMAESTRASAT table. Each script is switched from CREATE to ALTER when the
        ''' procedure already exists, so running this again updates the procedure instead of failing
        ''' because it already exists.
        ''' </summary>
        Public Sub VerifyDefaultStoredProcedures()
            Try
                If SqlHelper.TableExists("GMAESTRASAT", ConnectionString) Then
                    'usp_FACTURAS_DIOT_AUDITANET
                    Dim ScriptSTR As String = My.Resources.sp_FacturasDIOT_AUDITANET
                    ' The existence check must run before the script is executed, because it
                    ' decides whether the text says CREATE or ALTER.
                    If VerifyIfStoredExist("usp_FACTURAS_DIOT_AUDITANET") Then
                        ' Replace changes every occurrence of the phrase in the script, not only
                        ' the header.
                        ScriptSTR = ScriptSTR.Replace("CREATE PROCEDURE", "ALTER PROCEDURE")
                    End If
                    ' The first procedure is installed before the second is checked, so a failure
                    ' here stops the second from being touched and is rethrown with the method
                    ' name.
                    SqlHelper.ExecuteNonQuery(ScriptSTR, ConnectionString)

                    'usp_PAGOS_DIOT_AUDITANET
                    ScriptSTR = My.Resources.sp_PagosDIOT_AUDITANET
                    If VerifyIfStoredExist("usp_PAGOS_DIOT_AUDITANET") Then
                        ScriptSTR = ScriptSTR.Replace("CREATE PROCEDURE", "ALTER PROCEDURE")
                    End If
                    SqlHelper.ExecuteNonQuery(ScriptSTR, ConnectionString)
                End If
            Catch ex As Exception
                Throw New Exception(String.Format("VerifyDefaultStoredProcedures: {0}", ex.Message))
            End Try
        End Sub

        ''' <summary>
        ''' Routes to the Guardata payment query when Origin equals the name of Origen.Guardata, and
        ''' to the AuditaNet query otherwise.
        ''' </summary>
        Public Function GetPagos(ByVal Year As Integer, ByVal Month As Integer, ByVal Origin As String) As DataTable
            Try
                ' Enum.GetName gives "Guardata", so the caller must pass that exact text to get
                ' the Guardata query.
                If Origin = [Enum].GetName(GetType(Origen), Origen.Guardata) Then
                    Return DIOTDAL.GetPagos(Year, Month)
                Else 'auditanet

                    Return DIOTDAL.GetPagosAuditaNet(Year, Month)

                End If
            Catch ex As Exception
                Throw New Exception(String.Format("GetPagos:  {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Same origin routing as GetPagos, for invoices.
        ''' </summary>
        Public Function GetFacturas(ByVal Year As Integer, ByVal Month As Integer, ByVal Origin As String) As DataTable
            Try
                If Origin = [Enum].GetName(GetType(Origen), Origen.Guardata) Then
                    Return DIOTDAL.GetFacturas(Year, Month)
                Else
                    Return DIOTDAL.GetFacturasAuditaNet(Year, Month)
                End If
            Catch ex As Exception
                Throw New Exception(String.Format("GetFacturas: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Pass-through to the data layer. Errors are rethrown with this method's name prefixed.
        ''' </summary>
        Public Function GetReporteDIOT(ByVal Year As Integer, ByVal Month As Integer) As DataTable
            Try
                Return DIOTDAL.GetReporteDIOT(Year, Month)
            Catch ex As Exception
                Throw New Exception(String.Format("GetReporteDIOT: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Type is passed through unchanged to the data layer, which uses it to filter the customs
        ''' rows.
        ''' </summary>
        Public Function GetReportePartidasPedimentos(ByVal Year As Integer, ByVal Month As Integer, ByVal Type As String) As DataTable
            Try
                Return DIOTDAL.GetReportePartidasPedimentos(Year, Month, Type)
            Catch ex As Exception
                Throw New Exception(String.Format("GetReportePartidasPedimentos: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Marks each invoice row in place and gives back no value, so the caller reads the result
        ''' from the table itself. Each row is numbered from 0 and gets HasError 0 or 1 and an
        ''' optional Mensaje. The table must already have ID, Aplica, MetodoPago, FormaDePago and
        ''' Pagado columns; a missing one raises an error that is rethrown with the method name.
        ''' </summary>
        Public Function ValidadorFacturas(ByRef dtFacturas As DataTable)
            Try
                ' The two result columns are added only if absent, so the method can run on the
                ' same table again. Each pass resets HasError and Aplica and rebuilds Mensaje, but
                ' a row whose new message is empty keeps the Mensaje from the previous run.
                If Not dtFacturas.Columns.Contains("Mensaje") Then dtFacturas.Columns.Add("Mensaje", GetType(String))
                If Not dtFacturas.Columns.Contains("HasError") Then dtFacturas.Columns.Add("HasError", GetType(String))
                ' Moves Aplica to the first column position, which only changes where the column
                ' appears.
                dtFacturas.Columns("Aplica").SetOrdinal(0)

                Dim ID As Integer = 0
                For Each itm As DataRow In dtFacturas.Rows
                    ' IDs follow row order starting at 0. Every row is re-marked as applicable
                    ' with no error before the checks run.
                    itm("ID") = ID
                    itm("HasError") = 0
                    itm("Aplica") = 1

                    Dim Mensaje As String = String.Empty
                    ' A null or empty payment method adds a message but does not set HasError on
                    ' its own. IsDBNull is tested first, and OrElse skips the string test for null
                    ' values.
                    If IsDBNull(itm("MetodoPago")) OrElse String.IsNullOrEmpty(itm("MetodoPago")) Then
                        Mensaje += "No se encontró el Metodo de pago, "
                    End If

                    If IsDBNull(itm("FormaDePago")) OrElse String.IsNullOrEmpty(itm("FormaDePago")) Then
                        Mensaje += "No se encontró la forma de pago, "
                    End If


                    ' PUE paired with form 99 is flagged, as is PPD paired with any form other
                    ' than 99. For example, PPD with an empty form converts to "", which is not
                    ' "99", so the row gets HasError 1 and the mismatch message along with the
                    ' missing-form message.
                    If Convert.ToString(itm("MetodoPago")) = "PUE" AndAlso Convert.ToString(itm("FormaDePago")) = "99" Then
                        Mensaje += "La forma de pago no corresponde al Metodo de pago, "
                        itm("HasError") = 1
                    ElseIf Convert.ToString(itm("MetodoPago")) = "PPD" AndAlso Convert.ToString(itm("FormaDePago")) <> "99" Then
                        itm("HasError") = 1
                        Mensaje += "La forma de pago no corresponde al Metodo de pago, "
                    End If

                    ' The paid status is compared in upper case, so "Parcial" and "PARCIAL" both
                    ' match. Any value other than these two adds nothing.
                    If itm("Pagado").ToString().ToUpper() = "NO PAGADO" Then
                        Mensaje += "El pago no fue encontrado, "
                        itm("HasError") = 1
                    ElseIf itm("Pagado").ToString().ToUpper() = "PARCIAL" Then
                        Mensaje += "Pagado parcialmente, "
                        itm("HasError") = 1
                    End If

                    ' Messages build up with a trailing ", ". A PPD row with form 03 that is
                    ' marked Parcial ends as "La forma de pago no corresponde al Metodo de pago,
                    ' Pagado parcialmente, ".
                    If Not String.IsNullOrEmpty(Mensaje) Then
                        itm("Mensaje") = Mensaje
                    End If
                    ID += 1
                Next
            Catch ex As Exception
                Throw New Exception(String.Format("ValidadorFacturas: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Pass-through that asks the data layer for the XML of one invoice by UUID.
        ''' </summary>
        Public Function getXMLAuditaNet(ByVal UUID As String) As String
            Try
                Return DIOTDAL.getXMLAuditaNet(UUID)
            Catch ex As Exception
                Throw New Exception(String.Format("getXMLAuditaNet: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Second step of the import. For each file row from LoadFiles it parses the file, deletes
        ''' stored rows that share its keys, saves each parsed row, and reports progress per file
        ''' through Callback. A failure in one file is reported and the loop goes on to the next
        ''' file. Afterwards it removes the folders that LoadFiles unpacked from zip files.
        ''' </summary>
        Public Sub ImportFiles(ByVal Dtfiles As DataTable)
            Try
                Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "LOAD"})
                Dim counter As Integer = 0
                ' Local numbering for progress events. It shadows the No field and counts files in
                ' the order of Dtfiles, starting at 0.
                Dim No As Integer = 0

                For Each itm As DataRow In Dtfiles.Rows
                    Try
                        ' Passing No makes LoadDataFiles send a line-count progress event for this
                        ' file's row.
                        Dim dt As DataTable = LoadDataFiles(itm("FilePath"), itm("Type"), No)

                        ' A missing file gives Nothing and an empty file gives no rows. Both go to
                        ' the "no records" message instead of deleting or saving.
                        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then

                            counter = 1
                            Dim Type As String = Convert.ToString(itm("Type"))
                            ' A file whose name matched no type still parses into a table with no
                            ' columns but with one row per data line, so the type check has to
                            ' come here, before any delete or save.
                            If String.IsNullOrEmpty(Type) Then
                                Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "UPDATEROW", .IntValue = No, .MssgGral = "No se encontró el tipo de archivo"})
                                Continue For
                            End If

                            ' Rows are keyed by Clave, the composite key LoadDataFiles builds in
                            ' column 0, except for Resumen files, which are keyed by NumFolio.
                            Dim IdRowEncabezado As String = String.Format("Clave")
                            If Type.Equals("Resumen") Then
                                IdRowEncabezado = "NumFolio"
                            End If

                            If dt IsNot Nothing Then
                                ' Reduces the rows to their distinct key values, so each key is
                                ' deleted once however many rows share it.
                                Dim result = (From row In dt.AsEnumerable
                                              Group row By Key = (New With {.Clave = row(IdRowEncabezado)}).Clave
                                              Into Group
                                              Select New With {.Clave = Key.ToString})

                                Dim dtfolios = ConvertToDataTable(result)
                                ' For keys A-1 and O'B this gives 'A-1' and 'O''B', and the join
                                ' below gives 'A-1','O''B', a quoted list ready for the delete.
                                Dim array = claves(dtfolios)
                                Dim DIOTS As String = String.Empty
                                If array IsNot Nothing Then DIOTS = String.Join(",", CType(array, String()))
                                ' Existing rows with these keys are removed before saving, so
                                ' importing the same file again replaces its data instead of
                                ' doubling it.
                                EliminarFilas(DIOTS, Type)
                            End If

                            For Each fila As DataRow In dt.Rows
                                ' This event reports under the file row's own No value, while the
                                ' other events in this loop use the local counter.
                                Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "UPDATEROW", .IntValue = itm("No"), .MssgGral = String.Format("Importando registro {0} de {1}", counter, dt.Rows.Count)})
                                Save(fila, Type)
                                counter += 1
                            Next

                            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "UPDATEROW", .IntValue = No, .MssgGral = String.Format("Completado")})
                        Else
                            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "UPDATEROW", .IntValue = No, .MssgGral = String.Format("No se encontraron registros")})
                        End If
                    Catch ex As Exception
                        Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "UPDATEROW", .IntValue = No, .MssgGral = String.Format("Registro: {0} - Error: {1}", counter, ex.Message)})
                    Finally
                        ' Runs on success, on failure and on Continue For, so the file number
                        ' stays in step with the row position in Dtfiles.
                        No += 1
                    End Try

                Next

                ' Distinct Directorio values: the scanned folder for loose .asc files, or the zip
                ' file's full path for unpacked ones.
                Dim ResultF = (From row In Dtfiles.AsEnumerable
                               Group row By Key = (New With {.file = row("Directorio")}).file
                               Into Group
                               Select New With {.file = Key.ToString})

                Dim Resultadofolios = ConvertToDataTable(ResultF)
                If Resultadofolios IsNot Nothing Then
                    If Dtfiles.Rows.Count > 0 Then
                        For Each row As DataRow In Resultadofolios.Rows
                            Try
                                ' Only zip sources are cleaned up, so a folder scanned directly is
                                ' never deleted.
                                If row("file").ToString().ToUpper().Contains(".ZIP") Then
                                    ' Removing the extension gives the folder LoadFiles extracted
                                    ' into, for example C:\in\lote.zip gives C:\in\lote. A failed
                                    ' delete is ignored so the remaining folders are still tried.
                                    If System.IO.Directory.Exists(row("file").ToString().Replace(".zip", "").Replace(".ZIP", "")) Then
                                        System.IO.Directory.Delete(row("file").ToString().Replace(".zip", "").Replace(".ZIP", ""), True)
                                    End If
                                End If
                            Catch ex As Exception

                            End Try
                        Next


                    End If

                End If

                ' Sent after all files and cleanup, even when some files failed, since those
                ' failures are caught per file.
                Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "FINISHED", .MssgGral = "Proceso Finalizado Correctamente"})

            Catch ex As Exception
                Throw New Exception(String.Format("LoadFiles: {0}", ex.Message))
            End Try
        End Sub

        ''' <summary>
        ''' Builds one quoted SQL string literal per Clave value, with embedded single quotes
        ''' doubled. On failure it returns Nothing, which ImportFiles treats as no keys.
        ''' </summary>
        Private Function claves(ByVal dts As DataTable) As Array
            ' Upper bound Count - 1, so an empty table gives an empty array rather than an error.
            Dim Array(dts.Rows.Count - 1) As String
            Dim index As Integer = 0
            Try
                For Each row As DataRow In dts.Rows
                    Array(index) = String.Format("'{0}'", Convert.ToString(row("Clave")).Replace("'", "''"))
                    index += 1
                Next

                Return Array
            Catch ex As Exception

            End Try

        End Function

        ''' <summary>
        ''' First step of the import. It rebuilds dtFiles from the .asc files in the folder, then
        ''' from each .zip, which is unpacked into a folder named after it and scanned the same way,
        ''' and sends the list as UPDATEFILES. Errors are reported as an ERROR event instead of
        ''' being thrown.
        ''' </summary>
        Public Sub LoadFiles(ByVal DirectoryPath As String)
            Try
                Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "LOAD"})

                ' A new table on every call, so a second scan never carries rows from an earlier
                ' one.
                dtFiles = New DataTable
                dtFiles.Columns.Add("No", GetType(String))
                dtFiles.Columns.Add("Directorio", GetType(String))
                dtFiles.Columns.Add("FilePath", GetType(String))
                dtFiles.Columns.Add("FileName", GetType(String))
                dtFiles.Columns.Add("Type", GetType(String))
                dtFiles.Columns.Add("Status", GetType(String))

                ' Both searches look only at the top level of the folder.
                Dim filesAsc() As FileInfo = New DirectoryInfo(DirectoryPath).GetFiles("*.asc")
                Dim filesZip() As FileInfo = New DirectoryInfo(DirectoryPath).GetFiles("*.zip")

                ' Numbering restarts at 0 for each scan and continues through every zip, so every
                ' row in one scan gets its own number.
                No = 0
                If filesAsc.Length > 0 Then 'Si trae archivos .asc
                    LoadFiles_(DirectoryPath, DirectoryPath)
                End If

                If filesZip.Length > 0 Then 'Si trae archivos .zip

                    counter = 1
                    For Each itm As FileInfo In filesZip
                        Dim zip As Ionic.Zip.ZipFile = Ionic.Zip.ZipFile.Read(itm.FullName)
                        ' The extraction folder sits beside the zip and takes its name without the
                        ' extension, the same folder that ImportFiles later removes.
                        Dim carpeta = Path.Combine(itm.DirectoryName, itm.Name.Replace(".ZIP", "").Replace(".zip", ""))
                        ' A folder left from an earlier scan is deleted first, so only this zip's
                        ' contents are read.
                        If Directory.Exists(carpeta) Then
                            System.IO.Directory.Delete(carpeta, True)
                        End If
                        ExtractZipEntries(zip, carpeta)
                        ' Directorio is set to the zip's full path, not the extraction folder,
                        ' which is how ImportFiles knows which folders to remove.
                        LoadFiles_(carpeta, itm.FullName)
                        counter += 1
                    Next
                End If

                ' The file list reaches the caller only through this event. The Status column is
                ' still empty.
                Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "UPDATEFILES", .TableValue = dtFiles})

            Catch ex As Exception
                Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "ERROR", .MssgError = String.Format("LoadFiles: {0}", ex.Message)})
            End Try
        End Sub

        ''' <summary>
        ''' Unpacks every entry of the zip into the folder only after every entry's target path has
        ''' been checked.
        ''' </summary>
        Private Sub ExtractZipEntries(ByVal zip As Ionic.Zip.ZipFile, ByVal carpeta As String)
            ' A trailing separator is added so that the prefix test below matches the folder
            ' itself and not a sibling that starts with the same text, for example C:\in\lote
            ' against C:\in\lote2.
            Dim basePath As String = Path.GetFullPath(carpeta).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            For Each entry As Ionic.Zip.ZipEntry In zip
                Dim destino As String = Path.GetFullPath(Path.Combine(basePath, entry.FileName))
                ' An entry such as ..\x.asc resolves outside the folder and stops the whole
                ' extraction. Because the check runs in its own pass, no entry has been written
                ' when it stops.
                If Not destino.StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
                    Throw New Exception(String.Format("Ruta no válida en el archivo comprimido: {0}", entry.FileName))
                End If
            Next
            For Each entry As Ionic.Zip.ZipEntry In zip
                entry.Extract(carpeta)
            Next
        End Sub

        ''' <summary>
        ''' Adds one dtFiles row for each .asc file in DirectoryPath, typed by the file's name.
        ''' Errors are swallowed and the function gives back no table; its effect is only the rows
        ''' added to dtFiles and the No count.
        ''' </summary>
        Public Function LoadFiles_(DirectoryPath As String, Directorio As String) As DataTable
            Try
                Dim files() As FileInfo = New DirectoryInfo(DirectoryPath).GetFiles("*.asc")
                ' The candidate types are the values of the Pedimentos enumeration, each converted
                ' to a string for the name test.
                Dim PedimentosList = [Enum].GetValues(GetType(CLS_DIOT_Info.Pedimentos))
                For Each itm As FileInfo In files
                    Dim Type As String = String.Empty

                    ' For each enumeration value the name is tested for that suffix first, then
                    ' for Sel, Inci and Resumen, and the first match wins. A file matching none of
                    ' them keeps an empty type.
                    For Each suffix As String In PedimentosList
                        If itm.Name.Contains(String.Format("{0}.asc", suffix)) Then
                            Type = suffix
                            Exit For
                        ElseIf itm.Name.Contains(String.Format("Sel.asc", suffix)) Then
                            Type = "Sel"
                            Exit For
                        ElseIf itm.Name.Contains(String.Format("Inci.asc", suffix)) Then
                            Type = "Inci"
                            Exit For
                        ElseIf itm.Name.Contains(String.Format("Resumen.asc", suffix)) Then
                            Type = "Resumen"
                            Exit For
                        End If
                    Next
                    ' Directorio records where the file came from, either the scanned folder or
                    ' the zip path, for the cleanup in ImportFiles.
                    dtFiles.Rows.Add(No, Directorio, itm.FullName, itm.Name, Type, String.Empty)
                    No += 1
                Next
            Catch ex As Exception

            End Try
        End Function

        ''' <summary>
        ''' Maps an import type to the field template that gives LoadDataFiles its column names and
        ''' order. It compares the type string with each E_TipoImportar member and then with the
        ''' fixed names Sel, Inci and Resumen.
        ''' </summary>
        Public Function getColumns(ByVal type As String) As CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection
            Try
                Dim Maestra_BAL As New CLS_gMaestraBAL
                Select Case type
                    Case E_TipoImportar.Datos_generales
                        ' Uses the shared instance created in the constructor, while every other
                        ' branch creates a new instance.
                        Return DatosGeneralesBAL.GetTemplateFieldCollection()
                    Case E_TipoImportar.Transporte_de_mercancias
                        Dim TransporteMercanciasBAL As New CLS_TransporteMercancias_BAL
                        Return TransporteMercanciasBAL.GetTemplateFieldCollection()
                    Case E_TipoImportar.Guias
                        Dim GuiasBAL As New CLS_Guias_BAL
                        Return GuiasBAL.GetTemplateFieldCollection()
                    Case E_TipoImportar.Contenedores
                        Dim ContenedoresBal As New CLS_Contenedores_BAL
                        Return ContenedoresBal.GetTemplateFieldCollection()
                    Case E_TipoImportar.Facturas
                        Dim FacturasBAL As New CLS_Facturas_BAL
                        Return FacturasBAL.GetTemplateFieldCollection()
                    Case E_TipoImportar.Fechas_pedimentos
                        Dim FechasReconocimientoBal As New CLS_FechaPedimento_BAL
                        Return FechasReconocimientoBal.GetTemplateFieldCollection()
                    Case E_TipoImportar.Casos_pedimentos
                        Dim CasosPedimentosBAL As New CLS_CasosPedimento_BAL
                        Return CasosPedimentosBAL.GetTemplateFieldCollection()
                    Case E_TipoImportar.Cuentas_aduaneras_de_garantia
                        Dim CuentasAduaneras_BAL As New CLS_CuentasAduanerasGarantiaPedimento_BAL
                        Return CuentasAduaneras_BAL.GetTemplateFieldCollection()
                    Case E_TipoImportar.Tasas
                        Dim TasasPedimentos_BAL As New CLS_TasasPedimento_BAL
                        Return TasasPedimentos_BAL.GetTemplateFieldCollection()
                    Case E_TipoImportar.Contribuciones
                        Dim ContribucionesPedimentos_BAL As New CLS_ContribucionesPedimento_BAL
                        Return ContribucionesPedimentos_BAL.GetTemplateFieldCollection()
                    Case E_TipoImportar.Observaciones
                        Dim ObservacionesPedimentos_BAL As New CLS_ObservacionesPedimento_BAL
                        Return ObservacionesPedimentos_BAL.GetTemplateFieldCollection()
                    Case E_TipoImportar.Descargo_de_mercancias
                        Dim DescargoMercancias_BAL As New CLS_DescargoMercancias_BAL
                        Return DescargoMercancias_BAL.GetTemplateFieldCollection()
                    Case E_TipoImportar.Destinatario_mercancia
                        Dim DestinatariosMercancia_BAL As New CLS_DestinatariosMercancia_BAL
                        Return DestinatariosMercancia_BAL.GetTemplateFieldCollection()
                    Case E_TipoImportar.Partidas
                        Dim PartidasBAL As New CLS_Partidas_BAL
                        Return PartidasBAL.GetTemplateFieldCollection()
                    Case E_TipoImportar.Mercancias
                        Dim MercanciasBAL As New CLS_Mercancias_BAL
                        Return MercanciasBAL.GetTemplateFieldCollection()
                    Case E_TipoImportar.Permisos
                        Dim PermisosBAL As New CLS_Permisos_BAL
                        Return PermisosBAL.GetTemplateFieldCollection()
                    Case E_TipoImportar.Identificadores_del_nivel_partida
                        Dim DientificadoresNivelPArBAL As New CLS_IdentificadoresNivelPartida_BAL
                        Return DientificadoresNivelPArBAL.GetTemplateFieldCollection()
                    Case E_TipoImportar.Cuentas_aduaneras_de_garantia_nivel_partida
                        Dim CuentasAduanerasNivelPartDA_BAL As New CLS_CuentasAduanerasGarantia_BAL
                        Return CuentasAduanerasNivelPartDA_BAL.GetTemplateFieldCollection()
                    Case E_TipoImportar.Tasas_nivel_partida
                        Dim TasasNivelPartida_Bal As New CLS_TasasNivelPartida_BAL
                        Return TasasNivelPartida_Bal.GetTemplateFieldCollection()
                    Case E_TipoImportar.Contribuciones_nivel_partida
                        Dim ContribucionesNivelPartida_BAL As New CLS_ContribucionesNivelPartida_BAL
                        Return ContribucionesNivelPartida_BAL.GetTemplateFieldCollection()
                    Case E_TipoImportar.Observaciones_nivel_partida
                        Dim ObservacionesNivelPartida As New CLS_ObservacionesNivelPartida_BAL
                        Return ObservacionesNivelPartida.GetTemplateFieldCollection()
                    Case E_TipoImportar.Rectificaciones
                        Dim Rectificaciones_Bal As New CLS_Rectificaciones_BAL
                        Return Rectificaciones_Bal.GetTemplateFieldCollection()
                    Case E_TipoImportar.Diferencias_de_contribuciones
                        Dim DiferenciasContribuciones_Bal As New CLS_DiferenciasContribucionesPedimento_BAL
                        Return DiferenciasContribuciones_Bal.GetTemplateFieldCollection()
                    Case "Sel"
                        Dim SeleccionAutomatizadaBAl As New CLS_SeleccionAutomatizada_BAL
                        Return SeleccionAutomatizadaBAl.GetTemplateFieldCollection()
                    Case "Inci"
                        Dim INcidenciasReconocimientosAduaneraBAL As New CLS_IncidenciasReconocimientoAduanero_BAL
                        Return INcidenciasReconocimientosAduaneraBAL.GetTemplateFieldCollection()
                    Case "Resumen"
                        Dim ResumenBal As New CLS_Resumen_BAL
                        Return ResumenBal.GetTemplateFieldCollection()

                End Select
                ' An unmatched type, including the empty type of an unrecognised file, gives
                ' Nothing, and LoadDataFiles then builds a table with no columns.
                Return Nothing
            Catch ex As Exception
                Throw New Exception(String.Format("getColumns: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Same type-to-class mapping as getColumns, turning one parsed row into that class's
        ''' entity for Save. When a type is added, this block, getColumns, EliminarFilas and Save
        ''' must all gain the same case.
        ''' </summary>
        Public Function getEntityObject(ByVal Type As String, row As DataRow)
            Try
                Select Case Type
                    Case E_TipoImportar.Datos_generales
                        Dim DatosGeneralesBAL As New CLS_DatosGenerales_BAL
                        Return DatosGeneralesBAL.GetEntityObject(row)
                    Case E_TipoImportar.Transporte_de_mercancias
                        Dim TransporteMercanciasBAL As New CLS_TransporteMercancias_BAL
                        Return TransporteMercanciasBAL.GetEntityObject(row)
                    Case E_TipoImportar.Guias
                        Dim GuiasBAL As New CLS_Guias_BAL
                        Return GuiasBAL.GetEntityObject(row)
                    Case E_TipoImportar.Contenedores
                        Dim ContenedoresBal As New CLS_Contenedores_BAL
                        Return ContenedoresBal.GetEntityObject(row)
                    Case E_TipoImportar.Facturas
                        Dim FacturasBAL As New CLS_Facturas_BAL
                        Return FacturasBAL.GetEntityObject(row)
                    Case E_TipoImportar.Fechas_pedimentos
                        Dim FechasReconocimientoBal As New CLS_FechaPedimento_BAL
                        Return FechasReconocimientoBal.GetEntityObject(row)
                    Case E_TipoImportar.Casos_pedimentos
                        Dim CasosPedimentosBAL As New CLS_CasosPedimento_BAL
                        Return CasosPedimentosBAL.GetEntityObject(row)
                    Case E_TipoImportar.Cuentas_aduaneras_de_garantia
                        Dim CuentasAduaneras_BAL As New CLS_CuentasAduanerasGarantiaPedimento_BAL
                        Return CuentasAduaneras_BAL.GetEntityObject(row)
                    Case E_TipoImportar.Tasas
                        Dim TasasPedimentos_BAL As New CLS_TasasPedimento_BAL
                        Return TasasPedimentos_BAL.GetEntityObject(row)
                    Case E_TipoImportar.Contribuciones
                        Dim ContribucionesPedimentos_BAL As New CLS_ContribucionesPedimento_BAL
                        Return ContribucionesPedimentos_BAL.GetEntityObject(row)
                    Case E_TipoImportar.Observaciones
                        Dim ObservacionesPedimentos_BAL As New CLS_ObservacionesPedimento_BAL
                        Return ObservacionesPedimentos_BAL.GetEntityObject(row)
                    Case E_TipoImportar.Descargo_de_mercancias
                        Dim DescargoMercancias_BAL As New CLS_DescargoMercancias_BAL
                        Return DescargoMercancias_BAL.GetEntityObject(row)
                    Case E_TipoImportar.Destinatario_mercancia
                        Dim DestinatariosMercancia_BAL As New CLS_DestinatariosMercancia_BAL
                        Return DestinatariosMercancia_BAL.GetEntityObject(row)
                    Case E_TipoImportar.Partidas
                        Dim PartidasBAL As New CLS_Partidas_BAL
                        Return PartidasBAL.GetEntityObject(row)
                    Case E_TipoImportar.Mercancias
                        Dim MercanciasBAL As New CLS_Mercancias_BAL
                        Return MercanciasBAL.GetEntityObject(row)
                    Case E_TipoImportar.Permisos
                        Dim PermisosBAL As New CLS_Permisos_BAL
                        Return PermisosBAL.GetEntityObject(row)
                    Case E_TipoImportar.Identificadores_del_nivel_partida
                        Dim DientificadoresNivelPArBAL As New CLS_IdentificadoresNivelPartida_BAL
                        Return DientificadoresNivelPArBAL.GetEntityObject(row)
                    Case E_TipoImportar.Cuentas_aduaneras_de_garantia_nivel_partida
                        Dim CuentasAduanerasNivelPartDA_BAL As New CLS_CuentasAduanerasGarantia_BAL
                        Return CuentasAduanerasNivelPartDA_BAL.GetEntityObject(row)
                    Case E_TipoImportar.Tasas_nivel_partida
                        Dim TasasNivelPartida_Bal As New CLS_TasasNivelPartida_BAL
                        Return TasasNivelPartida_Bal.GetEntityObject(row)
                    Case E_TipoImportar.Contribuciones_nivel_partida
                        Dim ContribucionesNivelPartida_BAL As New CLS_ContribucionesNivelPartida_BAL
                        Return ContribucionesNivelPartida_BAL.GetEntityObject(row)
                    Case E_TipoImportar.Observaciones_nivel_partida
                        Dim ObservacionesNivelPartida As New CLS_ObservacionesNivelPartida_BAL
                        Return ObservacionesNivelPartida.GetEntityObject(row)
                    Case E_TipoImportar.Rectificaciones
                        Dim Rectificaciones_Bal As New CLS_Rectificaciones_BAL
                        Return Rectificaciones_Bal.GetEntityObject(row)
                    Case E_TipoImportar.Diferencias_de_contribuciones
                        Dim DiferenciasContribuciones_Bal As New CLS_DiferenciasContribucionesPedimento_BAL
                        Return DiferenciasContribuciones_Bal.GetEntityObject(row)
                    Case "Sel"
                        Dim SeleccionAutomatizadaBAl As New CLS_SeleccionAutomatizada_BAL
                        Return SeleccionAutomatizadaBAl.GetEntityObject(row)
                    Case "Inci"
                        Dim INcidenciasReconocimientosAduaneraBAL As New CLS_IncidenciasReconocimientoAduanero_BAL
                        Return INcidenciasReconocimientosAduaneraBAL.GetEntityObject(row)
                    Case "Resumen"
                        Dim ResumenBal As New CLS_Resumen_BAL
                        Return ResumenBal.GetEntityObject(row)

                End Select
                Return Nothing
            Catch ex As Exception
                Throw New Exception(String.Format("getEntityObject: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Deletes the stored rows whose keys appear in a quoted, comma-separated list, from the
        ''' table mapped to the import type. Errors are swallowed, so a failed delete does not stop
        ''' ImportFiles from saving the new rows.
        ''' </summary>
        Public Function EliminarFilas(ByVal row As String, ByVal type As String) As Integer
            Try
                Select Case type
                    Case E_TipoImportar.Datos_generales
                        ' Each case resolves a logical book name to its physical table through the
                        ' master catalog before deleting.
                        BookName = MaestraDal.GetHeaderTableName("gAduana_DatosGenerales")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case E_TipoImportar.Transporte_de_mercancias
                        BookName = MaestraDal.GetHeaderTableName("gAduana_TransporteMercancias")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case E_TipoImportar.Guias
                        BookName = MaestraDal.GetHeaderTableName("gAduana_Guias")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case E_TipoImportar.Contenedores
                        BookName = MaestraDal.GetHeaderTableName("gAduana_Contenedores")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case E_TipoImportar.Facturas
                        BookName = MaestraDal.GetHeaderTableName("gAduana_Facturas")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case E_TipoImportar.Fechas_pedimentos
                        BookName = MaestraDal.GetHeaderTableName("gAduana_FechaPedimento")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case E_TipoImportar.Casos_pedimentos
                        BookName = MaestraDal.GetHeaderTableName("gAduana_CasosPedimento")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case E_TipoImportar.Cuentas_aduaneras_de_garantia
                        BookName = MaestraDal.GetHeaderTableName("gAduana_CuentasAduanerasGarantiaPedimento")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case E_TipoImportar.Tasas
                        BookName = MaestraDal.GetHeaderTableName("gAduana_TasasPedimento")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case E_TipoImportar.Contribuciones
                        BookName = MaestraDal.GetHeaderTableName("gAduana_ContribucionesPedimento")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case E_TipoImportar.Observaciones
                        BookName = MaestraDal.GetHeaderTableName("gAduana_ObservacionesPedimento")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case E_TipoImportar.Descargo_de_mercancias
                        BookName = MaestraDal.GetHeaderTableName("gAduana_DescargoMercancias")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case E_TipoImportar.Destinatario_mercancia
                        BookName = MaestraDal.GetHeaderTableName("gAduana_DestinatariosMercancia")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case E_TipoImportar.Partidas
                        BookName = MaestraDal.GetHeaderTableName("gAduana_Partidas")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case E_TipoImportar.Mercancias
                        BookName = MaestraDal.GetHeaderTableName("gAduana_Mercancias")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case E_TipoImportar.Permisos
                        BookName = MaestraDal.GetHeaderTableName("gAduana_Permisos")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case E_TipoImportar.Identificadores_del_nivel_partida
                        BookName = MaestraDal.GetHeaderTableName("gAduana_IdentificadoresNivelPartida")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case E_TipoImportar.Cuentas_aduaneras_de_garantia_nivel_partida
                        BookName = MaestraDal.GetHeaderTableName("gAduana_CuentasAduanerasGarantia")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case E_TipoImportar.Tasas_nivel_partida
                        BookName = MaestraDal.GetHeaderTableName("gAduana_TasasNivelPartida")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case E_TipoImportar.Contribuciones_nivel_partida
                        BookName = MaestraDal.GetHeaderTableName("gAduana_ContribucionesNivelPartida")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case E_TipoImportar.Observaciones_nivel_partida
                        BookName = MaestraDal.GetHeaderTableName("gAduana_ObservacionesNivelPartida")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case E_TipoImportar.Rectificaciones
                        BookName = MaestraDal.GetHeaderTableName("gAduana_Rectificaciones")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case E_TipoImportar.Diferencias_de_contribuciones
                        BookName = MaestraDal.GetHeaderTableName("gAduana_DiferenciasContribucionesPedimento")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case "Sel"
                        BookName = MaestraDal.GetHeaderTableName("gAduana_SeleccionAutomatizada")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case "Inci"
                        BookName = MaestraDal.GetHeaderTableName("gAduana_IncidenciasReconocimientoAduanero")
                        DIOTDAL.DeleteByClave(BookName, row)
                    Case "Resumen"
                        ' Resumen rows are matched by NumFolio, the key ImportFiles groups Resumen
                        ' files by. Every other type is matched by Clave.
                        BookName = MaestraDal.GetHeaderTableName("gAduana_Resumen")
                        DIOTDAL.DeleteByNumFolio(BookName, row)

                End Select
            Catch ex As Exception
            End Try
        End Function

        ''' <summary>
        ''' Saves one parsed row through the class mapped to its type and returns that class's
        ''' result. An unmatched type saves nothing.
        ''' </summary>
        Public Function Save(row As DataRow, type As String) As Integer
            Try
                Select Case type
                    Case E_TipoImportar.Datos_generales
                        ' This branch saves through the shared instance and does not return its
                        ' result, so the function gives its default value for this type.
                        DatosGeneralesBAL.Save(getEntityObject(type, row))
                    Case E_TipoImportar.Transporte_de_mercancias
                        Dim TransporteMercanciasBAL As New CLS_TransporteMercancias_BAL
                        Return TransporteMercanciasBAL.Save(getEntityObject(type, row))
                    Case E_TipoImportar.Guias
                        Dim GuiasBAL As New CLS_Guias_BAL
                        Return GuiasBAL.Save(getEntityObject(type, row))
                    Case E_TipoImportar.Contenedores
                        Dim ContenedoresBal As New CLS_Contenedores_BAL
                        Return ContenedoresBal.Save(getEntityObject(type, row))
                    Case E_TipoImportar.Facturas
                        Dim FacturasBAL As New CLS_Facturas_BAL
                        Return FacturasBAL.Save(getEntityObject(type, row))
                    Case E_TipoImportar.Fechas_pedimentos
                        Dim FechasReconocimientoBal As New CLS_FechaPedimento_BAL
                        Return FechasReconocimientoBal.Save(getEntityObject(type, row))
                    Case E_TipoImportar.Casos_pedimentos
                        Dim CasosPedimentosBAL As New CLS_CasosPedimento_BAL
                        Return CasosPedimentosBAL.Save(getEntityObject(type, row))
                    Case E_TipoImportar.Cuentas_aduaneras_de_garantia
                        Dim CuentasAduaneras_BAL As New CLS_CuentasAduanerasGarantiaPedimento_BAL
                        Return CuentasAduaneras_BAL.Save(getEntityObject(type, row))
                    Case E_TipoImportar.Tasas
                        Dim TasasPedimentos_BAL As New CLS_TasasPedimento_BAL
                        Return TasasPedimentos_BAL.Save(getEntityObject(type, row))
                    Case E_TipoImportar.Contribuciones
                        Dim ContribucionesPedimentos_BAL As New CLS_ContribucionesPedimento_BAL
                        Return ContribucionesPedimentos_BAL.Save(getEntityObject(type, row))
                    Case E_TipoImportar.Observaciones
                        Dim ObservacionesPedimentos_BAL As New CLS_ObservacionesPedimento_BAL
                        Return ObservacionesPedimentos_BAL.Save(getEntityObject(type, row))
                    Case E_TipoImportar.Descargo_de_mercancias
                        Dim DescargoMercancias_BAL As New CLS_DescargoMercancias_BAL
                        Return DescargoMercancias_BAL.Save(getEntityObject(type, row))
                    Case E_TipoImportar.Destinatario_mercancia
                        Dim DestinatariosMercancia_BAL As New CLS_DestinatariosMercancia_BAL
                        Return DestinatariosMercancia_BAL.Save(getEntityObject(type, row))
                    Case E_TipoImportar.Partidas
                        Dim PartidasBAL As New CLS_Partidas_BAL
                        Return PartidasBAL.Save(getEntityObject(type, row))
                    Case E_TipoImportar.Mercancias
                        Dim MercanciasBAL As New CLS_Mercancias_BAL
                        Return MercanciasBAL.Save(getEntityObject(type, row))
                    Case E_TipoImportar.Permisos
                        Dim PermisosBAL As New CLS_Permisos_BAL
                        Return PermisosBAL.Save(getEntityObject(type, row))
                    Case E_TipoImportar.Identificadores_del_nivel_partida
                        Dim DientificadoresNivelPArBAL As New CLS_IdentificadoresNivelPartida_BAL
                        Return DientificadoresNivelPArBAL.Save(getEntityObject(type, row))
                    Case E_TipoImportar.Cuentas_aduaneras_de_garantia_nivel_partida
                        Dim CuentasAduanerasNivelPartDA_BAL As New CLS_CuentasAduanerasGarantia_BAL
                        Return CuentasAduanerasNivelPartDA_BAL.Save(getEntityObject(type, row))
                    Case E_TipoImportar.Tasas_nivel_partida
                        Dim TasasNivelPartida_Bal As New CLS_TasasNivelPartida_BAL
                        Return TasasNivelPartida_Bal.Save(getEntityObject(type, row))
                    Case E_TipoImportar.Contribuciones_nivel_partida
                        Dim ContribucionesNivelPartida_BAL As New CLS_ContribucionesNivelPartida_BAL
                        Return ContribucionesNivelPartida_BAL.Save(getEntityObject(type, row))
                    Case E_TipoImportar.Observaciones_nivel_partida
                        Dim ObservacionesNivelPartida As New CLS_ObservacionesNivelPartida_BAL
                        Return ObservacionesNivelPartida.Save(getEntityObject(type, row))
                    Case E_TipoImportar.Rectificaciones
                        Dim Rectificaciones_Bal As New CLS_Rectificaciones_BAL
                        Return Rectificaciones_Bal.Save(getEntityObject(type, row))
                    Case E_TipoImportar.Diferencias_de_contribuciones
                        Dim DiferenciasContribuciones_Bal As New CLS_DiferenciasContribucionesPedimento_BAL
                        Return DiferenciasContribuciones_Bal.Save(getEntityObject(type, row))
                    Case "Sel"
                        Dim SeleccionAutomatizadaBAl As New CLS_SeleccionAutomatizada_BAL
                        Return SeleccionAutomatizadaBAl.Save(getEntityObject(type, row))
                    Case "Inci"
                        Dim INcidenciasReconocimientosAduaneraBAL As New CLS_IncidenciasReconocimientoAduanero_BAL
                        Return INcidenciasReconocimientosAduaneraBAL.Save(getEntityObject(type, row))
                    Case "Resumen"
                        Dim ResumenBal As New CLS_Resumen_BAL
                        Return ResumenBal.Save(getEntityObject(type, row))

                End Select
            Catch ex As Exception
                Throw New Exception(String.Format("Save: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Parses a pipe-delimited file into a table whose columns come from the type's template.
        ''' The first non-blank line is skipped as a header, and every later non-blank line becomes
        ''' one row. It returns Nothing, after showing a message box, when the file does not exist.
        ''' </summary>
        Public Function LoadDataFiles(ByVal FilePath As String, ByVal type As String, Optional ByVal Num As Integer = -1) As DataTable
            Try
                Dim GMaestraBAL As New CLS_gMaestraBAL
                ' Column names and order come only from the template, so the file's fields are
                ' mapped by position, not by the header's names.
                Dim Columnas = getColumns(type)

                Dim result As New DataTable

                If Columnas IsNot Nothing AndAlso Columnas.Count > 0 Then
                    For Each column As CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields In Columnas
                        result.Columns.Add(column.FieldName)
                    Next
                End If

                Dim counter As Integer = 0
                If System.IO.File.Exists(FilePath) Then
                    Dim reader As New StreamReader(FilePath)
                    Dim line As String = String.Empty
                    While Not reader.EndOfStream
                        ' A progress event goes out once per line read when a file number is
                        ' given. With the default of -1, Callback is not touched.
                        If Num >= 0 Then
                            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "UPDATEROW", .IntValue = Num, .MssgGral = String.Format("Obteniendo registros: [{0}]", counter)})
                        End If

                        line = reader.ReadLine()
                        ' Blank lines are skipped without counting, so a blank first line does not
                        ' use up the header skip.
                        If Not String.IsNullOrWhiteSpace(line) Then
                            ' Files other than Resumen get a leading pipe when they lack one. The
                            ' split then puts an empty field at index 0, and field i lines up with
                            ' column i from column 1 onward.
                            If type <> "Resumen" AndAlso Not line.Trim.Substring(0, 1).Equals("|") Then
                                line = String.Format("|{0}", line)
                            End If
                            ' A single trailing pipe is removed so it does not produce an extra
                            ' empty field at the end.
                            If line.Substring(line.Trim.Length - 1, 1).Equals("|") Then
                                line = line.Substring(0, line.Length - 1)
                            End If
                            ' A line with fewer fields than the template has columns makes the
                            ' lookup below fail, and the whole file fails with it.
                            Dim fields() As String = line.Split("|")
                            ' Counter 0 is the header line, and every line is counted after it is
                            ' split.
                            If counter <> 0 Then
                                Dim newRow As DataRow = result.NewRow

                                For index As Integer = 0 To result.Columns.Count - 1 Step 1
                                    ' For types other than Resumen, column 0 is the key built from
                                    ' fields 1 to 3. The line A|B|C|D| becomes |A|B|C|D, splits
                                    ' into "", A, B, C, D, and gives a key of A-B-C with A in
                                    ' column 1.
                                    If type <> "Resumen" AndAlso index = 0 Then
                                        newRow(0) = String.Format("{0}-{1}-{2}", fields(1), fields(2), fields(3))
                                    Else
                                        ' NUL characters are removed from every value before
                                        ' storing. Resumen files keep their own field 0 in column
                                        ' 0.
                                        newRow(index) = fields(index).Replace(Chr(0), "")
                                    End If
                                Next

                                result.Rows.Add(newRow)
                            End If
                            counter += 1
                        End If
                    End While
                    reader.Close()

                    Return result
                Else
                    ' The message box is the only sign of a missing file. The function then ends
                    ' without a table, and ImportFiles reports that no records were found.
                    MessageBox.Show(String.Format("No se encontró el archivo"))
                End If

            Catch ex As Exception
                Throw New Exception(String.Format("LoadDataFiles: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Turns a sequence of objects, such as the anonymous results of the grouping queries, into
        ''' a table with one column per public property, using the property's name and type. For the
        ''' key grouping this gives a single Clave column of strings, which claves reads by name.
        ''' </summary>
        Function ConvertToDataTable(Of TSource)(ByVal source As IEnumerable(Of TSource)) As DataTable
            Try
                Dim dataTable = New DataTable()
                Dim props = GetType(TSource).GetProperties()
                dataTable.Columns.AddRange(props.Select(Function(x) New DataColumn(x.Name, x.PropertyType)).ToArray())
                source.ToList().ForEach(
                     Function(x)
                         ' Values go in the order GetProperties returns them, the same order the
                         ' columns were added in above, so each value falls in its own column.
                         dataTable.Rows.Add(props.Select(Function(p) p.GetValue(x, Nothing)).ToArray())
                     End Function
                )
                Return dataTable
            Catch ex As Exception
                Throw New Exception(String.Format("ConvertToDataTable: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Looks up a foreign country key in the catalog loaded by the constructor and returns the
        ''' matching ClaveCatalogoPais of the first row found. A blank code or no match gives an
        ''' empty string.
        ''' </summary>
        Public Function GetCountryCode(ByVal code As String)
            Try
                If Not String.IsNullOrWhiteSpace(code) Then
                    ' The code is put into a DataTable filter expression, with single quotes
                    ' doubled so a quote in the code cannot break the expression.
                    Dim Row = dtPaises.Tables(0).Select(String.Format("ClavePaisExtranjeros = '{0}'", code.Replace("'", "''")))
                    If Row IsNot Nothing AndAlso Row.Length > 0 Then
                        Return Row(0)("ClaveCatalogoPais")
                    End If
                End If

                Return String.Empty
            Catch ex As Exception
                Throw New Exception(String.Format("GetCountryCode: {0}", ex.Message))
            End Try
        End Function

        Public Function GetReportDIOT(dtFacturas As DataTable, dtPedimentos As DataTable)

        End Function

        ''' <summary>
        ''' Pass-through that returns the chart of accounts for the given origin from the data
        ''' layer. Errors are rethrown with the method name prefixed.
        ''' </summary>
        Public Function getCatalogoCuentas(ByVal origen As String) As DataTable

            Try

                Return DIOTDAL.getCatalogoCuentas(origen)

            Catch ex As Exception
                Throw New Exception(String.Format("getCatalogoCuentas: {0}", ex.Message))
            End Try

        End Function

    End Class
End Namespace
