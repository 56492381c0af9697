' Builds a fixed set of dashboards from embedded templates and then attaches process buttons to
' them. Each dashboard builder reads a template through CLS_Dashboards_DAL.GetDecryptData, renames
' placeholder identifiers in it with String.Replace, pairs it with a list of
' CLS_DashboardQuestionInfo filter prompts, and passes both to GetOrCreateDefaultDashboard under
' one of the public name constants. The CreateGroupProcesses methods later look those same
' constants up with CLS_DashboardBAL.GetId and add CLS_ButtonInfo buttons through
' GetOrCreateProcessIntoDashboard, so the matching CreateGroupDashboards method has to run first.
' The only instance state is the AuditaNetWinForm string, resolved in the constructor and used as
' the executable path of most buttons. The dashboard builders rewrap every exception with the
' class and method name, while the button builders let exceptions pass through unchanged.
Imports Minetra.Literales
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer

Namespace BusinessLayer

    ''' <summary>
    ''' Each method creates its own CLS_Dashboards_DAL, CLS_DashboardBAL or CLS_Button instance per
    ''' call, so an instance of this class carries nothing between calls except the string resolved
    ''' in New.
    ''' </summary>
    Public Class CLS_DashboardsBAL

        ''' <summary>
        ''' Set once in New from GetReferenceVersionDll("AuditaNet", "AuditaNetWinForms") and never
        ''' changed afterwards. It becomes ExeFullPath of every DatosOrigenEXE button, nine builders
        ''' in all. The Ejecutable buttons use the literal "AuditaNet.exe" instead, and the Minetra
        ''' buttons have no executable path.
        ''' </summary>
        Private AuditaNetWinForm As String = String.Empty

        ''' <summary>
        ''' Each constant is passed to GetOrCreateDefaultDashboard when its dashboard is built and
        ''' to CLS_DashboardBAL.GetId when buttons are attached, so both steps share one key string
        ''' per dashboard. Changing a value changes the key used on both sides at once.
        ''' </summary>
        Public Const DashboardVisorSATAN As String = "Dashboard_Visor_Ingreso_SAT_AuditaNet"
        Public Const DashboardVisorSATG As String = "Dashboard_Visor_Ingreso_SAT_Guardata"
        Public Const DashboardVisorVersus As String = "Dashboard_Visor_Ingreso_SAT_Versus"
        ''' <summary>
        ''' This key differs from the literal "Dashboard_Visor_Ingreso_SAT_Det_Mensual" that
        ''' GetOrCreateDashVisorDetailMonth deletes before building the dashboard under this
        ''' constant.
        ''' </summary>
        Public Const DashboardVisorDetMensual As String = "Dashboard_Visor_General_SAT_Det_Mensual"
        Public Const DashboardVisorVersusGeneralTotalizado As String = "Dashboard_Visor_General_SAT_Versus_Totalizado"

        ''' <summary>
        ''' Keys of the second dashboard family, built by CreateGroupDashboardsVisoresSAT and looked
        ''' up by CreateGroupProcessesDashboardsVisoresSAT.
        ''' </summary>
        Public Const DashboardVisoresSATMonitor As String = "Dashboard_Visores_SAT_Monitor_Global"
        Public Const DashboardVisoresSATVersusIngresoEgreso As String = "Dashboard_Visores_SAT_Versus_Ingreso_Egreso"
        Public Const DashboardVisoresSATVersusPago As String = "Dashboard_Visores_SAT_Versus_Pago"

        Public Const DashboardVisoresSATDetMensualIngresoEgreso As String = "Dashboard_Visores_SAT_Det_Mensual_Ingreso_Egreso"
        Public Const DashboardVisoresSATDetMensualPago As String = "Dashboard_Visores_SAT_Det_Mensual_Pago"

        ''' <summary>
        ''' Resolving the path here, instead of in each button builder, means every button made by
        ''' this instance gets the same ExeFullPath value.
        ''' </summary>
        Public Sub New()
            Me.AuditaNetWinForm = GetReferenceVersionDll("AuditaNet", "AuditaNetWinForms")
        End Sub

        ''' <summary>
        ''' Runs the five builders in sequence and discards the ids they return. There is no Try
        ''' here, so an exception from one builder stops the ones after it. For example, a failing
        ''' GetOrCreateDashVisorVersus leaves the detail and annual dashboards unbuilt.
        ''' CreateGroupProcessesDashboardsVisorSAT later looks up all five keys built here.
        ''' </summary>
        Public Sub CreateGroupDashboardsVisorSAT()
            Me.GetOrCreateDashVisorSAT(1)
            Me.GetOrCreateDashVisorSAT(2)
            Me.GetOrCreateDashVisorVersus()
            Me.GetOrCreateDashVisorDetailMonth()
            Me.GetOrCreateDashVisorVersusAnualizado()
        End Sub

        ''' <summary>
        ''' Builds one of two dashboards from the same template. sourceData 1 yields key
        ''' DashboardVisorSATAN with the name AUDITANET, and 2 yields DashboardVisorSATG with
        ''' GUARDATA. Any other value throws before the template is read. The catch then reports
        ''' sourceData 3 as "CLS_DashboardsBAL.GetOrCreateDashVisorSAT: Origen de datos invalido: 3"
        ''' followed by a newline.
        ''' </summary>
        Public Function GetOrCreateDashVisorSAT(sourceData As Integer) As Integer
            Try
                Dim type As String = Nothing
                Dim sateliteName As String = Nothing
                Select Case sourceData
                    Case 1
                        sateliteName = "AUDITANET"
                        type = DashboardVisorSATAN
                    Case 2
                        sateliteName = "GUARDATA"
                        type = DashboardVisorSATG
                    Case Else
                        Throw New Exception($"Origen de datos invalido: {sourceData}")
                End Select

                ' Five mandatory questions. TIPO and ORIGEN are read-only with fixed defaults, the
                ' two FECHA questions are left for the user to fill in, and MODULO is read-only.
                ' MODULO carries sourceData as text, so it is "1" for the AuditaNet dashboard and
                ' "2" for the Guardata one.
                Dim questions As New List(Of CLS_DashboardQuestionInfo) From {
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "Ingreso", .FilterPrompt = "TIPO: ", .FilterName = "@TIPO", .FieldType = "TEXTO", .CompareOperator = "Igual a", .SoloLectura = True},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "Clientes", .FilterPrompt = "ORIGEN: ", .FilterName = "@ORIGEN", .FieldType = "TEXTO", .CompareOperator = "Igual a", .SoloLectura = True},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .FilterPrompt = "FECHA INICIAL: ", .FilterName = "@FHA_INIT", .FieldType = "FECHA", .CompareOperator = "Igual a", .SoloLectura = False},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .FilterPrompt = "FECHA FINAL: ", .FilterName = "@FHA_END", .FieldType = "FECHA", .CompareOperator = "Igual a", .SoloLectura = False},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = sourceData.ToString(), .FilterPrompt = "MODULO: ", .FilterName = "@MODULO", .FieldType = "NUMERO", .CompareOperator = "Igual a", .SoloLectura = True}
                }

                ' The template comes from the embedded resource Dashboard_Visor_SAT, and every
                ' later Replace works on the string returned here.
                Dim data As String = New CLS_Dashboards_DAL().GetDecryptData(My.Resources.Resources.Dashboard_Visor_SAT)

                ' String.Replace is an ordinal, case-sensitive substring match, so any longer
                ' identifier that begins with RPT_VISOR_SAT is renamed too. For example,
                ' RPT_VISOR_SAT_X becomes RPT_VISOR_SAT_MASK_X. ToUpper on these upper-case
                ' literals leaves them unchanged.
                data = data.Replace("RPT_VISOR_SAT", "RPT_VISOR_SAT_MASK".ToUpper)
                ' Neither text produced by the first replacement contains RPT_PORTAL_VISOR_SAT, so
                ' the two Replace calls do not interfere with each other.
                data = data.Replace("RPT_PORTAL_VISOR_SAT", "RPT_PORTAL_INGRESO_VISOR_SAT".ToUpper)
                ' Every "LORVAVEX" in the template becomes AUDITANET or GUARDATA. Together with
                ' @MODULO, this is what makes the two dashboards built from one template differ.
                data = data.Replace("LORVAVEX", sateliteName)

                ' The id returned by GetOrCreateDefaultDashboard is passed straight back to the
                ' caller. The description text is the same for both sourceData values, so only the
                ' key, the satellite name and MODULO tell the two dashboards apart.
                Return New CLS_Dashboards_DAL().GetOrCreateDefaultDashboard(type, data, questions, "Dashboard similar al Visor Ingreso Portal SAT, incluye tabla Webscrapping")
            Catch ex As Exception
                ' The new exception keeps only the message of the original, with no inner
                ' exception attached, so the original type and stack trace do not reach the
                ' caller. The same wrapping appears in every dashboard builder in this class.
                Throw New Exception($"{Me.GetType.Name}.{System.Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
            End Try
        End Function

        ''' <summary>
        ''' Builds one comparison dashboard. Its four questions match the first four of
        ''' GetOrCreateDashVisorSAT but without MODULO, and the template gets no satellite
        ''' substitution.
        ''' </summary>
        Public Function GetOrCreateDashVisorVersus() As Integer
            Try
                Dim questions As New List(Of CLS_DashboardQuestionInfo) From {
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "Ingreso", .FilterPrompt = "TIPO: ", .FilterName = "@TIPO", .FieldType = "TEXTO", .CompareOperator = "Igual a", .SoloLectura = True},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "Clientes", .FilterPrompt = "ORIGEN: ", .FilterName = "@ORIGEN", .FieldType = "TEXTO", .CompareOperator = "Igual a", .SoloLectura = True},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .FilterPrompt = "FECHA INICIAL: ", .FilterName = "@FHA_INIT", .FieldType = "FECHA", .CompareOperator = "Igual a", .SoloLectura = False},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .FilterPrompt = "FECHA FINAL: ", .FilterName = "@FHA_END", .FieldType = "FECHA", .CompareOperator = "Igual a", .SoloLectura = False}
                }

                Dim data As String = New CLS_Dashboards_DAL().GetDecryptData(My.Resources.Resources.Dashboard_Visor_SAT_Versus)
                ' Renames the report identifier RPT_VISOR_VERSUS in the Dashboard_Visor_SAT_Versus
                ' template. Longer identifiers that start with that text are renamed as well.
                data = data.Replace("RPT_VISOR_VERSUS", "RPT_VISOR_SAT_VS_AUDITANET_GUARDATA".ToUpper)
                Return New CLS_Dashboards_DAL().GetOrCreateDefaultDashboard(DashboardVisorVersus, data, questions, "Dashboard Visor Versus, este dashboard requiere origenes AuditaNet y Guardata mas el Webscrapping")
            Catch ex As Exception
                Throw New Exception($"{Me.GetType.Name}.{System.Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
            End Try
        End Function

        ''' <summary>
        ''' The annual comparison dashboard asks for a start and end year, both mandatory, editable
        ''' and linked to one help entry. ORIGEN and TIPO_CFDI are fixed read-only values. Each
        ''' HelpId comes from its own new CLS_HELP().GetHelpId call while the list is built.
        ''' </summary>
        Public Function GetOrCreateDashVisorVersusAnualizado() As Integer
            Try
                Dim questions As New List(Of CLS_DashboardQuestionInfo) From {
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "", .FilterPrompt = "Año Inicial: ", .FilterName = "@ANIO_INICIO", .FieldType = "NUMERO", .CompareOperator = "Igual a", .SoloLectura = False, .HelpId = New CLS_HELP().GetHelpId("AYUDA-AniosFiltradoVisorER_IE")},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "", .FilterPrompt = "Año Final: ", .FilterName = "@ANIO_FINAL", .FieldType = "NUMERO", .CompareOperator = "Igual a", .SoloLectura = False, .HelpId = New CLS_HELP().GetHelpId("AYUDA-AniosFiltradoVisorER_IE")},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "Clientes", .FilterPrompt = "Origen: ", .FilterName = "@ORIGEN", .FieldType = "TEXTO", .CompareOperator = "Igual a", .SoloLectura = True},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "Ingreso", .FilterPrompt = "Tipo CFDI: ", .FilterName = "@TIPO_CFDI", .FieldType = "TEXTO", .CompareOperator = "Igual a", .SoloLectura = True}
                }

                Dim data As String = New CLS_Dashboards_DAL().GetDecryptData(My.Resources.Resources.Dashboard_Visor_General_Totalizado_Versus_Anual)
                ' Two _DEV identifiers in the template are renamed to their RPT_ names. The first
                ' replacement's output does not contain the second search text, so their order
                ' does not affect the result.
                data = data.Replace("RPT_VISOR_GENERAL_TOTALIZADO_DEV", "RPT_VISOR_GENERAL_TOTALIZADO_VERSUS".ToUpper)
                data = data.Replace("VISOR_GENERAL_LAST_UPDATE_DEV", "RPT_VISOR_GENERAL_SAT_LASTUPDATE".ToUpper)

                Return New CLS_Dashboards_DAL().GetOrCreateDefaultDashboard(DashboardVisorVersusGeneralTotalizado, data, questions, "Visor(es) comparativo(s) Portal, AuditaNet y/o Guardata del regimen general anualizado")
            Catch ex As Exception
                Throw New Exception($"{Me.GetType.Name}.{System.Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
            End Try
        End Function

        ''' <summary>
        ''' Deletes the dashboard registered under "Dashboard_Visor_Ingreso_SAT_Det_Mensual" on
        ''' every call, before anything else runs. If GetId or Delete throws, the catch rewraps the
        ''' error and the new DashboardVisorDetMensual dashboard is not built.
        ''' </summary>
        Public Function GetOrCreateDashVisorDetailMonth() As Integer
            Try
                Dim bal As New CLS_DashboardBAL
                Dim idProcessOld As Integer = bal.GetId("Dashboard_Visor_Ingreso_SAT_Det_Mensual")
                bal.Delete(idProcessOld)

                ' All five questions are read-only and have no usable default, so their values
                ' arrive from the button that opens this dashboard. The Minetra buttons further
                ' down send FILTER_RESP01 to FILTER_RESP05 in this same order: TIPO, ORIGEN, AÑO,
                ' MES and MODULO.
                Dim questions As New List(Of CLS_DashboardQuestionInfo) From {
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "", .FilterPrompt = "TIPO: ", .FilterName = "@TIPO", .FieldType = "TEXTO", .CompareOperator = "Igual a", .SoloLectura = True},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "", .FilterPrompt = "ORIGEN: ", .FilterName = "@ORIGEN", .FieldType = "TEXTO", .CompareOperator = "Igual a", .SoloLectura = True},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .FilterPrompt = "AÑO: ", .FilterName = "@ANIO", .FieldType = "NUMERO", .CompareOperator = "Igual a", .SoloLectura = True},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .FilterPrompt = "MES: ", .FilterName = "@MES", .FieldType = "TEXTO", .CompareOperator = "Igual a", .SoloLectura = True},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .FilterPrompt = "MODULO: ", .FilterName = "@MODULO", .FieldType = "TEXTO", .CompareOperator = "Igual a", .SoloLectura = True}
                }

                Dim data As String = New CLS_Dashboards_DAL().GetDecryptData(My.Resources.Resources.Dashboard_Visor_SAT_Detail)
                ' Only the _DEV suffix of the report identifier is dropped. The ToUpper call
                ' leaves the upper-case literal as it is.
                data = data.Replace("RPT_VISOR_SAT_DETAIL_PER_MONTH_DEV", "RPT_VISOR_SAT_DETAIL_PER_MONTH".ToUpper)
                Return New CLS_Dashboards_DAL().GetOrCreateDefaultDashboard(DashboardVisorDetMensual, data, questions, "Detalle de CFDIs del regimen general")
            Catch ex As Exception
                Throw New Exception($"{Me.GetType.Name}.{System.Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
            End Try
        End Function

#Region "DashBoards nuevos"

        ''' <summary>
        ''' Builds the monitor, the income/expense comparison and the income/expense monthly detail
        ''' dashboards, in that order. CreateGroupProcessesDashboardsVisoresSAT later looks up
        ''' exactly these three keys. As in the older group, an exception stops the remaining
        ''' builders.
        ''' </summary>
        Public Sub CreateGroupDashboardsVisoresSAT()
            Me.GetOrCreateDashVisoresSATMonitor()
            Me.GetOrCreateDashVisoresSATVersusIngresoEgreso()
            Me.GetOrCreateDashVisoresSATDetMensualIngresoEgreso()
        End Sub

        ''' <summary>
        ''' The monitor dashboard asks only for a year range, both values editable and linked to the
        ''' AYUDA-AniosFiltradoVisorER_IE help entry.
        ''' </summary>
        Public Function GetOrCreateDashVisoresSATMonitor() As Integer
            Try
                Dim questions As New List(Of CLS_DashboardQuestionInfo) From {
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "", .FilterPrompt = "Año Inicial: ", .FilterName = "@ANIO_INICIO", .FieldType = "NUMERO", .CompareOperator = "Igual a", .SoloLectura = False, .HelpId = New CLS_HELP().GetHelpId("AYUDA-AniosFiltradoVisorER_IE")},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "", .FilterPrompt = "Año Final: ", .FilterName = "@ANIO_FINAL", .FieldType = "NUMERO", .CompareOperator = "Igual a", .SoloLectura = False, .HelpId = New CLS_HELP().GetHelpId("AYUDA-AniosFiltradoVisorER_IE")}
                }

                Dim data As String = New CLS_Dashboards_DAL().GetDecryptData(My.Resources.Resources.Dashboard_Visores_Monitor_Global)
                ' Unlike the older builders, these replacements have no ToUpper call. The
                ' replacement texts are already upper case, so the result is the same.
                data = data.Replace("VISORES_SAT_MONITOR", "RPT_VISORES_SAT_MONITOR_GLOBAL")
                data = data.Replace("VISORES_SAT_LAST_UPDATE_DEV", "RPT_VISORES_SAT_LASTUPDATE")

                Return New CLS_Dashboards_DAL().GetOrCreateDefaultDashboard(DashboardVisoresSATMonitor, data, questions, "Monitor global de los visores del regimen simplificado de confianza")
            Catch ex As Exception
                Throw New Exception($"{Me.GetType.Name}.{System.Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
            End Try
        End Function

        ''' <summary>
        ''' All four questions are editable, and each carries a help id. ORIGEN and TIPO_CFDI use
        ''' their own help entries, so the user picks origin and CFDI type here instead of getting
        ''' fixed defaults.
        ''' </summary>
        Public Function GetOrCreateDashVisoresSATVersusIngresoEgreso() As Integer
            Try
                Dim questions As New List(Of CLS_DashboardQuestionInfo) From {
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "", .FilterPrompt = "Año Inicial: ", .FilterName = "@ANIO_INICIO", .FieldType = "NUMERO", .CompareOperator = "Igual a", .SoloLectura = False, .HelpId = New CLS_HELP().GetHelpId("AYUDA-AniosFiltradoVisorER_IE")},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "", .FilterPrompt = "Año Final: ", .FilterName = "@ANIO_FINAL", .FieldType = "NUMERO", .CompareOperator = "Igual a", .SoloLectura = False, .HelpId = New CLS_HELP().GetHelpId("AYUDA-AniosFiltradoVisorER_IE")},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "", .FilterPrompt = "Origen: ", .FilterName = "@ORIGEN", .FieldType = "TEXTO", .CompareOperator = "Igual a", .SoloLectura = False, .HelpId = New CLS_HELP().GetHelpId("AYUDA-gOrigenFiltradoSinNomina")},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "", .FilterPrompt = "Tipo CFDI: ", .FilterName = "@TIPO_CFDI", .FieldType = "TEXTO", .CompareOperator = "Igual a", .SoloLectura = False, .HelpId = New CLS_HELP().GetHelpId("AYUDA-gTipoComprobanteFiltradoIE")}
                }

                Dim data As String = New CLS_Dashboards_DAL().GetDecryptData(My.Resources.Resources.Dashboard_Visores_Emitidas_Recibidas_Ingreso_Egreso)
                ' The same two renamings are applied in GetOrCreateDashVisoresSATVersusPago. Both
                ' templates end up using RPT_VISORES_SAT_VERSUS_SUMMARY and
                ' RPT_VISORES_SAT_LASTUPDATE.
                data = data.Replace("VISORES_SAT_VERSUS_SUMMARY_DEV", "RPT_VISORES_SAT_VERSUS_SUMMARY")
                data = data.Replace("VISORES_SAT_LAST_UPDATE_DEV", "RPT_VISORES_SAT_LASTUPDATE")

                Return New CLS_Dashboards_DAL().GetOrCreateDefaultDashboard(DashboardVisoresSATVersusIngresoEgreso, data, questions, "Visores comparativos Portal, AuditaNet y/o Guardata del regimen simplificado de confianza")
            Catch ex As Exception
                Throw New Exception($"{Me.GetType.Name}.{System.Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
            End Try
        End Function

        ''' <summary>
        ''' Payment counterpart of the comparison dashboard. It uses the _P year help entry, and
        ''' TIPO_CFDI is fixed read-only to "Pago" instead of being chosen by the user.
        ''' </summary>
        Public Function GetOrCreateDashVisoresSATVersusPago() As Integer
            Try
                Dim questions As New List(Of CLS_DashboardQuestionInfo) From {
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "", .FilterPrompt = "Año Inicial: ", .FilterName = "@ANIO_INICIO", .FieldType = "NUMERO", .CompareOperator = "Igual a", .SoloLectura = False, .HelpId = New CLS_HELP().GetHelpId("AYUDA-AniosFiltradoVisorER_P")},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "", .FilterPrompt = "Año Final: ", .FilterName = "@ANIO_FINAL", .FieldType = "NUMERO", .CompareOperator = "Igual a", .SoloLectura = False, .HelpId = New CLS_HELP().GetHelpId("AYUDA-AniosFiltradoVisorER_P")},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "", .FilterPrompt = "Origen: ", .FilterName = "@ORIGEN", .FieldType = "TEXTO", .CompareOperator = "Igual a", .SoloLectura = False, .HelpId = New CLS_HELP().GetHelpId("AYUDA-gOrigenFiltradoSinNomina")},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "Pago", .FilterPrompt = "Tipo CFDI: ", .FilterName = "@TIPO_CFDI", .FieldType = "TEXTO", .CompareOperator = "Igual a", .SoloLectura = True}
                }

                Dim data As String = New CLS_Dashboards_DAL().GetDecryptData(My.Resources.Resources.Dashboard_Visores_Emitidas_Recibidas_Pago)
                data = data.Replace("VISORES_SAT_VERSUS_SUMMARY_DEV", "RPT_VISORES_SAT_VERSUS_SUMMARY")
                data = data.Replace("VISORES_SAT_LAST_UPDATE_DEV", "RPT_VISORES_SAT_LASTUPDATE")

                Return New CLS_Dashboards_DAL().GetOrCreateDefaultDashboard(DashboardVisoresSATVersusPago, data, questions, "Visores comparativos Portal, AuditaNet y/o Guardata del regimen simplificado de confianza")
            Catch ex As Exception
                Throw New Exception($"{Me.GetType.Name}.{System.Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
            End Try
        End Function


        ''' <summary>
        ''' All six questions are read-only with empty defaults.
        ''' GetOrCreateProcessOpenDashDetMonthIngresoEgreso fills them by sending six values in the
        ''' same order: &amp;FACTURA_DIRECCION, &amp;CFDI_TIPO, &amp;REGIMEN, &amp;EJERCICIO,
        ''' &amp;PERIODO and the satellite name.
        ''' </summary>
        Public Function GetOrCreateDashVisoresSATDetMensualIngresoEgreso() As Integer
            Try
                Dim questions As New List(Of CLS_DashboardQuestionInfo) From {
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "", .FilterPrompt = "Factura Direccion: ", .FilterName = "@FACTURA_DIRECCION", .FieldType = "TEXTO", .CompareOperator = "Igual a", .SoloLectura = True},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "", .FilterPrompt = "Tipo CFDI: ", .FilterName = "@TIPO_CFDI", .FieldType = "TEXTO", .CompareOperator = "Igual a", .SoloLectura = True},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "", .FilterPrompt = "Regimen: ", .FilterName = "@REGIMEN", .FieldType = "TEXTO", .CompareOperator = "Igual a", .SoloLectura = True},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "", .FilterPrompt = "Año: ", .FilterName = "@ANIO", .FieldType = "NUMERO", .CompareOperator = "Igual a", .SoloLectura = True},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "", .FilterPrompt = "Mes: ", .FilterName = "@MES", .FieldType = "TEXTO", .CompareOperator = "Igual a", .SoloLectura = True},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "", .FilterPrompt = "Modulo: ", .FilterName = "@MODULO", .FieldType = "TEXTO", .CompareOperator = "Igual a", .SoloLectura = True}
                }

                Dim data As String = New CLS_Dashboards_DAL().GetDecryptData(My.Resources.Resources.Dashboard_Visores_Emitidas_Recibidas_Detalle_Mensual_Ingreso_Egreso)
                data = data.Replace("VISORES_SAT_DETAIL_PER_MONTH_DEV", "RPT_VISORES_SAT_DETAIL_PER_MONTH")
                ' Parsing requires the template to be well-formed XML; otherwise XDocument.Parse
                ' throws and the catch rewraps the error. Parsing without LoadOptions drops
                ' insignificant whitespace, and ToString with DisableFormatting writes the tree
                ' back without indentation and without the XML declaration.
                data = XDocument.Parse(data).ToString(SaveOptions.DisableFormatting)

                Return New CLS_Dashboards_DAL().GetOrCreateDefaultDashboard(DashboardVisoresSATDetMensualIngresoEgreso, data, questions, "Detalle de CFDIs del regimen simplificado de confianza")
            Catch ex As Exception
                Throw New Exception($"{Me.GetType.Name}.{System.Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
            End Try
        End Function

        ''' <summary>
        ''' Same layout as the income/expense detail dashboard, but TIPO_CFDI defaults to "Pago".
        ''' GetOrCreateProcessOpenDashDetMonthPago sends the literal Pago in that second position.
        ''' </summary>
        Public Function GetOrCreateDashVisoresSATDetMensualPago() As Integer
            Try
                Dim questions As New List(Of CLS_DashboardQuestionInfo) From {
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "", .FilterPrompt = "Factura Direccion: ", .FilterName = "@FACTURA_DIRECCION", .FieldType = "TEXTO", .CompareOperator = "Igual a", .SoloLectura = True},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "Pago", .FilterPrompt = "Tipo CFDI: ", .FilterName = "@TIPO_CFDI", .FieldType = "TEXTO", .CompareOperator = "Igual a", .SoloLectura = True},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "", .FilterPrompt = "Regimen: ", .FilterName = "@REGIMEN", .FieldType = "TEXTO", .CompareOperator = "Igual a", .SoloLectura = True},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "", .FilterPrompt = "Año: ", .FilterName = "@ANIO", .FieldType = "NUMERO", .CompareOperator = "Igual a", .SoloLectura = True},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "", .FilterPrompt = "Mes: ", .FilterName = "@MES", .FieldType = "TEXTO", .CompareOperator = "Igual a", .SoloLectura = True},
                    New CLS_DashboardQuestionInfo() With {.Obligatorio = True, .DefaultValue = "", .FilterPrompt = "Modulo: ", .FilterName = "@MODULO", .FieldType = "TEXTO", .CompareOperator = "Igual a", .SoloLectura = True}
                }

                Dim data As String = New CLS_Dashboards_DAL().GetDecryptData(My.Resources.Resources.Dashboard_Visores_Emitidas_Recibidas_Detalle_Mensual_Pago)
                data = data.Replace("VISORES_SAT_DETAIL_PER_MONTH_DEV", "RPT_VISORES_SAT_DETAIL_PER_MONTH")
                ' Same XML normalisation as in the income/expense detail builder, so this template
                ' also has to be well-formed XML.
                data = XDocument.Parse(data).ToString(SaveOptions.DisableFormatting)

                Return New CLS_Dashboards_DAL().GetOrCreateDefaultDashboard(DashboardVisoresSATDetMensualPago, data, questions, "Detalle de CFDIs del regimen simplificado de confianza")
            Catch ex As Exception
                Throw New Exception($"{Me.GetType.Name}.{System.Reflection.MethodInfo.GetCurrentMethod.Name}: {ex.Message}{Environment.NewLine}")
            End Try
        End Function

#End Region

#Region "Procesos de Dashboards"

        ''' <summary>
        ''' Attaches buttons to the three dashboards built by CreateGroupDashboardsVisoresSAT, so
        ''' that method has to have run first. The position argument sets Order within each
        ''' dashboard, numbered from 0. The results of the GetId lookups go straight into
        ''' IdConfiguracion and are not checked.
        ''' </summary>
        Public Sub CreateGroupProcessesDashboardsVisoresSAT()
            Dim MonitorSATGlobal As Integer = New CLS_DashboardBAL().GetId(DashboardVisoresSATMonitor)

            'Recupera el Monitor Global de Visores del SAT y abre los visores
            Me.GetOrCreateProcessOpenVisor(MonitorSATGlobal, 0)

            'Proceso de sincronizar visor rsc ingreso y egreso
            Me.GetOrCreateProcessSyncVisoresSATExe(MonitorSATGlobal, 1, "ANRT")
            ' The regimen catalogue button takes slot 2 on the monitor, after the open button at 0
            ' and the sync button at 1.
            Me.GetOrCreateProcessGenerateRegimenesRFC(MonitorSATGlobal, 2, "ANDH")


            'Dashboard de Visores Versus RSC
            Dim ingresoEgresoVisores As Integer = New CLS_DashboardBAL().GetId(DashboardVisoresSATVersusIngresoEgreso)

            ' These two calls differ only in satellite name. They produce the Codes
            ' OPENMONTHIEAUDITANETRSC and OPENMONTHIEGUARDATARSC, so each gets its own button.
            ' Both calls look up the monthly detail dashboard, which therefore has to exist
            ' already.
            Me.GetOrCreateProcessOpenDashDetMonthIngresoEgreso(ingresoEgresoVisores, 0, "AuditaNet")
            Me.GetOrCreateProcessOpenDashDetMonthIngresoEgreso(ingresoEgresoVisores, 1, "Guardata")

            ' GetOrCreateProcessSyncVisoresSATExe first deletes any SYNCVISORESRSC1 button with
            ' the singular prompt, and then creates one with the plural prompt.
            Me.GetOrCreateProcessSyncVisoresSATExe(ingresoEgresoVisores, 2, "ANRT")
            ' Passes the same text as the optional default of GetOrCreateProcessOpenVisorBrowser,
            ' written out in full at the call.
            Me.GetOrCreateProcessOpenVisorBrowser(ingresoEgresoVisores, 3, "ANDF RegSimplificadoConfianzaER | &EJERCICIO | &FACTURA_DIRECCION | &CFDI_TIPO | &REGIMEN |")
            Me.GetOrCreateProcessGenerateRegimenesRFC(ingresoEgresoVisores, 4, "ANDH")


            'Dashboard de Visor Detalle Mensual
            Dim detalleMensual As Integer = New CLS_DashboardBAL().GetId(DashboardVisoresSATDetMensualIngresoEgreso)

            ' The detail dashboard gets XML at slot 0 and PDF at slot 1. Both buttons send the
            ' &UUID token of the selected row.
            Me.GetOrCreateProcessOpenXML(detalleMensual, 0)
            Me.GetOrCreateProcessOpenPDF(detalleMensual, 1)

        End Sub
#End Region

        ''' <summary>
        ''' Reworks the buttons of the five older dashboards. It has to run after
        ''' CreateGroupDashboardsVisorSAT. For the first four dashboards it removes the SYNCSATDASH
        ''' button and adds the Ejecutable sync button. The annual dashboard gets no removal step.
        ''' </summary>
        Public Sub CreateGroupProcessesDashboardsVisorSAT()
            Dim antVisorRSC As Integer = New CLS_DashboardBAL().GetId(DashboardVisorSATG)
            ' The lookup uses the dashboard id, code SYNCSATDASH and the prompt "Sincronizar
            ' Portal SAT", the same values that GetOrCreateProcessSyncPortalSATVisorRegimenGeneral
            ' writes.
            Me.DeleteProcessOnDashboard(New CLS_ButtonInfo() With {.IdConfiguracion = antVisorRSC, .Code = "SYNCSATDASH", .Prompt = "Sincronizar Portal SAT"})
            ' Sync goes to slot 2 here, after XML at 0 and PDF at 1. On the other dashboards in
            ' this method, sync is at slot 0.
            Me.GetOrCreateProcessSyncVisoresSATExe(antVisorRSC, 2, "ANRT")
            Me.GetOrCreateProcessOpenXML(antVisorRSC, 0)
            Me.GetOrCreateProcessOpenPDF(antVisorRSC, 1)

            Dim antVisorGeneralG As Integer = New CLS_DashboardBAL().GetId(DashboardVisorSATAN)
            Me.DeleteProcessOnDashboard(New CLS_ButtonInfo() With {.IdConfiguracion = antVisorGeneralG, .Code = "SYNCSATDASH", .Prompt = "Sincronizar Portal SAT"})
            Me.GetOrCreateProcessSyncVisoresSATExe(antVisorGeneralG, 2, "ANRT")
            Me.GetOrCreateProcessOpenXML(antVisorGeneralG, 0)
            Me.GetOrCreateProcessOpenPDF(antVisorGeneralG, 1)

            Dim antVisorVersus As Integer = New CLS_DashboardBAL().GetId(DashboardVisorVersus)
            Me.DeleteProcessOnDashboard(New CLS_ButtonInfo() With {.IdConfiguracion = antVisorVersus, .Code = "SYNCSATDASH", .Prompt = "Sincronizar Portal SAT"})
            Me.GetOrCreateProcessSyncVisoresSATExe(antVisorVersus, 0, "ANRT")
            ' These are Minetra buttons aimed at DashboardVisorDetMensual. They fix tipo and
            ' origen and send the satellite name as FILTER_RESP05.
            Me.GetOrCreateProcessOpenDashDetMonthVisorRegimenGeneral(antVisorVersus, 1, "AuditaNet")
            Me.GetOrCreateProcessOpenDashDetMonthVisorRegimenGeneral(antVisorVersus, 2, "Guardata")

            Dim antVisorDetMes As Integer = New CLS_DashboardBAL().GetId(DashboardVisorDetMensual)
            Me.DeleteProcessOnDashboard(New CLS_ButtonInfo() With {.IdConfiguracion = antVisorDetMes, .Code = "SYNCSATDASH", .Prompt = "Sincronizar Portal SAT"})
            Me.GetOrCreateProcessSyncVisoresSATExe(antVisorDetMes, 0, "ANRT")
            Me.GetOrCreateProcessOpenXML(antVisorDetMes, 1)
            Me.GetOrCreateProcessOpenPDF(antVisorDetMes, 2)

            Dim antVisorVersusAnual As Integer = New CLS_DashboardBAL().GetId(DashboardVisorVersusGeneralTotalizado)
            Me.GetOrCreateProcessSyncVisoresSATExe(antVisorVersusAnual, 0, "ANRT")
            ' The RGTOT variant opens the same detail dashboard. It takes tipo, direction, year
            ' and period from the row of the annual dashboard instead of fixed values.
            Me.GetOrCreateProcessOpenDashDetMonthVisorRegimenGeneralTotalizado(antVisorVersusAnual, 1, "AuditaNet")
            Me.GetOrCreateProcessOpenDashDetMonthVisorRegimenGeneralTotalizado(antVisorVersusAnual, 2, "Guardata")
            ' The default params of GetOrCreateProcessOpenVisorGeneralBrowser are passed again,
            ' written out in full at the call.
            Me.GetOrCreateProcessOpenVisorGeneralBrowser(antVisorVersusAnual, 3, "ANDF RegGeneral | &EJERCICIO |")
        End Sub

#Region "Procesos"


#Region "Dashboards nuevos"

        ''' <summary>
        ''' Builds the open button for the monitor with icon key LUPA. The &amp;-prefixed tokens in
        ''' ExeParameters are stored as literal text and are not replaced here. Calling this again
        ''' with the same dashboard goes back through GetOrCreateProcessIntoDashboard, which
        ''' receives the same Code.
        ''' </summary>
        Public Function GetOrCreateProcessOpenVisor(ByVal dashboardId As Integer, ByVal position As Integer) As Integer
            Dim btn As New CLS_ButtonInfo() With {
                    .IdConfiguracion = dashboardId,
                    .Code = "OPENVISORRSC",
                    .Prompt = "Abrir Visor",
                    .Description = "Ubica la celda fila del visor del regimen simplificado para abrirlo.",
                    .ProcessType = CLS_ButtonInfo.eType.DatosOrigenEXE,
                    .ExeFullPath = Me.AuditaNetWinForm,
                    .ExeParameters = "AN_OPEN_ELEMENT &ELEMENT_ID Dashboard &EJERCICIO | &ANIO | &ORIGEN | &CFDI_TIPO |",
                    .Order = CShort(position)
                }

            Return New CLS_Dashboards_DAL().GetOrCreateProcessIntoDashboard("LUPA", btn)
        End Function

        ''' <summary>
        ''' Looks for a SYNCVISORESRSC2 button with the singular prompt "Sincronizar Portal SAT" and
        ''' deletes only the first match. It then builds a new one with the plural prompt
        ''' "Sincronizar Portales SAT", so later calls do not find the replacement. The default
        ''' params are "ANDE".
        ''' </summary>
        Public Function GetOrCreateProcessSyncVisoresSAT(ByVal dashboardId As Integer, ByVal position As Integer, Optional params As String = "ANDE") As Integer
            Dim prox As List(Of CLS_ButtonInfo) = New CLS_Button().FindBy(New CLS_ButtonInfo() With {.IdConfiguracion = dashboardId, .Code = "SYNCVISORESRSC2", .Prompt = "Sincronizar Portal SAT"})

            ' Covers both a Nothing result and an empty list from FindBy. In either case nothing
            ' is deleted and the new button is still built.
            If prox IsNot Nothing AndAlso prox.Count > 0 Then
                'Se elimina el proceso que se adquirio nuevamente por replica
                Call New CLS_Button().Delete(prox.First.Id)
            End If


            Dim btn As New CLS_ButtonInfo() With {
                    .IdConfiguracion = dashboardId,
                    .Code = "SYNCVISORESRSC2",
                    .Prompt = "Sincronizar Portales SAT",
                    .Description = "Sincroniza y obten los últimos cambios de los visores del SAT",
                    .ProcessType = CLS_ButtonInfo.eType.DatosOrigenEXE,
                    .ExeFullPath = Me.AuditaNetWinForm,
                    .ExeParameters = params,
                    .Order = CShort(position)
                }

            Return New CLS_Dashboards_DAL().GetOrCreateProcessIntoDashboard("CLOUD", btn)
        End Function

        ''' <summary>
        ''' Follows the same delete-then-create pattern as GetOrCreateProcessSyncVisoresSAT, but
        ''' removes the match through DeleteProcessOnDashboard. The new button is of type Ejecutable
        ''' and points at the literal "AuditaNet.exe" rather than at AuditaNetWinForm.
        ''' </summary>
        Public Function GetOrCreateProcessSyncVisoresSATExe(ByVal dashboardId As Integer, ByVal position As Integer, Optional params As String = "ANRT") As Integer
            Dim oldBtn As New CLS_ButtonInfo() With {.IdConfiguracion = dashboardId, .Code = "SYNCVISORESRSC1", .Prompt = "Sincronizar Portal SAT"}
            ' The removal matches the singular prompt, while the button created below has the
            ' plural one.
            Me.DeleteProcessOnDashboard(oldBtn)

            Dim btn As New CLS_ButtonInfo() With {
                    .IdConfiguracion = dashboardId,
                    .Code = "SYNCVISORESRSC1",
                    .Prompt = "Sincronizar Portales SAT",
                    .Description = "Sincroniza y obten los últimos cambios de los visores del SAT",
                    .ProcessType = CLS_ButtonInfo.eType.Ejecutable,
                    .ExeFullPath = "AuditaNet.exe",
                    .ExeParameters = params,
                    .Order = CShort(position)
                }

            Return New CLS_Dashboards_DAL().GetOrCreateProcessIntoDashboard("CLOUD", btn)
        End Function

        ''' <summary>
        ''' Code uses ToUpper, which follows the current culture, while Prompt uses
        ''' ToUpperInvariant. With "Guardata" they give the Code OPENMONTHIEGUARDATARSC and the
        ''' Prompt "Ver Comprobantes GUARDATA". The satellite name keeps its original case inside
        ''' ExeParameters.
        ''' </summary>
        Public Function GetOrCreateProcessOpenDashDetMonthIngresoEgreso(ByVal dashboardId As Integer, ByVal position As Integer, sateliteCodeName As String) As Integer
            ' The detail dashboard id is looked up now and written into ExeParameters as a number.
            ' The detail dashboard must therefore exist before this button is built, and the
            ' button keeps the old id if that dashboard is later recreated with a new one.
            ' Example: id 57 and "AuditaNet" give "AN_OPEN_ELEMENT 57 Dashboard &FACTURA_DIRECCION
            ' | &CFDI_TIPO | &REGIMEN | &EJERCICIO | &PERIODO | AuditaNet |".
            Dim viewId As Integer = New CLS_DashboardBAL().GetId(DashboardVisoresSATDetMensualIngresoEgreso)
            Dim btn As New CLS_ButtonInfo() With {
                    .IdConfiguracion = dashboardId,
                    .Code = $"OPENMONTHIE{sateliteCodeName.ToUpper}RSC",
                    .Prompt = $"Ver Comprobantes {sateliteCodeName.ToUpperInvariant}",
                    .Description = "Visualiza los comprobantes que componen el módulo",
                    .ProcessType = CLS_ButtonInfo.eType.DatosOrigenEXE,
                    .ExeFullPath = Me.AuditaNetWinForm,
                    .ExeParameters = $"AN_OPEN_ELEMENT {viewId} Dashboard &FACTURA_DIRECCION | &CFDI_TIPO | &REGIMEN | &EJERCICIO | &PERIODO | {sateliteCodeName} |",
                    .Order = CShort(position)
                }

            Return New CLS_Dashboards_DAL().GetOrCreateProcessIntoDashboard("CFDI", btn)
        End Function

        ''' <summary>
        ''' Payment counterpart of the income/expense detail button. It looks up
        ''' DashboardVisoresSATDetMensualPago and puts the literal Pago in the CFDI type slot.
        ''' "AuditaNet" gives the Code OPENMONTHPAUDITANETRSC. The detail dashboard id is fixed when
        ''' the button is built.
        ''' </summary>
        Public Function GetOrCreateProcessOpenDashDetMonthPago(ByVal dashboardId As Integer, ByVal position As Integer, sateliteCodeName As String) As Integer
            Dim viewId As Integer = New CLS_DashboardBAL().GetId(DashboardVisoresSATDetMensualPago)
            Dim btn As New CLS_ButtonInfo() With {
                    .IdConfiguracion = dashboardId,
                    .Code = $"OPENMONTHP{sateliteCodeName.ToUpper}RSC",
                    .Prompt = $"Ver Pagos {sateliteCodeName.ToUpperInvariant}",
                    .Description = "Visualiza los pagos que componen el módulo",
                    .ProcessType = CLS_ButtonInfo.eType.DatosOrigenEXE,
                    .ExeFullPath = Me.AuditaNetWinForm,
                    .ExeParameters = $"AN_OPEN_ELEMENT {viewId} Dashboard &FACTURA_DIRECCION | Pago | &REGIMEN | &EJERCICIO | &PERIODO | {sateliteCodeName} |",
                    .Order = CShort(position)
                }

            Return New CLS_Dashboards_DAL().GetOrCreateProcessIntoDashboard("CFDI", btn)
        End Function

        ''' <summary>
        ''' Builds an XML viewer button with icon key XML. The stored parameters are "VERXML
        ''' &amp;UUID", and the Order comes from position cast to Short.
        ''' </summary>
        Public Function GetOrCreateProcessOpenXML(ByVal dashboardId As Integer, ByVal position As Integer) As Integer
            Dim btn As New CLS_ButtonInfo() With {
                    .IdConfiguracion = dashboardId,
                    .Code = "OPENXML",
                    .Prompt = "Ver XML",
                    .Description = "Selecciona una fila de la tabla con la columna UUID para abrir el visor de XML",
                    .ProcessType = CLS_ButtonInfo.eType.DatosOrigenEXE,
                    .ExeFullPath = Me.AuditaNetWinForm,
                    .ExeParameters = "VERXML &UUID",
                    .Order = CShort(position)
                }

            Return New CLS_Dashboards_DAL().GetOrCreateProcessIntoDashboard("XML", btn)
        End Function

        ''' <summary>
        ''' Mirrors GetOrCreateProcessOpenXML, with VERPDF, icon key PDF and its own Code OPENPDF,
        ''' so both buttons can sit on one dashboard.
        ''' </summary>
        Public Function GetOrCreateProcessOpenPDF(ByVal dashboardId As Integer, ByVal position As Integer) As Integer
            Dim btn As New CLS_ButtonInfo() With {
                    .IdConfiguracion = dashboardId,
                    .Code = "OPENPDF",
                    .Prompt = "Ver PDF",
                    .Description = "Selecciona una fila de la tabla con la columna UUID para abrir el visor de PDF",
                    .ProcessType = CLS_ButtonInfo.eType.DatosOrigenEXE,
                    .ExeFullPath = Me.AuditaNetWinForm,
                    .ExeParameters = "VERPDF &UUID",
                    .Order = CShort(position)
                }

            Return New CLS_Dashboards_DAL().GetOrCreateProcessIntoDashboard("PDF", btn)
        End Function

#End Region

#Region "Deprecados"

        ''' <summary>
        ''' Creates the SYNCSATDASH button with the default params "ANRM".
        ''' CreateGroupProcessesDashboardsVisorSAT looks for this same Code and prompt when it
        ''' removes the button from the older dashboards.
        ''' </summary>
        Public Function GetOrCreateProcessSyncPortalSATVisorRegimenGeneral(ByVal dashboardId As Integer, ByVal position As Integer, Optional params As String = "ANRM") As Integer
            Dim btn As New CLS_ButtonInfo() With {
                    .IdConfiguracion = dashboardId,
                    .Code = "SYNCSATDASH",
                    .Prompt = "Sincronizar Portal SAT",
                    .Description = "Sincronizar el Portal Ingreso SAT",
                    .ProcessType = CLS_ButtonInfo.eType.Ejecutable,
                    .ExeFullPath = "AuditaNet.exe",
                    .ExeParameters = params,
                    .Order = CShort(position)
                }

            Return New CLS_Dashboards_DAL().GetOrCreateProcessIntoDashboard("CLOUD", btn)
        End Function

        ''' <summary>
        ''' Opens DashboardVisorDetMensual through the Minetra option type, with its id as text
        ''' fixed at build time. The FILTER_RESP values fix tipo to INGRESO and origen to CLIENTES,
        ''' and take año and mes from &amp;ANIO and &amp;MESFACTSORT. The RG suffix keeps its Code
        ''' apart from the RSC and RGTOT buttons.
        ''' </summary>
        Public Function GetOrCreateProcessOpenDashDetMonthVisorRegimenGeneral(ByVal dashboardId As Integer, ByVal position As Integer, sateliteCodeName As String) As Integer
            Dim viewId As Integer = New CLS_DashboardBAL().GetId(DashboardVisorDetMensual)
            ' With "AuditaNet" this gives the Code OPENMONTHIEAUDITANETRG and ends
            ' MinetraParameters with FILTER_RESP05=AuditaNet, keeping the name's original case.
            ' CShort throws OverflowException for a position above 32767.
            Dim btn As New CLS_ButtonInfo() With {
                    .IdConfiguracion = dashboardId,
                    .Code = $"OPENMONTHIE{sateliteCodeName.ToUpper}RG",
                    .Prompt = $"Ver Comprobantes {sateliteCodeName.ToUpperInvariant}",
                    .Description = "Visualiza los comprobantes que componen el módulo",
                    .ProcessType = CLS_ButtonInfo.eType.Minetra,
                    .MinetraOptionType = CLS_OptionTypeInfo.eMinetraElement.DashboardsRegimen,
                    .OptionTypeId = viewId.ToString,
                    .MinetraParameters = $"FILTER_RESP01=INGRESO;FILTER_RESP02=CLIENTES;FILTER_RESP03=&ANIO;FILTER_RESP04=&MESFACTSORT;FILTER_RESP05={sateliteCodeName}",
                    .Order = CShort(position)
                }

            Return New CLS_Dashboards_DAL().GetOrCreateProcessIntoDashboard("CFDI", btn)
        End Function

        ''' <summary>
        ''' Targets the same DashboardVisorDetMensual id as the RG button, but all four filters come
        ''' from row tokens. The Code ends in RGTOT, so "Guardata" gives OPENMONTHIEGUARDATARGTOT
        ''' and does not collide with the RG button. The id is written as text when the button is
        ''' built.
        ''' </summary>
        Public Function GetOrCreateProcessOpenDashDetMonthVisorRegimenGeneralTotalizado(ByVal dashboardId As Integer, ByVal position As Integer, sateliteCodeName As String) As Integer
            Dim viewId As Integer = New CLS_DashboardBAL().GetId(DashboardVisorDetMensual)
            Dim btn As New CLS_ButtonInfo() With {
                    .IdConfiguracion = dashboardId,
                    .Code = $"OPENMONTHIE{sateliteCodeName.ToUpper}RGTOT",
                    .Prompt = $"Ver Comprobantes {sateliteCodeName.ToUpperInvariant}",
                    .Description = "Visualiza los comprobantes que componen el módulo",
                    .ProcessType = CLS_ButtonInfo.eType.Minetra,
                    .MinetraOptionType = CLS_OptionTypeInfo.eMinetraElement.DashboardsRegimen,
                    .OptionTypeId = viewId.ToString,
                    .MinetraParameters = $"FILTER_RESP01=&CFDI_TIPO;FILTER_RESP02=&FACTURA_DIRECCION;FILTER_RESP03=&EJERCICIO;FILTER_RESP04=&PERIODO;FILTER_RESP05={sateliteCodeName}",
                    .Order = CShort(position)
                }

            Return New CLS_Dashboards_DAL().GetOrCreateProcessIntoDashboard("CFDI", btn)
        End Function

#End Region

#End Region

        ''' <summary>
        ''' Builds the portal browser button with icon key INTERNET and Code OPENVISORWEBRSC. The
        ''' params text is stored as it is, so callers that pass their own value replace the whole
        ''' default.
        ''' </summary>
        Public Function GetOrCreateProcessOpenVisorBrowser(ByVal dashboardId As Integer, ByVal position As Integer, Optional params As String = "ANDF RegSimplificadoConfianzaER | &EJERCICIO | &FACTURA_DIRECCION | &CFDI_TIPO | &REGIMEN |") As Integer
            Dim btn As New CLS_ButtonInfo() With {
                    .IdConfiguracion = dashboardId, .Code = "OPENVISORWEBRSC",
                    .Prompt = "Abrir Portal de Visores",
                    .Description = "Navega dentro del portal de visores del SAT",
                    .ProcessType = CLS_ButtonInfo.eType.DatosOrigenEXE,
                    .ExeFullPath = Me.AuditaNetWinForm,
                    .ExeParameters = params,
                    .Order = CShort(position)
                }

            Return New CLS_Dashboards_DAL().GetOrCreateProcessIntoDashboard("INTERNET", btn)
        End Function

        ''' <summary>
        ''' General-regime twin of GetOrCreateProcessOpenVisorBrowser, with Code OPENVISORWEBRG.
        ''' Both buttons have the same Prompt but different Codes.
        ''' </summary>
        Public Function GetOrCreateProcessOpenVisorGeneralBrowser(ByVal dashboardId As Integer, ByVal position As Integer, Optional params As String = "ANDF RegGeneral | &EJERCICIO |") As Integer
            Dim btn As New CLS_ButtonInfo() With {
                    .IdConfiguracion = dashboardId,
                    .Code = "OPENVISORWEBRG",
                    .Prompt = "Abrir Portal de Visores",
                    .Description = "Navega dentro del portal de visores del SAT",
                    .ProcessType = CLS_ButtonInfo.eType.DatosOrigenEXE,
                    .ExeFullPath = Me.AuditaNetWinForm,
                    .ExeParameters = params,
                    .Order = CShort(position)
                }

            Return New CLS_Dashboards_DAL().GetOrCreateProcessIntoDashboard("INTERNET", btn)
        End Function

        ''' <summary>
        ''' Builds the regimen catalogue button with icon key GENERATE and default params "ANDH".
        ''' Both calls in CreateGroupProcessesDashboardsVisoresSAT pass "ANDH" explicitly.
        ''' </summary>
        Public Function GetOrCreateProcessGenerateRegimenesRFC(ByVal dashboardId As Integer, ByVal position As Integer, Optional params As String = "ANDH") As Integer
            Dim btn As New CLS_ButtonInfo() With {
                    .IdConfiguracion = dashboardId,
                    .Code = "REGRFCRSC",
                    .Prompt = "Generar Catálogo de Regimenes",
                    .Description = "Genera catálogo de RFC's y sus Regimenes Fiscales usando el histórico de datos descargados",
                    .ProcessType = CLS_ButtonInfo.eType.DatosOrigenEXE,
                    .ExeFullPath = Me.AuditaNetWinForm,
                    .ExeParameters = params,
                    .Order = CShort(position)
                }

            Return New CLS_Dashboards_DAL().GetOrCreateProcessIntoDashboard("GENERATE", btn)
        End Function

        ''' <summary>
        ''' Searches with whatever fields are set on process, and deletes only the first match. When
        ''' FindBy returns several matches, the rest stay in place.
        ''' </summary>
        Public Function DeleteProcessOnDashboard(process As CLS_ButtonInfo) As Integer
            Dim proxId As List(Of CLS_ButtonInfo) = New CLS_Button().FindBy(process)

            If proxId IsNot Nothing AndAlso proxId.Count > 0 Then
                ' Returns the result of Delete converted with CInt. The 0 in the Else branch means
                ' FindBy returned Nothing or an empty list.
                Return CInt(New CLS_Button().Delete(proxId.First.Id))
            Else
                Return 0
            End If
        End Function

    End Class
End Namespace
