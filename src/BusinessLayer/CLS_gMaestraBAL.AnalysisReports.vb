' Registers the analysis reports, client/supplier OLAP cube and executive dashboard for the
' satellite modules, creating each definition the first time and refreshing it on later calls.
' Each GetOrCreate method looks its record up by a name chosen from the Satellite argument: 0
' picks the Guardata variant and any other value picks AuditaNET. It then overwrites the name,
' description, type and query, builds the prompt filters, and saves through the report or
' dashboard business object when the record's update flag allows. The resolved report id then keys
' an embedded .rpt layout stored as a file attachment, so the save must come before the attachment
' step. The cube method calls the client/supplier report method to get its source report id, and
' one method only forwards an import request to the data layer.
Imports System.Xml.Serialization
Imports System.IO.Compression
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eFacturas
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks

Namespace BusinessLayer
Partial Public Class CLS_gMaestraBAL


#Region "GetOrCreateReport Methods"

    ''' <summary>
    ''' Builds or refreshes the 80/20 supplier purchases report and returns its id. An existing
    ''' record's positive Id wins; otherwise the value returned by Save is kept, and 0 results when
    ''' the record is new and its update flag is off. Example: a stored report with Id 42 and
    ''' ActualizarPorChk False returns 42, and neither its query nor its layout is rewritten.
    ''' </summary>
    Function GetOrCreateReportComprasProveedores8020Generic(ByVal Satellite As Integer, ByVal FieldMaestra As CLS_gMaestraInfo.FieldNames, ByVal FieldComprobante As CLS_gComprobanteInfo.FieldNames) As Integer
        Dim ret As Integer = 0

        Dim maestraDAL As New CLS_MAESTRA()
        ' The query text is generated by the data layer from Satellite and the two field-name sets
        ' passed in, so different enum values produce a different stored SQL statement.
        Dim sqlScript As String = gMaestraDAL.GerReporteComprasProveedores8020GenericScript(Satellite, FieldMaestra, FieldComprobante)
        Dim reportBAL As New CLS_ReportBAL
        ' Satellite = 0 selects the Guardata name, description, resource and file name throughout
        ' the method; any other value, such as 1 or -1, selects the AuditaNET ones.
        Dim nameRpt As String = If(Satellite = 0, GetProveedores8020Guardata, GetProveedores8020AuditaNET)
        Dim reporte As CLS_ReportInfo = reportBAL.GetReport(nameRpt)

        ' A missing lookup result and a non-positive Id both count as no stored report, so a fresh
        ' object is built. The properties set below apply to either object, but they reach storage
        ' only when the update flag allows a save.
        If reporte Is Nothing OrElse reporte.Id <= 0 Then
            reporte = New CLS_ReportInfo()
        End If

        reporte.Name = nameRpt
        reporte.Description = String.Format("Formato de impresion {0}", If(Satellite = 0, "Guardata", "AuditaNET"))
        reporte.ReportType = CLS_ReportInfo.eReportType.Report
        reporte.SQLStatement = sqlScript

        ' Two mandatory date prompts are built: @FechaInicial is stored with the >= operator and
        ' @FechaFinal with <=, both typed FECHA.
        Dim filters As New List(Of CLS_ReportQuestionInfo)

        Dim filter1 As New CLS_ReportQuestionInfo()
        filter1.FilterName = "@FechaInicial"
        filter1.FilterPrompt = "Fecha de Inicio"
        filter1.FieldType = "FECHA"
        filter1.CompareOperator = ">="
        filter1.Obligatorio = True
        filters.Add(filter1)

        Dim filter2 As New CLS_ReportQuestionInfo()
        filter2.FilterName = "@FechaFinal"
        filter2.FilterPrompt = "Fecha Final"
        filter2.FieldType = "FECHA"
        filter2.CompareOperator = "<="
        filter2.Obligatorio = True
        filters.Add(filter2)

        ' When ActualizarPorChk is False, neither the query nor the filters are written, so a
        ' stored report keeps its saved definition.
        If reporte.ActualizarPorChk Then
            ret = reportBAL.Save(reporte, filters)
        End If

        ' If reporte.Id is still not positive after this point, ret keeps whatever Save returned,
        ' or 0 if no save happened.
        If reporte.Id > 0 Then
            ret = reporte.Id
        Else
            ret = ret
        End If

        'Agregar layout*******************************************************
        If reporte.ActualizarPorChk Then
            ' The layout step uses the same update flag and needs ret already resolved, because
            ' the attachment is looked up and keyed by program section dbCONF_REPORTES plus that
            ' report id.
            Dim fileBuffer As Byte() = If(Satellite = 0, My.Resources.Compras_Proveedores_80_20_Guardata, My.Resources.Compras_Proveedores_80_20)
            Dim fileAttachBAL As New CLS_FileAttach
            Dim fileAttach As CLS_FileAttachInfo = fileAttachBAL.GetFileAttach("dbCONF_REPORTES", ret, False)

            ' With no stored attachment, a new one is keyed to the report. An existing one keeps
            ' its keys and only has its date, file name and bytes replaced, so repeated calls
            ' refresh the same loaded attachment record.
            If fileAttach Is Nothing OrElse fileAttach.Id <= 0 Then
                fileAttach = New CLS_FileAttachInfo()
                fileAttach.ProgramSec = "dbCONF_REPORTES"
                fileAttach.IdSec = ret
            End If

            fileAttach.AttachDate = Now
            fileAttach.FileName = If(Satellite = 0, "Compras_Proveedores_80_20_Guardata.rpt", "Compras_Proveedores_80_20.rpt")
            fileAttach.FileData = fileBuffer

            fileAttachBAL.Save(fileAttach)
        End If
        Return ret
        '*********************************************************************
    End Function

    ''' <summary>
    ''' Passes every connection, package, procedure, company and project argument unchanged to the
    ''' data layer and returns its string result; nothing is checked or transformed here.
    ''' </summary>
    Public Function ImportarFenreVikGuardata(ByVal FHAINI As Integer, ByVal FHAFIN As Integer, ByVal m_Servidor As String, ByVal m_protocolo As String, ByVal m_puerto As String, ByVal m_Service_Name As String, ByVal m_database As String, ByVal m_usuario As String, ByVal m_password As String, ByVal Origen As String, ByVal PaqueteOracle As String, ByVal FuncionProveedores As String, ByVal Procedimiento As String, ByVal MultiEmpresa As Integer, ByVal LicenciaM As String, ByVal Id_proyecto As Integer, ByVal ConexionStringNuevo As String, ByVal TablaActiva As String, ByVal RFC_Empresa As String) As String
        Return m_gMaestraDAL.ImportarFenreVikGuardata(FHAINI, FHAFIN, m_Servidor, m_protocolo, m_puerto, m_Service_Name, m_database, m_usuario, m_password, Origen, PaqueteOracle, FuncionProveedores, Procedimiento, MultiEmpresa, LicenciaM, Id_proyecto, ConexionStringNuevo, TablaActiva, RFC_Empresa)
    End Function

    ''' <summary>
    ''' Follows the same create-or-refresh flow and return rule as the supplier purchases method,
    ''' for the 80/20 product purchases report. Its generated query also draws on the voucher detail
    ''' field names.
    ''' </summary>
    Function GetOrCreateReportComprasProductos8020Generic(ByVal Satellite As Integer, ByVal FieldMaestra As CLS_gMaestraInfo.FieldNames, ByVal FieldComprobante As CLS_gComprobanteInfo.FieldNames, ByVal FieldsComprobanteDet As CLS_gComprobanteDetalleInfo.FieldNames) As Integer
        Dim ret As Integer = 0

        Dim maestraDAL As New CLS_MAESTRA()
        Dim sqlScript As String = gMaestraDAL.GerReporteComprasProductos8020GenericScript(Satellite, FieldMaestra, FieldComprobante, FieldsComprobanteDet)
        Dim reportBAL As New CLS_ReportBAL
        Dim nameRpt As String = If(Satellite = 0, GetComprasProductos8020Guardata, GetComprasProductos8020AuditaNET)
        Dim reporte As CLS_ReportInfo = reportBAL.GetReport(nameRpt)

        If reporte Is Nothing OrElse reporte.Id <= 0 Then
            reporte = New CLS_ReportInfo()
        End If

        reporte.Name = nameRpt
        reporte.Description = String.Format("Formato de impresion {0}", If(Satellite = 0, "Guardata", "AuditaNET"))
        reporte.ReportType = CLS_ReportInfo.eReportType.Report
        reporte.SQLStatement = sqlScript

        Dim filters As New List(Of CLS_ReportQuestionInfo)

        Dim filter1 As New CLS_ReportQuestionInfo()
        filter1.FilterName = "@FechaInicial"
        filter1.FilterPrompt = "Fecha de Inicio"
        filter1.FieldType = "FECHA"
        filter1.CompareOperator = ">="
        filter1.Obligatorio = True
        filters.Add(filter1)

        Dim filter2 As New CLS_ReportQuestionInfo()
        filter2.FilterName = "@FechaFinal"
        filter2.FilterPrompt = "Fecha Final"
        filter2.FieldType = "FECHA"
        filter2.CompareOperator = "<="
        filter2.Obligatorio = True
        filters.Add(filter2)

        If reporte.ActualizarPorChk Then
            ret = reportBAL.Save(reporte, filters)
        End If

        If reporte.Id > 0 Then
            ret = reporte.Id
        Else
            ret = ret
        End If

        'Agregar layout*******************************************************
        If reporte.ActualizarPorChk Then
            ' The embedded layout bytes and the stored file name switch together on Satellite, so
            ' the attachment's name always matches the resource chosen.
            Dim fileBuffer As Byte() = If(Satellite = 0, My.Resources.Compras_Producto_80_20_05_Guardata, My.Resources.Compras_Producto_80_20_05)
            Dim fileAttachBAL As New CLS_FileAttach
            Dim fileAttach As CLS_FileAttachInfo = fileAttachBAL.GetFileAttach("dbCONF_REPORTES", ret, False)

            If fileAttach Is Nothing OrElse fileAttach.Id <= 0 Then
                fileAttach = New CLS_FileAttachInfo()
                fileAttach.ProgramSec = "dbCONF_REPORTES"
                fileAttach.IdSec = ret
            End If

            fileAttach.AttachDate = Now
            fileAttach.FileName = If(Satellite = 0, "Compras_Producto_80_20_05_Guardata.rpt", "Compras_Producto_80_20_05.rpt")
            fileAttach.FileData = fileBuffer

            fileAttachBAL.Save(fileAttach)
        End If
        Return ret
        '*********************************************************************
    End Function

    ''' <summary>
    ''' Annual income versus expense report. Its query is a fixed stored-procedure call, with a
    ''' different procedure per satellite, rather than generated SQL, and it prompts only for a
    ''' year.
    ''' </summary>
    Function GetOrCreateReportIngresosVsEgresosGeneric(ByVal Satellite As Integer) As Integer
        Dim ret As Integer = 0

        Dim maestraDAL As New CLS_MAESTRA()
        ' The text @ANIO = @ANIO hands the report's @ANIO prompt value to the procedure's @ANIO
        ' parameter; the single filter below uses that same name.
        Dim sqlScript As String = If(Satellite = 0, "EXEC [DBO].[usp_GUARDATA_GET_COMPRAS_TOTALES] @ANIO = @ANIO",
                                                    "EXEC [DBO].[usp_AUDITANET_GET_COMPRAS_TOTALES] @ANIO = @ANIO")
        Dim reportBAL As New CLS_ReportBAL
        Dim nameRpt As String = If(Satellite = 0, GetIngresoVsEgresoAnualGuardata, GetIngresoVsEgresoAnualAuditaNET)
        Dim reporte As CLS_ReportInfo = reportBAL.GetReport(nameRpt)

        If reporte Is Nothing OrElse reporte.Id <= 0 Then
            reporte = New CLS_ReportInfo()
        End If

        reporte.Name = nameRpt
        reporte.Description = String.Format("Formato de impresion {0}", If(Satellite = 0, "Guardata", "AuditaNET"))
        reporte.ReportType = CLS_ReportInfo.eReportType.Report
        reporte.SQLStatement = sqlScript

        Dim filters As New List(Of CLS_ReportQuestionInfo)

        Dim filter1 As New CLS_ReportQuestionInfo()
        filter1.FilterName = "@ANIO"
        filter1.FilterPrompt = "Año"
        filter1.FieldType = "NUMERO"
        filter1.CompareOperator = "="
        filter1.Obligatorio = True
        filters.Add(filter1)

        If reporte.ActualizarPorChk Then
            ret = reportBAL.Save(reporte, filters)
        End If

        If reporte.Id > 0 Then
            ret = reporte.Id
        Else
            ret = ret
        End If

        'Agregar layout*******************************************************
        If reporte.ActualizarPorChk Then
            ' Each satellite gets its own layout resource and matching file name; the choice
            ' follows the same Satellite = 0 test as the query.
            Dim fileBuffer As Byte() = If(Satellite = 0, My.Resources.ResumenIngresoVsEgreso03_Guardata, My.Resources.ResumenIngresoVsEgreso02)
            Dim fileAttachBAL As New CLS_FileAttach
            Dim fileAttach As CLS_FileAttachInfo = fileAttachBAL.GetFileAttach("dbCONF_REPORTES", ret, False)

            If fileAttach Is Nothing OrElse fileAttach.Id <= 0 Then
                fileAttach = New CLS_FileAttachInfo()
                fileAttach.ProgramSec = "dbCONF_REPORTES"
                fileAttach.IdSec = ret
            End If

            fileAttach.AttachDate = Now
            fileAttach.FileName = If(Satellite = 0, "ResumenIngresoVsEgreso03_Guardata.rpt", "ResumenIngresoVsEgreso02.rpt")
            fileAttach.FileData = fileBuffer

            fileAttachBAL.Save(fileAttach)
        End If
        Return ret
        '*********************************************************************
    End Function

    ''' <summary>
    ''' Same create-or-refresh flow and return rule, for the 80/20 product sales report. Its
    ''' generated query uses master and voucher detail field names but no voucher header fields.
    ''' </summary>
    Function GetOrCreateReportVentasProducto8020Generic(ByVal Satellite As Integer, ByVal FieldMaestra As CLS_gMaestraInfo.FieldNames, ByVal FieldsComprobanteDet As CLS_gComprobanteDetalleInfo.FieldNames) As Integer
        Dim ret As Integer = 0

        Dim maestraDAL As New CLS_MAESTRA()
        Dim sqlScript As String = gMaestraDAL.GerReporteVentasProductos8020GenericScript(Satellite, FieldMaestra, FieldsComprobanteDet)
        Dim reportBAL As New CLS_ReportBAL
        Dim nameRpt As String = If(Satellite = 0, GetVentasProductos8020Guardata, GetVentasProductos8020AuditaNET)
        Dim reporte As CLS_ReportInfo = reportBAL.GetReport(nameRpt)

        If reporte Is Nothing OrElse reporte.Id <= 0 Then
            reporte = New CLS_ReportInfo()
        End If

        reporte.Name = nameRpt
        reporte.Description = String.Format("Formato de impresion {0}", If(Satellite = 0, "Guardata", "AuditaNET"))
        reporte.ReportType = CLS_ReportInfo.eReportType.Report
        reporte.SQLStatement = sqlScript

        Dim filters As New List(Of CLS_ReportQuestionInfo)

        Dim filter1 As New CLS_ReportQuestionInfo()
        filter1.FilterName = "@FechaInicial"
        filter1.FilterPrompt = "Fecha de Inicio"
        filter1.FieldType = "FECHA"
        filter1.CompareOperator = ">="
        filter1.Obligatorio = True
        filters.Add(filter1)

        Dim filter2 As New CLS_ReportQuestionInfo()
        filter2.FilterName = "@FechaFinal"
        filter2.FilterPrompt = "Fecha Final"
        filter2.FieldType = "FECHA"
        filter2.CompareOperator = "<="
        filter2.Obligatorio = True
        filters.Add(filter2)

        If reporte.ActualizarPorChk Then
            ret = reportBAL.Save(reporte, filters)
        End If

        If reporte.Id > 0 Then
            ret = reporte.Id
        Else
            ret = ret
        End If

        'Agregar layout*******************************************************
        If reporte.ActualizarPorChk Then
            ' The sales layout is refreshed only when the update flag allowed the report save
            ' above.
            Dim fileBuffer As Byte() = If(Satellite = 0, My.Resources.Ventas_Producto_80_20_Guardata, My.Resources.Ventas_Producto_80_20)
            Dim fileAttachBAL As New CLS_FileAttach
            Dim fileAttach As CLS_FileAttachInfo = fileAttachBAL.GetFileAttach("dbCONF_REPORTES", ret, False)

            If fileAttach Is Nothing OrElse fileAttach.Id <= 0 Then
                fileAttach = New CLS_FileAttachInfo()
                fileAttach.ProgramSec = "dbCONF_REPORTES"
                fileAttach.IdSec = ret
            End If

            fileAttach.AttachDate = Now
            fileAttach.FileName = If(Satellite = 0, "Ventas_Producto_80_20_Guardata.rpt", "Ventas_Producto_80_20.rpt")
            fileAttach.FileData = fileBuffer

            fileAttachBAL.Save(fileAttach)
        End If
        Return ret
        '*********************************************************************
    End Function

    ''' <summary>
    ''' Annual products report that prompts for an origin text and a numeric year, using the same
    ''' save, return and layout rules as the other report methods.
    ''' </summary>
    Function GetOrCreateReportProductsAnual2Generic(ByVal Satellite As Integer, ByVal FieldMaestra As CLS_gMaestraInfo.FieldNames, ByVal FieldComprobante As CLS_gComprobanteInfo.FieldNames, ByVal FieldsComprobanteDet As CLS_gComprobanteDetalleInfo.FieldNames) As Integer
        Dim ret As Integer = 0

        Dim maestraDAL As New CLS_MAESTRA()
        Dim sqlScript As String = gMaestraDAL.GerReporteProductsAnual2GenericScript(Satellite, FieldMaestra, FieldComprobante, FieldsComprobanteDet)
        Dim reportBAL As New CLS_ReportBAL
        Dim nameRpt As String = If(Satellite = 0, GetProductosAnual2Guardata, GetProductosAnual2AuditaNET)
        Dim reporte As CLS_ReportInfo = reportBAL.GetReport(nameRpt)

        If reporte Is Nothing OrElse reporte.Id <= 0 Then
            reporte = New CLS_ReportInfo()
        End If

        reporte.Name = nameRpt
        reporte.Description = String.Format("Formato de impresion {0}", If(Satellite = 0, "Guardata", "AuditaNET"))
        reporte.ReportType = CLS_ReportInfo.eReportType.Report
        reporte.SQLStatement = sqlScript

        Dim filters As New List(Of CLS_ReportQuestionInfo)

        Dim filter1 As New CLS_ReportQuestionInfo()
        filter1.FilterName = "@ORIGEN"
        filter1.FilterPrompt = "ORIGEN"
        filter1.FieldType = "TEXTO"
        filter1.CompareOperator = "="
        filter1.Obligatorio = True
        ' GetOrCreateReportHelp runs on every call, before the update flag is checked, so the
        ' origin prompt's help lookup is resolved even when nothing is saved.
        filter1.HelpId = GetOrCreateReportHelp()
        filters.Add(filter1)

        Dim filter2 As New CLS_ReportQuestionInfo()
        filter2.FilterName = "@ANIO"
        filter2.FilterPrompt = "AÑO"
        filter2.FieldType = "NUMERO"
        filter2.CompareOperator = "="
        filter2.Obligatorio = True
        filters.Add(filter2)

        If reporte.ActualizarPorChk Then
            ret = reportBAL.Save(reporte, filters)
        End If

        If reporte.Id > 0 Then
            ret = reporte.Id
        Else
            ret = ret
        End If

        'Agregar layout*******************************************************
        If reporte.ActualizarPorChk Then
            Dim fileBuffer As Byte() = If(Satellite = 0, My.Resources.rpt_gdt_products01_0_2, My.Resources.rpt_aud_products01_0_2)
            Dim fileAttachBAL As New CLS_FileAttach
            Dim fileAttach As CLS_FileAttachInfo = fileAttachBAL.GetFileAttach("dbCONF_REPORTES", ret, False)

            If fileAttach Is Nothing OrElse fileAttach.Id <= 0 Then
                fileAttach = New CLS_FileAttachInfo()
                fileAttach.ProgramSec = "dbCONF_REPORTES"
                fileAttach.IdSec = ret
            End If

            fileAttach.AttachDate = Now
            fileAttach.FileName = If(Satellite = 0, "rpt_gdt_products01_0_2.rpt", "rpt_aud_products01_0_2.rpt")
            fileAttach.FileData = fileBuffer

            fileAttachBAL.Save(fileAttach)
        End If
        Return ret
        '*********************************************************************
    End Function

    ''' <summary>
    ''' Builds the report that feeds the client/supplier cube. Unlike the other report methods, it
    ''' ignores ActualizarPorChk, attaches no layout, and returns Save's result instead of the
    ''' stored Id.
    ''' </summary>
    Function GetOrCreateReportClientSuplierGeneric(ByVal Satellite As Integer, ByVal FieldMaestra As CLS_gMaestraInfo.FieldNames) As Integer
        Dim ret As Integer = 0

        Dim maestraDAL As New CLS_MAESTRA()
        Dim sqlScript As String = gMaestraDAL.GerReporteClientSuplierGenericScript(Satellite, FieldMaestra)
        Dim reportBAL As New CLS_ReportBAL
        Dim nameRpt As String = If(Satellite = 0, GetClientSupplierRepCubeGuardata, GetClientSupplierRepCubeAuditaNET)
        Dim reporte As CLS_ReportInfo = reportBAL.GetReport(nameRpt)

        If reporte Is Nothing OrElse reporte.Id <= 0 Then
            reporte = New CLS_ReportInfo()
        End If

        reporte.Name = nameRpt
        reporte.Description = String.Format("Reporte resumen anual de clientes y proveedores {0}", If(Satellite = 0, "Guardata", "AuditaNET"))
        reporte.ReportType = CLS_ReportInfo.eReportType.Report
        reporte.SQLStatement = sqlScript

        Dim filters As New List(Of CLS_ReportQuestionInfo)

        ' reporte cannot be Nothing here because a missing lookup result was replaced above, so
        ' this condition is True on every call and the Else branch does not run. Or evaluates both
        ' operands.
        If reporte IsNot Nothing Or reporte.Id <= 0 Then

            Dim filter1 As New CLS_ReportQuestionInfo()
            filter1.FilterName = "@ANIO"
            filter1.FilterPrompt = "Año"
            filter1.FieldType = "NUMERO"
            filter1.CompareOperator = "="
            filter1.Obligatorio = True
            filters.Add(filter1)

            Dim filter2 As New CLS_ReportQuestionInfo()
            filter2.FilterName = "@ORIGEN"
            filter2.FilterPrompt = "Origen"
            filter2.FieldType = "TEXTO"
            filter2.CompareOperator = "="
            filter2.Obligatorio = True
            filter2.HelpId = GetOrCreateReportHelp()
            filters.Add(filter2)

            ' Each call rewrites the query and both filters, so reaching this method from cube
            ' creation also refreshes an existing report of the same name.
            ret = reportBAL.Save(reporte, filters)
        Else
            ret = reporte.Id
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Creates the client/supplier OLAP cube only when no cube with the satellite's name exists,
    ''' linking it to the generated report and storing a layout attachment for it.
    ''' </summary>
    Function GetCreateClientSupplierCube(ByVal Satellite As Integer, ByVal FieldMaestra As CLS_gMaestraInfo.FieldNames) As Object
        ' Any exception from lookup, report creation or saving is caught and discarded below. The
        ' function has no Return statement, so its result is Nothing whether or not the cube was
        ' created.
        Try
            Dim OLAPCubeInfo As New CLS_OLAPCubeInfo()
            OLAPCubeInfo.Name = If(Satellite = 0, GetClientSupplierCubeGuardata, GetClientSupplierCubeAuditaNET)
            Dim OLAPCubeBAL As New CLS_OLAPCube()
            Dim OLAPCublist As New List(Of CLS_OLAPCubeInfo)
            ' Existence is decided by FindBy on a probe object holding only the cube name. Any
            ' non-empty result means the cube exists and nothing further happens, even when the
            ' report query would now differ.
            OLAPCublist = OLAPCubeBAL.FindBy(OLAPCubeInfo)

            '|  Si no existe lo genera
            If OLAPCublist Is Nothing OrElse OLAPCublist.Count <= 0 Then
                Dim _OLAPCubeId As Integer = 0
                OLAPCubeInfo = New CLS_OLAPCubeInfo()
                OLAPCubeInfo.Name = If(Satellite = 0, GetClientSupplierCubeGuardata, GetClientSupplierCubeAuditaNET)
                OLAPCubeInfo.Description = OLAPCubeInfo.Name
                ' Getting the source id also saves the client/supplier report, so this must run
                ' before the cube is saved to give it a ReportSourceId.
                OLAPCubeInfo.ReportSourceId = GetOrCreateReportClientSuplierGeneric(Satellite, FieldMaestra)
                OLAPCubeInfo.AllowExportExcel = True
                OLAPCubeInfo.AllowPrintPreview = True

                ' The id returned by Save is copied back and then used as IdSec for the layout,
                ' which ties the layout to the new cube under program section OlapCubeLayout.
                _OLAPCubeId = OLAPCubeBAL.Save(OLAPCubeInfo)
                OLAPCubeInfo.Id = _OLAPCubeId


                OLAPCubeInfo.AllowExportExcel = True
                OLAPCubeInfo.AllowPrintPreview = True

                Dim fileattachbal As New CLS_FileAttach()
                ' The layout resource is text; it is stored as UTF-8 bytes under the fixed file
                ' name layout.
                Dim layout As New CLS_FileAttachInfo() With {.ProgramSec = "OlapCubeLayout", .IdSec = _OLAPCubeId, .AttachDate = Date.Now, .FileName = "layout", .FileData = System.Text.Encoding.UTF8.GetBytes(My.Resources.OlapCube20150804171813)}
                fileattachbal.Save(layout)
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Creates or refreshes the annual company versus SAT executive dashboard and returns its id.
    ''' Its definition is the embedded XML resource stored in XMLContent.
    ''' </summary>
    Function GetOrCreateReportDashBoardEmpresasVsSATAnual() As Integer
        Dim ret As Integer = 0
        Dim sqlScript As String = ""

        Dim maestraDAL As New CLS_MAESTRA()
        sqlScript = gMaestraDAL.GetReporteEmpresaVsSATAnualGenericScript()

        Dim dashboardDAL As New CLS_DashboardBAL
        Dim nameRpt As String = EmpresaVsSATAnual
        ' The id is looked up by name first and then the full entity is loaded. A missing result
        ' or non-positive Id leads to a new dashboard object with the properties set below.
        Dim reporte As CLS_DashboardInfo = dashboardDAL.GetEntityObject(dashboardDAL.GetId(nameRpt))

        If reporte Is Nothing OrElse reporte.Id <= 0 Then
            reporte = New CLS_DashboardInfo()
        End If

        reporte.Name = nameRpt
        reporte.Description = "Dashboard Empresa vs SAT Anual"
        reporte.XMLName = "Dash_EmpresaVsSATAnual.xml"
        reporte.XMLContent = My.Resources.Dash_EmpresaVsSATAnual
        reporte.DashboardType = CLS_DashboardInfo.eDashboardType.Executive


        ' Three mandatory prompts are built: numeric @ANIO, text @ORIGEN and @INICIALES typed
        ' CLAVE, all compared with =. Unlike the report version, the origin prompt gets no help
        ' id.
        Dim filters As New List(Of CLS_DashboardQuestionInfo)

        Dim filter1 As New CLS_DashboardQuestionInfo()
        filter1.FilterName = "@ANIO"
        filter1.FilterPrompt = "Año"
        filter1.FieldType = "NUMERO"
        filter1.CompareOperator = "="
        filter1.Obligatorio = True
        filters.Add(filter1)

        Dim filter2 As New CLS_DashboardQuestionInfo()
        filter2.FilterName = "@ORIGEN"
        filter2.FilterPrompt = "Origen"
        filter2.FieldType = "TEXTO"
        filter2.CompareOperator = "="
        filter2.Obligatorio = True
        filters.Add(filter2)

        Dim filter3 As New CLS_DashboardQuestionInfo()
        filter3.FilterName = "@INICIALES"
        filter3.FilterPrompt = "Iniciales"
        filter3.FieldType = "CLAVE"
        filter3.CompareOperator = "="
        filter3.Obligatorio = True
        filters.Add(filter3)

        ' The dashboard saves only when UpdateByChk is set, and the return rule matches the
        ' reports. Example: a stored dashboard with Id 7 returns 7 whether or not it was saved; a
        ' new one returns Save's result, or 0 when the flag is off.
        If reporte.UpdateByChk Then
            ret = dashboardDAL.Save(reporte, filters)
        End If

        If reporte.Id > 0 Then
            ret = reporte.Id
        End If

        Return ret
    End Function

#End Region

End Class
End Namespace
