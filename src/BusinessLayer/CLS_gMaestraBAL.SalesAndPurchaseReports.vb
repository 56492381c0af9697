' Registers or refreshes saved report definitions for sales and purchase analysis, one public
' function per report. Each function gets the SQL text from gMaestraDAL and looks up the catalog
' entry by a name picked from the Satellite argument. It reuses that entry, or starts a blank
' CLS_ReportInfo when none is found. It then overwrites the name, type and script, builds the list
' of prompt questions, and passes both to CLS_ReportBAL.Save only when ActualizarPorChk is set.
' Three of the functions also store an .rpt resource through CLS_FileAttach, keyed by
' "dbCONF_REPORTES" and the report Id, so that step must follow the Id reconciliation.
Imports CoreFnd = LORVAVEX.MINETRA.CoreFoundation
Imports Entities = LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports GdtEntities = LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports BLLs = LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

Namespace BusinessLayer
    Partial Public Class CLS_gMaestraBAL

        ''' <summary>
        ''' Builds the invoice summary report, the only one here with a third, mandatory prompt
        ''' backed by a help list. It returns the report's catalog Id, or 0 when the report neither
        ''' exists nor gets saved.
        ''' </summary>
        Public Function GetOrCreateGetReporteFacturasResumen(ByVal Satellite As Integer, _
                                                  ByVal FieldsMaestra As GdtEntities.CLS_gMaestraInfo.FieldNames, _
                                                  ByVal FieldsComprobante As GdtEntities.CLS_gComprobanteInfo.FieldNames) As Integer

            Dim Id As Integer = 0
            Dim MaestraDALEbook As New CoreFnd.eBOOK.DataLayer.CLS_MAESTRA
            Dim HelpBAL As CLS_gOrigen = New CLS_gOrigen()

            ' The help list is created or fetched before the report lookup, so this call runs even
            ' when ActualizarPorChk turns out False and nothing is saved.
            Dim IdHelp As Integer = HelpBAL.GetOrCreateHelp()

            Dim Script As String = gMaestraDAL.GetReporteFacturasResumen(Satellite, FieldsMaestra, FieldsComprobante)
            Dim Report As Entities.CLS_ReportInfo 'report field
            Dim ReportBAL As BLLs.CLS_ReportBAL = New BLLs.CLS_ReportBAL   'declare the bal of the report
            ' A Satellite of 0 selects the _GDT name constant; any other value, not just 1,
            ' selects the _AUD one. Both the lookup and the saved Name use this string, so the
            ' name constant is what makes later calls find and reuse this entry.
            Dim ReportName As String = If(Satellite = 0, GetReporteFacturasResumen_GDT, GetReporteFacturasResumen_AUD)

            ' Lookup by name; the result decides between updating an existing entry and inserting
            ' a new one.
            Report = ReportBAL.GetReport(ReportName)  'return a value to the report field

            ' A missing entry and one with a non-positive Id are handled the same way: a fresh
            ' object is built, so its Id stays unset and Save is left to decide whether to insert.
            If Report Is Nothing OrElse Report.Id <= 0 Then
                Report = New CoreFnd.eBook.EntityObjects.CLS_ReportInfo
            End If

            ' These fields are reassigned on every call, so stored values are replaced by the
            ' current code's script and description whenever the entry is saved.
            Report.Name = ReportName
            Report.Description = $"Reporte Resumen de Facturas {If(Satellite = 0, "Guardata", "AuditaNET")}"
            Report.ReportType = CoreFnd.eBook.EntityObjects.CLS_ReportInfo.eReportType.eScript
            Report.SQLStatement = Script

            Dim ListReport As List(Of Entities.CLS_ReportQuestionInfo) = New List(Of Entities.CLS_ReportQuestionInfo)
            Dim QuestionInfoFrom As Entities.CLS_ReportQuestionInfo = New Entities.CLS_ReportQuestionInfo

            ' The two date prompts use the filter names @FECHA_I and @FECHA_F, unlike the
            ' @FECHAINICIAL and @FECHAFINAL pair in the other date-range reports here. Each report
            ' keeps the names that go with its own script.
            QuestionInfoFrom.FilterName = "@FECHA_I"
            QuestionInfoFrom.FilterPrompt = "Fecha Inicial"
            QuestionInfoFrom.FieldType = "FECHA"
            QuestionInfoFrom.CompareOperator = "="
            ListReport.Add(QuestionInfoFrom)

            Dim QuestionInfoTo As Entities.CLS_ReportQuestionInfo = New Entities.CLS_ReportQuestionInfo

            QuestionInfoTo.FilterName = "@FECHA_F"
            QuestionInfoTo.FilterPrompt = "Fecha Final"
            QuestionInfoTo.FieldType = "FECHA"
            QuestionInfoTo.CompareOperator = "="
            ListReport.Add(QuestionInfoTo)

            Dim QuestionInfoOrigen As Entities.CLS_ReportQuestionInfo = New Entities.CLS_ReportQuestionInfo

            ' The origin prompt is the only one marked Obligatorio here, and it is pre-filled with
            ' "Proveedores". Its HelpId ties it to the list obtained at the start of the method.
            QuestionInfoOrigen.FilterName = "@ORIGEN"
            QuestionInfoOrigen.FilterPrompt = "Origen"
            QuestionInfoOrigen.FieldType = "TEXTO"
            QuestionInfoOrigen.CompareOperator = "="
            QuestionInfoOrigen.DefaultValue = "Proveedores"
            QuestionInfoOrigen.HelpId = IdHelp
            QuestionInfoOrigen.Obligatorio = True
            ListReport.Add(QuestionInfoOrigen)

            ' The question list is written only together with the report. When ActualizarPorChk is
            ' False, the list built above is discarded and the stored definition is left as it
            ' was.
            If Report.ActualizarPorChk Then
                Id = ReportBAL.Save(Report, ListReport)
            End If

            ' A positive Report.Id wins over Save's return value. For example, an existing entry
            ' with Id 42 returns 42 whether or not it was saved. A new entry whose Id stays 0
            ' returns whatever Save gave, such as 57. A new entry that is not saved returns 0.
            If Report.Id > 0 Then
                Id = Report.Id
            End If

            Return Id
        End Function

        ''' <summary>
        ''' Builds the customer sales totals report with a start date and end date prompt. It
        ''' follows the same lookup, overwrite, conditional save and Id reconciliation steps as the
        ''' invoice summary function.
        ''' </summary>
        Public Function GetOrCreateGetReporteGetVentasCliente_100(ByVal Satellite As Integer, _
                                                  ByVal FieldsMaestra As GdtEntities.CLS_gMaestraInfo.FieldNames, _
                                                  ByVal FieldsComprobante As GdtEntities.CLS_gComprobanteInfo.FieldNames) As Integer

            Dim Id As Integer = 0
            Dim MaestraDALEbook As New CoreFnd.eBOOK.DataLayer.CLS_MAESTRA()

            Dim Script As String = gMaestraDAL.GetReporteGetVentasCliente_100(Satellite, FieldsMaestra, FieldsComprobante)
            Dim Report As Entities.CLS_ReportInfo
            Dim ReportBAL As BLLs.CLS_ReportBAL = New BLLs.CLS_ReportBAL
            Dim ReportName As String = If(Satellite = 0, GetReporteGetVentasCliente_100_GDT, GetReporteGetVentasCliente_100_AUD)

            Report = ReportBAL.GetReport(ReportName)

            If Report Is Nothing OrElse Report.Id <= 0 Then
                Report = New CoreFnd.eBook.EntityObjects.CLS_ReportInfo
            End If

            Report.Name = ReportName
            Report.Description = $"Ventas x clientes totales - total de clientes {If(Satellite = 0, "Guardata", "AuditaNET")}"
            Report.ReportType = CoreFnd.eBook.EntityObjects.CLS_ReportInfo.eReportType.eScript
            Report.SQLStatement = Script

            Dim ListReport As List(Of Entities.CLS_ReportQuestionInfo) = New List(Of Entities.CLS_ReportQuestionInfo)
            Dim QuestionInfoFrom As Entities.CLS_ReportQuestionInfo = New Entities.CLS_ReportQuestionInfo

            ' Neither date prompt sets Obligatorio and both use "=" as the operator. Only the
            ' filter names and the FECHA type distinguish start from end.
            QuestionInfoFrom.FilterName = "@FECHAINICIAL"
            QuestionInfoFrom.FilterPrompt = "Fecha Inicial"
            QuestionInfoFrom.FieldType = "FECHA"
            QuestionInfoFrom.CompareOperator = "="
            ListReport.Add(QuestionInfoFrom)

            Dim QuestionInfoTo As Entities.CLS_ReportQuestionInfo = New Entities.CLS_ReportQuestionInfo

            QuestionInfoTo.FilterName = "@FECHAFINAL"
            QuestionInfoTo.FilterPrompt = "Fecha Final"
            QuestionInfoTo.FieldType = "FECHA"
            QuestionInfoTo.CompareOperator = "="
            ListReport.Add(QuestionInfoTo)

            ' The save is gated by the flag on the fetched or newly built object, exactly as in
            ' the other functions.
            If Report.ActualizarPorChk Then
                Id = ReportBAL.Save(Report, ListReport)
            End If

            If Report.Id > 0 Then
                Id = Report.Id
            End If

            Return Id
        End Function

        ''' <summary>
        ''' Builds the supplier purchases report. Description is never assigned here, so an existing
        ''' entry keeps its stored description and a new one keeps whatever the object starts with.
        ''' </summary>
        Public Function GetOrCreateGetReporteGetComprasProveedor_100(ByVal Satellite As Integer, _
                                                  ByVal FieldsMaestra As GdtEntities.CLS_gMaestraInfo.FieldNames, _
                                                  ByVal FieldsComprobante As GdtEntities.CLS_gComprobanteInfo.FieldNames) As Integer

            Dim Id As Integer = 0
            Dim MaestraDALEbook As New CoreFnd.eBOOK.DataLayer.CLS_MAESTRA()

            ' The script depends on both the master and voucher field name sets, which are passed
            ' straight through to gMaestraDAL.
            Dim Script As String = gMaestraDAL.GetReporteGetComprasProveedor_100(Satellite, FieldsMaestra, FieldsComprobante)
            Dim Report As Entities.CLS_ReportInfo
            Dim ReportBAL As BLLs.CLS_ReportBAL = New BLLs.CLS_ReportBAL
            Dim ReportName As String = If(Satellite = 0, GetReporteGetComprasProveedor_100_GDT, GetReporteGetComprasProveedor_100_AUD)

            Report = ReportBAL.GetReport(ReportName)

            If Report Is Nothing OrElse Report.Id <= 0 Then
                Report = New CoreFnd.eBook.EntityObjects.CLS_ReportInfo
            End If

            Report.Name = ReportName
            Report.ReportType = CoreFnd.eBook.EntityObjects.CLS_ReportInfo.eReportType.eScript
            Report.SQLStatement = Script

            Dim ListReport As List(Of Entities.CLS_ReportQuestionInfo) = New List(Of Entities.CLS_ReportQuestionInfo)

            Dim QuestionInfoFrom As Entities.CLS_ReportQuestionInfo = New Entities.CLS_ReportQuestionInfo
            QuestionInfoFrom.FilterName = "@FECHAINICIAL"
            QuestionInfoFrom.FilterPrompt = "Fecha Inicial"
            QuestionInfoFrom.FieldType = "FECHA"
            QuestionInfoFrom.CompareOperator = "="
            ListReport.Add(QuestionInfoFrom)

            Dim QuestionInfoTo As Entities.CLS_ReportQuestionInfo = New Entities.CLS_ReportQuestionInfo
            QuestionInfoTo.FilterName = "@FECHAFINAL"
            QuestionInfoTo.FilterPrompt = "Fecha Final"
            QuestionInfoTo.FieldType = "FECHA"
            QuestionInfoTo.CompareOperator = "="
            ListReport.Add(QuestionInfoTo)

            If Report.ActualizarPorChk Then
                Id = ReportBAL.Save(Report, ListReport)
            End If

            If Report.Id > 0 Then
                Id = Report.Id
            End If

            Return Id
        End Function

        ''' <summary>
        ''' Builds the product purchases report. It is the only function here that also takes the
        ''' voucher detail field names, and it forwards all three field sets to gMaestraDAL. Like
        ''' the supplier report, it leaves Description untouched.
        ''' </summary>
        Public Function GetOrCreateGetReporteGetComprasProducto_100(ByVal Satellite As Integer, _
                                                  ByVal FieldsMaestra As GdtEntities.CLS_gMaestraInfo.FieldNames, _
                                                  ByVal FieldsComprobante As GdtEntities.CLS_gComprobanteInfo.FieldNames, _
                                                  ByVal FieldsComprobanteDet As GdtEntities.CLS_gComprobanteDetalleInfo.FieldNames) As Integer

            Dim Id As Integer = 0
            Dim MaestraDALEbook As New CoreFnd.eBOOK.DataLayer.CLS_MAESTRA()

            Dim Script As String = gMaestraDAL.GetReporteGetComprasProducto_100(Satellite, FieldsMaestra, FieldsComprobante, FieldsComprobanteDet)
            Dim Report As Entities.CLS_ReportInfo
            Dim ReportBAL As BLLs.CLS_ReportBAL = New BLLs.CLS_ReportBAL
            Dim ReportName As String = If(Satellite = 0, GetReporteGetComprasProducto_100_GDT, GetReporteGetComprasProducto_100_AUD)

            Report = ReportBAL.GetReport(ReportName)

            If Report Is Nothing OrElse Report.Id <= 0 Then
                Report = New CoreFnd.eBook.EntityObjects.CLS_ReportInfo
            End If

            Report.Name = ReportName
            Report.ReportType = CoreFnd.eBook.EntityObjects.CLS_ReportInfo.eReportType.eScript
            Report.SQLStatement = Script

            Dim ListReport As List(Of Entities.CLS_ReportQuestionInfo) = New List(Of Entities.CLS_ReportQuestionInfo)

            Dim QuestionInfoFrom As Entities.CLS_ReportQuestionInfo = New Entities.CLS_ReportQuestionInfo
            QuestionInfoFrom.FilterName = "@FECHAINICIAL"
            QuestionInfoFrom.FilterPrompt = "Fecha Inicial"
            QuestionInfoFrom.FieldType = "FECHA"
            QuestionInfoFrom.CompareOperator = "="
            ListReport.Add(QuestionInfoFrom)

            Dim QuestionInfoTo As Entities.CLS_ReportQuestionInfo = New Entities.CLS_ReportQuestionInfo
            QuestionInfoTo.FilterName = "@FECHAFINAL"
            QuestionInfoTo.FilterPrompt = "Fecha Final"
            QuestionInfoTo.FieldType = "FECHA"
            QuestionInfoTo.CompareOperator = "="
            ListReport.Add(QuestionInfoTo)

            If Report.ActualizarPorChk Then
                Id = ReportBAL.Save(Report, ListReport)
            End If

            If Report.Id > 0 Then
                Id = Report.Id
            End If

            Return Id
        End Function

        ''' <summary>
        ''' Builds the product sales report from the master field names alone. It also leaves
        ''' Description untouched and asks only for the two date prompts.
        ''' </summary>
        Public Function GetOrCreateGetReporteGetVentasProducto_100(ByVal Satellite As Integer, _
                                                  ByVal FieldsMaestra As GdtEntities.CLS_gMaestraInfo.FieldNames) As Integer

            Dim Id As Integer = 0
            Dim MaestraDALEbook As New CoreFnd.eBOOK.DataLayer.CLS_MAESTRA()

            Dim Script As String = gMaestraDAL.GetReporteGetVentasProducto_100(Satellite, FieldsMaestra)
            Dim Report As Entities.CLS_ReportInfo
            Dim ReportBAL As BLLs.CLS_ReportBAL = New BLLs.CLS_ReportBAL
            Dim ReportName As String = If(Satellite = 0, GetReporteGetVentasProducto_100_GDT, GetReporteGetVentasProducto_100_AUD)

            Report = ReportBAL.GetReport(ReportName)

            If Report Is Nothing OrElse Report.Id <= 0 Then
                Report = New CoreFnd.eBook.EntityObjects.CLS_ReportInfo
            End If

            Report.Name = ReportName
            Report.ReportType = CoreFnd.eBook.EntityObjects.CLS_ReportInfo.eReportType.eScript
            Report.SQLStatement = Script

            Dim ListReport As List(Of Entities.CLS_ReportQuestionInfo) = New List(Of Entities.CLS_ReportQuestionInfo)

            Dim QuestionInfoFrom As Entities.CLS_ReportQuestionInfo = New Entities.CLS_ReportQuestionInfo
            QuestionInfoFrom.FilterName = "@FECHAINICIAL"
            QuestionInfoFrom.FilterPrompt = "Fecha Inicial"
            QuestionInfoFrom.FieldType = "FECHA"
            QuestionInfoFrom.CompareOperator = "="
            ListReport.Add(QuestionInfoFrom)

            Dim QuestionInfoTo As Entities.CLS_ReportQuestionInfo = New Entities.CLS_ReportQuestionInfo
            QuestionInfoTo.FilterName = "@FECHAFINAL"
            QuestionInfoTo.FilterPrompt = "Fecha Final"
            QuestionInfoTo.FieldType = "FECHA"
            QuestionInfoTo.CompareOperator = "="
            ListReport.Add(QuestionInfoTo)

            If Report.ActualizarPorChk Then
                Id = ReportBAL.Save(Report, ListReport)
            End If

            If Report.Id > 0 Then
                Id = Report.Id
            End If

            Return Id
        End Function

        ''' <summary>
        ''' Builds the duplicate invoices report, which has no prompts at all.
        ''' </summary>
        Public Function GetOrCreateGetReporteGetFacturasDuplicadas(ByVal Satellite As Integer, _
                                                  ByVal FieldsMaestra As GdtEntities.CLS_gMaestraInfo.FieldNames) As Integer

            Dim Id As Integer = 0
            Dim MaestraDALEbook As New CoreFnd.eBOOK.DataLayer.CLS_MAESTRA()

            Dim Script As String = gMaestraDAL.GetReporteGetFacturasDuplicadas(Satellite, FieldsMaestra)
            Dim Report As Entities.CLS_ReportInfo
            Dim ReportBAL As BLLs.CLS_ReportBAL = New BLLs.CLS_ReportBAL
            Dim ReportName As String = If(Satellite = 0, GetReporteGetFacturasDuplicadas_GDT, GetReporteGetFacturasDuplicadas_AUD)

            Report = ReportBAL.GetReport(ReportName)

            If Report Is Nothing OrElse Report.Id <= 0 Then
                Report = New CoreFnd.eBook.EntityObjects.CLS_ReportInfo
            End If

            Report.Name = ReportName
            Report.Description = $"Facturas Duplicadas {If(Satellite = 0, "Guardata", "AuditaNET")}"
            Report.ReportType = CoreFnd.eBook.EntityObjects.CLS_ReportInfo.eReportType.eScript
            Report.SQLStatement = Script

            ' The list stays empty, so a save stores the report with zero questions.
            Dim ListReport As List(Of Entities.CLS_ReportQuestionInfo) = New List(Of Entities.CLS_ReportQuestionInfo)

            If Report.ActualizarPorChk Then
                Id = ReportBAL.Save(Report, ListReport)
            End If

            If Report.Id > 0 Then
                Id = Report.Id
            End If

            Return Id
        End Function

        ''' <summary>
        ''' Builds the yearly sales report, which is prompted by a single year. When the definition
        ''' is saved, the function also stores the matching .rpt layout as an attachment of the
        ''' saved report.
        ''' </summary>
        Public Function GetOrCreateGetReporteVentasAnualGeneric(Satellite As Integer, FieldMaestra As GdtEntities.CLS_gMaestraInfo.FieldNames, FieldComprobante As GdtEntities.CLS_gComprobanteInfo.FieldNames) As Integer

            Dim Id As Integer = 0
            Dim MaestraDALEbook As New CoreFnd.eBOOK.DataLayer.CLS_MAESTRA
            ' The script comes from GerReporteVentasAnualScript on the instance's gMaestraDAL, the
            ' same object the other functions use.
            Dim Script As String = Me.gMaestraDAL.GerReporteVentasAnualScript(Satellite, FieldMaestra, FieldComprobante)
            Dim Report As CoreFnd.eBook.EntityObjects.CLS_ReportInfo
            Dim ReportBAL As CoreFnd.eBook.BusinessLayer.CLS_ReportBAL = New CoreFnd.eBook.BusinessLayer.CLS_ReportBAL
            Dim ReportName As String = If(Satellite = 0, GetVentasAnualGuardata, GetVentasAnualAuditaNET)

            Report = ReportBAL.GetReport(ReportName)

            If Report Is Nothing OrElse Report.Id <= 0 Then
                Report = New CoreFnd.eBook.EntityObjects.CLS_ReportInfo
            End If

            Report.Name = ReportName
            Report.Description = $"Formato de impresion {If(Satellite = 0, "Guardata", "AuditaNET")}"
            Report.ReportType = CoreFnd.eBook.EntityObjects.CLS_ReportInfo.eReportType.eScript
            Report.SQLStatement = Script

            ' parameters of data
            Dim ListReport As List(Of Entities.CLS_ReportQuestionInfo) = New List(Of Entities.CLS_ReportQuestionInfo)

            Dim QuestionInfoFrom As Entities.CLS_ReportQuestionInfo = New Entities.CLS_ReportQuestionInfo


            ' A single numeric prompt is the whole filter here; the report covers one year per
            ' run.
            QuestionInfoFrom.FilterName = "@ANIO"
            QuestionInfoFrom.FilterPrompt = "Año a Consultar"
            QuestionInfoFrom.FieldType = "NUMERO"
            QuestionInfoFrom.CompareOperator = "="
            ' The year prompt gets its help list from a static call on CLS_AniosBAL rather than
            ' from an instance, unlike the origin help in the invoice summary.
            QuestionInfoFrom.HelpId = CoreFnd.eBook.BusinessLayer.InternalBooks.CLS_AniosBAL.GetHelp_Anios()

            ListReport.Add(QuestionInfoFrom)

            ' end parameters
            If Report.ActualizarPorChk Then
                Id = ReportBAL.Save(Report, ListReport)
            End If

            ' The Id reconciliation must run before the attachment step, because the attachment is
            ' keyed by this Id.
            If Report.Id > 0 Then
                Id = Report.Id
            Else

                Id = Id
            End If

            ' Attachar reporte crystal 
            If Report.ActualizarPorChk Then

                ' A Satellite of 0 takes the Guardata-suffixed resource and any other value takes
                ' the plain one. The FileName set below mirrors the same choice.
                Dim myBytesData As Byte() = If(Satellite = 0, My.Resources.Ventas_Totales03_Guardata, My.Resources.Ventas_Totales03)
                Dim FileBal As New CoreFnd.eBook.BusinessLayer.CLS_FileAttach()
                ' The existing attachment is looked up by section "dbCONF_REPORTES" and the report
                ' Id, so repeated runs update one record per report instead of adding new ones.
                Dim FileInfo As CoreFnd.eBook.EntityObjects.CLS_FileAttachInfo = FileBal.GetFileAttach("dbCONF_REPORTES", Id, False)
                ' When no attachment exists, a new one is keyed to this report; an existing one
                ' keeps its own Id and keys.
                If FileInfo Is Nothing OrElse FileInfo.Id <= 0 Then
                    FileInfo = New CoreFnd.eBook.EntityObjects.CLS_FileAttachInfo With {
                        .ProgramSec = "dbCONF_REPORTES",
                        .IdSec = Id
                    }
                End If

                ' Date, name and bytes are replaced on every refresh, so the stored layout always
                ' matches the resource compiled into this assembly.
                FileInfo.AttachDate = Now
                FileInfo.FileName = If(Satellite = 0, "Ventas_Totales03_Guardata.rpt", "Ventas_Totales03.rpt")
                FileInfo.FileData = myBytesData

                FileBal.Save(FileInfo)

            End If
            ' Fin attar reporte

            Return Id
        End Function

        ''' <summary>
        ''' Builds the yearly purchases report the same way as the yearly sales one, with the year
        ''' prompt and the .rpt attachment. Only the script call, the name constants and the
        ''' resource differ.
        ''' </summary>
        Public Function GetOrCreateGetReporteComprasAnualGeneric(Satellite As Integer, FieldMaestra As GdtEntities.CLS_gMaestraInfo.FieldNames, FieldComprobante As GdtEntities.CLS_gComprobanteInfo.FieldNames) As Integer

            Dim Id As Integer = 0
            Dim MaestraDALEbook As New CoreFnd.eBOOK.DataLayer.CLS_MAESTRA
            Dim Script As String = Me.gMaestraDAL.GerReporteComprasAnualScript(Satellite, FieldMaestra, FieldComprobante)
            Dim Report As CoreFnd.eBook.EntityObjects.CLS_ReportInfo
            Dim ReportBAL As CoreFnd.eBook.BusinessLayer.CLS_ReportBAL = New CoreFnd.eBook.BusinessLayer.CLS_ReportBAL
            ' Satellite 0 selects GetComprasAnualGuardata; any other value selects
            ' GetComprasAnualAuditaNET.
            Dim ReportName As String = If(Satellite = 0, GetComprasAnualGuardata, GetComprasAnualAuditaNET)

            Report = ReportBAL.GetReport(ReportName)

            If Report Is Nothing OrElse Report.Id <= 0 Then
                Report = New CoreFnd.eBook.EntityObjects.CLS_ReportInfo
            End If

            Report.Name = ReportName
            Report.Description = $"Formato de impresion {If(Satellite = 0, "Guardata", "AuditaNET")}"
            Report.ReportType = CoreFnd.eBook.EntityObjects.CLS_ReportInfo.eReportType.eScript
            Report.SQLStatement = Script

            ' parameters of data
            Dim ListReport As List(Of Entities.CLS_ReportQuestionInfo) = New List(Of Entities.CLS_ReportQuestionInfo)

            Dim QuestionInfoFrom As Entities.CLS_ReportQuestionInfo = New Entities.CLS_ReportQuestionInfo


            QuestionInfoFrom.FilterName = "@ANIO"
            QuestionInfoFrom.FilterPrompt = "Año a Consultar"
            QuestionInfoFrom.FieldType = "NUMERO"
            QuestionInfoFrom.CompareOperator = "="
            QuestionInfoFrom.HelpId = CoreFnd.eBook.BusinessLayer.InternalBooks.CLS_AniosBAL.GetHelp_Anios()

            ListReport.Add(QuestionInfoFrom)

            ' end parameters
            If Report.ActualizarPorChk Then
                Id = ReportBAL.Save(Report, ListReport)
            End If

            If Report.Id > 0 Then
                Id = Report.Id
            Else

                Id = Id
            End If

            ' Attachar reporte crystal 
            If Report.ActualizarPorChk Then

                Dim myBytesData As Byte() = If(Satellite = 0, My.Resources.Compras_Totales02_Guardata, My.Resources.Compras_Totales02)
                Dim FileBal As New CoreFnd.eBook.BusinessLayer.CLS_FileAttach()
                ' The same section key and report Id lookup as in the sales version lets an
                ' existing attachment be overwritten in place.
                Dim FileInfo As CoreFnd.eBook.EntityObjects.CLS_FileAttachInfo = FileBal.GetFileAttach("dbCONF_REPORTES", Id, False)
                If FileInfo Is Nothing OrElse FileInfo.Id <= 0 Then
                    FileInfo = New CoreFnd.eBook.EntityObjects.CLS_FileAttachInfo With {
                        .ProgramSec = "dbCONF_REPORTES",
                        .IdSec = Id
                    }
                End If

                FileInfo.AttachDate = Now
                FileInfo.FileName = If(Satellite = 0, "Compras_Totales02_Guardata.rpt", "Compras_Totales02.rpt")
                FileInfo.FileData = myBytesData

                ' The attachment is saved even if the report's Id stays at 0, because nothing
                ' between the reconciliation and this call checks it.
                FileBal.Save(FileInfo)

            End If
            ' Fin attar reporte

            Return Id
        End Function

        ''' <summary>
        ''' Builds the 80/20 customer sales report from the master field names alone. It uses a
        ''' mandatory date range and attaches its own .rpt layout when saved.
        ''' </summary>
        Public Function GetOrCreateReportVentasCliente8020Generic(Satellite As Integer, FieldMaestra As GdtEntities.CLS_gMaestraInfo.FieldNames) As Integer

            Dim Id As Integer = 0
            Dim MaestraDALEbook As New CoreFnd.eBOOK.DataLayer.CLS_MAESTRA
            Dim Script As String = Me.gMaestraDAL.GerReporteVentasClientes8020GenericScript(Satellite, FieldMaestra)
            Dim Report As CoreFnd.eBook.EntityObjects.CLS_ReportInfo
            Dim ReportBAL As CoreFnd.eBook.BusinessLayer.CLS_ReportBAL = New CoreFnd.eBook.BusinessLayer.CLS_ReportBAL
            ' Satellite 0 selects GetClientes8020Guardata; any other value selects
            ' GetClientes8020AuditaNET.
            Dim ReportName As String = If(Satellite = 0, GetClientes8020Guardata, GetClientes8020AuditaNET)

            Report = ReportBAL.GetReport(ReportName)

            If Report Is Nothing OrElse Report.Id <= 0 Then
                Report = New CoreFnd.eBook.EntityObjects.CLS_ReportInfo
            End If

            Report.Name = ReportName
            Report.Description = $"Formato de impresion {If(Satellite = 0, "Guardata", "AuditaNET")}"
            Report.ReportType = CoreFnd.eBook.EntityObjects.CLS_ReportInfo.eReportType.eScript
            Report.SQLStatement = Script

            ' parameters of data
            Dim ListReport As List(Of Entities.CLS_ReportQuestionInfo) = New List(Of Entities.CLS_ReportQuestionInfo)
            ' These prompts are named @FechaInicial and @FechaFinal in mixed case, different again
            ' from the other date-range reports in this file.
            Dim QuestionInfoDateStart As Entities.CLS_ReportQuestionInfo = New Entities.CLS_ReportQuestionInfo
            QuestionInfoDateStart.FilterName = "@FechaInicial"
            QuestionInfoDateStart.FilterPrompt = "Fecha de Inicio"
            QuestionInfoDateStart.FieldType = "FECHA"
            ' This is the only report here whose date prompts carry range operators, ">=" for the
            ' start and "<=" for the end. Both prompts are mandatory.
            QuestionInfoDateStart.CompareOperator = ">="
            QuestionInfoDateStart.Obligatorio = True
            ListReport.Add(QuestionInfoDateStart)

            Dim QuestionInfoDateEnd As Entities.CLS_ReportQuestionInfo = New Entities.CLS_ReportQuestionInfo
            QuestionInfoDateEnd.FilterName = "@FechaFinal"
            QuestionInfoDateEnd.FilterPrompt = "Fecha Final"
            QuestionInfoDateEnd.FieldType = "FECHA"
            QuestionInfoDateEnd.CompareOperator = "<="
            ' Marking the end date Obligatorio as well means both bounds of the range are
            ' required.
            QuestionInfoDateEnd.Obligatorio = True
            ListReport.Add(QuestionInfoDateEnd)

            ' end parameters
            If Report.ActualizarPorChk Then
                Id = ReportBAL.Save(Report, ListReport)
            End If

            If Report.Id > 0 Then
                Id = Report.Id
            Else

                Id = Id
            End If

            ' Attachar reporte crystal 
            If Report.ActualizarPorChk Then

                ' The 80/20 layout resource is picked by the same Satellite rule, and the FileName
                ' below follows it.
                Dim myBytesData As Byte() = If(Satellite = 0, My.Resources.Ventas_Cliente_80_20_Guardata, My.Resources.Ventas_Cliente_80_20)
                Dim FileBal As New CoreFnd.eBook.BusinessLayer.CLS_FileAttach()
                ' The lookup reuses any attachment already linked to this report's Id under
                ' "dbCONF_REPORTES".
                Dim FileInfo As CoreFnd.eBook.EntityObjects.CLS_FileAttachInfo = FileBal.GetFileAttach("dbCONF_REPORTES", Id, False)
                If FileInfo Is Nothing OrElse FileInfo.Id <= 0 Then
                    FileInfo = New CoreFnd.eBook.EntityObjects.CLS_FileAttachInfo With {
                        .ProgramSec = "dbCONF_REPORTES",
                        .IdSec = Id
                    }
                End If

                FileInfo.AttachDate = Now
                FileInfo.FileName = If(Satellite = 0, "Ventas_Cliente_80_20_Guardata.rpt", "Ventas_Cliente_80_20.rpt")
                FileInfo.FileData = myBytesData

                ' Saving the attachment is the last step; the function then returns the reconciled
                ' report Id, not anything from the file save.
                FileBal.Save(FileInfo)

            End If
            ' Fin attar reporte

            Return Id
        End Function

    End Class
End Namespace
