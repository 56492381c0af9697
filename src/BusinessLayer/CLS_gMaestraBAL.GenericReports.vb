' Registers, or refreshes, SQL-statement report definitions in the report catalog so that payment,
' receipt, payroll, voucher and invoice reports for the Guardata (Satellite 0) or AuditaNET
' satellite can be run with user-supplied filters. Each GetOrCreate/GerCreate method follows the
' same order: build the SQL text (inline, from a resource script, or from gMaestraDAL), resolve
' the report name, load the existing CLS_ReportInfo by that name or start a new one, overwrite its
' name, description, type and SQL, build the list of prompt parameters, save through CLS_ReportBAL
' when ActualizarPorChk is set, and return the report Id. The remaining members pass straight
' through to the maestra data layer for schema lookups, status-date updates, satellite
' cancellation and index creation.
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks

Namespace BusinessLayer
    Partial Public Class CLS_gMaestraBAL
        'Instancia del objeto de acceso a datos

        Public Function GetOrCreateGetGenericPayments(Satellite As Integer) As Int32
            Dim ReturnValue As Int32 = 0
            Dim BookDAL As New CLS_MAESTRA
            Dim sSQL As String
            Dim sb As New StringBuilder
            ' The script declares a temporary #PAGOS table, selects from it, and drops it in the
            ' same batch, so each run starts with its own table and leaves none behind.
            sb.AppendLine("--Tabla temporal de los pagos genérico, IMPORTANTE: NO CAMBIAR LOS NOMBRES NI LOS TIPOS DE DATOS")
            sb.AppendLine("CREATE TABLE #PAGOS (FechaPagoGenerico DATETIME, UUIDGenerico NVARCHAR(50), SerieGenerico NVARCHAR(50), FolioGenerico NVARCHAR(50), MonedaGenerico NVARCHAR(50), ")
            sb.AppendLine("                     TipoCambioGenerico DECIMAL, ImporteGenerico DECIMAL, ImportePagadoGenerico DECIMAL, CanceladoGenerico INT, UUIDDoctoRelGenerico NVARCHAR(50),")
            sb.AppendLine("                     PolizaGenerico NVARCHAR(100), ReferenciaGenerico NVARCHAR(4000), InfoAdicionalGenerico NVARCHAR(MAX))")
            ' ISNULL folds a null @UUIDs and an empty string into the same case; each branch
            ' returns the #PAGOS rows ordered by payment date.
            sb.AppendLine("IF (ISNULL(@UUIDs,'')='') BEGIN")
            sb.AppendLine("     SELECT * FROM #PAGOS ORDER BY FechaPagoGenerico ")
            sb.AppendLine("END ELSE BEGIN")
            sb.AppendLine("     SELECT * FROM #PAGOS ORDER BY FechaPagoGenerico ")
            sb.AppendLine("END")
            sb.AppendLine("DROP TABLE #PAGOS")

            sSQL = sb.ToString
            Dim ReportBAL As New CLS_ReportBAL
            ' Satellite 0 picks the Guardata name and every other value, not just 1, picks the
            ' AuditaNET name.
            Dim ReportName As String = If(Satellite = 0, GetGenericPaymentsReportName_GDTA, GetGenericPaymentsReportName_AUD)
            Dim ReportInfo As CLS_ReportInfo = ReportBAL.GetReport(ReportName)
            ' A missing report, or one with a non-positive Id, is treated as not yet registered,
            ' so a fresh CLS_ReportInfo is filled and saved instead.
            If ReportInfo Is Nothing OrElse ReportInfo.Id <= 0 Then
                ReportInfo = New CLS_ReportInfo
            End If

            ' These properties are overwritten on every call, so a stored definition is brought
            ' back in line with the SQL built here whenever it gets saved.
            With ReportInfo
                .Name = ReportName
                .Description = $"Pagos Genéricos {If(Satellite = 0, "Guardata", "AuditaNET")} (ERP)"
                .ReportType = CLS_ReportInfo.eReportType.SQLStatement
                .SQLStatement = sSQL
            End With

            Dim ListParams As New List(Of CLS_ReportQuestionInfo)
            Dim ReportParam1 As New CLS_ReportQuestionInfo
            ' The filter name must match the @UUIDs placeholder in the script above; the prompt is
            ' optional, so the script also has to cope with a null or empty value.
            ReportParam1.FilterName = "@UUIDs"
            ReportParam1.FilterPrompt = "UUIDs"
            ReportParam1.FieldType = "TEXTO"
            ReportParam1.CompareOperator = "="
            ReportParam1.Obligatorio = False
            ListParams.Add(ReportParam1)
            ' A report is only written when its flag asks for it; the flag is cleared first, so
            ' the object passed to Save carries False.
            If ReportInfo.ActualizarPorChk Then
                ReportInfo.ActualizarPorChk = False
                ReturnValue = ReportBAL.Save(ReportInfo, ListParams)
            End If

            ' A positive Id takes precedence over Save's return value, so an already-registered
            ' report returns its own Id even when no save happened.
            If ReportInfo.Id > 0 Then
                ReturnValue = ReportInfo.Id
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Registers the duplicate-receipts report, whose SQL the data layer builds from the
        ''' maestra, voucher and receipt field-name sets.
        ''' </summary>
        Public Function GetOrCreateGetGenericRecibosDuplicados(Satellite As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames, FieldsRecibo As CLS_ReciboInfo.FieldNames) As Int32
            Dim ReturnValue As Int32 = 0
            Dim BookDAL As New CLS_MAESTRA
            Dim sSQL As String
            sSQL = gMaestraDAL.GetRecibosDuplicados(Satellite, FieldsMaestra, FieldsComprobante, FieldsRecibo)

            Dim ReportBAL As New CLS_ReportBAL
            ' As elsewhere, 0 selects the Guardata name and any other Satellite value selects the
            ' AuditaNET one.
            Dim ReportName As String = If(Satellite = 0, GetGenericRecibosDuplicadosName_GDT, GetGenericRecibosDuplicadosName_AUD)
            Dim ReportInfo As CLS_ReportInfo = ReportBAL.GetReport(ReportName)
            If ReportInfo Is Nothing OrElse ReportInfo.Id <= 0 Then
                ReportInfo = New CLS_ReportInfo
            End If

            With ReportInfo
                .Name = ReportName
                .Description = $"RecibosDuplicados {If(Satellite = 0, "Guardata", "AuditaNET")}"
                .ReportType = CLS_ReportInfo.eReportType.SQLStatement
                .SQLStatement = sSQL
            End With

            Dim ListParams As New List(Of CLS_ReportQuestionInfo)
            Dim ReportParam1 As New CLS_ReportQuestionInfo
            ' @FHAINI with >= and @FHAFIN with <= together form an inclusive, required date range;
            ' both parameters end up in ListParams.
            ReportParam1.FilterName = "@FHAINI"
            ReportParam1.FilterPrompt = "Fecha Inicial"
            ReportParam1.FieldType = "FECHA"
            ReportParam1.CompareOperator = ">="
            ReportParam1.Obligatorio = True
            ListParams.Add(ReportParam1)

            Dim ListParams2 As New List(Of CLS_ReportQuestionInfo)
            Dim ReportParam2 As New CLS_ReportQuestionInfo
            ReportParam2.FilterName = "@FHAFIN"
            ReportParam2.FilterPrompt = "Fecha Final"
            ReportParam2.FieldType = "FECHA"
            ReportParam2.CompareOperator = "<="
            ReportParam2.Obligatorio = True
            ListParams.Add(ReportParam2)

            ' Unlike the payments report, the flag is not cleared here, so it stays set on the
            ' object handed to Save.
            If ReportInfo.ActualizarPorChk Then
                ReturnValue = ReportBAL.Save(ReportInfo, ListParams)
            End If

            If ReportInfo.Id > 0 Then
                ReturnValue = ReportInfo.Id
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Registers the payroll export report; the SQL comes from gMaestraDAL.GetNominaExcel with
        ''' the same three field-name sets as the duplicate-receipts report.
        ''' </summary>
        Public Function GetOrCreateGetGenericGetNominaExcel(Satellite As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames, FieldsRecibo As CLS_ReciboInfo.FieldNames) As Int32
            Dim ReturnValue As Int32 = 0
            Dim BookDAL As New CLS_MAESTRA
            Dim sSQL As String
            sSQL = gMaestraDAL.GetNominaExcel(Satellite, FieldsMaestra, FieldsComprobante, FieldsRecibo)

            Dim ReportBAL As New CLS_ReportBAL
            Dim ReportName As String = If(Satellite = 0, GetGenericNomiExcelName_GDT, GetGenericNomiExcelName_AUD)
            Dim ReportInfo As CLS_ReportInfo = ReportBAL.GetReport(ReportName)
            If ReportInfo Is Nothing OrElse ReportInfo.Id <= 0 Then
                ReportInfo = New CLS_ReportInfo
            End If

            With ReportInfo
                .Name = ReportName
                .Description = $"Nomina Excel {If(Satellite = 0, "Guardata", "AuditaNET")}"
                .ReportType = CLS_ReportInfo.eReportType.SQLStatement
                .SQLStatement = sSQL
            End With

            Dim ListParams As New List(Of CLS_ReportQuestionInfo)
            Dim ReportParam1 As New CLS_ReportQuestionInfo
            ' Both date prompts use "=" as operator; the range logic, if any, lives in the SQL the
            ' data layer returns.
            ReportParam1.FilterName = "@FECHA_I"
            ReportParam1.FilterPrompt = "Fecha Inicial"
            ReportParam1.FieldType = "FECHA"
            ReportParam1.CompareOperator = "="
            ReportParam1.Obligatorio = True
            ListParams.Add(ReportParam1)

            Dim ReportParam2 As New CLS_ReportQuestionInfo
            ReportParam2.FilterName = "@FECHA_F"
            ReportParam2.FilterPrompt = "Fecha Final"
            ReportParam2.FieldType = "FECHA"
            ReportParam2.CompareOperator = "="
            ReportParam2.Obligatorio = True
            ListParams.Add(ReportParam2)

            If ReportInfo.ActualizarPorChk Then
                ReturnValue = ReportBAL.Save(ReportInfo, ListParams)
            End If

            If ReportInfo.Id > 0 Then
                ReturnValue = ReportInfo.Id
            End If

            Return ReturnValue
        End Function

        ''' <summary>
        ''' Registers the received or issued payment-complement report; it has no declared return
        ''' type, so callers get the Int32 result boxed as Object.
        ''' </summary>
        Public Function GetOrCreateGenericPagosProveedoresClientes(Satellite As Integer, Origen As String, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsPagosPago As CLS_Pago.FieldNames, FieldsDocumenRel As CLS_DoctoRelacionado.FieldNames)
            Dim ReturnValue As Int32 = 0
            Dim BookDAL As New CLS_MAESTRA
            Dim sSQL As String
            ' Origen reaches the data layer unchanged and also drives the report name and
            ' description below.
            sSQL = gMaestraDAL.GetPagosProveedoresClientes(Satellite, Origen, FieldsMaestra, FieldsPagosPago, FieldsDocumenRel)

            Dim ReportBAL As New CLS_ReportBAL
            Dim ReportName As String = String.Empty

            ' Only Satellite 0 and 1 assign a name; for any other value ReportName stays
            ' String.Empty, and that empty name is what GetReport looks up and what gets saved.
            If Satellite = 0 Then
                ' The comparison is exact and case-sensitive; any Origen other than "Proveedores",
                ' including "proveedores", selects the Clientes report.
                If Origen = "Proveedores" Then
                    ReportName = GetGenericPagosProveedores_GDT
                Else
                    ReportName = GetGenericPagosClientes_GDT
                End If
            End If
            If Satellite = 1 Then
                If Origen = "Proveedores" Then
                    ReportName = GetGenericPagosProveedores_AUD
                Else
                    ReportName = GetGenericPagosClientes_AUD
                End If
            End If

            Dim ReportInfo As CLS_ReportInfo = ReportBAL.GetReport(ReportName)
            If ReportInfo Is Nothing OrElse ReportInfo.Id <= 0 Then
                ReportInfo = New CLS_ReportInfo
            End If


            With ReportInfo
                .Name = ReportName
                ' For example, Satellite 1 with Origen "Proveedores" gives "Complementos de Pagos
                ' Recibidos SAT AuditaNET", while Satellite 0 with "Clientes" gives "Complementos
                ' de Pagos Emitidos  Guardata" with two spaces, because the SAT part is empty.
                .Description = $"{If(Origen = "Proveedores", "Complementos de Pagos Recibidos", "Complementos de Pagos Emitidos")} {If(Satellite = 1, "SAT", "")} {If(Satellite = 0, "Guardata", "AuditaNET")}"
                .ReportType = CLS_ReportInfo.eReportType.SQLStatement
                .SQLStatement = sSQL
                ' Forcing the flag to True means the definition is saved on every call, regardless
                ' of what the stored report had.
                .ActualizarPorChk = True
            End With

            Dim ListParams As New List(Of CLS_ReportQuestionInfo)
            Dim ReportParam1 As New CLS_ReportQuestionInfo
            ReportParam1.FilterName = "@AN_ACT"
            ReportParam1.FilterPrompt = "Año"
            ReportParam1.FieldType = "NUMERO"
            ReportParam1.CompareOperator = "="
            ' The help lookups are fetched on every call, even though they only matter when the
            ' report is saved.
            ReportParam1.HelpId = CLS_AniosBAL.GetHelp_Anios()
            ReportParam1.Obligatorio = True
            ListParams.Add(ReportParam1)

            Dim Report2 As New CLS_ReportQuestionInfo
            Report2.FilterName = "@MES"
            Report2.FilterPrompt = "Mes"
            Report2.FieldType = "NUMERO"
            Report2.CompareOperator = "="
            Report2.HelpId = CLS_MesesBAL.GetHelp_Meses()
            Report2.Obligatorio = True
            ListParams.Add(Report2)

            Dim Report3 As New CLS_ReportQuestionInfo
            Report3.FilterName = "@PORFECHAPAGO"
            Report3.FilterPrompt = "Por fecha de pago (S,N)"
            Report3.FieldType = "TEXTO"
            Report3.CompareOperator = "="
            Report3.Obligatorio = True
            ' The S/N text prompts default to N for filtering by payment date and to S for
            ' including cancelled documents.
            Report3.DefaultValue = "N"
            ListParams.Add(Report3)

            Dim Report4 As New CLS_ReportQuestionInfo
            Report4.FilterName = "@VERCANCELADOS"
            Report4.FilterPrompt = "Incluir cancelados (S,N)"
            Report4.FieldType = "TEXTO"
            Report4.CompareOperator = "="
            Report4.Obligatorio = True
            Report4.DefaultValue = "S"
            ListParams.Add(Report4)

            ' The flag is always True at this point, so Save always runs and receives the object
            ' with the flag reset to False.
            If ReportInfo.ActualizarPorChk Then
                ReportInfo.ActualizarPorChk = False
                ReturnValue = ReportBAL.Save(ReportInfo, ListParams)
            End If

            If ReportInfo.Id > 0 Then
                ReturnValue = ReportInfo.Id
            End If

            Return ReturnValue
        End Function



        ''' <summary>
        ''' Returns the data layer's schema table for the given book and type unchanged.
        ''' </summary>
        Public Function GetTableSchemaG(Book As String, tipo As String) As DataTable
            Return m_gMaestraDAL.GetTableSchemaG(Book, tipo)
        End Function

        ''' <summary>
        ''' Registers the Guardata annual payment summary under a fixed name; the method has no
        ''' declared return type and returns the Int32 Id boxed as Object.
        ''' </summary>
        Public Function GetOrCreateResumenAnualPagosG()
            Dim ReturnValue As Int32 = 0
            Dim BookDAL As New CLS_MAESTRA
            Dim sSQL As String
            ' Every occurrence of the placeholder gGeneralConfigTableName in the resource script
            ' is replaced with the actual header table name CLS_MAESTRA resolves for
            ' gGeneralConfig.
            sSQL = My.Resources.scr_ResumenAnualPagosG.Replace("gGeneralConfigTableName", BookDAL.GetHeaderTableName("gGeneralConfig"))

            Dim ReportBAL As New CLS_ReportBAL
            Dim ReportName As String = "Guardata_ResumenAnualPagos"
            Dim ReportInfo As CLS_ReportInfo = ReportBAL.GetReport(ReportName)
            If ReportInfo Is Nothing OrElse ReportInfo.Id <= 0 Then
                ReportInfo = New CLS_ReportInfo
            End If

            With ReportInfo
                .Name = ReportName
                .Description = "Reporte resumen anual de los comprobantes de Pago de Guardata."
                .ReportType = CLS_ReportInfo.eReportType.SQLStatement
                .SQLStatement = sSQL
            End With

            Dim ListParams As New List(Of CLS_ReportQuestionInfo)
            Dim ReportParam1 As New CLS_ReportQuestionInfo
            ' The four required prompts, @ANIO, @ORIGEN, @INICIALES and @FECHAPAGO, must match the
            ' parameter names the resource script uses.
            ReportParam1.FilterName = "@ANIO"
            ReportParam1.FilterPrompt = "Año"
            ReportParam1.FieldType = "NUMERO"
            ReportParam1.CompareOperator = "="
            ReportParam1.Obligatorio = True
            ListParams.Add(ReportParam1)

            Dim Report2 As New CLS_ReportQuestionInfo
            Report2.FilterName = "@ORIGEN"
            Report2.FilterPrompt = "Origen"
            Report2.FieldType = "TEXTO"
            Report2.CompareOperator = "="
            Report2.Obligatorio = True
            ListParams.Add(Report2)

            Dim Report3 As New CLS_ReportQuestionInfo
            Report3.FilterName = "@INICIALES"
            Report3.FilterPrompt = "Iniciales"
            ' This prompt uses the field type "Clave", unlike the FECHA, TEXTO and NUMERO types
            ' used elsewhere.
            Report3.FieldType = "Clave"
            Report3.CompareOperator = "="
            Report3.Obligatorio = True
            ListParams.Add(Report3)

            Dim Report4 As New CLS_ReportQuestionInfo
            Report4.FilterName = "@FECHAPAGO"
            Report4.FilterPrompt = "FechaPago"
            Report4.FieldType = "TEXTO"
            Report4.CompareOperator = "="
            Report4.Obligatorio = True
            ListParams.Add(Report4)
            ' The save depends on the flag the loaded report already carries, since this method
            ' never sets it.
            If ReportInfo.ActualizarPorChk Then
                ReturnValue = ReportBAL.Save(ReportInfo, ListParams)
            End If

            If ReportInfo.Id > 0 Then
                ReturnValue = ReportInfo.Id
            Else
                ReturnValue = ReturnValue
            End If
            ' Releasing the local reference does not affect the result; the Id has already been
            ' copied into ReturnValue.
            ReportInfo = Nothing

            Return ReturnValue
        End Function
        ''' <summary>
        ''' Registers the generic vouchers report from data-layer SQL; the method has no declared
        ''' return type, so the Int32 comes back boxed as Object.
        ''' </summary>
        Public Function GerCreateGenericComprobantes(Satellite As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames)
            Dim ReturnValue As Int32 = 0
            Dim BookDAL As New CLS_MAESTRA
            Dim sSQL As String
            sSQL = gMaestraDAL.GetGenericScriptComprobantes(Satellite, FieldsMaestra, FieldsComprobante)

            Dim ReportBAL As New CLS_ReportBAL
            Dim ReportName As String = String.Empty

            ' Only Satellite 0 and 1 assign a name; any other value leaves it empty for GetReport
            ' and Save.
            If Satellite = 0 Then
                ReportName = GetGenericComprobantes_GDT
            End If
            If Satellite = 1 Then
                ReportName = GetGenericComprobantes_AUD
            End If


            Dim ReportInfo As CLS_ReportInfo = ReportBAL.GetReport(ReportName)
            If ReportInfo Is Nothing OrElse ReportInfo.Id <= 0 Then
                ReportInfo = New CLS_ReportInfo
            End If


            With ReportInfo
                .Name = ReportName
                ' The literal ends with a space and the template adds another, so Satellite 0
                ' yields "Reportes Comprobantes  Guardata" with two spaces.
                .Description = $"{"Reportes Comprobantes "} {If(Satellite = 0, "Guardata", "AuditaNET")}"
                .ReportType = CLS_ReportInfo.eReportType.SQLStatement
                .SQLStatement = sSQL
                ' Setting the flag here makes the save below run on every call, and the flag is
                ' not cleared before Save.
                .ActualizarPorChk = True
            End With

            Dim ListParams As New List(Of CLS_ReportQuestionInfo)
            Dim ReportParam1 As New CLS_ReportQuestionInfo
            ReportParam1.FilterName = "@FHAINI"
            ReportParam1.FilterPrompt = "Fecha Inicio"
            ReportParam1.FieldType = "FECHA"
            ReportParam1.CompareOperator = "="
            ReportParam1.Obligatorio = True
            ListParams.Add(ReportParam1)

            Dim ReportParam2 As New CLS_ReportQuestionInfo
            ReportParam2.FilterName = "@FHAFIN"
            ReportParam2.FilterPrompt = "Fecha Fin"
            ReportParam2.FieldType = "FECHA"
            ReportParam2.CompareOperator = "="
            ReportParam2.Obligatorio = True
            ListParams.Add(ReportParam2)

            Dim ReportParam3 As New CLS_ReportQuestionInfo
            ReportParam3.FilterName = "@ORIGEN"
            ReportParam3.FilterPrompt = "Tipos de Origen"
            ReportParam3.FieldType = "TEXTO"
            ReportParam3.CompareOperator = "="
            ReportParam3.Obligatorio = True
            ListParams.Add(ReportParam3)

            Dim ReportParam4 As New CLS_ReportQuestionInfo
            ReportParam4.FilterName = "@SELLOS"
            ReportParam4.FilterPrompt = "Mostrar Sellos (S / N)"
            ReportParam4.FieldType = "TEXTO"
            ReportParam4.CompareOperator = "="
            ' The stamps prompt defaults to N, so stamps are hidden unless the user answers S.
            ReportParam4.DefaultValue = "N"
            ReportParam4.Obligatorio = True
            ListParams.Add(ReportParam4)

            If ReportInfo.ActualizarPorChk Then
                ReturnValue = ReportBAL.Save(ReportInfo, ListParams)
            End If

            If ReportInfo.Id > 0 Then
                ReturnValue = ReportInfo.Id
            End If

            Return ReturnValue
        End Function
        ''' <summary>
        ''' The status-change date update is delegated to the data layer, which supplies the Boolean
        ''' result.
        ''' </summary>
        Public Overridable Function ActualizarFechaCambioEstatus(gMaestraInfo As CLS_gMaestraInfo) As Boolean
            Return gMaestraDAL.ActualizarFechaCambioEstatus(gMaestraInfo)
        End Function

        ''' <summary>
        ''' The satellite cancellation is delegated to the data layer for the given record and field
        ''' name.
        ''' </summary>
        Public Overridable Function CancelOnSatellite(MaestraInfo As CLS_gMaestraInfo, FieldName As CLS_gMaestraInfo.FieldNames) As Boolean
            Return gMaestraDAL.CancelOnSatellite(MaestraInfo, FieldName)
        End Function

        ''' <summary>
        ''' Each index has a pair of pass-throughs: Create... asks the data layer to build the index
        ''' and returns its Boolean, and Build... returns the index statement as text.
        ''' </summary>
        Public Overridable Function CreateAnioMesOrigenIndex() As Boolean
            Return m_gMaestraDAL.CreateAnioMesOrigenIndex()
        End Function

        Public Overridable Function BuidQueryAnioMesOrigenIndex() As String
            Return m_gMaestraDAL.BuidQueryAnioMesOrigenIndex()
        End Function

        Public Overridable Function CreateResumenAnualIndex() As Boolean
            Return m_gMaestraDAL.CreateResumenAnualIndex()
        End Function

        Public Overridable Function BuildQueryResumenAnualIndex() As String
            Return m_gMaestraDAL.BuildQueryResumenAnualIndex()
        End Function

        Public Overridable Function CreateComprobantesImportadosIndex() As Boolean
            Return m_gMaestraDAL.CreateComprobantesImportadosIndex()
        End Function

        Public Overridable Function BuildQueryComprobantesImportadosIndex() As String
            Return m_gMaestraDAL.BuildQueryComprobantesImportadosIndex()
        End Function

        Public Overridable Function CreateComprobantesConPagoIndex() As Boolean
            Return m_gMaestraDAL.CreateComprobantesConPagoIndex()
        End Function

        Public Overridable Function BuildQueryComprobantesConPagoIndex() As String
            Return m_gMaestraDAL.BuildQueryComprobantesConPagoIndex()
        End Function
        ''' <summary>
        ''' Registers the detailed invoices report as a stored-procedure call rather than generated
        ''' SQL; the method has no declared return type, so the Int32 is returned boxed as Object.
        ''' </summary>
        Public Function GerCreateGenericReporteFacturasDetallado(Satellite As Integer)
            Dim ReturnValue As Int32 = 0
            Dim BookDAL As New CLS_MAESTRA
            Dim sSQL As String
            ' The EXEC text names @FECHA_I, @FECHA_F and @ORIGEN, which must stay in step with the
            ' FilterName values below; Satellite 0 calls the Guardata procedure and any other
            ' value calls the AuditaNET one.
            sSQL = If(Satellite = 0,
            "EXEC SP_RPT_Guardata_Comprobantes @FECHA_I,@FECHA_F ,@ORIGEN",
            "EXEC SP_RPT_AuditaNET_Comprobantes @FECHA_I,@FECHA_F ,@ORIGEN")

            Dim ReportBAL As New CLS_ReportBAL
            Dim ReportName As String = String.Empty

            ' Only Satellite 0 and 1 set a name; other values leave ReportName empty, even though
            ' the SQL above already chose the AuditaNET procedure.
            If Satellite = 0 Then
                ReportName = GetGenericReporteFacturasDetallado_GDT
            End If
            If Satellite = 1 Then
                ReportName = GetGenericReporteFacturasDetallado_AUD
            End If


            Dim ReportInfo As CLS_ReportInfo = ReportBAL.GetReport(ReportName)
            If ReportInfo Is Nothing OrElse ReportInfo.Id <= 0 Then
                ReportInfo = New CLS_ReportInfo
            End If


            With ReportInfo
                .Name = ReportName
                ' This description is the same text GerCreateGenericComprobantes uses, so the two
                ' reports are told apart only by Name.
                .Description = $"{"Reportes Comprobantes "} {If(Satellite = 0, "Guardata", "AuditaNET")}"
                .ReportType = CLS_ReportInfo.eReportType.SQLStatement
                .SQLStatement = sSQL
                .ActualizarPorChk = True
            End With

            Dim ListParams As New List(Of CLS_ReportQuestionInfo)
            Dim ReportParam1 As New CLS_ReportQuestionInfo
            ReportParam1.FilterName = "@FECHA_I"
            ReportParam1.FilterPrompt = "Fecha Inicial"
            ReportParam1.FieldType = "FECHA"
            ' These prompts use the operator text "Igual a" instead of "="; the date prompts do
            ' not set Obligatorio, while Origen is required and defaults to "Proveedores".
            ReportParam1.CompareOperator = "Igual a"
            ListParams.Add(ReportParam1)

            Dim ReportParam2 As New CLS_ReportQuestionInfo
            ReportParam2.FilterName = "@FECHA_F"
            ReportParam2.FilterPrompt = "Fecha Final"
            ReportParam2.FieldType = "FECHA"
            ReportParam2.CompareOperator = "Igual a"
            ListParams.Add(ReportParam2)

            Dim ReportParam3 As New CLS_ReportQuestionInfo
            ReportParam3.FilterName = "@ORIGEN"
            ReportParam3.FilterPrompt = "Tipos de Origen"
            ReportParam3.FieldType = "TEXTO"
            ReportParam3.CompareOperator = "Igual a"
            ReportParam3.DefaultValue = "Proveedores"
            ReportParam3.Obligatorio = True
            ListParams.Add(ReportParam3)

            ' The flag was forced True above, so the definition is saved on every call.
            If ReportInfo.ActualizarPorChk Then
                ReturnValue = ReportBAL.Save(ReportInfo, ListParams)
            End If

            If ReportInfo.Id > 0 Then
                ReturnValue = ReportInfo.Id
            End If

            Return ReturnValue
        End Function
        ''' <summary>
        ''' Registers the detailed invoices report from data-layer SQL, also with a help list
        ''' attached to the Origen prompt.
        ''' </summary>
        Public Function GetOrCreateGetReporteFacturasDetallado(Satellite As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames, FieldsComprobanteDet As CLS_gComprobanteDetalleInfo.FieldNames) As Int32
            Dim ReturnValue As Int32 = 0
            Dim BookDAL As New CLS_MAESTRA
            Dim objOrigen As New CLS_gOrigen
            ' The origin help is fetched or created before anything else, on every call, and its
            ' Id is later attached to the Origen prompt.
            Dim ideHelp As Int32 = objOrigen.GetOrCreateHelp()
            Dim sSQL As String
            sSQL = gMaestraDAL.GetFacturasDetallado(Satellite, FieldsMaestra, FieldsComprobante, FieldsComprobanteDet)

            Dim ReportBAL As New CLS_ReportBAL
            ' Satellite 0 selects the Guardata name and any other value selects the AuditaNET
            ' name.
            Dim ReportName As String = If(Satellite = 0, GetFacturasDetallado_GDT, GetFacturasDetallado_AUD)
            Dim ReportInfo As CLS_ReportInfo = ReportBAL.GetReport(ReportName)
            If ReportInfo Is Nothing OrElse ReportInfo.Id <= 0 Then
                ReportInfo = New CLS_ReportInfo
            End If

            With ReportInfo
                .Name = ReportName
                .Description = $"Reporte FacturasDetallado {If(Satellite = 0, "Guardata", "AuditaNET")}"
                .ReportType = CLS_ReportInfo.eReportType.SQLStatement
                .SQLStatement = sSQL
            End With

            Dim ListParams As New List(Of CLS_ReportQuestionInfo)
            Dim ReportParam1 As New CLS_ReportQuestionInfo
            ' Only Origen is required here; the two date prompts leave Obligatorio at its default.
            ReportParam1.FilterName = "@FECHA_I"
            ReportParam1.FilterPrompt = "Fecha Inicial"
            ReportParam1.FieldType = "FECHA"
            ReportParam1.CompareOperator = "="
            ListParams.Add(ReportParam1)

            Dim ReportParam4 As New CLS_ReportQuestionInfo
            ReportParam4.FilterName = "@FECHA_F"
            ReportParam4.FilterPrompt = "Fecha Final"
            ReportParam4.FieldType = "FECHA"
            ReportParam4.CompareOperator = "="
            ListParams.Add(ReportParam4)

            Dim ReportParam2 As New CLS_ReportQuestionInfo
            ReportParam2.FilterName = "@ORIGEN"
            ReportParam2.FilterPrompt = "Origen"
            ReportParam2.FieldType = "TEXTO"
            ReportParam2.CompareOperator = "="
            ReportParam2.DefaultValue = "Proveedores"
            ' Linking the help Id lets the user pick an origin from that list instead of typing
            ' it, with "Proveedores" as the default.
            ReportParam2.HelpId = ideHelp
            ReportParam2.Obligatorio = True
            ListParams.Add(ReportParam2)


            ' The save depends only on the flag of the loaded report, since this method never sets
            ' it.
            If ReportInfo.ActualizarPorChk Then
                ReturnValue = ReportBAL.Save(ReportInfo, ListParams)
            End If

            If ReportInfo.Id > 0 Then
                ReturnValue = ReportInfo.Id
            End If

            Return ReturnValue
        End Function
    End Class


End Namespace
