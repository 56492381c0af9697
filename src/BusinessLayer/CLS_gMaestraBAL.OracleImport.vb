' Keeps report definitions and help entries in the report store, passes import, query and status
' calls through to the data layer, and installs two SQL scalar functions. The report builders all
' follow one pattern. Each looks a report up by name and starts a new one when none is found or
' its Id is not positive. It then fills in the SQL text and filter questions, saves through
' CLS_ReportBAL, and prefers the stored Id over the one Save returns. ImportFromDataBase reports
' its progress and failures only through CallBack events and never throws to its caller.
' SavePreFacturas stores the record first, because the new Id is needed to link a PDF attachment.
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.PROCNASA.BackgroundTask
Imports LORVAVEX.PROCNASA.DataAccess
Imports System.Text
Namespace BusinessLayer
    Partial Public Class CLS_gMaestraBAL

        ''' <summary>
        ''' Returns the Id of the help entry described as "AYUDA-OrigenComprobante", inserting it on
        ''' first use. It returns 0 when no header table name is found for "gOrigen". When several
        ''' entries match, the first one in the FindBy result is used.
        ''' </summary>
        Friend Function GetOrCreateReportHelp() As Integer
            Dim oBookBAl As New CoreFoundation.eBOOK.BusinessLayer.CLS_Book
            Dim bookid As Integer = oBookBAl.GetBookId("gOrigen")

            Dim oParametrosBll As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA

            Dim HelpId As Integer = 0
            Dim TableNameMaestra As String = oParametrosBll.GetHeaderTableName("gOrigen")
            ' The new help entry is bound to this header table, so nothing can be created without
            ' one.
            If Not String.IsNullOrEmpty(TableNameMaestra) Then

                Dim oBookBll As New CoreFoundation.eBook.BusinessLayer.CLS_HELP
                Dim objhelp As New CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo With {.Description = "AYUDA-OrigenComprobante"}
                Dim lst As New List(Of CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo)
                lst = oBookBll.FindBy(objhelp)

                If lst IsNot Nothing AndAlso lst.Count > 0 Then
                    HelpId = lst(0).Id
                Else
                    objhelp.Field1 = "Nombre"
                    objhelp.Field2 = "Descripcion"
                    ' The code joins the book id of the header table to a fixed prefix. For
                    ' example, a book id of 12 gives "AF4-12".
                    objhelp.Code = String.Format("AF4-{0}", oParametrosBll.GetBookIdbyTableName(TableNameMaestra))
                    objhelp.Header1 = "Nombre"
                    objhelp.Header2 = "Descripcion"
                    objhelp.TableName = TableNameMaestra
                    ' The Id returned by Insert is written back onto objhelp, so objhelp.Id and
                    ' the result of the method agree.
                    objhelp.Id = oBookBll.Insert(objhelp)
                    HelpId = objhelp.Id
                End If

            End If
            Return HelpId

        End Function

        ''' <summary>
        ''' Builds or refreshes the payments report that matches Satellite and Origen, and returns
        ''' its Id. The SQL comes from the data layer script built from the three field-name sets.
        ''' </summary>
        Public Function GetOrCreateGenericFacturasPagosProveedoresClientes(Satellite As Integer, Origen As String,
                                                         FieldsMaestra As CLS_gMaestraInfo.FieldNames,
                                                         FieldsPagosPago As CLS_Pago.FieldNames,
                                                         FieldsDocumenRel As CLS_DoctoRelacionado.FieldNames)

            Dim LinkID As Integer = 0
            Dim oParametrosBll As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA


            Dim SpReport As String = gMaestraDAL.GetFacturasPagosProveedoresClientesScript(Satellite, Origen, FieldsMaestra, FieldsPagosPago, FieldsDocumenRel)
            Dim bllR As New CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL

            Dim ReportName As String = String.Empty
            ' Only Satellite values 0 and 1 pick a report name. Any other value leaves ReportName
            ' as String.Empty. Any Origen other than exactly "Proveedores" takes the Clientes
            ' name.
            If Satellite = 0 Then
                If Origen = "Proveedores" Then
                    ReportName = GetGenericFacturasPagosProveedores_GDT
                Else
                    ReportName = GetGenericFacturasPagosClientes_GDT
                End If

            End If

            If Satellite = 1 Then
                If Origen = "Proveedores" Then
                    ReportName = GetGenericFacturasPagosProveedores_AUD
                Else
                    ReportName = GetGenericFacturasPagosClientes_AUD
                End If

            End If

            Dim objRep = bllR.GetReport(ReportName)

            ' A missing report, or one whose Id is not positive, is replaced by a new
            ' CLS_ReportInfo, so the fields below are never set on Nothing.
            If objRep Is Nothing OrElse objRep.Id <= 0 Then
                objRep = New CoreFoundation.eBook.EntityObjects.CLS_ReportInfo
            End If

            objRep.Name = ReportName
            ' The middle part is "SAT" only when Satellite is 1. With Satellite 0 it is empty, so
            ' the description holds two spaces between the first and last parts.
            objRep.Description = String.Format("{0} {1} {2}", If(Origen = "Proveedores", "Facturas de Complementos de Pagos Recibidos", "Facturas de Complementos de Pagos Emitidos"), If(Satellite = 1, "SAT", ""), If(Satellite = 0, "Guardata", "AuditaNET"))
            objRep.ReportType = CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.DataDynText
            objRep.SQLStatement = SpReport
            ' The flag is set here and tested at the end of the method, so Save always runs for
            ' this report.
            objRep.ActualizarPorChk = True
            Dim QuestionsList As New List(Of CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo)


            ' The year and month filters take their choices from the shared year and month help
            ' lists, and both are required.
            Dim Questions As New CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo
            Questions.FilterName = "@AN_ACT"
            Questions.FilterPrompt = "Año"
            Questions.FieldType = "NUMERO"
            Questions.CompareOperator = "="


            Questions.HelpId = CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_AniosBAL.GetHelp_Anios
            Questions.Obligatorio = True
            QuestionsList.Add(Questions)

            Dim QuestionsMes As New CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo
            QuestionsMes.FilterName = "@MES"
            QuestionsMes.FilterPrompt = "Mes"
            QuestionsMes.FieldType = "NUMERO"
            QuestionsMes.CompareOperator = "="
            QuestionsMes.HelpId = CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_MesesBAL.GetHelp_Meses
            QuestionsMes.Obligatorio = True
            QuestionsList.Add(QuestionsMes)

            ' Both flag filters are required text answers of S or N. The payment-date filter
            ' defaults to N and the cancelled filter defaults to S.
            Dim QuestionsFechaPago As New CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo
            QuestionsFechaPago.FilterName = "@PORFECHAPAGO"
            QuestionsFechaPago.FilterPrompt = "Por fecha de pago (S,N)"
            QuestionsFechaPago.FieldType = "TEXTO"
            QuestionsFechaPago.CompareOperator = "="
            QuestionsFechaPago.Obligatorio = True
            QuestionsFechaPago.DefaultValue = "N"
            QuestionsList.Add(QuestionsFechaPago)

            Dim QuestionsCancelado As New CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo
            QuestionsCancelado.FilterName = "@VERCANCELADOS"
            QuestionsCancelado.FilterPrompt = "Incluir cancelados (S,N)"
            QuestionsCancelado.FieldType = "TEXTO"
            QuestionsCancelado.CompareOperator = "="
            QuestionsCancelado.Obligatorio = True
            QuestionsCancelado.DefaultValue = "S"
            QuestionsList.Add(QuestionsCancelado)


            If objRep.ActualizarPorChk Then
                ' The flag is cleared before Save, so the record that gets stored carries
                ' ActualizarPorChk = False.
                objRep.ActualizarPorChk = False
                LinkID = bllR.Save(objRep, QuestionsList)
            End If

            ' When the report already existed, its loaded Id overrides the value Save returned.
            ' For a new report, the result is what Save returned, unless Save assigned objRep.Id.
            If objRep.Id > 0 Then
                LinkID = objRep.Id
            End If

            Return LinkID
        End Function

        Public Function GetEntityObjectsByUUID(Satellite As Integer, gBookName As String, UUID As String, FieldName As CLS_gMaestraInfo.FieldNames) As CLS_gMaestraInfo
            ' Goes through gMaestraDAL, while most wrappers below go through m_gMaestraDAL.
            Return gMaestraDAL.GetEntityObjectsByUUID(Satellite, gBookName, UUID, FieldName)
        End Function
        Public Function GetComprobantesOracle(FHAINI As Integer, FHAFIN As Integer, m_Servidor As String, m_protocolo As String, m_puerto As String, m_Service_Name As String,
                                        m_database As String, m_usuario As String, m_password As String, PaqueteOracle As String, FuncionProveedores As String, TipoComprobante As String) As DataTable
            Return m_gMaestraDAL.GetComprobantesOracle(FHAINI, FHAFIN, m_Servidor, m_protocolo, m_puerto, m_Service_Name, m_database, m_usuario, m_password, PaqueteOracle, FuncionProveedores, TipoComprobante)
        End Function

        Public Function GetResultados(MaestraTable As String, Origen As String, RFC_Empresa As String, TablaActiva As String, ConexionNueva As String) As DataTable
            Return m_gMaestraDAL.GetResultados(MaestraTable, Origen, RFC_Empresa, TablaActiva, ConexionNueva)
        End Function


        ''' <summary>
        ''' Returns the same DAL call as LoadTableResult, so both methods give the same table.
        ''' </summary>
        Public Function LoadTableConcentrado() As DataTable
            Return m_gMaestraDAL.LoadTableResult
        End Function

        Public Function LoadTableResult() As DataTable
            Return m_gMaestraDAL.LoadTableResult
        End Function

        Public Function GetResultadosDuplicados(MaestraTable As String, Origen As String, RFC_Empresa As String, TablaActiva As String, ConexionNueva As String) As Integer
            Return m_gMaestraDAL.GetResultadosDuplicados(MaestraTable, Origen, RFC_Empresa, TablaActiva, ConexionNueva)
        End Function


        ''' <summary>
        ''' Runs the import stored procedure for one year and month and reports progress through
        ''' CallBack. The events come in this order: SHOWLOADING, then FINISHED or ERROR, then
        ''' HIDELOADING.
        ''' </summary>
        Public Sub ImportFromDataBase(CallBack As CLS_BackgroundCallBack, Anio As Integer, Mes As Integer, BorrarOrigen As Boolean, Sobrescribir As Boolean)
            Try
                Dim m_Watch As New Stopwatch
                m_Watch.Start()

                CallBack.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "SHOWLOADING"})

                Dim Hs As New Hashtable
                Hs.Add("@ANIO", Anio)
                Hs.Add("@MES", Mes)
                ' The two Boolean options go to the procedure as 1 or 0, not as bit values.
                Hs.Add("@BORRARORIGEN", If(BorrarOrigen, 1, 0))
                Hs.Add("@SOBRESCRIBIR", If(Sobrescribir, 1, 0))

                Dim PROCEDIMIENTO As String = "Guardata_DefaultImportFromDataBase"
                Dim PROCEDIMIENTO_CUSTOM As String = "usp_Rpt_Guardata_CustomImportFromDataBase"

                Dim Tbl As DataTable = Nothing
                ' A custom procedure, when present in the database, takes priority over the
                ' default one. The error raised below names only the default procedure.
                If LORVAVEX.PROCNASA.DataAccess.SqlHelper.StoreProcedureExists(PROCEDIMIENTO_CUSTOM) Then
                    ' Both procedure calls pass the same fixed timeout of 36000 to SqlHelper.
                    Tbl = SqlHelper.GetTableFromStoredProcedure(PROCEDIMIENTO_CUSTOM, Hs, ConnectionString, 36000)
                ElseIf SqlHelper.StoreProcedureExists(PROCEDIMIENTO) Then
                    Tbl = SqlHelper.GetTableFromStoredProcedure(PROCEDIMIENTO, Hs, ConnectionString, 36000)
                Else
                    Throw New Exception(String.Format("No existe el procedimiento almacenado {0}", PROCEDIMIENTO))
                End If


                ' The procedure signals failure by returning a result that has an SP_ERROR column
                ' and at least one row. The first row's message becomes the error reported below.
                If Tbl IsNot Nothing AndAlso Tbl.Columns.Contains("SP_ERROR") And Tbl.Rows.Count > 0 Then
                    Throw New Exception(Tbl.Rows(0).Item("SP_ERROR").ToString)
                End If

                m_Watch.Stop()

                ' MssgGral carries the elapsed time as a TimeSpan string, for example
                ' "00:01:05.1234567".
                CallBack.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "FINISHED", .MssgGral = m_Watch.Elapsed.Duration.ToString})

            Catch ex As Exception
                ' The error is swallowed after this event, so the caller sees a failure only as an
                ' ERROR event whose StrValue is prefixed "ImportFromDataBase: ".
                CallBack.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "ERROR", .StrValue = String.Format("ImportFromDataBase: {0}", ex.Message)})
            Finally
                ' HIDELOADING is raised in Finally, so it follows both the FINISHED path and the
                ' ERROR path.
                CallBack.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "HIDELOADING"})
            End Try
        End Sub

        Public Function ImportarFenreVikGuardataTest(FHAINI As Integer, FHAFIN As Integer, m_Servidor As String, m_protocolo As String, m_puerto As String, m_Service_Name As String, m_database As String, m_usuario As String,
                                            m_password As String, Origen As String, PaqueteOracle As String, FuncionProveedores As String, Procedimiento As String, MultiEmpresa As Integer, LicenciaM As String, Id_proyecto As Integer, ConexionStringNuevo As String, TablaActiva As String, RFC_Empresa As String) As DataTable
            Return m_gMaestraDAL.ImportarFenreVikGuardataTest(FHAINI, FHAFIN, m_Servidor, m_protocolo, m_puerto, m_Service_Name, m_database, m_usuario, m_password, Origen, PaqueteOracle, FuncionProveedores, Procedimiento, MultiEmpresa, LicenciaM, Id_proyecto, ConexionStringNuevo, TablaActiva, RFC_Empresa)
        End Function


        Public Function GetEntityObjectsByUUIDFenreVik(UUID As String, COnexionFenreVik As String) As CLS_gMaestraInfo
            Try
                Return m_gMaestraDAL.GetEntityObjectsByUUIDFenreVik(UUID, COnexionFenreVik)
            Catch ex As Exception
                ' The exception is rethrown as a plain Exception that keeps only the message, so
                ' callers cannot catch the DAL's own exception type.
                Throw New Exception(ex.Message)
            End Try
        End Function
        ''' <summary>
        ''' Returns the Id of the "Guardata_ComprobantesConPagoLineal" report. When GetReport finds
        ''' nothing, the report is built by CreateReportComprobantes_de_Pago and the Id from that
        ''' call is returned.
        ''' </summary>
        Public Function GetOrCreateReporteComprobantesConPagoLineal() As Integer
            Dim blR As New CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL
            Dim ReporteDblLineal As New CoreFoundation.eBook.EntityObjects.CLS_ReportInfo
            ReporteDblLineal = blR.GetReport("Guardata_ComprobantesConPagoLineal")
            ' Only Nothing triggers creation. A report that is found is returned with its Id as
            ' stored, even when that Id is not positive.
            If Object.Equals(ReporteDblLineal, Nothing) Then
                CreateReportComprobantes_de_Pago()
                Return CreateReportComprobantes_de_Pago()
            Else
                Return ReporteDblLineal.Id
            End If


        End Function
        ''' <summary>
        ''' Builds the linear payments report from a resource SQL template. The template's table
        ''' placeholders are filled with the header tables of three books.
        ''' </summary>
        Public Function CreateReportComprobantes_de_Pago()

            Dim LinkID As Integer = 0
            Dim blR As New CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL

            '(1)
            'Reporte Facturas Por Comprobante
            Dim ReportName = "Guardata_ComprobantesConPagoLineal"
            Dim currReport = blR.GetReport(ReportName)
            If currReport Is Nothing OrElse currReport.Id <= 0 Then
                currReport = New CoreFoundation.eBook.EntityObjects.CLS_ReportInfo
            End If

            currReport.Name = "Guardata_ComprobantesConPagoLineal"
            currReport.Description = "Reporte que obtiene los comprobantes de pago por año y mes determinado"
            currReport.ReportType = CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.DataDynText

            '(1)Obtener book de año
            Dim oBllBook As New CoreFoundation.eBOOK.BusinessLayer.CLS_Book
            '(2)Obtención de Libros por los cuales se obtienen los datos
            Dim objBookDoctoRel = oBllBook.GetBook(New DataLayer.CLS_ComplementosPagosDAL().BookName3) 'C_ComplementosPago_Emitidos
            ' Only the related-documents book is checked. A missing payments book or master book
            ' fails with a null reference when HeaderTableName is read on the next lines.
            If Object.Equals(objBookDoctoRel, Nothing) Then
                Throw New Exception(String.Format("No fue posible encontrar el book [{0}]. Verifique si tiene instalado AuditaNet en este proyecto.", New DataLayer.CLS_ComplementosPagosDAL().BookName3))
            End If
            Dim TableDoctoRelacionado As String = objBookDoctoRel.HeaderTableName

            Dim TablePago As String = oBllBook.GetBook(New DataLayer.CLS_ComplementosPagosDAL().BookName2).HeaderTableName 'C_PaymentComp_Repece
            Dim TableMaestra As String = oBllBook.GetBook(New DataLayer.CLS_gMaestraDAL().BookName).HeaderTableName 'GD_gMaesttra
            Dim SQLSTATEMENT As String = My.Resources.Guardata_ComprobanteConPagoLineal

            ' Each placeholder is replaced with a real table name. For example, "FROM @TABLEPAGO"
            ' becomes "FROM " followed by the payment book's header table. None of the three
            ' placeholder names is contained in another, so the order of the replacements does not
            ' matter.
            currReport.SQLStatement = SQLSTATEMENT.Replace("@TABLEDOCTORELACIONADO", TableDoctoRelacionado).Replace("@TABLEPAGO", TablePago).Replace("@TABLEMAESTRA", TableMaestra)

            Dim QuestionsListReport As New List(Of CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo)

            ' Both filters are required and use the shared year and month help lists.
            Dim QuestionsAño As New CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo
            QuestionsAño.FilterName = "@ANIO"
            QuestionsAño.FilterPrompt = "Año"
            QuestionsAño.FieldType = "NUMERO"
            QuestionsAño.CompareOperator = "="
            QuestionsAño.HelpId = CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_AniosBAL.GetHelp_Anios
            QuestionsAño.Obligatorio = True


            Dim QuestionsMes As New CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo
            QuestionsMes.FilterName = "@MES"
            QuestionsMes.FilterPrompt = "Mes"
            QuestionsMes.FieldType = "NUMERO"
            QuestionsMes.CompareOperator = "="
            QuestionsMes.HelpId = CoreFoundation.eBook.BusinessLayer.InternalBooks.CLS_MesesBAL.GetHelp_Meses
            QuestionsMes.Obligatorio = True


            QuestionsListReport.Add(QuestionsAño)
            QuestionsListReport.Add(QuestionsMes)

            ' This method never sets ActualizarPorChk. Save runs only if the loaded report, or a
            ' new CLS_ReportInfo, already has the flag set. Otherwise the stored Id or 0 is
            ' returned.
            If currReport.ActualizarPorChk Then
                LinkID = blR.Save(currReport, QuestionsListReport)
            End If

            If currReport.Id > 0 Then
                LinkID = currReport.Id

            End If

            Return LinkID
        End Function

        Public Function InsertarNominaWsFenreVik(gMaestra As CLS_gMaestraInfo, ConexionFenreVik As String) As String
            Return m_gMaestraDAL.InsertarNominaWsFenreVik(gMaestra, ConexionFenreVik)
        End Function

        Public Function resetAgrupacionByIdAgrupacion(IdAgrupacion As Integer) As String

            Return m_gMaestraDAL.resetAgrupacionByIdAgrupacion(IdAgrupacion)

        End Function

        Public Function UpdateStatus(gMaestraId As Integer, estatus As Boolean)
            m_gMaestraDAL.UpdateStatus(gMaestraId, estatus)
        End Function

        Public Function UpdateStatus_UUIDs(UUIDs As String)
            m_gMaestraDAL.UpdateStatus_UUIDs(UUIDs)
        End Function


        Public Function UpdateStatusAndFhaCancel(gMaestraId As Integer, estatus As Boolean, FechaCancelacion As DateTime)
            m_gMaestraDAL.UpdateStatusAndFhaCancel(gMaestraId, estatus, FechaCancelacion)
        End Function

        Public Function GetEntityObjectsByUUIDPreFacturas(UUID As String) As CLS_gMaestraInfo
            Try
                Return m_gMaestraDAL.GetEntityObjectsByUUIDPreFactura(UUID)
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Updates when ID &gt; 0, otherwise inserts, through the DAL's transaction overloads when a
        ''' Transaction is given. Returns 0 when gMaestraInfo is Nothing.
        ''' </summary>
        Public Overridable Function SavePreFacturas(gMaestraInfo As CLS_gMaestraInfo, FullFileNAme As String, ByVal Transaction As CLS_SqlCommandWithTransaction) As Integer
            If gMaestraInfo IsNot Nothing Then
                If gMaestraInfo.ID > 0 Then
                    If Transaction Is Nothing Then
                        m_gMaestraDAL.UpdatePreFacturas(gMaestraInfo)
                    Else
                        m_gMaestraDAL.UpdatePreFacturas(gMaestraInfo, Transaction)
                    End If
                    Return gMaestraInfo.ID
                Else
                    Dim Id = 0
                    If Transaction Is Nothing Then
                        Id = m_gMaestraDAL.InsertPreFacturas(gMaestraInfo)
                    Else
                        Id = m_gMaestraDAL.InsertPreFacturas(gMaestraInfo, Transaction)
                    End If
                    ' The new Id is written back before the PDF step, so the caller's object holds
                    ' the database Id even when no attachment is saved.
                    gMaestraInfo.ID = Id 'Obtiene el Id, para generar la ruta del archivo PDF
                    ' The PDF is expected next to the XML under the same name, for example
                    ' C:\in\A1.xml gives C:\in\A1.pdf. Only the extension is replaced.
                    If Not String.IsNullOrEmpty(FullFileNAme) AndAlso (Id > 0 Or Transaction IsNot Nothing) AndAlso IO.File.Exists(IO.Path.ChangeExtension(FullFileNAme, ".pdf")) Then
                        ' The attachment is saved on the system connection string through its own
                        ' business object. The Transaction is not passed to it, so the attachment
                        ' is written outside that transaction.
                        Dim bllFileAttach As New CoreFoundation.eBook.BusinessLayer.CLS_FileAttach With {.ConnectionString = LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString}
                        Dim infoFileAttach As New CoreFoundation.eBook.EntityObjects.CLS_FileAttachInfo
                        infoFileAttach.AttachDate = Now.Date
                        infoFileAttach.IdSec = Id
                        infoFileAttach.ProgramSec = "GuardataPDF"

                        ' The file name keeps only the part after the last backslash. For example,
                        ' C:\in\A1.pdf gives A1.pdf.
                        infoFileAttach.FileName = IO.Path.ChangeExtension(FullFileNAme, ".pdf").Split("\"c).Last
                        infoFileAttach.FileData = IO.File.ReadAllBytes(IO.Path.ChangeExtension(FullFileNAme, ".pdf"))
                        infoFileAttach.ContentType = "PDF"
                        Dim IdFile = bllFileAttach.Save(infoFileAttach)
                        ' IdPDF is set only when Save returns a positive Id, so a failed
                        ' attachment leaves the earlier IdPDF untouched.
                        If IdFile > 0 Then
                            gMaestraInfo.IdPDF = IdFile
                        End If
                    End If
                    Return Id
                End If
            End If
        End Function

        ''' <summary>
        ''' Builds or refreshes the pre-facturas operations report, using SQL from
        ''' gMaestraDAL.GetOperaciones, and returns its Id.
        ''' </summary>
        Public Function GetOrCreateResumenOperacion() As Integer
            Try

                Dim LinkID As Integer = 0

                Dim blP_CFDI As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
                Dim TableName As String = blP_CFDI.GetHeaderTableName("gGeneralConfig")


                Dim SpOrigenComprobante = CStr(gMaestraDAL.GetOperaciones())
                Dim ReportName = ReportedeOperacionesPrefac
                Dim bllR As New CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL
                Dim currReportg_Orig = bllR.GetReport(ReportName)
                If currReportg_Orig Is Nothing OrElse currReportg_Orig.Id <= 0 Then
                    currReportg_Orig = New CoreFoundation.eBook.EntityObjects.CLS_ReportInfo
                End If

                With currReportg_Orig
                    .Name = ReportedeOperacionesPrefac
                    .Description = "Reporte Operacion (Pre-Facturas)."
                    .ReportType = CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.DataDynText
                    .SQLStatement = SpOrigenComprobante
                    Dim QuestionsListReportg_Orig As New List(Of CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo)
                    ' Unlike the other reports, these year and month filters have no HelpId and
                    ' are not marked required.
                    Dim QuestionsAñog_Orig As New CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo
                    QuestionsAñog_Orig.FilterName = "@ANIO"
                    QuestionsAñog_Orig.FilterPrompt = "Año"
                    QuestionsAñog_Orig.FieldType = "NUMERO"
                    QuestionsAñog_Orig.CompareOperator = "="
                    QuestionsListReportg_Orig.Add(QuestionsAñog_Orig)

                    Dim QuestionsMesg_Orig As New CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo
                    QuestionsMesg_Orig.FilterName = "@MES"
                    QuestionsMesg_Orig.FilterPrompt = "Mes"
                    QuestionsMesg_Orig.FieldType = "NUMERO"
                    QuestionsMesg_Orig.CompareOperator = "="
                    QuestionsListReportg_Orig.Add(QuestionsMesg_Orig)

                    ' The flag is not set here, so Save depends on the value already held by the
                    ' loaded or new report.
                    If .ActualizarPorChk Then
                        LinkID = bllR.Save(currReportg_Orig, QuestionsListReportg_Orig)
                    End If

                    If .Id > 0 Then
                        LinkID = .Id
                    Else
                        LinkID = LinkID
                    End If
                End With

                Return LinkID
            Catch ex As Exception
                ' The original message is joined straight after the closing parenthesis with no
                ' separator. Only this combined text reaches the caller, and the original
                ' exception is dropped.
                Dim msg As String = "Error al crear el reporte de Operaciones (Pre-Facturas)" & ex.Message
                Console.Write("CLS_gMaestraBAL.GetOrCreateResumenOperacion.(LN_1035)")
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' The default Origen is a quoted, comma-separated list of three origins. A caller who
        ''' overrides it should keep that same quoted form, for example "'Clientes'".
        ''' </summary>
        Public Function GetComprobantesByMesAñoAndImpuestos(Mes As String, Anio As Integer, FieldName As CLS_gMaestraInfo.FieldNames, TipoImpuesto As Integer, Optional Origen As String = "'Clientes','Proveedores','Recibos de Nómina'") As DataTable
            Return gMaestraDAL.GetComprobantesByMesAñoAndImpuestos(Mes, Anio, FieldName, TipoImpuesto, Origen)
        End Function

        ''' <summary>
        ''' Creates or alters two SQL scalar functions in the database at ConnectionString. Each
        ''' function is sent as its own batch, because T-SQL requires CREATE or ALTER FUNCTION to be
        ''' the first statement in a batch.
        ''' </summary>
        Public Overridable Sub VerifyDefaultFunctions()
            Dim str As New StringBuilder
            Dim funct As String = "FN_GETMONTH_NUMNAME"
            ' The choice between ALTER and CREATE lets the method run again safely on a database
            ' where the function already exists.
            Dim Creation As String = If(VerifyIfFuncionExist(funct), "ALTER", "CREATE")
            ' FN_GETMONTH_NUMNAME maps a Spanish month name, in any letter case, or an unpadded
            ' number from 1 to 12 to a sortable label. For example, 'marzo' and '3' both give
            ' '03-Marzo'. Any other input, including '03', gives '99-INDEFINIDO'.
            str.AppendLine(String.Format("{0} FUNCTION {1}(@MM NVARCHAR(20))", Creation, funct))
            str.AppendLine("RETURNS NVARCHAR(20)")
            str.AppendLine("AS")
            str.AppendLine("BEGIN")
            str.AppendLine("RETURN CASE UPPER(@MM) WHEN 'ENERO' Then '01-Enero' WHEN 'FEBRERO' THEN '02-Febrero' WHEN 'MARZO' THEN '03-Marzo' WHEN 'ABRIL' THEN '04-Abril' 
						    WHEN 'MAYO' THEN '05-Mayo' WHEN 'JUNIO' THEN '06-Junio' WHEN 'JULIO' THEN '07-Julio' WHEN 'AGOSTO' THEN '08-Agosto' 
						    WHEN 'SEPTIEMBRE' THEN '09-Septiembre' WHEN 'OCTUBRE' THEN '10-Octubre' WHEN 'NOVIEMBRE' THEN '11-Noviembre' WHEN 'DICIEMBRE' THEN '12-Diciembre'
						    WHEN '1' Then '01-Enero' WHEN '2' THEN '02-Febrero' WHEN '3' THEN '03-Marzo' WHEN '4' THEN '04-Abril' 
						    WHEN '5' THEN '05-Mayo' WHEN '6' THEN '06-Junio' WHEN '7' THEN '07-Julio' WHEN '8' THEN '08-Agosto' 
						    WHEN '9' THEN '09-Septiembre' WHEN '10' THEN '10-Octubre' WHEN '11' THEN '11-Noviembre' WHEN '12' THEN '12-Diciembre' 
						    ELSE '99-INDEFINIDO' END")
            str.AppendLine("END")
            SqlHelper.ExecuteNonQuery(str.ToString, ConnectionString)

            Dim strconvert As New StringBuilder
            funct = "FN_GETVALUECONVERTED"
            Creation = If(VerifyIfFuncionExist(funct), "ALTER", "CREATE")
            ' FN_GETVALUECONVERTED signs and converts an amount. Supplier income, client expense
            ' and payroll expense are made negative. A positive exchange rate is applied to every
            ' currency except MXN and PESOS.
            strconvert.AppendLine(String.Format("{0} FUNCTION {1}(@ORIGEN NVARCHAR(20), @TIPO NVARCHAR(20), @MONEDA NVARCHAR(10), @TIPOCAMBIO FLOAT, @VALOR FLOAT )", Creation, funct))
            strconvert.AppendLine("RETURNS FLOAT")
            strconvert.AppendLine("AS")
            strconvert.AppendLine("BEGIN")
            ' Worked example: Proveedores, Ingreso, USD, a rate of 17.5 and a value of 100 give
            ' 100 × −1 × 17.5 = −1750. A NULL value gives 0, and a NULL or zero rate leaves the
            ' amount unconverted.
            strconvert.AppendLine("    RETURN ISNULL(@VALOR, 0) * CASE WHEN (@ORIGEN = 'Proveedores' AND @TIPO = 'Ingreso') OR 
                                                                     (@ORIGEN = 'Clientes' AND @TIPO = 'Egreso') OR 
                                                                     (@ORIGEN = 'Recibos de Nómina' AND @TIPO = 'Egreso') 
                                                                     THEN (-1) ELSE 1 END
                                                         * CASE WHEN ISNULL(@TIPOCAMBIO, 0) > 0 AND @MONEDA NOT IN ('MXN', 'PESOS') 
                                                                     THEN @TIPOCAMBIO ELSE 1 END ")
            strconvert.AppendLine("END")

            SqlHelper.ExecuteNonQuery(strconvert.ToString, ConnectionString)

        End Sub

        ''' <summary>
        ''' Returns True when any row in sysobjects has this name, whatever its object type. A table
        ''' with the same name therefore also counts as existing, and the caller would then choose
        ''' ALTER.
        ''' </summary>
        Private Function VerifyIfFuncionExist(FunctionName As String) As Boolean
            Try
                Dim str As New StringBuilder
                ' Single quotes in the name are doubled before the name is placed inside the SQL
                ' literal.
                str.AppendLine("IF EXISTS (SELECT * FROM sysobjects WHERE name='" & Replace(FunctionName, "'", "''") & "') BEGIN")
                str.AppendLine("SELECT 1")
                str.AppendLine("END")
                str.AppendLine("ELSE BEGIN")
                str.AppendLine("SELECT 0")
                str.AppendLine("END")

                ' The batch always returns exactly one value, 1 or 0, which CBool turns into the
                ' result.
                Dim res = CBool(SqlHelper.ExecuteScalar(str.ToString, ConnectionString))
                Return res
            Catch ex As Exception
                Throw New Exception(ex.Message)

            End Try
        End Function
        ''' <summary>
        ''' Creates the temporary UUID table on the caller's transaction, through a new DAL
        ''' instance. Failures are rethrown with the method name as a prefix.
        ''' </summary>
        Public Sub CreateTableUUIDS_TMP(ByRef transacConnection As SqlClient.SqlTransaction)
            Try
                Dim dal As New CLS_gMaestraDAL
                dal.CreateTableUUIDS_TMP(transacConnection)
            Catch ex As Exception
                Throw New Exception(String.Format("CreateTableUUIDS_TMP: {0}", ex.Message))
            End Try
        End Sub
        ''' <summary>
        ''' Drops the temporary UUID table on the caller's transaction, with the same error
        ''' prefixing as the create method.
        ''' </summary>
        Public Sub DROPTableUUIDS_TMP(ByRef transacConnection As SqlClient.SqlTransaction)
            Try
                Dim dal As New CLS_gMaestraDAL
                dal.DROPTableUUIDS_TMP(transacConnection)
            Catch ex As Exception
                Throw New Exception(String.Format("DROPTableUUIDS_TMP: {0}", ex.Message))
            End Try
        End Sub

    End Class

End Namespace
