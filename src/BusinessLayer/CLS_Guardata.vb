' Registers one program module with the book framework and brings its database, menu and ribbon up
' to date whenever the framework runs its structure step. ExecuteAssemblyBookStructure drives a
' single ordered pass: base structures, default data, reports, subsets, integrators, stored
' procedures and functions, table alterations, indexes, menu, ribbon, background image,
' permissions, default rows and field checks. The pass uses one set of started connections
' published on the shared SqlHelper.CHKConnections; it is committed at the end, and any exception
' rolls it back. GetDefaultBookStruct separately returns the list of book structures, each tagged
' with m_AssemblyName. The menu and ribbon helpers look up existing rows by caption or description
' before inserting, so reruns reuse rows instead of adding them, and the ribbon must be built
' after the menu because its buttons are found by menu caption.
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports DevExpress.XtraSplashScreen
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer.Complementos
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer.DIOT
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer.Importacion
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.Clases
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL

Namespace BusinessLayer
''' <summary>
''' Framework entry point for this module; the base class calls the Overrides members, and the
''' private Verify, Fill and Create steps are reached only through ExecuteAssemblyBookStructure.
''' </summary>
Public Class CLS_Guardata
    Inherits CoreFoundation.eBook.BusinessLayer.CLS_AssemblyStructure

#Region "Atributos"
    ''' <summary>
    ''' Used as ProgramCode for every menu item, ribbon element and book structure created here, and
    ''' as the root menu caption and ribbon page name, so changing it makes the lookups miss
    ''' existing rows and create a second tree.
    ''' </summary>
    Public Const m_AssemblyName As String = "Guardata"
    ''' <summary>
    ''' Returned unchanged by GetAssemblyDescription.
    ''' </summary>
    Private Const m_AssemblyDescription As String = ""
    ''' <summary>
    ''' Executable path stored on most menu options; RepairMenu matches the same file name as a
    ''' literal in its SQL, so the two must change together.
    ''' </summary>
    Private Const m_DefaultGuardataExe As String = "Guardata.exe"
    Private Const mDefaultFacturakExe As String = "eFacturas.exe"
#End Region

#Region "Métodos"

    ''' <summary>
    ''' Returns 1 when the pass finishes, and also when no connection was started and the pass is
    ''' skipped; every exception is rethrown after rollback, so 0 is never returned.
    ''' </summary>
    Public Overrides Function ExecuteAssemblyBookStructure() As Integer
        ' All structure work below runs on the connections and transactions this object starts,
        ' and only CloseWithCommit at the end makes it permanent.
        Dim chkConn As New CLS_CHKConnections
        Dim mReturn As Integer = 0
        Try
            chkConn.StartConnectionsAndTransactions()
            ' Reads every public property of chkConn by reflection; if all are Nothing, no
            ' connection was started and the whole pass is skipped without error.
            If Not chkConn.GetType.GetProperties.All(Function(p) p.GetValue(chkConn) Is Nothing) Then
                Dim bll As New CLS_gMaestraBAL
                ' The value is read before any structure change and handed back to
                ' UpdateVersionAud_Suc only after all steps succeed, so a failure in between
                ' leaves it unwritten.
                Dim mversionAudSucStr As String = bll.getVersionAud_Sucursal()
                ' Publishes chkConn on the shared SqlHelper before the base call; the catch block
                ' also tests this property to decide whether to roll back.
                SqlHelper.CHKConnections = chkConn
                ' The base structure run must precede the module steps, which alter and fill the
                ' tables it verifies.
                MyBase.ExecuteAssemblyBookStructure()
                ' Opens the wait form over a new, unshown Form; the last False lets the call go on
                ' without an exception when a wait form is already open.
                SplashScreenManager.ShowForm(New Form,
                                             GetType(WaitForm1),
                                             True, True, False)

                ' The wait form may still be hidden after ShowForm, so it is shown explicitly
                ' before its caption is set.
                If SplashScreenManager.Default IsNot Nothing Then
                    If Not SplashScreenManager.Default.IsSplashFormVisible Then
                        SplashScreenManager.Default.ShowWaitForm()
                    End If
                    SplashScreenManager.Default.SetWaitFormDescription("Guardata: Verificando estructuras...")
                End If

                'FIX ADB Indexacion Columna QR #3328
                CLS_QRCodeBAL.AlterTableFieldQRCode()

                ' Default catalog rows are filled first, before the reports, subsets and
                ' integrators that follow are created.
                FillDefaultDataSource()
                ' Creates the print formats and generic reports; it has no own Try, so its
                ' exceptions reach the catch below unwrapped.
                VerifyDefaultReports()
                ' Subsets are created with id 0 and then given their visual buttons.
                VerifySubsetConfigurations()
                ' Creates the default integrators for clients, suppliers and employees;
                ' VerifyGuardataMenu later reads one of them by name to build a menu parameter.
                VerifyDefaultIntegrador()
                ' Procedures and functions are verified before the indexes and data fixes that run
                ' later in this sequence.
                VerifyDefaultStoredProcedures()
                VerifyDefaultFunctions()

                'FIX UES [#0625]: Desterminalizar User
                Dim bllMaestra As New CLS_gMaestraBAL : bllMaestra.AltergMaestra()

                ' The Bitacora book is altered before the comprobante and product-supplier
                ' alterations below.
                Dim bllBitacora As New CLS_BitacoraBAL : bllBitacora.AltergBitacora()

                ' The caption changes only while the wait form is visible; any later step may run
                ' with no wait form at all.
                If SplashScreenManager.Default IsNot Nothing AndAlso
                    SplashScreenManager.Default.IsSplashFormVisible Then
                    SplashScreenManager.Default.SetWaitFormDescription("Alterando gComprobanteENC...")
                End If

                'Update de ProductSupplier para quitar duplicdad de la Key (ProductoRef+ProveedorRef+TrabajadorRef)
                Dim bllComprobantes As New CLS_gComprobanteBAL : bllComprobantes.AltergComprobante()

                'UPDDATE DROP KEY CLAVE574
                Dim bllProdSup As New CLS_ProductSupplier : bllProdSup.AltergProductSupplier()
                ' CreaIndicesATablas opens the wait form again and closes any visible one in its
                ' Finally, so the steps after it usually run with no wait form and the Finally
                ' below finds nothing to close.
                CreaIndicesATablas()
                ' Backfills month and year on group-name rows; it runs after the alterations above
                ' and before the menu is built.
                scriptGruposAnioMes()
                ' The menu must be built before the ribbon: VerifyGuardataRibbon looks up each
                ' button by the captions created here and throws if one is missing.
                VerifyGuardataMenu()
                VerifyGuardataRibbon()
                ' Writes the background image file only if it is absent, then registers its path
                ' with the client configuration.
                InstallBackgroundImage()
                Dim bllPermission As New CLS_PermissionBAL
                bllPermission.VerifyGuardataPermissions()
                ' Default document types, web-service settings and import fields are inserted
                ' after permissions and before the version is written back.
                InsertDefaultRegisters()
                ' Writes back the version string read at the start, only after every earlier step
                ' has succeeded.
                bll.UpdateVersionAud_Suc(mversionAudSucStr)

                ' Field checks and the field alterations after it are the last steps before
                ' commit, so their failures also roll back everything above.
                VerifyFields()
                'FIX [#1098] Ampliar tamaño de los campos de Dirección
                AlterFieldsBooks()

                ' The only commit point; an exception in any earlier step skips it and goes to the
                ' rollback in the catch.
                chkConn.CloseWithCommit()
            End If
            ' Reached both after a commit and when the pass was skipped because no connection had
            ' started.
            mReturn = 1

        Catch ex As Exception
            ' Rollback runs when the shared SqlHelper.CHKConnections property is set or when
            ' chkConn holds any started connection, so a failure before the assignment also
            ' closes the connections opened above.
            If SqlHelper.CHKConnections IsNot Nothing OrElse
               Not chkConn.GetType.GetProperties.All(Function(p) p.GetValue(chkConn) Is Nothing) Then chkConn.CloseWithRollBack()
            ' Callers get a plain Exception that carries only the original message, not its type
            ' or stack trace.
            Throw New Exception(ex.Message)
        Finally
            ' Closes the wait form only if it is still visible, for example when a step failed
            ' before CreaIndicesATablas ran.
            If SplashScreenManager.Default IsNot Nothing AndAlso
               SplashScreenManager.Default.IsSplashFormVisible Then
                SplashScreenManager.Default.CloseWaitForm()
            End If
        End Try
        ' Always 1 here, since every failure path throws instead of reaching this line.
        Return mReturn
    End Function


    ''' <summary>
    ''' Builds the module's book structure list in a fixed order, one or more entries per business
    ''' class, all tagged with m_AssemblyName; there is no try block, so a failing constructor or
    ''' call aborts the whole list, and no duplicate check is made.
    ''' </summary>
    Public Overrides Function GetDefaultBookStruct() As List(Of CoreFoundation.eBook.BusinessLayer.CLS_BookStructure)
        Dim ConfigBooks As New List(Of CoreFoundation.eBook.BusinessLayer.CLS_BookStructure)

        'No esta en el RD
        Dim compBll As New CLS_gComprobanteBAL
        ' Each GetBookStructure call receives the module name, and its result is added as
        ' returned.
        ConfigBooks.Add(compBll.GetBookStructure(m_AssemblyName))

        Dim compOperBll As New CLS_ComprobanteBAL
        ' The operation structure comes from a separate comprobante class with its own method
        ' name.
        ConfigBooks.Add(compOperBll.GetBookStructureOperacion(m_AssemblyName))

        Dim maestraBll As New CLS_gMaestraBAL
        ' This CLS_gMaestraBAL instance serves only the operations structure; a second instance is
        ' created below for the other two.
        ConfigBooks.Add(maestraBll.GetBookStructureOperaciones(m_AssemblyName))

        Dim bitacoraBll As New CLS_BitacoraBAL
        ConfigBooks.Add(bitacoraBll.GetBookStructure(m_AssemblyName))

        Dim gMaestraBll As New CLS_gMaestraBAL
        ConfigBooks.Add(gMaestraBll.GetBookStructure(m_AssemblyName))
        ' Two structures come from the same instance: the main one and the Aud_Suc variant whose
        ' version ExecuteAssemblyBookStructure reads and writes back.
        ConfigBooks.Add(gMaestraBll.GetBookStructureAud_suc(m_AssemblyName))

        Dim gMaestraoObservacionesBll As New CLS_gMaestraObservaciones_BAL
        ConfigBooks.Add(gMaestraoObservacionesBll.GetBookStructure(m_AssemblyName))

        Dim gImportFailbll As New CLS_gImportFail_BAL
        ConfigBooks.Add(gImportFailbll.GetBookStructure(m_AssemblyName))


        Dim compania As New CLS_CompaniaBAL
        ' Company info is added through its own named method rather than GetBookStructure.
        ConfigBooks.Add(compania.GetCompanyInfoBookStructure(m_AssemblyName))
        '--------------------------------------------------------------

        Dim agrupacionesBll As New CLS_AgrupacionesBAL
        ConfigBooks.Add(agrupacionesBll.GetBookStructure(m_AssemblyName))

        Dim tpBll As New CLS_gTipoComprobante
        ConfigBooks.Add(tpBll.GetBookStructure(m_AssemblyName))

        Dim origen As New CLS_gOrigen
        ConfigBooks.Add(origen.GetBookStructure(m_AssemblyName))

        Dim confBll As New CLS_GeneralConfigBAL
        ConfigBooks.Add(confBll.GetBookStructure(m_AssemblyName))

        Dim fileAttachedBll As New CLS_FilesAttachedBAL
        ConfigBooks.Add(fileAttachedBll.GetBookStructure(m_AssemblyName))


        Dim reciboBll As New CLS_ReciboBAL
        ConfigBooks.Add(reciboBll.GetBookStructure(m_AssemblyName))

        Dim clienteBll As New Client
        ' The client list is built by the Client class, which VerifyDefaultIntegrador also uses.
        ConfigBooks.Add(clienteBll.GetClientsBookStructure(m_AssemblyName))

        Dim productBll As New CLS_ProductBAL
        ConfigBooks.Add(productBll.GetBookStructure(m_AssemblyName))

        Dim proveedorBll As New CLS_SupplierBAL
        ConfigBooks.Add(proveedorBll.GetBookStructure(m_AssemblyName))

        Dim productSuppBll As New CLS_ProductSupplier
        ConfigBooks.Add(productSuppBll.GetBookStructure(m_AssemblyName))

        Dim empBll As New CLS_EmployeeBAL
        ConfigBooks.Add(empBll.GetEmployeeBookStructure(m_AssemblyName))

        Dim euemp As New CLS_EndUserEmployeeBAL
        ConfigBooks.Add(euemp.GetEndUserEmployeeBookStructure(m_AssemblyName))

        Dim ptrabajadorBll As New CLS_ProductTrabajadorBAL
        ConfigBooks.Add(ptrabajadorBll.GetBookStructure(m_AssemblyName))

        Dim gruposCborBll As New CLS_GruposComprobantesBAL
        ConfigBooks.Add(gruposCborBll.GetBookStructure(m_AssemblyName))

        Dim gruposNombresBll As New CLS_GruposNombresBAL
        ConfigBooks.Add(gruposNombresBll.GetBookStructure(m_AssemblyName))

        Dim userSerieBll As New CLS_UserSerieBAL
        ConfigBooks.Add(userSerieBll.GetBookStructure(m_AssemblyName))

        Dim serieBll As New CLS_SerieBAL
        ' Series use a named method, GetSeriesBookStructure, unlike the user-series entry above
        ' it.
        ConfigBooks.Add(serieBll.GetSeriesBookStructure(m_AssemblyName))

        Dim userSucBll As New CLS_UserSucursalBAL
        ConfigBooks.Add(userSucBll.GetBookStructure(m_AssemblyName))

        Dim trasladosBLL As New CLS_gTrasladosBAL
        ConfigBooks.Add(trasladosBLL.GetBookStructure(m_AssemblyName))

        Dim retBLL As New CLS_gRetencionesBAL
        ConfigBooks.Add(retBLL.GetBookStructure(m_AssemblyName))


        Dim pagosBLL As New CLS_ComplementosPagosBAL
        ' The payment complement contributes seven structures, added in the numeric order of their
        ' methods.
        ConfigBooks.Add(pagosBLL.GetBookStructure(m_AssemblyName))
        ConfigBooks.Add(pagosBLL.GetBookStructure2(m_AssemblyName))
        ConfigBooks.Add(pagosBLL.GetBookStructure3(m_AssemblyName))
        ConfigBooks.Add(pagosBLL.GetBookStructure4(m_AssemblyName))
        ConfigBooks.Add(pagosBLL.GetBookStructure5(m_AssemblyName))
        ConfigBooks.Add(pagosBLL.GetBookStructure6(m_AssemblyName))
        ConfigBooks.Add(pagosBLL.GetBookStructure7(m_AssemblyName))

        Dim recepcionPagosBLL As New CLS_RecepcionPagosBAL
        ' Payment reception adds five structures in numeric order, in the same pattern as the
        ' payment complement.
        ConfigBooks.Add(recepcionPagosBLL.GetBookStructure(m_AssemblyName))
        ConfigBooks.Add(recepcionPagosBLL.GetBookStructure2(m_AssemblyName))
        ConfigBooks.Add(recepcionPagosBLL.GetBookStructure3(m_AssemblyName))
        ConfigBooks.Add(recepcionPagosBLL.GetBookStructure4(m_AssemblyName))
        ConfigBooks.Add(recepcionPagosBLL.GetBookStructure5(m_AssemblyName))

        Dim comConBLL As New CLS_ComConBAL
        ConfigBooks.Add(comConBLL.GetBookStructure(m_AssemblyName))

        Dim QRCodeBAL As New CLS_QRCodeBAL
        ConfigBooks.Add(QRCodeBAL.GetBookStructure(m_AssemblyName))

        Dim tipoDocumentoBll As New CLS_gTipoDocumentoBAL
        ConfigBooks.Add(tipoDocumentoBll.GetBookStructure(m_AssemblyName))

        Dim configWSBll As New CLS_gConfiguracionWS_BAL
        ConfigBooks.Add(configWSBll.GetBookStructure(m_AssemblyName))

        Dim comExtBll As New CLS_gComercioExteriorBAL
        ' Foreign trade adds three structures from one instance.
        ConfigBooks.Add(comExtBll.GetBookStructure(m_AssemblyName))
        ConfigBooks.Add(comExtBll.GetBookStructure2(m_AssemblyName))
        ConfigBooks.Add(comExtBll.GetBookStructure3(m_AssemblyName))

        Dim ConfigImportVirtualBLL As New CLS_gConf_ImportVirtualBAL
        ConfigBooks.Add(ConfigImportVirtualBLL.GetBookStructure(m_AssemblyName))

        Dim Conf_Import_SPBLL As New CLS_Conf_Import_SPBAL
        ConfigBooks.Add(Conf_Import_SPBLL.GetBookStructure(m_AssemblyName))

        Dim gConfigMultiempresa_BAL As New CLS_gConfigMultiempresa_BAL
        ConfigBooks.Add(gConfigMultiempresa_BAL.GetBookStructure(m_AssemblyName))

        Dim BitacoraImportacion_BAL As New CLS_BitacoraImportacion_BAL
        ConfigBooks.Add(BitacoraImportacion_BAL.GetBookStructure(m_AssemblyName))

        ' Fully qualified because the class is in the Multiempresa namespace, which is not
        ' imported.
        Dim BitacoraMultiempresa_BAL As New LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer.Multiempresa.CLS_BitacoraMultiempresa_BAL
        ConfigBooks.Add(BitacoraMultiempresa_BAL.GetBookStructure(m_AssemblyName))

        ' Fully qualified with its namespace even though the Complementos namespace is imported.
        Dim ValesDeDespensa_BAL As New LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer.Complementos.CLS_ValesDeDespensa_BAL
        ConfigBooks.Add(ValesDeDespensa_BAL.GetBookStructure(m_AssemblyName))

        Dim addendaNumOrden_BAL As New CLS_AddendaNumOrden_BAL
        ConfigBooks.Add(addendaNumOrden_BAL.GetBookStructure(m_AssemblyName))

        Dim addendaBLL As New CLS_AddendaBAL
        ConfigBooks.Add(addendaBLL.GetBookStructure(m_AssemblyName))
        '-------------------------------------------------------------

        Dim DatosGenerales_BAL As New CLS_DatosGenerales_BAL
        ConfigBooks.Add(DatosGenerales_BAL.GetBookStructure(m_AssemblyName))

        Dim TransporteMercancias_BAL As New CLS_TransporteMercancias_BAL
        ConfigBooks.Add(TransporteMercancias_BAL.GetBookStructure(m_AssemblyName))

        Dim Guias_BAL As New CLS_Guias_BAL
        ConfigBooks.Add(Guias_BAL.GetBookStructure(m_AssemblyName))

        Dim Contenedores_BAL As New CLS_Contenedores_BAL
        ConfigBooks.Add(Contenedores_BAL.GetBookStructure(m_AssemblyName))

        Dim Facturas_BAL As New CLS_Facturas_BAL
        ConfigBooks.Add(Facturas_BAL.GetBookStructure(m_AssemblyName))

        Dim FechaPedimento_BAL As New CLS_FechaPedimento_BAL
        ConfigBooks.Add(FechaPedimento_BAL.GetBookStructure(m_AssemblyName))

        Dim CasosPedimento_BAL As New CLS_CasosPedimento_BAL
        ConfigBooks.Add(CasosPedimento_BAL.GetBookStructure(m_AssemblyName))

        Dim CuentasAduanerasGarantia_BAL As New CLS_CuentasAduanerasGarantia_BAL
        ConfigBooks.Add(CuentasAduanerasGarantia_BAL.GetBookStructure(m_AssemblyName))

        Dim TasasPedimento_BAL As New CLS_TasasPedimento_BAL
        ConfigBooks.Add(TasasPedimento_BAL.GetBookStructure(m_AssemblyName))

        Dim ContribucionesPedimento_BAL As New CLS_ContribucionesPedimento_BAL
        ConfigBooks.Add(ContribucionesPedimento_BAL.GetBookStructure(m_AssemblyName))

        Dim ObservacionesPedimento_BAL As New CLS_ObservacionesPedimento_BAL
        ConfigBooks.Add(ObservacionesPedimento_BAL.GetBookStructure(m_AssemblyName))

        Dim DescargoMercancias_BAL As New CLS_DescargoMercancias_BAL
        ConfigBooks.Add(DescargoMercancias_BAL.GetBookStructure(m_AssemblyName))

        Dim DestinatariosMercancia_BAL As New CLS_DestinatariosMercancia_BAL
        ConfigBooks.Add(DestinatariosMercancia_BAL.GetBookStructure(m_AssemblyName))

        Dim Partidas_BAL As New CLS_Partidas_BAL
        ConfigBooks.Add(Partidas_BAL.GetBookStructure(m_AssemblyName))

        Dim Mercancias_BAL As New CLS_Mercancias_BAL
        ConfigBooks.Add(Mercancias_BAL.GetBookStructure(m_AssemblyName))

        Dim Permisos_BAL As New CLS_Permisos_BAL
        ConfigBooks.Add(Permisos_BAL.GetBookStructure(m_AssemblyName))

        Dim IdentificadoresNivelPartida_BAL As New CLS_IdentificadoresNivelPartida_BAL
        ConfigBooks.Add(IdentificadoresNivelPartida_BAL.GetBookStructure(m_AssemblyName))

        Dim CuentasAduanerasGarantiaPedimento_BAL As New CLS_CuentasAduanerasGarantiaPedimento_BAL
        ConfigBooks.Add(CuentasAduanerasGarantiaPedimento_BAL.GetBookStructure(m_AssemblyName))

        Dim TasasNivelPartida_BAL As New CLS_TasasNivelPartida_BAL
        ConfigBooks.Add(TasasNivelPartida_BAL.GetBookStructure(m_AssemblyName))

        Dim ContribucionesNivelPartida_BAL As New CLS_ContribucionesNivelPartida_BAL
        ConfigBooks.Add(ContribucionesNivelPartida_BAL.GetBookStructure(m_AssemblyName))

        Dim ObservacionesNivelPartida_BAL As New CLS_ObservacionesNivelPartida_BAL
        ConfigBooks.Add(ObservacionesNivelPartida_BAL.GetBookStructure(m_AssemblyName))

        Dim Rectificaciones_BAL As New CLS_Rectificaciones_BAL
        ConfigBooks.Add(Rectificaciones_BAL.GetBookStructure(m_AssemblyName))

        Dim DiferenciasContribucionesPedimento_BAL As New CLS_DiferenciasContribucionesPedimento_BAL
        ConfigBooks.Add(DiferenciasContribucionesPedimento_BAL.GetBookStructure(m_AssemblyName))

        Dim IncidenciasReconocimientoAduanero_BAL As New CLS_IncidenciasReconocimientoAduanero_BAL
        ConfigBooks.Add(IncidenciasReconocimientoAduanero_BAL.GetBookStructure(m_AssemblyName))

        Dim SeleccionAutomatizada_BAL As New CLS_SeleccionAutomatizada_BAL
        ConfigBooks.Add(SeleccionAutomatizada_BAL.GetBookStructure(m_AssemblyName))


        Dim Resumen_BAL As New CLS_Resumen_BAL
        ConfigBooks.Add(Resumen_BAL.GetBookStructure(m_AssemblyName))

        Dim ImpuestoProducto_BAL As New CLS_ImpuestoProducto_BAL
        ConfigBooks.Add(ImpuestoProducto_BAL.GetBookStructure(m_AssemblyName))

        Dim CuentasTerceros_BAL As New CLS_CuentasTerceros_BAL
        ConfigBooks.Add(CuentasTerceros_BAL.GetBookStructure(m_AssemblyName))

        Dim edoCuentaCombustibleBLL As New CLS_EstadoDeCuentaCombustibleBAL
        ConfigBooks.Add(edoCuentaCombustibleBLL.GetBookStructure(m_AssemblyName))

        ' These five business classes take a constructor string argument; the same empty argument
        ' is used for CLS_FieldsImport_BAL in InsertDefaultRegisters.
        Dim ACuentaTercerosBLL As New CLS_ACuentaTercerosBAL("")
        ConfigBooks.Add(ACuentaTercerosBLL.GetBookStructure(m_AssemblyName))

        Dim TipoRelacionCFDI_BAL As New CLS_TipoRelacionCFDI_BAL("")
        ConfigBooks.Add(TipoRelacionCFDI_BAL.GetBookStructure(m_AssemblyName))

        Dim UUIDRelacionadoCFDI_BAL As New CLS_UUIDRelacionadoCFDI_BAL("")
        ConfigBooks.Add(UUIDRelacionadoCFDI_BAL.GetBookStructure(m_AssemblyName))

        Dim FieldsImport_BAL As New CLS_FieldsImport_BAL("")
        ConfigBooks.Add(FieldsImport_BAL.GetBookStructure(m_AssemblyName))

        Dim FailsImport_BAL As New CLS_FailsImport_BAL("")
        ConfigBooks.Add(FailsImport_BAL.GetBookStructure(m_AssemblyName))

        'Complementos Impuestos Locales
        Dim ImpLocalesBLL As New CLS_ImpuestosLocalesBAL
        ' The three local-tax structures are added as a group, with the SAT viewer structures
        ' added after them.
        ConfigBooks.Add(ImpLocalesBLL.GetBookStructure(m_AssemblyName))

        Dim TLocalesBLL As New CLS_TrasladosLocalesBAL
        ConfigBooks.Add(TLocalesBLL.GetBookStructure(m_AssemblyName))

        Dim RetencLocalesBLL As New CLS_RetencionesLocalesBAL
        ConfigBooks.Add(RetencLocalesBLL.GetBookStructure(m_AssemblyName))

        Dim visoresSATBLL As New CLS_VisoresSATBAL
        ConfigBooks.Add(visoresSATBLL.GetBookStructure(m_AssemblyName))

        Dim visoresSATDataBLL As New CLS_VisoresSATDataBAL
        ConfigBooks.Add(visoresSATDataBLL.GetBookStructure(m_AssemblyName))

        Dim visorPortalSATBLL As New CLS_VisorPortalSATBAL
        ConfigBooks.Add(visorPortalSATBLL.GetBookStructure(m_AssemblyName))

        ' The caller receives the list in exactly the order it was filled.
        Return ConfigBooks

    End Function

    Public Overrides Function GetAssemblyDescription() As String
        ' Returns the constant declared in Atributos.
        Return m_AssemblyDescription
    End Function

    Public Overrides Function GetAssemblyIcon() As Drawing.Image
        ' The variable is never assigned, so this function returns Nothing.
        Dim icon As Image
        Return icon
    End Function

    Public Overrides Function GetAssemblyName() As String
        ' Same value that tags every structure, menu item and ribbon element.
        Return m_AssemblyName
    End Function

    Public Overrides Function GetAssemblyUrl() As String
        ' No URL is provided for this module.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds the module's menu tree. Existing items are read once into menus, and each helper call
    ''' returns the id of the first item with the same caption or inserts a new one. Because menus
    ''' is not refreshed, a caption used twice in one run, such as Configuración General under two
    ''' parents, is inserted twice on the first run; later runs return the first match for both.
    ''' </summary>
    Private Sub VerifyGuardataMenu()
        Try
            Dim menuInfo As New CLS_MenuInfo
            menuInfo.ProgramCode = m_AssemblyName
            menuInfo.ParentId = 0

            Dim menuBAL As New CLS_MENU
            ' Read once with ProgramCode set to m_AssemblyName and ParentId 0; every caption
            ' lookup below searches only this list.
            Dim menus As List(Of CLS_MenuInfo) = menuBAL.FindBy(menuInfo)
            Dim ConfigBAL As New CLS_ReportBAL
            Dim bookBal As New CLS_Book
            Dim subSetBAL As New CLS_SubSet
            ' The Trabajadores option needs this integrator's Id; if the lookup returns Nothing,
            ' the Id access below throws and the catch rethrows it.
            Dim IntegradorConfig As CLS_IntegradorConfigInfo = (New CLS_IntegradorConfigBAL).GetEntityObject("eIntegradorEmployee")

            ' Root item whose caption is the module name; every other item hangs under its
            ' returned id.
            Dim guardataOption As Integer = CreateMenuItem(menuBAL, menus, 0, m_AssemblyName, "", m_AssemblyName)

            'Menú Configuración
            '-------------------------------------------------------
            Dim ConfiguracionOption As Integer = CreateMenuItem(menuBAL, menus, guardataOption, "Configuración", "", m_AssemblyName)

            ' Inicializa Sistema and Configuración Básica repeat the same first two captions, and
            ' the caption-only lookup decides which existing row each one reuses.
            Dim inicializaOption As Integer = CreateMenuItem(menuBAL, menus, ConfiguracionOption, "Inicializa Sistema", "", m_AssemblyName)

            ' Executable options store an EXE type, the executable, a parameter string passed
            ' unchanged, and the icon resource converted to PNG bytes.
            CreateMenuOption(menuBAL, menus, inicializaOption, "Configuración General", "", "EXE", String.Format("{0}", m_DefaultGuardataExe), "&USR &PASS GAI", CLS_Image.ConvertImageToByteArray(My.Resources.Configuration_Wizard, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, inicializaOption, "Datos de la Empresa", "", "EXE", String.Format("{0}", m_DefaultGuardataExe), "&USR &PASS GAC", CLS_Image.ConvertImageToByteArray(My.Resources.Company_icon2, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, inicializaOption, "Catalogo de Clasificaciones", "", "EXE", String.Format("{0}", m_DefaultGuardataExe), "&USR &PASS GAE", CLS_Image.ConvertImageToByteArray(My.Resources.content_tree_icon, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)


            Dim configBasicaOption As Integer = CreateMenuItem(menuBAL, menus, ConfiguracionOption, "Configuración Básica", "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, configBasicaOption, "Configuración General", "", "EXE", String.Format("{0}", m_DefaultGuardataExe), "&USR &PASS GAI", CLS_Image.ConvertImageToByteArray(My.Resources.Configuration_Wizard, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, configBasicaOption, "Datos de la Empresa", "", "EXE", String.Format("{0}", m_DefaultGuardataExe), "&USR &PASS GAC", CLS_Image.ConvertImageToByteArray(My.Resources.Company_icon2, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
            ' This option and the next start a different executable, passed as a literal instead
            ' of m_AssemblyName's executable constant.
            CreateMenuOption(menuBAL, menus, configBasicaOption, "Clientes", "", "EXE", "AuditaNET.exe", "&USR &PASS ANAM", CLS_Image.ConvertImageToByteArray(My.Resources.Group, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, configBasicaOption, "Proveedores", "", "EXE", "AuditaNET.exe", "&USR &PASS ANAK", CLS_Image.ConvertImageToByteArray(My.Resources.Group, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)

            ' Integrator options store the integrator name as path and its numeric Id in the
            ' parameters; for example, Id 5 gives "&USR &PASS 5".
            CreateMenuOption(menuBAL, menus, configBasicaOption, "Trabajadores", "", "INTEGRADOR", "eIntegradorEmployee", String.Format("&USR &PASS {0}", IntegradorConfig.Id.ToString), CLS_Image.ConvertImageToByteArray(My.Resources.Group, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)

            CreateMenuOption(menuBAL, menus, configBasicaOption, "Ctas contables productos", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GAN", CLS_Image.ConvertImageToByteArray(My.Resources.Order, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, configBasicaOption, "Ctas contables Prod-Proveedores", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GAO", CLS_Image.ConvertImageToByteArray(My.Resources.Order, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, configBasicaOption, "Ctas contables Per-Ded-Trabajador", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GAQ", CLS_Image.ConvertImageToByteArray(My.Resources.Order, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)

            ' Configuración Avanzada holds a single option, Formatos de Impresión.
            Dim configAvanzadaOption As Integer = CreateMenuItem(menuBAL, menus, ConfiguracionOption, "Configuración Avanzada", "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, configAvanzadaOption, "Formatos de Impresión", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GAG", CLS_Image.ConvertImageToByteArray(My.Resources.print, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)

            'Menú Operación
            '-------------------------------------------------------
            Dim operacionOption As Integer = CreateMenuItem(menuBAL, menus, guardataOption, "Operación", "", m_AssemblyName)

            ' Every option under Diaria uses the same lookup-or-insert rule; captions here must
            ' stay identical to those VerifyGuardataRibbon asks for.
            Dim diariaOption As Integer = CreateMenuItem(menuBAL, menus, operacionOption, "Diaria", "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, diariaOption, "Importación de xml", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GAB", CLS_Image.ConvertImageToByteArray(My.Resources.Drive_Cloud_icon, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, diariaOption, "Comprobantes Importados", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GAD", CLS_Image.ConvertImageToByteArray(My.Resources.Cloud, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
            ' This parameter with a trailing " 0" is the exact value RepairMenu rewrites right
            ' after this method, so a newly inserted row is changed in the same pass.
            CreateMenuOption(menuBAL, menus, diariaOption, "Nóminas Importadas", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GAW 0", CLS_Image.ConvertImageToByteArray(My.Resources.Cloud, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, diariaOption, "Comprobantes con pagos", "", "EXE", "AuditaNET.exe", "&USR &PASS ANBR 0", CLS_Image.ConvertImageToByteArray(My.Resources.Cloud, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, diariaOption, "Bitacora", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GAJ", CLS_Image.ConvertImageToByteArray(My.Resources.Bitacora, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, diariaOption, "Grupos Comprobantes", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GAT", CLS_Image.ConvertImageToByteArray(My.Resources.Bitacora, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)

            CreateMenuOption(menuBAL, menus, diariaOption, "Comprobantes no contabilizados", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GAU", CLS_Image.ConvertImageToByteArray(My.Resources.Documents_Check_Out, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, diariaOption, "Complementos de Pagos Emitidos", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GBB", CLS_Image.ConvertImageToByteArray(My.Resources.stamp_up, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, diariaOption, "Complementos de Pagos Recibidos", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GBA", CLS_Image.ConvertImageToByteArray(My.Resources.stamp_up, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)

            CreateMenuOption(menuBAL, menus, diariaOption, "Comprobantes Cancelados", "", "EXE", "AuditaNET.exe", "&USR &PASS ANCG 0", CLS_Image.ConvertImageToByteArray(My.Resources.Documents_Delete, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)

            ' Reportes is a sibling of Operación under the root item, and the Nómina and Pagos
            ' submenus below are nested under it.
            Dim ReportesOption As Integer = CreateMenuItem(menuBAL, menus, guardataOption, "Reportes", "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, ReportesOption, "Resumen anual", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GAk", CLS_Image.ConvertImageToByteArray(My.Resources.Chart, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)


            Dim ReportesNominaOption As Integer = CreateMenuItem(menuBAL, menus, ReportesOption, "Nómina", "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, ReportesNominaOption, "Recibos de Nóminas Duplicados SAT", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GAX", CLS_Image.ConvertImageToByteArray(My.Resources.Chart, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, ReportesNominaOption, "Recibos de Nóminas Excel SAT", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GAY", CLS_Image.ConvertImageToByteArray(My.Resources.Chart, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)

            Dim ReportesPagosOption As Integer = CreateMenuItem(menuBAL, menus, ReportesOption, "Pagos", "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, ReportesPagosOption, "Resumen Anual de Pagos", "", "EXE", "AuditaNET.exe", "&USR &PASS ANBS 0", CLS_Image.ConvertImageToByteArray(My.Resources.Chart, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)

            ' Added directly under Reportes after the Pagos submenu; its caption is also a ribbon
            ' button.
            CreateMenuOption(menuBAL, menus, ReportesOption, "Reporte Comprobantes", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GBE 0", CLS_Image.ConvertImageToByteArray(My.Resources.Order, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)

            CreateMenuOption(menuBAL, menus, ReportesOption, "Reporte Ventas Anual", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GBG", CLS_Image.ConvertImageToByteArray(My.Resources.Order, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, ReportesOption, "Reporte Compras Anual", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GBH", CLS_Image.ConvertImageToByteArray(My.Resources.Order, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, ReportesOption, "Reporte Clientes 80-20", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GJ", CLS_Image.ConvertImageToByteArray(My.Resources.Order, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, ReportesOption, "Reporte Proveedores 80-20", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GJA", CLS_Image.ConvertImageToByteArray(My.Resources.Order, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, ReportesOption, "Reporte Compras por Producto 80-20", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GJC", CLS_Image.ConvertImageToByteArray(My.Resources.Order, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, ReportesOption, "Reporte Ventas por Producto 80-20", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GJE", CLS_Image.ConvertImageToByteArray(My.Resources.Order, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, ReportesOption, "Reporte Anual de Productos", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GJF", CLS_Image.ConvertImageToByteArray(My.Resources.Order, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, ReportesOption, "Reporte Anual Cliente/Proveedor", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GJG", CLS_Image.ConvertImageToByteArray(My.Resources.Order, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, ReportesOption, "Reporte Ingresos vs. Egresos", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GJD", CLS_Image.ConvertImageToByteArray(My.Resources.Order, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, ReportesOption, "Reporte Empresas vs SAT", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GJH", CLS_Image.ConvertImageToByteArray(My.Resources.Order, System.Drawing.Imaging.ImageFormat.Png), "", m_AssemblyName)

            ' Process options are stored with Nothing as their icon.
            Dim procesosOption As Integer = CreateMenuItem(menuBAL, menus, guardataOption, "Procesos", "", m_AssemblyName)
            CreateMenuOption(menuBAL, menus, procesosOption, "Verificación de tablas", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GAA", Nothing, "", m_AssemblyName)

            CreateMenuOption(menuBAL, menus, procesosOption, "Llenar Book De Equivalencias", "", "EXE", m_DefaultGuardataExe, "&USR &PASS GKC", Nothing, "", m_AssemblyName)

            ' Runs after every insert above so its SQL fixes also apply to rows created in this
            ' pass.
            RepairMenu()

        Catch ex As Exception
            ' Only the message is kept when rethrowing; ExecuteAssemblyBookStructure then rolls
            ' back.
            Throw New Exception(ex.Message)
        End Try
    End Sub

    'ADB-3115 - Campo PROGRAMCODE Autentificador
    'Nos aseguramos que se inserte el programcode a Guardata. 
    Private Sub RepairMenu()
        ' Makes two data repairs: it removes rows of the gAgrupaciones header table that repeat a
        ' DESCRIPCION, and it rewrites two known parameter values in dbDBFILE01 on the Estuder
        ' connection.
        Try
            'Arreglar Menu ITEM 16673 
            Dim objMenKey As Object = SqlHelper.ExecuteScalar("select Maestra.tab_enc from dbconf_bloq Book left outer join dbMaestra Maestra on (Book.cve_bloq = Maestra.cve_bloq) where des_bloq = 'gAgrupaciones' and Estatus = 'A';".ToString, CONFIG.CONN_STRING_BOOK)

            ' ROW_NUMBER is partitioned by DESCRIPCION, and every row after the first in each
            ' partition is deleted; for three rows described Ventas with NUM_DOC 4, 7 and 9, two
            ' are deleted. Since the ORDER BY uses the partition column itself, the query does not
            ' fix which of the duplicates remains.
            Dim sqlDeleteMenu As New System.Text.StringBuilder
            sqlDeleteMenu.AppendFormat("DELETE FROM {0} ", objMenKey)
            sqlDeleteMenu.AppendLine("WHERE NUM_DOC IN ")
            sqlDeleteMenu.AppendLine("(SELECT NWGP.NUM_DOC  ")
            sqlDeleteMenu.AppendLine("FROM ( SELECT  ROW_NUMBER() OVER(PARTITION BY GP.DESCRIPCION  ")
            sqlDeleteMenu.AppendLine("ORDER BY GP.descripcion ASC) Position, ")
            sqlDeleteMenu.AppendLine("GP.DESCRIPCION,GP.NUM_DOC ")
            sqlDeleteMenu.AppendFormat("FROM {0} AS GP ) NWGP ", objMenKey)
            sqlDeleteMenu.AppendLine("WHERE NWGP.Position >1 )")

            SqlHelper.ExecuteNonQuery(sqlDeleteMenu.ToString, CONFIG.CONN_STRING_BOOK)

            'Arreglar Departaentos Contables ADB-3115 
            Dim sqlUpdateDptoContable As New System.Text.StringBuilder
            ' Rows of this module with TIPO01 1 that still carry the AA parameter get the GAC
            ' parameter and the module executable; the literals here match m_DefaultGuardataExe
            ' and m_AssemblyName.
            sqlUpdateDptoContable.AppendLine("update dbDBFILE01 set PARAM01='&USR &PASS GAC', ARCHIVO01='Guardata.exe' where ProgramCode ='Guardata' AND TIPO01=1 AND PARAM01='&USR &PASS AA'")
            ' Strips the trailing " 0" from the GAW parameter of this module's rows, matching the
            ' value VerifyGuardataMenu passes for Nóminas Importadas.
            sqlUpdateDptoContable.AppendLine("update dbDBFILE01 set PARAM01='&USR &PASS GAW' where PARAM01='&USR &PASS GAW 0' and ProgramCode='Guardata'")
            ' These updates use the Estuder connection, while the lookup and delete above use the
            ' book connection.
            SqlHelper.ExecuteNonQuery(sqlUpdateDptoContable.ToString, CONFIG.EstuderConnectionString)
        Catch ex As Exception
            ' The method name is prefixed so the rethrown message shows which step failed.
            Throw New Exception(String.Format("RepairMenu: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Returns True or throws. An existing file at the path is never overwritten, so replacing the
    ''' image means deleting that file first.
    ''' </summary>
    Private Function InstallBackgroundImage() As Boolean
        Const defaultImageFileName As String = "FondoGuardata.jpg"
        ' The path depends on the process's current working directory, not on the folder of the
        ' executable.
        Dim mBackgroundImagePath As String = Path.Combine(Environment.CurrentDirectory, defaultImageFileName)
        Try
            If Not File.Exists(mBackgroundImagePath) Then
                ' The embedded resource is encoded as PNG bytes and written under the fixed file
                ' name.
                Dim clsImage As Byte() = CLS_Image.ConvertImageToByteArray(My.Resources.FondoGuardata, Imaging.ImageFormat.Png)
                CLS_FileAccess.WriteFile(mBackgroundImagePath, clsImage)
            End If

            Dim clientConfig As New CLS_ClientConfiguration

            ' Registers the path whether the file was just written or already existed.
            clientConfig.InstallBackgroundImage(mBackgroundImagePath)
            Return True
        Catch ex As Exception
            ' The message includes the full path so a missing folder or permission problem can be
            ' traced.
            Throw New Exception(String.Format("Error al intentar instalar [{0}]: {1}", mBackgroundImagePath, ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Builds one ribbon page with four groups from a single snapshot of the ribbon table. Every
    ''' lookup runs against that snapshot, while page and group ids returned by inserts are used
    ''' directly. Each button name must be a menu caption created in VerifyGuardataMenu; all the
    ''' names listed here are.
    ''' </summary>
    Private Sub VerifyGuardataRibbon()

        Dim ribbonConfigBAL As New CLS_RibbonConfiguration
        ' Read once; rows inserted later in this method are not added to it, so dedupe relies on
        ' rows that existed before the call.
        Dim dtRibbonConfig As DataTable = ribbonConfigBAL.GetSimpleTable

        Dim PageId As Integer
        Dim GroupId As Integer

        Try

            ' The page is matched by module name, ItemType 0 and ProgramCode, and is inserted only
            ' if the snapshot has none.
            PageId = RibbonAddPage(m_AssemblyName, ribbonConfigBAL, dtRibbonConfig)
            ' Stamps this module's ProgramCode on children with a blank ProgramCode, in the
            ' snapshot as well as in the database, so the group lookups below, which filter on
            ' ProgramCode, can find them.
            RibbonFixProgramCode(PageId, dtRibbonConfig)

            '------------------------------------------------------------------------------------
            'Operación
            GroupId = RibbonAddGroup("Operación", PageId, ribbonConfigBAL, dtRibbonConfig)
            ' Button order in each list is the order of insertion; each name is looked up in the
            ' menu options table by exact text.
            Dim OperacionButtons As New List(Of String)
            OperacionButtons.Add("Catalogo de Clasificaciones")
            OperacionButtons.Add("Importación de xml")
            OperacionButtons.Add("Comprobantes Importados")
            OperacionButtons.Add("Comprobantes Cancelados")
            OperacionButtons.Add("Resumen anual")
            OperacionButtons.Add("Reporte Comprobantes")

            ' A name with no matching menu option makes RibbonAddItems throw, which aborts the
            ' remaining groups.
            RibbonAddItems(OperacionButtons, GroupId, ribbonConfigBAL, dtRibbonConfig)

            '------------------------------------------------------------------------------------
            'Pagos
            GroupId = RibbonAddGroup("Pagos", PageId, ribbonConfigBAL, dtRibbonConfig)
            ' Both payment complement captions come from the Diaria submenu, and the annual
            ' payment summary from Reportes.
            Dim PagosButtons As New List(Of String)
            PagosButtons.Add("Comprobantes con pagos")
            PagosButtons.Add("Resumen Anual de Pagos")
            PagosButtons.Add("Complementos de Pagos Emitidos")
            PagosButtons.Add("Complementos de Pagos Recibidos")
            RibbonAddItems(PagosButtons, GroupId, ribbonConfigBAL, dtRibbonConfig)

            '------------------------------------------------------------------------------------
            'Nómina
            GroupId = RibbonAddGroup("Nómina", PageId, ribbonConfigBAL, dtRibbonConfig)
            ' The Nómina group holds a single button for imported payroll receipts.
            Dim NominaButtons As New List(Of String)
            NominaButtons.Add("Nóminas Importadas")

            RibbonAddItems(NominaButtons, GroupId, ribbonConfigBAL, dtRibbonConfig)

            '------------------------------------------------------------------------------------
            'Configuración
            GroupId = RibbonAddGroup("Configuración", PageId, ribbonConfigBAL, dtRibbonConfig)
            ' These captions come from the Configuración Básica submenu; Trabajadores is the
            ' integrator option.
            Dim ConfiguracionButtons As New List(Of String)
            ConfiguracionButtons.Add("Clientes")
            ConfiguracionButtons.Add("Proveedores")
            ConfiguracionButtons.Add("Trabajadores")
            ConfiguracionButtons.Add("Ctas contables productos")
            ConfiguracionButtons.Add("Ctas contables Prod-Proveedores")
            ConfiguracionButtons.Add("Ctas contables Per-Ded-Trabajador")
            RibbonAddItems(ConfiguracionButtons, GroupId, ribbonConfigBAL, dtRibbonConfig)

        Catch ex As Exception
            ' Rethrows only the message, so an IndexOutOfRangeException from a missing menu
            ' caption arrives as a plain Exception.
            Throw New Exception(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Fills default catalog rows for origins, voucher types, general configuration and groupings;
    ''' there is no try block, so failures reach ExecuteAssemblyBookStructure as they are.
    ''' </summary>
    Private Sub FillDefaultDataSource()
        Dim origen As New CLS_gOrigen
        origen.FillDefaulDataBase()

        Dim tipoComprobante As New CLS_gTipoComprobante
        tipoComprobante.FillDefaulDataBase()

        Dim configBll As New CLS_GeneralConfigBAL
        configBll.FillDefaulDataBase()

        Dim agrupacionesBll As New CLS_AgrupacionesBAL
        agrupacionesBll.FillDefaulDataBase()

    End Sub

    ''' <summary>
    ''' Creates or fetches default subsets with id 0 for the bitácora, the additional-component
    ''' catalogs, payments by supplier and client, the multi-company log and operations.
    ''' </summary>
    Private Sub VerifySubsetConfigurations()
        Try
            Dim bll As New CLS_BitacoraBAL
            bll.GetOrCreateBitacoraSubset(0)

            Dim eClientSubset As New CLS_AdditionalComponentsBAL.eClient
            eClientSubset.GetOrCreateDefaultSubset()

            Dim eProductSubset As New CLS_AdditionalComponentsBAL.eProduct
            eProductSubset.GetOrCreateDefaultSubset()

            Dim eSupplierSubset As New CLS_AdditionalComponentsBAL.eSupplier
            eSupplierSubset.GetOrCreateDefaultSubset()

            Dim eProductSupplierSubset As New CLS_AdditionalComponentsBAL.eProductSupplier
            eProductSupplierSubset.GetOrCreateDefaultSubset()

            Dim eTrabajadorSubset As New CLS_AdditionalComponentsBAL.eTrabajador
            eTrabajadorSubset.GetOrCreateDefaultSubset()

            Dim eProductTrabajadorSubset As New CLS_AdditionalComponentsBAL.eProductTrabajador
            eProductTrabajadorSubset.GetOrCreateDefaultSubset()

            'SubSet de Recepcion de Pagos
            Dim bllRecepcionPagos As New CLS_RecepcionPagosBAL
            ' Subsets for Proveedores and Clientes are fetched or created first because their Ids
            ' are needed to attach the visual buttons.
            Dim subsetProveedor As CLS_SubsetInfo = bllRecepcionPagos.GetOrCreateSubsetGenericPagosProveedoresClientes(0, "Proveedores")
            Dim subsetClientes As CLS_SubsetInfo = bllRecepcionPagos.GetOrCreateSubsetGenericPagosProveedoresClientes(0, "Clientes")
            ' If either call above returns Nothing, the Id access throws here.
            bllRecepcionPagos.AddBotonesVisualesToSubsetPagosProveedoresClientes(subsetProveedor.Id, 0)
            bllRecepcionPagos.AddBotonesVisualesToSubsetPagosProveedoresClientes(subsetClientes.Id, 0)

            Dim bitacoraMultiempresaBll As New Multiempresa.CLS_BitacoraMultiempresa_BAL
            bitacoraMultiempresaBll.GetOrCreateSubsetGenericBitacoraMultiempresa()

            ' Reuses the payment-reception instance for the operations subset, after the
            ' multi-company log subset.
            bllRecepcionPagos.GetOrCreateSubsetOperacion(0, "Operaciones")

        Catch ex As Exception
            ' Throw ex rethrows the same object, and .NET restarts its stack trace at this line.
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Creates or fetches the default print formats and generic reports. It has no try block, so a
    ''' failure stops the remaining reports and propagates to the rollback.
    ''' </summary>
    Private Sub VerifyDefaultReports()
        'Se crea el Reporte Default
        Dim comBLL As New CLS_gComprobanteBAL
        comBLL.GetOrCreateDefaultFormatPrint()

        Dim reciboBLL As New CLS_ReciboBAL
        reciboBLL.GetOrCreateDefaultFormatPrint()

        Dim maestraBll As New CLS_gMaestraBAL
        maestraBll.GetOrCreateResumenMensual()
        maestraBll.GetOrCreateResumenAnual()
        maestraBll.GetOrCreateResumenMensualCancelados()
        ' The generic-report calls pass 0 as their first argument throughout this method.
        maestraBll.GetOrCreateGetGenericPayments(0)

        ' The field-name objects are created once and shared by every report call below that needs
        ' the column names of those books.
        Dim maestraFN As New CLS_gMaestraInfo.FieldNames
        Dim gComprobanteFN As New CLS_gComprobanteInfo.FieldNames
        Dim gComprobanteDFN As New CLS_gComprobanteDetalleInfo.FieldNames
        Dim gReciboFN As New CLS_ReciboInfo.FieldNames
        Dim gPagoFN As New CLS_Pago.FieldNames
        Dim gDRFN As New CLS_DoctoRelacionado.FieldNames

        maestraBll.GetOrCreateGetGenericRecibosDuplicados(0, maestraFN, gComprobanteFN, gReciboFN)
        maestraBll.GetOrCreateGetGenericGetNominaExcel(0, maestraFN, gComprobanteFN, gReciboFN)
        ' Called once for Proveedores and once for Clientes, with the same field-name objects.
        maestraBll.GetOrCreateGenericPagosProveedoresClientes(0, "Proveedores", maestraFN, gPagoFN, gDRFN)
        maestraBll.GetOrCreateGenericPagosProveedoresClientes(0, "Clientes", maestraFN, gPagoFN, gDRFN)
        maestraBll.GetOrCreateResumenAnualPagosG()
        ' The method name starts with GerCreate; it is called as it is declared.
        maestraBll.GerCreateGenericComprobantes(0, maestraFN, gComprobanteFN)

        'Reporte detallados
        maestraBll.GetOrCreateGetReporteFacturasDetallado(0, maestraFN, gComprobanteFN, gComprobanteDFN)
        maestraBll.GetOrCreateGetReporteFacturasResumen(0, maestraFN, gComprobanteFN)
        maestraBll.GetOrCreateGetReporteGetVentasCliente_100(0, maestraFN, gComprobanteFN)
        maestraBll.GetOrCreateGetReporteGetComprasProveedor_100(0, maestraFN, gComprobanteFN)
        maestraBll.GetOrCreateGetReporteGetComprasProducto_100(0, maestraFN, gComprobanteFN, gComprobanteDFN)
        maestraBll.GetOrCreateGetReporteGetVentasProducto_100(0, maestraFN)
        maestraBll.GetOrCreateGetReporteGetFacturasDuplicadas(0, maestraFN)
        '-------------------------------------------------------------

        '------------------------- Ticket #25
        maestraBll.GetOrCreateGetReporteVentasAnualGeneric(0, maestraFN, gComprobanteFN)
        maestraBll.GetOrCreateGetReporteComprasAnualGeneric(0, maestraFN, gComprobanteFN)

        maestraBll.GetOrCreateReportVentasCliente8020Generic(0, maestraFN)
        maestraBll.GetOrCreateReportComprasProveedores8020Generic(0, maestraFN, gComprobanteFN)
        maestraBll.GetOrCreateReportComprasProductos8020Generic(0, maestraFN, gComprobanteFN, gComprobanteDFN)

        maestraBll.GetOrCreateReportIngresosVsEgresosGeneric(0)

        ' This variant takes only the master and detail field names.
        maestraBll.GetOrCreateReportVentasProducto8020Generic(0, maestraFN, gComprobanteDFN)

        maestraBll.GetOrCreateReportProductsAnual2Generic(0, maestraFN, gComprobanteFN, gComprobanteDFN) 'Ticket #25

        ' The client-supplier cube takes only the master field names.
        maestraBll.GetCreateClientSupplierCube(0, maestraFN)

        'FIX [#1119] Reporte DashBoard Empresas vs SAT 
        maestraBll.GetOrCreateReportDashBoardEmpresasVsSATAnual()

        'FIX [#634] Crear al menos 2 reportes por Cliente / Proveedor  Comprobantes Recibidos / Emitidos y Pagos Recibidos / Emitidos
        maestraBll.GetOrCreateGenericFacturasPagosProveedoresClientes(0, "Proveedores", maestraFN, gPagoFN, gDRFN)
        maestraBll.GetOrCreateGenericFacturasPagosProveedoresClientes(0, "Clientes", maestraFN, gPagoFN, gDRFN)

        Dim bllBitacoraImportacion As New CLS_BitacoraImportacion_BAL
        ' The import log report comes from its own business class, not from the master class.
        bllBitacoraImportacion.GetOrCreateReporteBitacora()

        maestraBll.GetOrCreateResumenOperacion()

        'FIX UES #0627: Para el Supervisor creara los reportes a nivel general
        Dim Multiempresa_BitacoraMultiempresa_BAL As New Multiempresa.CLS_BitacoraMultiempresa_BAL
        ' The header and detail log reports are created in that order.
        Multiempresa_BitacoraMultiempresa_BAL.GetOrCreateReporteBitacoraEnc()
        Multiempresa_BitacoraMultiempresa_BAL.GetOrCreateReporteBitacoraDet()

        'Se crea Reportes para los Pedimentos y Partidas, se hace el procedimiento que obtiene las facturas para
        'desplegar la facturas correpondientes
        Dim DIOT_BAL As New CLS_DIOT_BAL
        ' The invoice and payment procedures are set up before the DIOT and customs-declaration
        ' reports that use them.
        DIOT_BAL.GetFacturasDIOT()
        DIOT_BAL.GetPayments()
        DIOT_BAL.GetOrCreateReportPedimentosPartidas()
        DIOT_BAL.GetOrCreateReportDIOT()
        DIOT_BAL.GetOrCreateReporteDIOT()

    End Sub


    ''' <summary>
    ''' Verifies the receipt and DIOT stored procedures and the bulk upload procedure, prefixing any
    ''' failure message with this method's name.
    ''' </summary>
    Private Sub VerifyDefaultStoredProcedures()
        Try
            Dim reciboBLL As New CLS_ReciboBAL
            reciboBLL.VerifyDefaultStored()

            Dim dIOT_BAL As New CLS_DIOT_BAL
            dIOT_BAL.VerifyDefaultStoredProcedures()

            Dim defaultProcBLL As New CLS_DefaultProceduresBAL
            defaultProcBLL.VerifyBulkUploadProcedure()
        Catch ex As Exception
            Throw New Exception(String.Format("VerifyDefaultStoredProcedures: {0}", ex.Message))
        End Try


    End Sub
    ''' <summary>
    ''' Verifies the receipt and master functions with no try block of its own.
    ''' </summary>
    Private Sub VerifyDefaultFunctions()
        Dim reciboBLL As New CLS_ReciboBAL
        reciboBLL.VerifyDefaultFunctions()

        Dim maestraBLL As New CLS_gMaestraBAL
        maestraBLL.VerifyDefaultFunctions()
    End Sub
    ''' <summary>
    ''' Creates the default integrators; VerifyGuardataMenu later reads eIntegradorEmployee by name
    ''' and needs it to exist.
    ''' </summary>
    Private Sub VerifyDefaultIntegrador()
        Dim client As New Client
        client.GetOrCreateDefaultIntegrador()

        Dim supplier As New CLS_SupplierBAL
        supplier.GetOrCreateDefaultIntegrador()

        Dim employee As New CLS_EmployeeBAL
        employee.GetOrCreateDefaultIntegrador()
    End Sub


    ''' <summary>
    ''' Backfills MesGrupo and AnioGrupo on group-name rows where either is null. Each row takes the
    ''' month and year of the first grouped voucher whose GruposNombreId equals its num_doc. Rows
    ''' with no grouped voucher stay null and are tried again on the next run.
    ''' </summary>
    Private Sub scriptGruposAnioMes()
        Try
            ' Resolves the physical header table of the gGruposComprobantes book, because the
            ' query below uses raw SQL instead of the book dataset.
            Dim TableName As String = New CLS_MAESTRA().GetHeaderTableName("gGruposComprobantes")
            Dim dtMes As DataTable = Nothing
            ' Only rows with num_doc above 0 and a missing month or year are loaded.
            Dim dsDatos As New CLS_BookDataset("gGruposNombre", "(MesGrupo Is NULL OR AnioGrupo Is NULL) and num_doc > 0")
            If dsDatos IsNot Nothing AndAlso dsDatos.HeaderTable.Rows.Count > 0 Then
                For Each dr As DataRow In dsDatos.HeaderTable.Rows
                    Dim ngpoNombre As Integer = CInt(dr("num_doc"))
                    ' The id is an Integer, so the concatenated SQL holds only digits; the query
                    ' has no ORDER BY, so which row is first is not fixed when several match.
                    dtMes = SqlHelper.ExecuteDatatable("SELECT * FROM " & TableName & " WHERE GruposNombreId=" & ngpoNombre & " AND num_Doc>0", CONFIG.SystemConnectionString.Trim)
                    If dtMes IsNot Nothing AndAlso dtMes.Rows.Count > 0 Then
                        ' The month name is converted to its number by obtenMes; an unrecognized
                        ' name stores 0.
                        Dim mesNombre As String = dtMes(0)("Mes")
                        Dim anioGrupo As Integer = dtMes(0)("Año")
                        dr("MesGrupo") = obtenMes(mesNombre)
                        dr("AnioGrupo") = anioGrupo
                    End If
                Next
                ' All edited rows are saved in one Update after the loop; an exception inside the
                ' loop saves none of them.
                dsDatos.Update()
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Maps a Spanish month name to its number after upper-casing and trimming, so " marzo " gives
    ''' 3 and "Septiembre" gives 9. A name that matches no case, such as an abbreviation, leaves
    ''' iMes at its default and returns 0, and a Nothing argument throws.
    ''' </summary>
    Private Function obtenMes(ByVal MesNombre As String) As Integer

        Try
            Dim iMes As Integer
            Select Case MesNombre.ToUpper.Trim

                Case "ENERO"
                    iMes = 1
                Case "FEBRERO"
                    iMes = 2
                Case "MARZO"
                    iMes = 3
                Case "ABRIL"
                    iMes = 4
                Case "MAYO"
                    iMes = 5
                Case "JUNIO"
                    iMes = 6
                Case "JULIO"
                    iMes = 7
                Case "AGOSTO"
                    iMes = 8
                Case "SEPTIEMBRE"
                    iMes = 9
                Case "OCTUBRE"
                    iMes = 10
                Case "NOVIEMBRE"
                    iMes = 11
                Case "DICIEMBRE"
                    iMes = 12
            End Select

            ' Returns 0 when no case matched, because iMes is never assigned in that path.
            Return iMes
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    'Crea indices para mejorar el rendimietno
    Private Sub CreaIndicesATablas()
        ' Creates the performance indexes in sequence, updating the wait form caption before each
        ' group. ShowForm is called again because this method may run with the wait form already
        ' open; the Finally closes it whatever happens.
        Try
            SplashScreenManager.ShowForm(New Form,
                                             GetType(WaitForm1),
                                             True, True, False)

            If SplashScreenManager.Default IsNot Nothing Then
                If Not SplashScreenManager.Default.IsSplashFormVisible Then
                    SplashScreenManager.Default.ShowWaitForm()
                End If
                SplashScreenManager.Default.SetWaitFormDescription("Guardata: Verificando estructuras...")
            End If

            Dim GComprobantesBLL As New CLS_gComprobanteBAL
            ' The index on the master id of the comprobante book is created first.
            GComprobantesBLL.CreateIdgMaestraIndex()
            'FIX #775 Indice para optimizar bajar NC
            If DevExpress.XtraSplashScreen.SplashScreenManager.Default IsNot Nothing AndAlso
               DevExpress.XtraSplashScreen.SplashScreenManager.Default.IsSplashFormVisible Then
                DevExpress.XtraSplashScreen.SplashScreenManager.Default.SetWaitFormDescription("Creando indice relacion NC...")
            End If
            ' Creates the index on the CFDI relation of comprobantes before the receipt indexes.
            GComprobantesBLL.CreateIndexComprobanteCFDIRelacionado()

            Dim ReciboBLL As New CLS_ReciboBAL
            ' Receipts get two indexes: on the comprobante id and on the payroll key.
            ReciboBLL.CreateIdComprobanteIndex()
            ReciboBLL.CreateClaveNominaIndex()


            Dim maestraBll As New CLS_gMaestraBAL
            Dim productBLL As New CLS_ProductBAL

            If DevExpress.XtraSplashScreen.SplashScreenManager.Default IsNot Nothing AndAlso
               DevExpress.XtraSplashScreen.SplashScreenManager.Default.IsSplashFormVisible Then
                DevExpress.XtraSplashScreen.SplashScreenManager.Default.SetWaitFormDescription("Creando el índice para Resumen Anual...")
            End If
            ' The three master indexes are created one after another, with a caption update before
            ' each.
            maestraBll.CreateResumenAnualIndex()

            If DevExpress.XtraSplashScreen.SplashScreenManager.Default IsNot Nothing AndAlso
               DevExpress.XtraSplashScreen.SplashScreenManager.Default.IsSplashFormVisible Then
                DevExpress.XtraSplashScreen.SplashScreenManager.Default.SetWaitFormDescription("Creando el índice para Comprobantes Importados...")
            End If
            maestraBll.CreateComprobantesImportadosIndex()

            If DevExpress.XtraSplashScreen.SplashScreenManager.Default IsNot Nothing AndAlso
               DevExpress.XtraSplashScreen.SplashScreenManager.Default.IsSplashFormVisible Then
                DevExpress.XtraSplashScreen.SplashScreenManager.Default.SetWaitFormDescription("Creando el índice para Comprobantes Con Pago...")
            End If
            maestraBll.CreateComprobantesConPagoIndex()

            If DevExpress.XtraSplashScreen.SplashScreenManager.Default IsNot Nothing AndAlso
               DevExpress.XtraSplashScreen.SplashScreenManager.Default.IsSplashFormVisible Then
                DevExpress.XtraSplashScreen.SplashScreenManager.Default.SetWaitFormDescription("Creando el índice para Productos...")
            End If

            ' Only this call receives the book connection string explicitly.
            productBLL.CreateIndexProductosNUM_DOCAndClave(CONFIG.CONN_STRING_BOOK)

        Catch ex As Exception
            ' Throw ex restarts the stack trace here; the Finally still closes the wait form.
            Throw ex
        Finally
            'Se cierra formulario de Espera
            If SplashScreenManager.Default IsNot Nothing AndAlso
                SplashScreenManager.Default.IsSplashFormVisible Then
                ' After this, ExecuteAssemblyBookStructure continues with no visible wait form.
                SplashScreenManager.Default.CloseWaitForm()
            End If

        End Try
    End Sub

#End Region

#Region "Métodos Publicos"

    'Crear item de menu
    Public Function CreateMenuItem(ByVal MenuBAL As CLS_MENU, ByVal Menus As List(Of CLS_MenuInfo), ByVal MenuConfig As CLS_MenuInfo, ByVal OptionConfig As CLS_MenuOptionInfo) As Integer
        ' Looks up by the OptionName of MenuConfig and inserts through CLS_MENU only when no id
        ' above 0 is found.
        Dim MenuItemId As Integer
        Dim MenuId As Integer = MenuFindOptionId(MenuConfig.OptionName, Menus)
        If MenuId > 0 Then
            MenuItemId = MenuId
        Else
            MenuItemId = MenuBAL.CreateMenuItem(MenuConfig, OptionConfig)
        End If
        Return MenuItemId
    End Function

    ''' <summary>
    ''' Overload used by VerifyGuardataMenu. The lookup ignores ParentId, so a caption already
    ''' present under another parent returns that item's id and nothing is inserted.
    ''' </summary>
    Public Function CreateMenuItem(ByVal MenuBAL As CLS_MENU, ByVal Menus As List(Of CLS_MenuInfo), ByVal ParentId As Integer, ByVal Caption As String, ByVal Description As String, ByVal ProgramCode As String) As Integer
        Dim MenuItemId As Integer
        ' Returns 0 when menus is Nothing or has no item with this caption, which leads to an
        ' insert.
        Dim MenuId As Integer = MenuFindOptionId(Caption, Menus)
        If MenuId > 0 Then
            MenuItemId = MenuId
        Else
            MenuItemId = MenuBAL.CreateMenuItem(ParentId, Caption, Description, ProgramCode)
        End If
        Return MenuItemId
    End Function

    'Crear Opcion de menu referente a una tabla
    Public Function CreateMenuOption(ByVal MenuBAL As CLS_MENU, ByVal Menus As List(Of CLS_MenuInfo), ByVal ParentId As Integer, ByVal Caption As String, ByVal Description As String, ByVal OptionType As String, ByVal OptionId As Integer, ByVal Icon As Byte(), ByVal UrlDocumentation As String, ByVal ProgramCode As String) As Integer
        ' Overload for options that point to a table by numeric id; it uses the same caption
        ' lookup and insert rule as the executable overload.
        Dim MenuOptionId As Integer
        Dim MenuId As Integer = MenuFindOptionId(Caption, Menus)
        If MenuId > 0 Then
            MenuOptionId = MenuId
        Else
            ' The last argument to CLS_MENU is always an empty string in this class.
            MenuOptionId = MenuBAL.CreateMenuOption(ParentId, Caption, Description, OptionType, OptionId, Icon, UrlDocumentation, ProgramCode, "")
        End If
        Return MenuOptionId
    End Function

    'Crear Opcion de menu referente a un ejecutable
    Public Function CreateMenuOption(ByVal MenuBAL As CLS_MENU, ByVal Menus As List(Of CLS_MenuInfo), ByVal ParentId As Integer, ByVal Caption As String, ByVal Description As String, ByVal OptionType As String, ByVal AssemblyPath As String, ByVal Parameters As String, ByVal Icon As Byte(), ByVal UrlDocumentacion As String, ByVal ProgramCode As String) As Integer
        ' Overload used for EXE and INTEGRADOR options; AssemblyPath and Parameters are stored as
        ' given.
        Dim MenuOptionId As Integer
        Dim MenuId As Integer = MenuFindOptionId(Caption, Menus)
        If MenuId > 0 Then
            MenuOptionId = MenuId
        Else
            MenuOptionId = MenuBAL.CreateMenuOption(ParentId, Caption, Description, OptionType, AssemblyPath, Parameters, Icon, UrlDocumentacion, ProgramCode, "")
        End If
        Return MenuOptionId
    End Function


    ''' <summary>
    ''' Returns the Id of the first item whose OptionName equals the caption, or 0 when there is
    ''' none or Menus is Nothing; callers treat any value above 0 as existing.
    ''' </summary>
    Public Function MenuFindOptionId(OptionName As String, Menus As List(Of CLS_MenuInfo)) As Integer
        If Menus IsNot Nothing Then
            Dim ItemConfig As CLS_MenuInfo = Menus.Find(Function(x) x.OptionName = OptionName)
            If ItemConfig IsNot Nothing Then Return ItemConfig.Id
        End If
        Return 0
    End Function

#End Region

#Region "Ribbon"

    'Crear pagina
    Private Function RibbonAddPage(PageName As String,
                                   ByVal RibbonConfigurationBAL As CLS_RibbonConfiguration, ByVal dtRibbonConfig As DataTable) As Integer
        ' A page has ParentId 0, Order 0 and ItemType 0; it is looked up by description, item type
        ' and ProgramCode before inserting.
        Dim RibbonConfig As New CLS_RibbonConfigurationInfo
        RibbonConfig.Descripcion = PageName
        RibbonConfig.ParentId = 0
        RibbonConfig.Order = 0
        RibbonConfig.ItemType = 0
        RibbonConfig.ProgramCode = m_AssemblyName

        Dim RibbonId As Integer = RibbonFindElementId(dtRibbonConfig, RibbonConfig)
        If RibbonId > 0 Then
            Return RibbonId
        End If

        ' Returns the new id from InsertParent; the snapshot is not refreshed, so the groups of a
        ' new page are found only by their own lookups.
        Return RibbonConfigurationBAL.InsertParent(RibbonConfig)
    End Function

    'Crear grupo
    Private Function RibbonAddGroup(ByVal GroupName As String, ByVal PageId As Integer,
                                    ByVal RibbonConfigurationBAL As CLS_RibbonConfiguration, ByVal dtRibbonConfig As DataTable) As Integer
        ' A group has ItemType 1; the lookup does not compare ParentId, so a group name reused
        ' under another page of this module returns that existing group.
        Dim RibbonConfig As New CLS_RibbonConfigurationInfo
        RibbonConfig.Descripcion = GroupName
        RibbonConfig.ParentId = PageId
        RibbonConfig.Order = 0
        RibbonConfig.ItemType = 1
        RibbonConfig.ProgramCode = m_AssemblyName

        Dim RibbonId As Integer = RibbonFindElementId(dtRibbonConfig, RibbonConfig)
        If RibbonId > 0 Then
            Return RibbonId
        End If

        Return RibbonConfigurationBAL.InsertParent(RibbonConfig)
    End Function

    'Crear botones
    Private Sub RibbonAddItems(ByVal MenuOption As List(Of String), GroupId As Integer,
                               ByVal RibbonConfigurationBAL As CLS_RibbonConfiguration, ByVal dtRibbonConfig As DataTable)
        ' The menu option table is read once for the whole list of buttons.
        Dim dtMenuOption As DataTable
        dtMenuOption = RibbonConfigurationBAL.GetOptionMenu()

        For Each OptionName As String In MenuOption
            Dim MenuOptionD As DataRow
            ' GetValue(0) on an empty result throws, so every name in MenuOption must exist as an
            ' Opcion in that table.
            MenuOptionD = dtMenuOption.Select(String.Format("Opcion = '{0}'", OptionName)).GetValue(0)

            ' Columns are read by position: the first is taken as the option id and the second as
            ' its description.
            Dim MenuOptionId As Integer = MenuOptionD(0)
            Dim MenuOptionDesc As String = MenuOptionD(1)

            'Insertar Grupo
            Dim RibbonConfig As New CLS_RibbonConfigurationInfo
            RibbonConfig.MenuOptionId = MenuOptionId
            RibbonConfig.Descripcion = MenuOptionDesc
            ' A button has ItemType 2 and takes the menu option's description as its ribbon text.
            RibbonConfig.ItemType = 2
            RibbonConfig.Order = 0
            RibbonConfig.ParentId = GroupId
            RibbonConfig.ProgramCode = m_AssemblyName

            ' Inserts only if no button with the same description and ProgramCode is in the
            ' snapshot, under any group.
            If RibbonFindElementId(dtRibbonConfig, RibbonConfig) <= 0 Then
                RibbonConfigurationBAL.InsertChild(RibbonConfig)
            End If

        Next

    End Sub

    'Buscar el id de un elemento que se quiere crear en el Ribbon
    Public Function RibbonFindElementId(ByVal dtRibbonConfig As DataTable, ByVal RibbonConfigurationInfo As CLS_RibbonConfigurationInfo) As Integer
        ' Matches ProgramCode, Description and ItemType only, never ParentId; returns the Id of
        ' the first matching row, or 0 when the table is Nothing, empty or has no match.
        If dtRibbonConfig IsNot Nothing AndAlso dtRibbonConfig.Rows.Count > 0 Then
            Dim ElementRow As DataRow() = dtRibbonConfig.Select(String.Format("ProgramCode = '{0}' and Description = '{1}' and ItemType = '{2}'", RibbonConfigurationInfo.ProgramCode, RibbonConfigurationInfo.Descripcion, RibbonConfigurationInfo.ItemType))
            If ElementRow IsNot Nothing AndAlso ElementRow.Length > 0 Then
                ' The Id column is converted to Integer on return.
                Return ElementRow(0)("Id")
            End If
        End If
        Return 0
    End Function

    'Arreglar los items que no tienen asignado el programcode
    Public Function RibbonFixProgramCode(ParentId As Integer, ByRef dtRibbonConfig As DataTable) As Integer
        ' Updates the matching rows in the passed table first, so later lookups on the same
        ' snapshot see the new ProgramCode, then runs the same change in dbRibbonConfiguration on
        ' the Estuder connection. With no matching rows it returns 0.
        Try
            Dim TableRIBBON As DataRow() = dtRibbonConfig.Select(String.Format("isnull(ProgramCode,'') = '' and ParentId = {0}", ParentId))
            If TableRIBBON IsNot Nothing AndAlso TableRIBBON.Length > 0 Then
                For Each rowRIBBON As DataRow In TableRIBBON
                    rowRIBBON("ProgramCode") = m_AssemblyName
                Next
                ' Returns whatever ExecuteNonQuery returns; VerifyGuardataRibbon ignores the
                ' value.
                Return SqlHelper.ExecuteNonQuery(String.Format("update dbRibbonConfiguration set ProgramCode = '{0}' where isnull(ProgramCode,'') = '' and ParentId = '{1}'", m_AssemblyName, ParentId), CONFIG.EstuderConnectionString)
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("RibbonFixProgramCode: {0}", ex.Message))
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Inserts default document types and web-service settings, then runs the CSV import of import
    ''' fields; a failure stops the remaining steps, and its message is prefixed with the method
    ''' name.
    ''' </summary>
    Public Sub InsertDefaultRegisters()
        Try

            Dim bll As New CLS_gTipoDocumentoBAL
            bll.InsertDefaultRegisters()

            Dim bll2 As New CLS_gConfiguracionWS_BAL
            bll2.InsertDefaultRegisters()
            Dim field As New CLS_FieldsImport_BAL("")
            ' Constructed with the same empty argument as in GetDefaultBookStruct.
            field.ImportarCSV()

        Catch ex As Exception
            Throw New Exception(String.Format("InsertDefaultRegisters: {0}", ex.Message))
        End Try

    End Sub


    ''' <summary>
    ''' Verifies fields for the payment complement, foreign trade and comprobante detail, in that
    ''' order.
    ''' </summary>
    Public Sub VerifyFields()
        Try
            Dim bll2 As New CLS_ComplementosPagosBAL
            bll2.VerifyFieldsComplementosPagos()

            Dim comerExteriorBLL As New CLS_gComercioExteriorBAL
            comerExteriorBLL.VerifyFieldsComercioExterior()

            Dim bllComp As New CLS_gComprobanteBAL
            bllComp.VerifyDetailFields()

        Catch ex As Exception
            ' Unlike the other wrappers, the message also carries the original stack trace after a
            ' line break.
            Throw New Exception(String.Format("VerifyFields: {0} {1} {2}", ex.Message, vbNewLine, ex.StackTrace))
        End Try
    End Sub

    'FIX [#1098] Ampliar tamaño de los campos de Dirección
    Public Sub AlterFieldsBooks()
        ' Alters fields in the master, comprobante header and payment books; it is the last step
        ' before the commit in ExecuteAssemblyBookStructure.
        Try
            Dim oMaestraBLL As New CLS_gMaestraBAL
            oMaestraBLL.AlterFieldsMaestra()

            Dim oComprobanteBLL As New CLS_gComprobanteBAL
            oComprobanteBLL.AlterFieldsComprobanteENC()

            Dim oPagosBLL As New CLS_ComplementosPagosBAL
            oPagosBLL.AlterFieldsPagos()
        Catch ex As Exception
            ' Includes the stack trace in the message like VerifyFields, so the caller's plain
            ' Exception still shows where it failed.
            Throw New Exception(String.Format("AlterFieldsBooks: {0} {1} {2}", ex.Message, vbNewLine, ex.StackTrace))
        End Try
    End Sub

End Class
End Namespace
