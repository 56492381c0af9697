' Defines the report definitions for the SAT viewer dashboards, and the filtered lookup helpers
' that their filter prompts point to. Each GetOrCreate function pairs a report name constant with
' a list of filter questions and a query string, and passes them with a description to
' CLS_ReportsDAL.GetOrCreateReport, returning the Integer it yields. The query string comes from a
' resource template or a StringBuilder. Many templates receive other reports' name constants as
' format arguments, so one report's query text names other reports, and the two group subroutines
' call the builders in a fixed order. The helper region builds lookups over the Anios, gOrigen and
' gTipoComprobante tables, whose suffixed names match the keys passed to CLS_HELP.GetHelpId in the
' question lists. Every GetOrCreate function catches any failure and throws a new Exception whose
' message is prefixed with a method name.
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess

Namespace BusinessLayer
''' <summary>
''' Holds no instance fields; every builder creates its own CLS_ReportsDAL, CLS_HELP or CLS_MAESTRA
''' instances for the call, so nothing is shared between calls except the Const names below.
''' </summary>
Public Class CLS_ReportsBAL

#Region "REPORTES VISOR SAT"

    ''' <summary>
    ''' Name of the shared master report of this region; besides being registered under this name,
    ''' it is spliced as {0} into the query templates of the VisorSAT, VisorVersus and
    ''' detail-per-month reports, so renaming it changes their query text too.
    ''' </summary>
    Public Const ReportDashboardVisorSATMaster As String = "RPT_VISOR_SAT_COMMON"
    ''' <summary>
    ''' The VisorSAT report; its template receives both the master's name and this name.
    ''' </summary>
    Public Const ReportDashboardVisorSAT As String = "RPT_VISOR_SAT_MASK"
    ''' <summary>
    ''' Registered by GetOrCreateReportDashboardVisorVersus and also passed as a format argument to
    ''' the general versus query.
    ''' </summary>
    Public Const ReportDashboardVisorVersus As String = "RPT_VISOR_SAT_VS_AUDITANET_GUARDATA"
    ''' <summary>
    ''' Registered by GetOrCreateReportDashboardVisorGeneralVersus, and embedded in the monitor
    ''' query of the VisoresSAT region.
    ''' </summary>
    Public Const ReportDashboardVisorGeneralVersus As String = "RPT_VISOR_GENERAL_TOTALIZADO_VERSUS"
    Public Const ReportDashboardPortalSAT As String = "RPT_PORTAL_INGRESO_VISOR_SAT"
    Public Const ReportDashboardVisorDetail As String = "RPT_VISOR_SAT_DETAIL_PER_MONTH"
    ''' <summary>
    ''' Used here only as the third format argument of the VisorVersus query.
    ''' </summary>
    Public Const ReportDashboardMetaSAT As String = "RPT_GMETADATOS_SAT"
    ''' <summary>
    ''' A parameterless report whose query is built inline rather than from a resource template.
    ''' </summary>
    Public Const ReportDashboardVisorGeneralSATLastUpdate As String = "RPT_VISOR_GENERAL_SAT_LASTUPDATE"

    ''' <summary>
    ''' Calls this region's seven builders in sequence, master first, and discards the Integer each
    ''' returns. An exception from any builder propagates out and stops the sequence, so the
    ''' builders after it are not run on that call.
    ''' </summary>
    Public Sub GetOrCreateGroupReportsDashboardVisorSAT()

        GetOrCreateReportDashboardVisorSATMaster()
        GetOrCreateReportDashboardVisorSAT()
        GetOrCreateReportDashboardVisorVersus()
        GetOrCreateReportDashboardVisorPortalSAT()
        GetOrCreateReportDashboardVisorDetailMonth()
        GetOrCreateReportDashboardVisorGeneralVersus()
        GetOrCreateReportDashboardVisorGeneralSATLastUpdate()

    End Sub

    Public Function GetOrCreateReportDashboardVisorSATMaster() As Integer
        Try

            ' The list is created anew on each call. Every entry is mandatory, has an empty
            ' DefaultValue and uses the 'Igual a' operator. FilterName values are written in SQL
            ' parameter form, and FieldType is one of 'TEXTO', 'FECHA' or 'NUMERO'.
            Dim Questions As New List(Of CLS_ReportQuestionInfo) From
               {
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "TIPO: ",
                       .FilterName = "@TIPO",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "ORIGEN: ",
                       .FilterName = "@ORIGEN",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "FECHA INICIAL: ",
                       .FilterName = "@FHA_INIT",
                       .FieldType = "FECHA",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "FECHA FINAL: ",
                       .FilterName = "@FHA_END",
                       .FieldType = "FECHA",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "MODULO: ",
                       .FilterName = "@MODULO",
                       .FieldType = "NUMERO",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "SALIDA: ",
                       .FilterName = "@OUTPUTABLE",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a"
                   }
               }

            ' String.Format puts this report's own name in {0} and two literal procedure-style
            ' names in {1} and {2}. Any unescaped brace in the resource text that is not a valid
            ' placeholder makes String.Format throw a FormatException, which the Catch below
            ' rewraps.
            Dim Query As String = String.Format(My.Resources.Get_Dashboard_VisorSAT_Master, ReportDashboardVisorSATMaster, "PROC_VISORES_SAT_LIMIT_PRECISION", "PROC_VISORES_SAT_STYLE_ROUND_VISORES")

            ' The fourth argument is the report description; the Integer from the DAL is returned
            ' unchanged.
            Return New CLS_ReportsDAL().GetOrCreateReport(ReportDashboardVisorSATMaster, Query, Questions, "Reporte para el dashboard de VisorVersus (SAT vs Auditanet / Guardata) & VisorSAT")

        Catch ex As Exception
            ' Only the message of the caught exception is carried over. For example, a failure
            ' here yields 'CLS_ReportsBAL.GetOrCreateReportDashboardVisorSATMaster: <original
            ' message>' plus a trailing newline. Me.GetType.Name gives the runtime type, so a
            ' derived class would show its own name.
            Throw New Exception($"{Me.GetType.Name}.{Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

    ''' <summary>
    ''' Registers the VisorSAT report, whose template refers to the master report by name.
    ''' </summary>
    Public Function GetOrCreateReportDashboardVisorSAT() As Integer
        Try

            ' These are the master's first five entries in the same names, types and order,
            ' without the @OUTPUTABLE entry.
            Dim Questions As New List(Of CLS_ReportQuestionInfo) From
               {
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "TIPO: ",
                       .FilterName = "@TIPO",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "ORIGEN: ",
                       .FilterName = "@ORIGEN",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "FECHA INICIAL: ",
                       .FilterName = "@FHA_INIT",
                       .FieldType = "FECHA",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "FECHA FINAL: ",
                       .FilterName = "@FHA_END",
                       .FieldType = "FECHA",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "MODULO: ",
                       .FilterName = "@MODULO",
                       .FieldType = "NUMERO",
                       .CompareOperator = "Igual a"
                   }
               }

            ' Replace is used instead of String.Format, so only the exact tokens {0} and {1} are
            ' swapped, every occurrence of each, and any other braces in the template pass through
            ' without a FormatException. {0} becomes the master name and {1} this report's own
            ' name.
            Dim Query As String = My.Resources.Get_Dashboard_VisorSAT.Replace("{0}", ReportDashboardVisorSATMaster).Replace("{1}", ReportDashboardVisorSAT)

            Return New CLS_ReportsDAL().GetOrCreateReport(ReportDashboardVisorSAT, Query, Questions, "Reporte de Auditanet o Guardata para el Dashboards VisorIngresoSAT")


        Catch ex As Exception
            ' Unlike the other builders, the prefix comes from ex.TargetSite, the method where the
            ' original exception was thrown. A failure inside CLS_ReportsDAL is therefore labelled
            ' with that inner method's name, not with this one, and no newline is appended.
            Throw New Exception(String.Format("{0}: {1}", ex.TargetSite.Name, ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Registers the versus report comparing sources over a date range.
    ''' </summary>
    Public Function GetOrCreateReportDashboardVisorVersus() As Integer

        Try

            ' The master's first four entries in the same order; there is no module or output
            ' question here.
            Dim Questions As New List(Of CLS_ReportQuestionInfo) From
               {
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "TIPO: ",
                       .FilterName = "@TIPO",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "ORIGEN: ",
                       .FilterName = "@ORIGEN",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "FECHA INICIAL: ",
                       .FilterName = "@FHA_INIT",
                       .FieldType = "FECHA",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "FECHA FINAL: ",
                       .FilterName = "@FHA_END",
                       .FieldType = "FECHA",
                       .CompareOperator = "Igual a"
                   }
               }
            
            ' {0}, {1} and {2} receive the master, portal and metadata report names, so this
            ' report's text names three other reports. In
            ' GetOrCreateGroupReportsDashboardVisorSAT, the portal report is built after this one.
            Dim Query As String = String.Format(My.Resources.Get_Dashboard_Visor_Versus, ReportDashboardVisorSATMaster, ReportDashboardPortalSAT, ReportDashboardMetaSAT)

            Return New CLS_ReportsDAL().GetOrCreateReport(ReportDashboardVisorVersus, Query, Questions, "Reporte para el dashboard de VisorVersus el cual compara SAT vs Auditanet y/o Guardata")

        Catch ex As Exception
            Throw New Exception($"{Me.GetType.Name}.{Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
        End Try

    End Function

    ''' <summary>
    ''' Year-range variant of the versus report: it asks for start and end years instead of dates,
    ''' plus an origin and a CFDI type.
    ''' </summary>
    Public Function GetOrCreateReportDashboardVisorGeneralVersus() As Integer

        Try
            ' Each HelpId is looked up by key, so four CLS_HELP instances are created per call.
            ' The key 'AYUDA-gOrigenFiltradoSinNomina' matches the gOrigen table and the
            ' FiltradoSinNomina suffix used by GetOrCreateHelpergOrigenClientesYProveedores.
            ' 'AYUDA-gTipoComprobanteFiltradoIEP' matches gTipoComprobante with FiltradoIEP, and
            ' 'AYUDA-Anios' matches the Anios table.
            Dim Questions As New List(Of CLS_ReportQuestionInfo) From
               {
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "Año Inicial: ",
                       .FilterName = "@ANIO_INICIO",
                       .FieldType = "NUMERO",
                       .CompareOperator = "Igual a",
                       .HelpId = New CLS_HELP().GetHelpId("AYUDA-Anios")
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "Año Final: ",
                       .FilterName = "@ANIO_FINAL",
                       .FieldType = "NUMERO",
                       .CompareOperator = "Igual a",
                       .HelpId = New CLS_HELP().GetHelpId("AYUDA-Anios")
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "Origen: ",
                       .FilterName = "@ORIGEN",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a",
                       .HelpId = New CLS_HELP().GetHelpId("AYUDA-gOrigenFiltradoSinNomina")
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "Tipo CFDI: ",
                       .FilterName = "@TIPO_CFDI",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a",
                       .HelpId = New CLS_HELP().GetHelpId("AYUDA-gTipoComprobanteFiltradoIEP")
                   }
               }
            
            ' The arguments are a literal procedure-style name, this region's versus report and
            ' the regimes report from the VisoresSAT region. Const members can be referenced
            ' before their declaration, so the order of the regions does not matter to the
            ' compiler. The regimes report is registered by CreateGroupReportsDashboardVisoresSAT,
            ' not by this region's group sub.
            Dim Query As String = String.Format(My.Resources.Get_Dashboard_Visor_General_Totalizado_Versus, "PROC_VISOR_GENERAL_LAST_UPDATE", ReportDashboardVisorVersus, ReportDashboardVisoresSATRegimenesAplicables)

            Return New CLS_ReportsDAL().GetOrCreateReport(ReportDashboardVisorGeneralVersus, Query, Questions, "Reporte del Visor General comparativo entre PortalSAT, AuditaNet & Guardata")

        Catch ex As Exception
            Throw New Exception($"{Me.GetType.Name}.{Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
        End Try

    End Function

    ''' <summary>
    ''' Registers the per-month detail report, which narrows the master's data to one year and
    ''' month.
    ''' </summary>
    Public Function GetOrCreateReportDashboardVisorDetailMonth() As Integer
        Try

            ' @ANIO is 'NUMERO' while @MES and @MODULO are 'TEXTO'; the master declares @MODULO as
            ' 'NUMERO'.
            Dim Questions As New List(Of CLS_ReportQuestionInfo) From
               {
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "TIPO: ",
                       .FilterName = "@TIPO",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "ORIGEN: ",
                       .FilterName = "@ORIGEN",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "AÑO: ",
                       .FilterName = "@ANIO",
                       .FieldType = "NUMERO",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "MES: ",
                       .FilterName = "@MES",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "MODULO: ",
                       .FilterName = "@MODULO",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a"
                   }
               }

            ' Only {0} is filled, with the master report name.
            Dim Query As String = String.Format(My.Resources.Get_Dashboard_VisorSAT_Detail, ReportDashboardVisorSATMaster)

            Return New CLS_ReportsDAL().GetOrCreateReport(ReportDashboardVisorDetail, Query, Questions, "Reporte que permite visualizar los CFDI's del modulo del visor del regimen general")

        Catch ex As Exception
            Throw New Exception($"{Me.GetType.Name}.{Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

    ''' <summary>
    ''' Registers the portal report; it asks only for a date range.
    ''' </summary>
    Public Function GetOrCreateReportDashboardVisorPortalSAT() As Integer
        Try
            Dim Questions As New List(Of CLS_ReportQuestionInfo) From
               {
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "FECHA INICIAL: ",
                       .FilterName = "@FHA_INIT",
                       .FieldType = "FECHA",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "FECHA FINAL: ",
                       .FilterName = "@FHA_END",
                       .FieldType = "FECHA",
                       .CompareOperator = "Igual a"
                   }
               }

            ' CLS_MAESTRA resolves the header table name registered under 'Meses'. The name found
            ' at this moment is inserted into the query string when the report is built, not each
            ' time the report runs.
            Dim _BALMAEST As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            Dim Query As String = String.Format(My.Resources.Get_Portal_Visor_SAT, _BALMAEST.GetHeaderTableName("Meses"))

            Return New CLS_ReportsDAL().GetOrCreateReport(ReportDashboardPortalSAT, Query, Questions, "Reporte para el dashboard de VisorSAT el cual muestra los datos del Portal SAT")

        Catch ex As Exception
            Throw New Exception($"{Me.GetType.Name}.{Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

    ''' <summary>
    ''' Builds a short T-SQL batch in place of a resource template. It uses the GetOrCreateReport
    ''' overload without a question list, since the batch declares its only variable itself.
    ''' </summary>
    Public Function GetOrCreateReportDashboardVisorGeneralSATLastUpdate() As Integer
        Try
            Dim Query As New Text.StringBuilder

            ' A leading T-SQL comment line; SQL Server does not execute it.
            Query.AppendLine("--VERSION: !v1.0.0")
            Query.AppendLine($"DECLARE @LAST_UPDATE DATE")
            ' The interpolation yields 'EXEC usp_PROC_VISOR_GENERAL_LAST_UPDATE @LAST_UPDATE_DATE
            ' = @LAST_UPDATE OUTPUT'. The procedure writes its date into the declared variable,
            ' and the next line returns it as one row with column FECHA_DE_CORTE.
            Query.AppendLine($"EXEC usp_{"PROC_VISOR_GENERAL_LAST_UPDATE"} @LAST_UPDATE_DATE = @LAST_UPDATE OUTPUT")
            Query.AppendLine($"SELECT @LAST_UPDATE [FECHA_DE_CORTE]")

            ' AppendLine ends each part with Environment.NewLine, which keeps the '--' comment
            ' from swallowing the DECLARE and the statements that follow it.
            Return New CLS_ReportsDAL().GetOrCreateReport(ReportDashboardVisorGeneralSATLastUpdate, Query.ToString, "Reporte que obtiene la fecha de corte del visor del regimen general")

        Catch ex As Exception
            Throw New Exception($"{Me.GetType.Name}.{Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function


#End Region

#Region "REPORTES DE VISORES SAT"

    ''' <summary>
    ''' Names of the VisoresSAT reports. As in the region above, several are spliced into other
    ''' reports' query templates, so renaming one changes the query text of every report that embeds
    ''' it.
    ''' </summary>
    Public Const ReportDashboardVisoresSATMaster As String = "RPT_VISORES_SAT_MASTER"
    Public Const ReportDashboardVisoresSATVersus As String = "RPT_VISORES_SAT_VERSUS_SUMMARY"
    Public Const ReportDashboardVisoresSATDetail As String = "RPT_VISORES_SAT_DETAIL_PER_MONTH"
    Public Const ReportDashboardVisoresSATMonitor As String = "RPT_VISORES_SAT_MONITOR_GLOBAL"
    Public Const ReportDashboardVisoresSATLastUpdate As String = "RPT_VISORES_SAT_LASTUPDATE"
    ''' <summary>
    ''' Spliced into the general versus, VisoresSAT versus and monitor queries. It is registered
    ''' first in CreateGroupReportsDashboardVisoresSAT, ahead of that group's two builders that
    ''' embed it.
    ''' </summary>
    Public Const ReportDashboardVisoresSATRegimenesAplicables As String = "RPT_VISORES_SAT_REGIMENES_APLICABLES"
    Public Const ReportDashboardVisoresSATCGenerateRFCRegimenes As String = "RPT_VISORES_SAT_GENERATE_RFC_REGIMENES"

    ''' <summary>
    ''' Runs the regimes report first and the master second, both ahead of the versus, detail and
    ''' monitor builders that embed their names. The monitor also embeds
    ''' ReportDashboardVisorGeneralVersus, which only GetOrCreateGroupReportsDashboardVisorSAT
    ''' registers. The RFC-regime generation, with its table check, comes last. An exception stops
    ''' the chain at the failing builder.
    ''' </summary>
    Public Sub CreateGroupReportsDashboardVisoresSAT()

        GetOrCreateReportDashboardVisoresSATRegimenesAplicables()
        GetOrCreateReportDashboardVisoresSATMaster()
        GetOrCreateReportDashboardVisoresSATVersus()
        GetOrCreateReportDashboardVisoresSATDetail()
        GetOrCreateReportDashboardVisoresSATMonitor()
        GetOrCreateReportDashboardVisoresSATLastUpdate()
        GetOrCreateReportDashboardVisoresSATGenerateRegimenesRFC()

    End Sub

    ''' <summary>
    ''' Registers the VisoresSAT master report.
    ''' </summary>
    Public Function GetOrCreateReportDashboardVisoresSATMaster() As Integer
        Try

            ' Seven mandatory entries. Origin and CFDI type carry HelpIds, while @REGIMEN has
            ' none. @ES_RESUMIDO is numeric, and the date range uses @FECHA_INICIO and
            ' @FECHA_FINAL rather than the @FHA_ names of the other region.
            Dim Questions As New List(Of CLS_ReportQuestionInfo) From
               {
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "Origen: ",
                       .FilterName = "@ORIGEN",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a",
                       .HelpId = New CLS_HELP().GetHelpId("AYUDA-gOrigenFiltradoSinNomina")
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "Tipo CFDI: ",
                       .FilterName = "@TIPO_CFDI",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a",
                       .HelpId = New CLS_HELP().GetHelpId("AYUDA-gTipoComprobanteFiltradoIEP")
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "Regimen: ",
                       .FilterName = "@REGIMEN",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "Fecha Inicial: ",
                       .FilterName = "@FECHA_INICIO",
                       .FieldType = "FECHA",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "Fecha Final: ",
                       .FilterName = "@FECHA_FINAL",
                       .FieldType = "FECHA",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "Modulo: ",
                       .FilterName = "@MODULO",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "Resumir: ",
                       .FilterName = "@ES_RESUMIDO",
                       .FieldType = "NUMERO",
                       .CompareOperator = "Igual a"
                   }
               }

            ' Unlike the VisorSAT master, no report name is passed; {0} and {1} are the two
            ' procedure-style names only.
            Dim Query As String = String.Format(My.Resources.Get_Dashboard_VisoresSAT_Master, "PROC_VISORES_SAT_LIMIT_PRECISION", "PROC_VISORES_SAT_STYLE_ROUND_VISORES")

            Return New CLS_ReportsDAL().GetOrCreateReport(ReportDashboardVisoresSATMaster, Query, Questions, "Reporte similar a los visores SAT del regimen simplificado de confianza usando los satelites de LORVAVEX")

        Catch ex As Exception
            Throw New Exception($"{Me.GetType.Name}.{Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

    ''' <summary>
    ''' Registers the VisoresSAT versus report, which compares sources by year range.
    ''' </summary>
    Public Function GetOrCreateReportDashboardVisoresSATVersus() As Integer

        Try

            ' The same four entries, in the same order and with the same help keys, as the general
            ' versus report of the other region.
            Dim Questions As New List(Of CLS_ReportQuestionInfo) From
               {
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "Año Inicial: ",
                       .FilterName = "@ANIO_INICIO",
                       .FieldType = "NUMERO",
                       .CompareOperator = "Igual a",
                       .HelpId = New CLS_HELP().GetHelpId("AYUDA-Anios")
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "Año Final: ",
                       .FilterName = "@ANIO_FINAL",
                       .FieldType = "NUMERO",
                       .CompareOperator = "Igual a",
                       .HelpId = New CLS_HELP().GetHelpId("AYUDA-Anios")
                   },
                   New CLS_ReportQuestionInfo With {
                        .Obligatorio = True,
                        .DefaultValue = "",
                        .FilterPrompt = "Origen: ",
                        .FilterName = "@ORIGEN",
                        .FieldType = "TEXTO",
                        .CompareOperator = "Igual a",
                        .HelpId = New CLS_HELP().GetHelpId("AYUDA-gOrigenFiltradoSinNomina")
                    },
                    New CLS_ReportQuestionInfo With {
                        .Obligatorio = True,
                        .DefaultValue = "",
                        .FilterPrompt = "Tipo CFDI: ",
                        .FilterName = "@TIPO_CFDI",
                        .FieldType = "TEXTO",
                        .CompareOperator = "Igual a",
                        .HelpId = New CLS_HELP().GetHelpId("AYUDA-gTipoComprobanteFiltradoIEP")
                    }
               }

            Dim _BALMAEST As New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
            ' Five arguments fill {0} to {4}. They are a last-update procedure name, the
            ' 'VisoresSAT_ENC' literal, the master and regimes report names, and the month header
            ' table resolved through CLS_MAESTRA when this runs.
            Dim Query As String = String.Format(My.Resources.Get_Dashboard_VisoresSAT_Versus, "PROC_VISORES_SAT_LAST_UPDATE", "VisoresSAT_ENC", ReportDashboardVisoresSATMaster, ReportDashboardVisoresSATRegimenesAplicables, _BALMAEST.GetHeaderTableName("Meses"))

            Return New CLS_ReportsDAL().GetOrCreateReport(ReportDashboardVisoresSATVersus, Query, Questions, "Reporte comparativo entre PortalSAT, AuditaNet & Guardata")

        Catch ex As Exception
            Throw New Exception($"{Me.GetType.Name}.{Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
        End Try

    End Function

    ''' <summary>
    ''' Registers the per-month detail report for the VisoresSAT master.
    ''' </summary>
    Public Function GetOrCreateReportDashboardVisoresSATDetail() As Integer

        Try

            ' @FACTURA_DIRECCION takes the place of an origin question. @ANIO carries the year
            ' HelpId but is declared 'TEXTO', unlike the numeric year questions elsewhere.
            Dim Questions As New List(Of CLS_ReportQuestionInfo) From
               {
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "Factura Dirección: ",
                       .FilterName = "@FACTURA_DIRECCION",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "Tipo CFDI: ",
                       .FilterName = "@TIPO_CFDI",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a",
                       .HelpId = New CLS_HELP().GetHelpId("AYUDA-gTipoComprobanteFiltradoIEP")
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "Regimen: ",
                       .FilterName = "@REGIMEN",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "Año: ",
                       .FilterName = "@ANIO",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a",
                       .HelpId = New CLS_HELP().GetHelpId("AYUDA-Anios")
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "Mes: ",
                       .FilterName = "@MES",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "Modulo: ",
                       .FilterName = "@MODULO",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a"
                   }
               }

            ' {0} is the last-update procedure name and {1} the master report name.
            Dim Query As String = String.Format(My.Resources.Get_Dashboard_VisoresSAT_Detail, "PROC_VISORES_SAT_LAST_UPDATE", ReportDashboardVisoresSATMaster)

            Return New CLS_ReportsDAL().GetOrCreateReport(ReportDashboardVisoresSATDetail, Query, Questions, "Reporte que permite visualizar los CFDI's del modulo")

        Catch ex As Exception
            Throw New Exception($"{Me.GetType.Name}.{Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
        End Try

    End Function

    ''' <summary>
    ''' Registers the monitor report; it asks only for a year range.
    ''' </summary>
    Public Function GetOrCreateReportDashboardVisoresSATMonitor() As Integer

        Try

            ' Both entries use the 'AYUDA-Anios' help key.
            Dim Questions As New List(Of CLS_ReportQuestionInfo) From
               {
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "Año Inicial: ",
                       .FilterName = "@ANIO_INICIO",
                       .FieldType = "NUMERO",
                       .CompareOperator = "Igual a",
                       .HelpId = New CLS_HELP().GetHelpId("AYUDA-Anios")
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = True,
                       .DefaultValue = "",
                       .FilterPrompt = "Año Final: ",
                       .FilterName = "@ANIO_FINAL",
                       .FieldType = "NUMERO",
                       .CompareOperator = "Igual a",
                       .HelpId = New CLS_HELP().GetHelpId("AYUDA-Anios")
                   }
               }

            ' {0} to {5} are: the versus report, two VisoresSAT versus dashboard names, the
            ' regimes report, the general totalized dashboard name, and the general versus report
            ' from the other region. The query thus covers reports from both regions.
            Dim Query As String = String.Format(My.Resources.Get_Dashboard_VisoresSAT_Monitor, ReportDashboardVisoresSATVersus, "Dashboard_Visores_SAT_Versus_Ingreso_Egreso", "Dashboard_Visores_SAT_Versus_Pago", ReportDashboardVisoresSATRegimenesAplicables, "Dashboard_Visor_General_SAT_Versus_Totalizado", ReportDashboardVisorGeneralVersus)

            Return New CLS_ReportsDAL().GetOrCreateReport(ReportDashboardVisoresSATMonitor, Query, Questions, "Reporte que permite comprobar cada visor del SAT mediante un estatus de cuadre")

        Catch ex As Exception
            Throw New Exception($"{Me.GetType.Name}.{Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
        End Try

    End Function


    ''' <summary>
    ''' Same four-line batch as GetOrCreateReportDashboardVisorGeneralSATLastUpdate, calling a
    ''' different procedure and registered under a different name.
    ''' </summary>
    Public Function GetOrCreateReportDashboardVisoresSATLastUpdate() As Integer
        Try
            Dim Query As New Text.StringBuilder

            Query.AppendLine($"--VERSION: !V1.0.0")
            Query.AppendLine($"DECLARE @LAST_UPDATE DATE")
            ' Expands to 'EXEC usp_PROC_VISORES_SAT_LAST_UPDATE ...', the same procedure name that
            ' the versus and detail templates receive as a format argument.
            Query.AppendLine($"EXEC usp_{"PROC_VISORES_SAT_LAST_UPDATE"} @LAST_UPDATE_DATE = @LAST_UPDATE OUTPUT")
            Query.AppendLine($"SELECT @LAST_UPDATE [FECHA_DE_CORTE]")

            Return New CLS_ReportsDAL().GetOrCreateReport(ReportDashboardVisoresSATLastUpdate, Query.ToString, "Reporte que obtiene la fecha de corte del visor del regimen simplificado de confianza")

        Catch ex As Exception
            Throw New Exception($"{Me.GetType.Name}.{Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

    ''' <summary>
    ''' No questions are passed, so the overload taking only name, query and description is used;
    ''' {0} is set to 'VisoresSATData_ENC'.
    ''' </summary>
    Public Function GetOrCreateReportDashboardVisoresSATRegimenesAplicables() As Integer
        Try

            Dim Query As String = String.Format(My.Resources.Get_Dashboard_VisoresSAT_Regimenes_Aplicables, "VisoresSATData_ENC")
            Return New CLS_ReportsDAL().GetOrCreateReport(ReportDashboardVisoresSATRegimenesAplicables, Query, "Genera los regimenes aplicables para los visores SAT")

        Catch ex As Exception
            Throw New Exception($"{Me.GetType.Name}.{Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

    ''' <summary>
    ''' Ensures the RFC-regime table exists and then registers the report whose query is built from
    ''' three generation procedure names.
    ''' </summary>
    Public Function GetOrCreateReportDashboardVisoresSATGenerateRegimenesRFC() As Integer
        Try

            ' Runs directly against the system connection string before the report is registered.
            ' OBJECT_ID with type 'U' returns NULL only when no user table of that name exists, so
            ' the CREATE TABLE runs on the first call and later calls leave the table and its rows
            ' as they are. The table holds an RFC, a regime key, an origin, a CFDI type and two
            ' BIT flags.
            SqlHelper.ExecuteNonQuery("IF OBJECT_ID(N'DBO.VISORESSAT_RFC_REGIMEN', N'U') IS NULL BEGIN CREATE TABLE VISORESSAT_RFC_REGIMEN (RFC NVARCHAR(20), REGIMEN_FISCAL_CLAVE NVARCHAR(10), ORIGEN NVARCHAR(49), TIPO_CFDI NVARCHAR(20), MAS_REGIMENES_MISMO_TIPO_CFDI BIT, MAS_REGIMENES_MISMO_ORIGEN BIT) END", PROCNASA.[GLOBAL].CONFIG.SystemConnectionString)

            ' {0} to {2} receive the generation procedure names for the generation type, the start
            ' year and the module.
            Dim Query As String = String.Format(My.Resources.Get_Dashboard_VisoresSAT_Generate_RFC_Regimenes, "PROC_VISORES_SAT_TYPE_RFC_REGIMEN_GENERATION", "PROC_VISORES_SAT_YEAR_INIT_GENERATION", "PROC_VISORES_SAT_MODULE_GENERATION")

            ' This is the only question list in the class whose entries have Obligatorio set to
            ' False.
            Dim Questions As New List(Of CLS_ReportQuestionInfo) From
               {
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = False,
                       .DefaultValue = "",
                       .FilterPrompt = "Modo de Generación: ",
                       .FilterName = "@TYPE_GENERATION",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = False,
                       .DefaultValue = "",
                       .FilterPrompt = "Año de Inicio: ",
                       .FilterName = "@YEAR_GENERATION",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a"
                   },
                   New CLS_ReportQuestionInfo With {
                       .Obligatorio = False,
                       .DefaultValue = "",
                       .FilterPrompt = "Modulo: ",
                       .FilterName = "@MODULE_NAME",
                       .FieldType = "TEXTO",
                       .CompareOperator = "Igual a"
                   }
               }


            ' Passes the optional questions together with the description.
            Return New CLS_ReportsDAL().GetOrCreateReport(ReportDashboardVisoresSATCGenerateRFCRegimenes, Query, Questions, "Generacion del historico relación RFC-Regimenes para los visores SAT")

        Catch ex As Exception
            Throw New Exception($"{Me.GetType.Name}.{Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

#End Region

#Region "Helpers"

    ''' <summary>
    ''' Registers three lookup helpers whose table and suffix match help keys used in the question
    ''' lists, plus two year-range helpers. With ejercicioMax 0, both year helpers end at the
    ''' current year and start at 2022 and 2023 respectively. As in the report groups, an exception
    ''' stops the sequence.
    ''' </summary>
    Public Sub CreateGroupHelpers()
        GetOrCreateHelpergOrigenClientesYProveedores()
        GetOrCreateHelpergTipoCFDIIngresoEgresoPago()
        GetOrCreateHelpergTipoCFDIIngresoEgreso()
        ' Example: 2022 and 0 give the bounds NumeroAnio >= '2022' and NumeroAnio <=
        ' 'YEAR(GETDATE())'.
        GetOrCreateHelperEjercicioEntre(2022, 0, "FiltradoVisorER_IE", "FiltroAAnioEntreVisorER_IE")
        GetOrCreateHelperEjercicioEntre(2023, 0, "FiltradoVisorER_P", "FiltroAAnioEntreVisorER_P")
    End Sub


    ''' <summary>
    ''' Builds an Anios helper whose filter keeps NumeroAnio within two bounds. A bound of 0 is a
    ''' sentinel: instead of a number, the SQL text YEAR(GETDATE()) becomes that bound's DefValue,
    ''' so the bound is an expression rather than a fixed year.
    ''' </summary>
    Public Function GetOrCreateHelperEjercicioEntre(ejercicioMin As Integer, ejercicioMax As Integer, helperName As String, filterName As String) As Integer
        Try


            ' For example, ejercicioMin 2022 gives '2022' and ejercicioMin 0 gives
            ' 'YEAR(GETDATE())'; with both bounds 0 the range covers only the current year.
            Dim ejercicioMinimo As String = ejercicioMin.ToString()
            If ejercicioMin = 0 Then
                ejercicioMinimo = "YEAR(GETDATE())"
            End If

            Dim ejercicioMaximo As String = ejercicioMax.ToString()
            If ejercicioMax = 0 Then
                ejercicioMaximo = "YEAR(GETDATE())"
            End If


            ' GetOrCreateFilter runs first, while the CLS_TabEstInfo argument is being built, and
            ' its returned id becomes FilterId. The filter is named by filterName and targets the
            ' same Anios table. Its two detail rows test NumeroAnio with Concatena 'Y', one with
            ' '>=' and one with '<='. helperName is the last argument to GetOrCreateHelper.
            Return GetOrCreateHelper("Anios", New CLS_TabEstInfo With {
                                                                        .Header1 = "Ejercicio",
                                                                        .Field1 = "NumeroAnio",
                                                                        .FilterId = GetOrCreateFilter(filterName, "Anios", New List(Of CLS_TemplateFilters_Detail) From
                                                                                                       {
                                                                                                        New CLS_TemplateFilters_Detail With {.FieldName = "NumeroAnio", .FieldDescription = "NumeroAnio", .FieldBookType = "NUMERO", .DefValue = ejercicioMinimo.ToString(), .SectionType = "E", .Concatena = "Y", .Operator = ">="},
                                                                                                        New CLS_TemplateFilters_Detail With {.FieldName = "NumeroAnio", .FieldDescription = "NumeroAnio", .FieldBookType = "NUMERO", .DefValue = ejercicioMaximo.ToString(), .SectionType = "E", .Concatena = "Y", .Operator = "<="}
                                                                                                       })
                                                                       }, helperName)


        Catch ex As Exception
            Throw New Exception($"{Me.GetType.Name}.{Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function


    ''' <summary>
    ''' Builds a gOrigen helper showing Nombre and Descripcion. Its filter FiltroAOrigenSN has two
    ''' equality rows on Nombre, for 'Clientes' and 'Proveedores', each with Concatena 'O'. The
    ''' 'FiltradoSinNomina' suffix together with gOrigen matches the key
    ''' 'AYUDA-gOrigenFiltradoSinNomina' used in the question lists.
    ''' </summary>
    Public Function GetOrCreateHelpergOrigenClientesYProveedores() As Integer
        Try


            Return GetOrCreateHelper("gOrigen", New CLS_TabEstInfo With {
                                                                        .Header1 = "Nombre",
                                                                        .Field1 = "Nombre",
                                                                        .Header2 = "Descripcion",
                                                                        .Field2 = "Descripcion",
                                                                        .FilterId = GetOrCreateFilter("FiltroAOrigenSN", "gOrigen", New List(Of CLS_TemplateFilters_Detail) From
                                                                                                       {
                                                                                                        New CLS_TemplateFilters_Detail With {.FieldName = "Nombre", .FieldDescription = "Nombre", .FieldBookType = "TEXTO", .DefValue = "Clientes", .SectionType = "E", .Concatena = "O", .Operator = "="},
                                                                                                        New CLS_TemplateFilters_Detail With {.FieldName = "Nombre", .FieldDescription = "Nombre", .FieldBookType = "TEXTO", .DefValue = "Proveedores", .SectionType = "E", .Concatena = "O", .Operator = "="}
                                                                                                       })
                                                                       }, "FiltradoSinNomina")


        Catch ex As Exception
            Throw New Exception($"{Me.GetType.Name}.{Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

    ''' <summary>
    ''' Same pattern over gTipoComprobante, with three equality rows on Nombre for 'Ingreso',
    ''' 'Egreso' and 'Pago'. The 'FiltradoIEP' suffix matches the key
    ''' 'AYUDA-gTipoComprobanteFiltradoIEP'.
    ''' </summary>
    Public Function GetOrCreateHelpergTipoCFDIIngresoEgresoPago() As Integer
        Try


            Return GetOrCreateHelper("gTipoComprobante", New CLS_TabEstInfo With {
                                                                        .Header1 = "Nombre",
                                                                        .Field1 = "Nombre",
                                                                        .Header2 = "Descripcion",
                                                                        .Field2 = "Descripcion",
                                                                        .FilterId = GetOrCreateFilter("FiltroATipoCFDIIEP", "gTipoComprobante", New List(Of CLS_TemplateFilters_Detail) From
                                                                                                       {
                                                                                                        New CLS_TemplateFilters_Detail With {.FieldName = "Nombre", .FieldDescription = "Nombre", .FieldBookType = "TEXTO", .DefValue = "Ingreso", .SectionType = "E", .Concatena = "O", .Operator = "="},
                                                                                                        New CLS_TemplateFilters_Detail With {.FieldName = "Nombre", .FieldDescription = "Nombre", .FieldBookType = "TEXTO", .DefValue = "Egreso", .SectionType = "E", .Concatena = "O", .Operator = "="},
                                                                                                        New CLS_TemplateFilters_Detail With {.FieldName = "Nombre", .FieldDescription = "Nombre", .FieldBookType = "TEXTO", .DefValue = "Pago", .SectionType = "E", .Concatena = "O", .Operator = "="}
                                                                                                       })
                                                                       }, "FiltradoIEP")


        Catch ex As Exception
            Throw New Exception($"{Me.GetType.Name}.{Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

    ''' <summary>
    ''' Shares the gTipoComprobante table with the IEP helper, but has its own filter name
    ''' FiltroATipoCFDIIE and suffix FiltradoIE, and omits the 'Pago' row. Both helpers are
    ''' therefore passed under different names, although their tables and display columns are
    ''' identical.
    ''' </summary>
    Public Function GetOrCreateHelpergTipoCFDIIngresoEgreso() As Integer
        Try


            Return GetOrCreateHelper("gTipoComprobante", New CLS_TabEstInfo With {
                                                                        .Header1 = "Nombre",
                                                                        .Field1 = "Nombre",
                                                                        .Header2 = "Descripcion",
                                                                        .Field2 = "Descripcion",
                                                                        .FilterId = GetOrCreateFilter("FiltroATipoCFDIIE", "gTipoComprobante", New List(Of CLS_TemplateFilters_Detail) From
                                                                                                       {
                                                                                                        New CLS_TemplateFilters_Detail With {.FieldName = "Nombre", .FieldDescription = "Nombre", .FieldBookType = "TEXTO", .DefValue = "Ingreso", .SectionType = "E", .Concatena = "O", .Operator = "="},
                                                                                                        New CLS_TemplateFilters_Detail With {.FieldName = "Nombre", .FieldDescription = "Nombre", .FieldBookType = "TEXTO", .DefValue = "Egreso", .SectionType = "E", .Concatena = "O", .Operator = "="}
                                                                                                       })
                                                                       }, "FiltradoIE")


        Catch ex As Exception
            Throw New Exception($"{Me.GetType.Name}.{Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

#End Region

End Class
End Namespace
