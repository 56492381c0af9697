' Business-layer logic for payment receipt records: it deletes payments through
' CLS_RecepcionPagosDAO, builds or repairs the subset configurations behind the payment listing
' screens, and exports a stored CFDI XML to disk. It also has small helpers for capturing an email
' address and for stripping non-digits. The three GetOrCreate methods share one pattern. Each
' loads a subset by its code constant through CLS_SubSet; if the subset is absent, it creates one
' from a report id found by CLS_ReportBAL; if its process list or header relation field is empty,
' it patches and re-saves it. The issued and received payment subsets link header and detail
' reports through the UUID and UUIDP fields.
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports System.Xml
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.Complementos
Imports LORVAVEX.CFDI.V33.Lib.BusinessLayer
Imports System.IO
Imports LORVAVEX.PROCNASA.DataLayer
Imports LORVAVEX.GUARDATA.Lib.BusinessLayer
Imports Ionic.Zip
Imports System.ServiceModel
Imports LORVAVEX.AUDITANET.GDRCOM.SAT.BusinessLayer
Imports LORVAVEX.EFACTURAS.V40.Lib.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

Namespace BusinessLayer.Complementos
    Partial Public Class CLS_RecepcionPagosBAL
        ''' <summary>
        ''' Set by the constructor and replaced with a fresh instance on every SuprimirPago call;
        ''' ExportToXML declares its own local DAO instead of using this field.
        ''' </summary>
        Private _RecepcionPagosDAO As CLS_RecepcionPagosDAO
        Private _Version As String = "4.4.8.5"

        ''' <summary>
        ''' These book names are copied from the DAO's shared BookName members when each instance is
        ''' built, so they follow whatever the DAO declares.
        ''' </summary>
        Private _BookName As String = CLS_RecepcionPagosDAO.BookName
        Private _BookName2 As String = CLS_RecepcionPagosDAO.BookName2
        Private _BookName3 As String = CLS_RecepcionPagosDAO.BookName3
        Private _BookName4 As String = CLS_RecepcionPagosDAO.BookName4
        Private _BookName5 As String = CLS_RecepcionPagosDAO.BookName5
        Private _BookName6 As String = CLS_RecepcionPagosDAO.BookName6

        Private Const m_DefaultIntegradorCode As String = "eIntegradorPagos"
        ''' <summary>
        ''' Subset codes are the keys passed to GetSubSetConfiguration: m_DefaultSubsetCode is used
        ''' by GetOrCreateSubset, m_DefaultSubsetCode2 by GetOrCreateSubsetPagosRecibidos and
        ''' m_DefaultSubsetOperacion by GetOrCreateSubsetOperacion.
        ''' </summary>
        Public Const m_DefaultSubsetCode As String = "RecepcionPagoSubset"
        Public Const m_DefaultSubsetCode2 As String = "RecepcionPagoRecibidosSubset"
        Public Const m_DefaultSubsetCodePagosProveedores As String = "ComplementosPagosRecibidosSubset"
        Public Const m_DefaultSubsetCodePagosClientes As String = "ComplementosPagosEmitidoSubset"
        Public Const ProgramName As String = "Polizas"
        Public Const SectionName As String = "Polizas"
        Public Const m_DefaultSubsetCode3 As String = "RecepcionPagoSubsetAlmacenDrogas"
        Public Const m_DefaultSubsetOperacion As String = "SubsetOperacionGuardata"

        Private IdOperacionNueva As Integer = 0
        Private Proc_VisualizarPago As String = "Visualizar Pago"
        Private Proc_VerXML As String = "Ver XML"
        Private Proc_DescargarXML As String = "Descargar XML"
        Private Proc_DescargarPDF As String = "Descargar PDF"
        Private Proc_SuprimirPago As String = "Suprimir Pago"
        Private Proc_Enviar As String = "Enviar"
        Private Proc_Cancelar As String = "Cancelar"
        Private Proc_TimbrarPago As String = "Timbrar Pago"
        Private Proc_EnviarAGuardata As String = "Enviar a Guardata"
        Private Proc_UpdateEmail As String = "Actualizar correo"
        Private Proc_ExportLineal As String = "Exportación Lineal"

        Public Sub New()
            _RecepcionPagosDAO = New CLS_RecepcionPagosDAO
        End Sub

        Private Function InputMail(ByRef Mail As String, Optional ByVal CorreosPago As String = "", Optional ByVal RFC As String = "") As Boolean
            If Not String.IsNullOrEmpty(CorreosPago) Then
                Mail = InputBox("Captura Correo del Destinatario " + RFC, "Email", Mail + ";" + CorreosPago)
            Else
                Mail = InputBox("Captura Correo del Destinatario " + RFC, "Email", Mail)

            End If
            ' Cancelling the InputBox yields an empty string, so cancel and blank input both end
            ' here with False.
            If String.IsNullOrEmpty(Mail) Then
                Return False
            End If
            If Not CLS_Email.IsValidEmailAddress(Mail) Then
                If MessageBox.Show("Correo inválido. ¿Capturar de Nuevo?", "Información", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    ' The retry recursion passes only the current Mail, so the repeated prompt
                    ' shows no RFC and does not append CorreosPago again; any addresses already
                    ' typed stay in Mail.
                    Return InputMail(Mail)
                Else
                    Return False
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Keeps only the ASCII digits 0-9 in their original order; for example "12-34 5" becomes
        ''' "12345". Nothing or an empty string returns "" rather than Nothing.
        ''' </summary>
        Private Function SoloNumeros(ByVal NumeroCuenta As String) As String
            Dim lstrPermitidos = "0123456789"
            Dim DatoConvertido As String = ""
            If Not String.IsNullOrEmpty(NumeroCuenta) Then
                For Each item As Char In NumeroCuenta.ToCharArray
                    If lstrPermitidos.Contains(item) Then DatoConvertido &= item
                Next
            End If
            Return DatoConvertido
        End Function

        ''' <summary>
        ''' The DAO's return value decides the outcome: a value above zero counts as success, and
        ''' zero or less counts as failure. Pregunta only controls whether a message box reports the
        ''' result; the DAO value is returned either way.
        ''' </summary>
        Public Overridable Function SuprimirPago(ByVal idPAG As Integer, Pregunta As Boolean) As Integer
            Dim Pres As Integer = 0
            _RecepcionPagosDAO = New CLS_RecepcionPagosDAO
            Pres = _RecepcionPagosDAO.SuprimirPago(idPAG)

            If Pres > 0 Then
                If Not Pregunta = False Then
                    MessageBox.Show("Se ha suprimido el pago correctamente", "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Else
                If Pregunta Then
                    MessageBox.Show("Error al suprimir el pago", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
            Return Pres
        End Function

        ''' <summary>
        ''' Returns Nothing when the subset is missing and the "Pagos-Recibidos" report id is not
        ''' above zero, so callers must handle a Nothing result.
        ''' </summary>
        Public Function GetOrCreateSubsetPagosRecibidos() As CLS_SubsetInfo
            Dim lobjSubSet As CLS_SubsetInfo = Nothing
            Dim lobjSubSetBAL As New CLS_SubSet()
            lobjSubSet = lobjSubSetBAL.GetSubSetConfiguration(m_DefaultSubsetCode2)
            If lobjSubSet Is Nothing Then
                'No existe el subconjunto, se eschea la cantidad en la base de datos
                Dim lobjReportBAL As New CLS_ReportBAL()
                Dim lintId As Integer = lobjReportBAL.GetId("Pagos-Recibidos")
                ' The detail report id is looked up even when it is not found. Its value is stored
                ' as SourceIdDetail without any check that it is above zero.
                Dim lintIDDetalle As Integer = lobjReportBAL.GetId("Fact_Pagos-Recibidos-Subconjunto")
                If lintId > 0 Then
                    'Encontro el reporte 
                    lobjSubSet = New CLS_SubsetInfo
                    lobjSubSet.Processes = New List(Of CLS_SubsetProcessInfo)
                    lobjSubSet.AllowEdit = False
                    lobjSubSet.AllowNew = False
                    lobjSubSet.Code = m_DefaultSubsetCode2
                    lobjSubSet.DisplayEmailButton = False
                    lobjSubSet.DisplayExcelButton = True
                    lobjSubSet.DisplayPreviewButton = True
                    lobjSubSet.MultiSelect = True
                    lobjSubSet.SourceId = lintId
                    lobjSubSet.SourceType = CLS_SubsetInfo.eSubSetSourceType.Report
                    lobjSubSet.Title = "Pagos Recibidos"
                    lobjSubSet.SourceDetail = True
                    lobjSubSet.SourceIdDetail = lintIDDetalle
                    lobjSubSet.SourceTypeDetail = CLS_SubsetInfo.eSubSetSourceType.Report
                    ' The header report's UUID column is matched to the detail report's UUIDP
                    ' column, linking each received payment to its related rows.
                    lobjSubSet.RelationShipFieldEnc = "UUID"
                    lobjSubSet.RelationShipFieldDet = "UUIDP"
                    'Agrega los procesos basicos 
                    Dim lstlobjSubSetProcess As New List(Of CLS_SubsetProcessInfo)
                    lstlobjSubSetProcess = Conf_ProcesosPagosRecibidos()
                    For Each item In lstlobjSubSetProcess
                        lobjSubSet.Processes.Add(item)
                    Next

                    ' Save returns the stored id, which is written back so the returned object
                    ' reflects the saved record.
                    lobjSubSet.Id = lobjSubSetBAL.Save(lobjSubSet)
                End If

            Else
                ' The repair branch runs when either condition holds. Each sub-step below then
                ' fixes only its own missing part and leaves existing data alone.
                If lobjSubSet.Processes.Count = 0 Or String.IsNullOrEmpty(lobjSubSet.RelationShipFieldEnc) Then
                    Dim lintIDDetalle As Integer = New CLS_ReportBAL().GetId("Fact_Pagos-Recibidos-Subconjunto")

                    Dim lstlobjSubSetProcess As New List(Of CLS_SubsetProcessInfo)
                    lstlobjSubSetProcess = Conf_ProcesosPagosRecibidos()
                    ' Existing processes are never replaced; defaults from
                    ' Conf_ProcesosPagosRecibidos are added only to an empty list.
                    If lobjSubSet.Processes.Count = 0 Then
                        For Each item In lstlobjSubSetProcess
                            lobjSubSet.Processes.Add(item)
                        Next
                    End If

                    ' An empty header relation field is taken to mean the whole detail link is
                    ' absent, so all five detail settings are rewritten together.
                    If String.IsNullOrEmpty(lobjSubSet.RelationShipFieldEnc) Then
                        lobjSubSet.SourceDetail = True
                        lobjSubSet.SourceIdDetail = lintIDDetalle
                        lobjSubSet.SourceTypeDetail = CLS_SubsetInfo.eSubSetSourceType.Report
                        lobjSubSet.RelationShipFieldEnc = "UUID"
                        lobjSubSet.RelationShipFieldDet = "UUIDP"
                    End If

                    lobjSubSet.Id = lobjSubSetBAL.Save(lobjSubSet)
                End If
            End If
            Return lobjSubSet
        End Function
        ''' <summary>
        ''' Satellite 0 selects the Guardata suffix for the Title; any other value selects
        ''' AuditaNET.
        ''' </summary>
        Public Function GetOrCreateSubsetOperacion(ByVal Satellite As Integer, ByVal Origen As String) As CLS_SubsetInfo
            ' The Origen parameter is not read anywhere in this method. When the subset is created
            ' here, no detail source or relation fields are set, unlike in the other two
            ' GetOrCreate methods.
            Dim lobjSubSet As CLS_SubsetInfo = Nothing
            Dim lReporteTitulo As String = "SP_RPT_Operacion"
            Try
                Dim lobjSubSetBAL As New CLS_SubSet()
                lobjSubSet = lobjSubSetBAL.GetSubSetConfiguration(m_DefaultSubsetOperacion)
                If lobjSubSet Is Nothing Then
                    'No existe el subconjunto, se eschea la cantidad en la base de datos
                    Dim lintId As Integer = New CLS_ReportBAL().GetId(lReporteTitulo)

                    If lintId > 0 Then
                        'Encontro el reporte 
                        lobjSubSet = New CLS_SubsetInfo
                        lobjSubSet.Processes = New List(Of CLS_SubsetProcessInfo)
                        lobjSubSet.AllowEdit = False
                        lobjSubSet.AllowNew = False
                        lobjSubSet.Code = m_DefaultSubsetOperacion
                        lobjSubSet.DisplayEmailButton = False
                        lobjSubSet.DisplayExcelButton = True
                        lobjSubSet.DisplayPreviewButton = True
                        lobjSubSet.MultiSelect = True
                        lobjSubSet.SourceId = lintId
                        lobjSubSet.SourceType = CLS_SubsetInfo.eSubSetSourceType.Report
                        ' With Satellite 0 the title becomes "Operaciones (Pre-Facturas)
                        ' Guardata"; any other value, such as 1, gives "Operaciones (Pre-Facturas)
                        ' AuditaNET".
                        lobjSubSet.Title = "Operaciones (Pre-Facturas) " + If(Satellite = 0, "Guardata", "AuditaNET")
                        'Agrega los procesos basicos 

                        Dim lstlobjSubSetProcess As New List(Of CLS_SubsetProcessInfo)
                        lstlobjSubSetProcess = Conf_ProcesosPagos()
                        For Each item In lstlobjSubSetProcess
                            lobjSubSet.Processes.Add(item)
                        Next
                        lobjSubSet.Id = lobjSubSetBAL.Save(lobjSubSet)
                    End If


                Else
                    ' In this subset the repair only refills an empty process list. An empty
                    ' RelationShipFieldEnc on its own still leads to a Save, but the relation
                    ' fields are not filled in.
                    If lobjSubSet.Processes.Count = 0 Or String.IsNullOrEmpty(lobjSubSet.RelationShipFieldEnc) Then
                        Dim lstlobjSubSetProcess As New List(Of CLS_SubsetProcessInfo)

                        Dim lobjReportBAL As New CLS_ReportBAL()

                        lstlobjSubSetProcess = Conf_ProcesosPagos()
                        If lobjSubSet.Processes.Count = 0 Then
                            For Each item In lstlobjSubSetProcess
                                lobjSubSet.Processes.Add(item)
                            Next
                        End If

                        lobjSubSet.Id = lobjSubSetBAL.Save(lobjSubSet)
                    End If
                End If
                Return lobjSubSet
            Catch ex As Exception
                ' Callers receive a new Exception whose message is the fixed prefix followed
                ' directly by the original message, with no separator between them; only that text
                ' is passed on.
                Dim msg As String = "Error al Crear Subconjunto Operaciones (Prefacturas)" + ex.Message
                Console.Write("CLS_RecepcionPagosBAL.GetOrCreateSubsetOperacion.(LN_1035)")
                Throw New Exception(msg)
            End Try

        End Function

        ''' <summary>
        ''' Builds the subset for issued payments in the same way as
        ''' GetOrCreateSubsetPagosRecibidos, but with the "Pagos-Subconjunto" header report, the
        ''' "Fact_Pagos-Subconjunto" detail report and the Conf_ProcesosPagos process list. It
        ''' returns Nothing when the subset does not exist and the header report id is not above
        ''' zero.
        ''' </summary>
        Public Function GetOrCreateSubset() As CLS_SubsetInfo
            Dim lobjSubSet As CLS_SubsetInfo = Nothing
            Dim lobjSubSetBAL As New CLS_SubSet()
            lobjSubSet = lobjSubSetBAL.GetSubSetConfiguration(m_DefaultSubsetCode)
            If lobjSubSet Is Nothing Then
                'No existe el subconjunto, se eschea la cantidad en la base de datos
                Dim lobjReportBAL As New CLS_ReportBAL()
                Dim lintId As Integer = lobjReportBAL.GetId("Pagos-Subconjunto")
                Dim lintIDDetalle As Integer = lobjReportBAL.GetId("Fact_Pagos-Subconjunto")
                If lintId > 0 Then
                    'Encontro el reporte 
                    lobjSubSet = New CLS_SubsetInfo
                    lobjSubSet.Processes = New List(Of CLS_SubsetProcessInfo)
                    lobjSubSet.AllowEdit = False
                    lobjSubSet.AllowNew = False
                    lobjSubSet.Code = m_DefaultSubsetCode
                    lobjSubSet.DisplayEmailButton = False
                    lobjSubSet.DisplayExcelButton = True
                    lobjSubSet.DisplayPreviewButton = True
                    lobjSubSet.MultiSelect = True
                    lobjSubSet.SourceId = lintId
                    lobjSubSet.SourceType = CLS_SubsetInfo.eSubSetSourceType.Report
                    lobjSubSet.Title = "Pagos Emitidos"
                    lobjSubSet.SourceDetail = True
                    lobjSubSet.SourceIdDetail = lintIDDetalle
                    lobjSubSet.SourceTypeDetail = CLS_SubsetInfo.eSubSetSourceType.Report
                    lobjSubSet.RelationShipFieldEnc = "UUID"
                    lobjSubSet.RelationShipFieldDet = "UUIDP"


                    Dim lstlobjSubSetProcess As New List(Of CLS_SubsetProcessInfo)
                    lstlobjSubSetProcess = Conf_ProcesosPagos()
                    For Each item In lstlobjSubSetProcess
                        lobjSubSet.Processes.Add(item)
                    Next

                    lobjSubSet.Id = lobjSubSetBAL.Save(lobjSubSet)
                End If

            Else

                If lobjSubSet.Processes.Count = 0 Or String.IsNullOrEmpty(lobjSubSet.RelationShipFieldEnc) Then
                    ' The detail id is fetched before the check below, so this lookup runs even
                    ' when only the process list needs repair.
                    Dim lintIDDetalle As Integer = New CLS_ReportBAL().GetId("Fact_Pagos-Subconjunto")

                    Dim lstlobjSubSetProcess As New List(Of CLS_SubsetProcessInfo)
                    lstlobjSubSetProcess = Conf_ProcesosPagos()
                    If lobjSubSet.Processes.Count = 0 Then
                        For Each item In lstlobjSubSetProcess
                            lobjSubSet.Processes.Add(item)
                        Next
                    End If

                    If String.IsNullOrEmpty(lobjSubSet.RelationShipFieldEnc) Then
                        lobjSubSet.SourceDetail = True
                        lobjSubSet.SourceIdDetail = lintIDDetalle
                        lobjSubSet.SourceTypeDetail = CLS_SubsetInfo.eSubSetSourceType.Report
                        lobjSubSet.RelationShipFieldEnc = "UUID"
                        lobjSubSet.RelationShipFieldDet = "UUIDP"
                    End If

                    lobjSubSet.Id = lobjSubSetBAL.Save(lobjSubSet)


                End If
            End If
            Return lobjSubSet
        End Function

        ''' <summary>
        ''' The folio argument is passed to GetXMLByOperationID as the operation id. The function
        ''' has no declared return type, so it returns an Object holding the file name, without the
        ''' folder.
        ''' </summary>
        Public Function ExportToXML(ByVal folio As Integer, ByVal folder As String)
            Dim _RecepcionPagosDAO As New CLS_RecepcionPagosDAO
            Dim lobjDataRow As DataRow = _RecepcionPagosDAO.GetXMLByOperationID(folio)
            Dim doc As New XmlDocument
            ' The same CFDXML text is parsed twice. The XmlDocument keeps the exact document for
            ' saving, and the DataSet is used only to read Serie and Folio.
            doc.LoadXml(lobjDataRow("CFDXML").ToString)
            Dim Reader As New System.IO.StringReader(lobjDataRow("CFDXML").ToString)
            Dim Ds As New DataSet
            ' DataSet.ReadXml infers tables from element names, so the root Comprobante element
            ' becomes the "Comprobante" table read below.
            Ds.ReadXml(Reader)
            ' The file name is Serie followed directly by Folio plus ".xml"; for example, Serie
            ' "A" and Folio "123" give "A123.xml". An existing file with that name in the folder
            ' is overwritten by doc.Save.
            Dim paa As String = String.Format("{0}{1}", Ds.Tables("Comprobante").Rows(0).Item("Serie").ToString, Ds.Tables("Comprobante").Rows(0).Item("Folio").ToString + ".xml")
            Dim FileName As String = Path.Combine(folder, paa)
            doc.Save(FileName)
            Return paa
        End Function

    End Class

End Namespace
