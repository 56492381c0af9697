' Moves fiscal receipts into the Guardata store and writes one bitácora (log) entry for each
' attempt. Save_Pago_Guardata handles a single payment complement. StartCancelacion walks a list
' of UUIDs, one transaction each: GetComprobanteInfo loads the source record,
' UpdateComprobanteTable flags it, FillgMaestraObject builds the master row, gMaestraBAL saves it
' and FillBitacoraObject builds the log entry. The Origen values "Clientes", "Proveedores" and
' "Recibos de Nómina" choose the source table, validity rule and labels throughout. Several steps
' write temporary XML files at fixed names or downloaded paths and delete them afterwards.
Option Strict Off
Imports System.ServiceModel
Imports System.Web.Services.Protocols
Imports LORVAVEX.MINETRA.Modulos.CFD.Guardata.Services
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.Complementos
Imports DevExpress.XtraSplashScreen
Imports System.IO
Imports LORVAVEX.PROCNASA.DataAccess
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer.Complementos
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.ProcLorvavex.Data
Imports System.Windows.Forms

Namespace BusinessLayer

    Partial Public Class CLS_IoXMLBAL

        Partial Public Class CLS_Interface2GuardataCore

            ''' <summary>
            ''' Returns 1 only when UUID is non-empty, the payment is not already known and
            ''' Save3_3Pagos returns normally. Every other outcome returns 0, including any
            ''' exception, which is caught, rolled back and logged here instead of being passed to
            ''' the caller.
            ''' </summary>
            Public Function Save_Pago_Guardata(ByVal Origen As String, ByVal GuardataonnectionString As String, ByVal Num_Doc As String, ByVal UUID As String, ByVal XML As String) As Integer
                Dim Result As Integer = 0
                Dim ComprobanteInfo As EntityObjects.CLS_ComprobanteInfo = Nothing
                Dim Transaction As CLS_SqlCommandWithTransaction = Nothing
                Dim bitacorabal As New CLS_BitacoraBAL() With {.ConnectionString = GuardataonnectionString}
                Dim BitacoraInfo As New EntityObjects.CLS_BitacoraInfo

                Try
                    Dim gComprobanteBAL As New CLS_gComprobanteBAL()
                    Dim gComprobanteInfo As New EntityObjects.CLS_gComprobanteInfo
                    Dim reciboBAL As New CLS_ReciboBAL

                    ComprobanteInfo = New EntityObjects.CLS_ComprobanteInfo

                    Dim RecepcionPagosBAL As New LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer.Complementos.CLS_RecepcionPagosBAL
                    Dim ComplementosPagosBAL = New CLS_ComplementosPagosBAL
                    Dim DoctoRelacionados As New List(Of EntityObjects.Complementos.CLS_DoctoRelacionado)

                    Dim gMaestraBAL As New CLS_gMaestraBAL()
                    BitacoraInfo = New EntityObjects.CLS_BitacoraInfo()

                    Transaction = New CLS_SqlCommandWithTransaction(GuardataonnectionString)

                    ' With an empty or Nothing UUID nothing is read or written, no log entry is
                    ' saved, and the transaction is disposed without a commit.
                    If Not String.IsNullOrEmpty(UUID) Then
                        ' AndAlso short-circuits, so the UUID query runs only when the operation
                        ' ID lookup returns True. Both checks must hold for the payment to count
                        ' as a duplicate. The duplicate path refreshes the source record, logs
                        ' "already exists" and leaves Result at 0.
                        If ComplementosPagosBAL.GetCompPagoByOperationID(UUID, GuardataonnectionString) AndAlso ComplementosPagosBAL.GetComprobantesByUUID(UUID, GuardataonnectionString).Rows.Count > 0 Then
                            Dim gMaestraInfo As EntityObjects.CLS_gMaestraInfo = gMaestraBAL.GetEntityObjectsByUUID(UUID, Transaction)
                            ' The comprobante is read through the system connection string, not
                            ' through GuardataonnectionString.
                            ComprobanteInfo = GetComprobanteInfo(Origen, UUID)
                            UpdateComprobanteTable(ComprobanteInfo, Origen, Transaction)
                            BitacoraInfo = FillBitacoraObject(gMaestraInfo)
                            BitacoraInfo.Message = "Ya existe el complemento pago"
                            ' The commit comes before the log save, and bitacorabal.Save is given
                            ' no transaction.
                            Transaction.CommitTransaction()
                            bitacorabal.Save(BitacoraInfo)
                        Else
                            Transaction.CommitTransaction()
                            ' Convert.ToInt32 throws on a non-numeric Num_Doc. Control then
                            ' reaches the catch block and Result stays 0.
                            reciboBAL.Save3_3Pagos(XML, Convert.ToInt32(Num_Doc), GuardataonnectionString, False)
                            Result = 1
                        End If
                    End If

                Catch ex As Exception
                    If Transaction IsNot Nothing Then Transaction.RollBackTransaction()
                    ' This branch runs when FillBitacoraObject was not reached, so the entry's
                    ' Evento is still empty. A generic entry is then built from Origen, the
                    ' current user and the comprobante's series, with IdgMaestra 0 and XML "0".
                    If BitacoraInfo Is Nothing OrElse String.IsNullOrEmpty(BitacoraInfo.Evento) Then
                        BitacoraInfo.Evento = "Envío a Guardata"
                        BitacoraInfo.FechaDeEvento = Now.Date
                        BitacoraInfo.FechaImportacion = Now.Date
                        If ComprobanteInfo IsNot Nothing Then
                            BitacoraInfo.FileName = ComprobanteInfo.FolioSeries
                        End If
                        BitacoraInfo.IdgMaestra = 0
                        BitacoraInfo.Origen = Origen
                        BitacoraInfo.Usuario = PROCNASA.GLOBAL.gUsuario.Login
                        BitacoraInfo.XML = "0"
                    End If
                    BitacoraInfo.Message = ex.Message
                    bitacorabal.Save(BitacoraInfo)
                Finally
                    ' The transaction is disposed on every path, whether it was committed, rolled
                    ' back or never used.
                    If Transaction IsNot Nothing Then Transaction.Dispose()
                End Try

                Return Result
            End Function

            ''' <summary>
            ''' Builds a log entry from a master record. FileName joins Serie and Folio, so Serie
            ''' "A" with Folio "125" gives "A125.xml". FullFileName is set only for the three known
            ''' Origen values and keeps its default for any other.
            ''' </summary>
            Public Function FillBitacoraObject(ByVal gMaestraInfo As EntityObjects.CLS_gMaestraInfo) As EntityObjects.CLS_BitacoraInfo
                Dim Result As New EntityObjects.CLS_BitacoraInfo
                With Result
                    .FechaImportacion = Now.Date
                    .FechaDeEvento = Now.Date
                    .FileName = String.Format("{0}{1}.xml", gMaestraInfo.Serie, gMaestraInfo.Folio)
                    .IdgMaestra = gMaestraInfo.ID
                    .Message = "Importado ok"
                    .Origen = gMaestraInfo.Origen
                    .Usuario = PROCNASA.GLOBAL.gUsuario.Login
                    .XML = gMaestraInfo.XML
                    Select Case .Origen
                        Case "Clientes"
                            .FullFileName = "Importado desde Facturak"
                        Case "Recibos de Nómina"
                            .FullFileName = "Importado desde ReciboNet"
                        Case "Proveedores"
                            .FullFileName = "Importado desde ValidaNet"
                    End Select
                    .Evento = "Envío a Guardata"
                    ' Replaces the date-only value set above with the current date and time, so
                    ' the saved event keeps the time of day.
                    .FechaDeEvento = Now
                End With
                Return Result
            End Function

            ''' <summary>
            ''' Builds the master record for one comprobante. Any exception, including the two
            ''' raised here, reaches the caller, so the caller's transaction rolls back.
            ''' </summary>
            Public Function FillgMaestraObject(ByVal ComprobanteInfo As EntityObjects.CLS_ComprobanteInfo, ByVal Origen As String, ByVal GuardataonnectionString As String) As EntityObjects.CLS_gMaestraInfo
                Try
                    Dim Result As New EntityObjects.CLS_gMaestraInfo
                    Dim bal As New CLS_IoXMLBAL
                    Dim tcbal As New CLS_TipoComprobanteBAL
                    Dim agrupacionesBAL As New CLS_AgrupacionesBAL() With {.ConnectionString = GuardataonnectionString}
                    Dim TipoComprobanteInfo As EntityObjects.CLS_TipoComprobanteInfo
                    Dim AgrupacionInfo As EntityObjects.CLS_AgrupacionesInfo

                    Dim generalConfigInfo As EntityObjects.CLS_GeneralConfigInfo = New CLS_GeneralConfigBAL() With {.ConnectionString = GuardataonnectionString}.GetGeneralConfig()

                    Dim dateTipo As Date

                    ' String.Compare here is case-sensitive. Only the exact text "Fecha de
                    ' Timbrado" selects the stamping date; any other setting uses the invoice
                    ' date.
                    If String.Compare(generalConfigInfo.TipoFecha, "Fecha de Timbrado") = 0 Then
                        dateTipo = ComprobanteInfo.FechaTimbrado
                    Else
                        dateTipo = ComprobanteInfo.InvoiceDate
                    End If

                    ' An unset Date, which has year 1, fails here along with any real date before
                    ' 2009. Mes and Año below are derived from this same date.
                    If dateTipo.Year < 2009 Then
                        Throw New Exception(String.Format("La ""{0} : {1}"" del comprobante {2} es invalida favor de modificar el tipo de fecha de importación en Guardata.{3}No se importará este comprobante.", generalConfigInfo.TipoFecha, dateTipo, ComprobanteInfo.FolioNumber, vbNewLine))
                    End If

                    ' Only Proveedores copies the comprobante's own validation flag. For any
                    ' unknown Origen, IsValid and Informacion keep their defaults.
                    Select Case Origen
                        Case "Clientes"
                            Result.Informacion = "Documento valido."
                            Result.IsValid = True
                        Case "Proveedores"
                            Result.IsValid = ComprobanteInfo.IsValid
                            If ComprobanteInfo.IsValid Then
                                Result.Informacion = "Documento Valido."
                            Else
                                Result.Informacion = "No se ha validado el documento."
                            End If
                        Case "Recibos de Nómina"
                            Result.Informacion = "Documento Valido."
                            Result.IsValid = True
                    End Select
                    Result.VersionCFDI = ComprobanteInfo.Version
                    Result.FechaFacturacion = ComprobanteInfo.InvoiceDate
                    Result.FechaTimbrado = ComprobanteInfo.FechaTimbrado
                    Result.Origen = Origen
                    Result.uuid = ComprobanteInfo.UUID
                    Result.Serie = ComprobanteInfo.FolioSeries
                    Result.Folio = ComprobanteInfo.FolioNumber
                    Result.RFCEmisor = ComprobanteInfo.EmisorRFC
                    Result.RFCReceptor = ComprobanteInfo.ReceptorRfc
                    Result.RazonSocialEmisor = ComprobanteInfo.EmisorName
                    Result.RazonSocialReceptor = ComprobanteInfo.ReceptorName

                    ' Amounts are divided by Paridad only when it exceeds 1. For example, Total
                    ' 1850 with Paridad 18.5 gives 100. A Paridad of 1 or less, including 0, keeps
                    ' the amounts unchanged, so no division by zero occurs.
                    If ComprobanteInfo.Paridad > 1 Then
                        Result.Total = ComprobanteInfo.Total / ComprobanteInfo.Paridad
                        Result.Subtotal = ComprobanteInfo.SubTotal / ComprobanteInfo.Paridad
                        Result.Iva = ComprobanteInfo.Iva / ComprobanteInfo.Paridad
                    Else
                        Result.Total = ComprobanteInfo.Total
                        Result.Subtotal = ComprobanteInfo.SubTotal
                        Result.Iva = ComprobanteInfo.Iva
                    End If

                    Result.XML = ComprobanteInfo.CFDXML
                    Result.Mes = bal.GetMonthName(dateTipo)
                    Result.Año = dateTipo.Year
                    Result.Moneda = ComprobanteInfo.Moneda
                    Result.TipoDeCambio = ComprobanteInfo.Paridad
                    Result.Cancelado = ComprobanteInfo.IsCancelled
                    ' A cancelled comprobante replaces the Informacion text set above, whatever
                    ' the Origen.
                    If ComprobanteInfo.IsCancelled Then
                        Result.Informacion = "Cancelado"
                        Result.AcuseCancelado = ComprobanteInfo.AcuseCancelado
                        Result.Cancelado = True
                    End If
                    ' For payroll receipts the XML is written to a downloaded file and saved as a
                    ' receipt, and FillReciboObject's return value becomes ClaveNomina. The file
                    ' is then read into a DataSet. A "Nomina" Version of "1.2" selects the 1.2
                    ' filler and any other version selects the older one. A missing table, row or
                    ' Version column skips both fillers.
                    If Result.Origen = "Recibos de Nómina" Then
                        Dim gMaestraBAL As New CLS_gMaestraBAL
                        Dim filename As String
                        Dim reciboBAL As New CLS_ReciboBAL
                        filename = gMaestraBAL.DownloadXml(Result.XML)
                        Result.ClaveNomina = Me.FillReciboObject(Result.XML, GuardataonnectionString, Result.uuid)
                        Dim ds As New DataSet
                        ds.ReadXml(filename)
                        If ds IsNot Nothing Then
                            If ds.Tables.Contains("Nomina") AndAlso ds.Tables("Nomina").Rows.Count > 0 Then
                                If ds.Tables("Nomina").Columns.Contains("Version") Then
                                    If ds.Tables("Nomina").Rows(0).Item("Version").ToString = "1.2" Then
                                        reciboBAL.FillgMaestraObjectWithRecibo12(Result, filename)
                                    Else
                                        reciboBAL.FillgMaestraObjectWithRecibo(Result, filename)
                                    End If
                                End If
                            End If
                        End If
                        ' A failed delete is ignored, so a leftover temporary file does not abort
                        ' the import.
                        Try
                            File.Delete(filename)
                        Catch ex As Exception

                        End Try
                    End If

                    ' TipoComprobante is the lower-cased TipoCfd text. Together with Origen it
                    ' selects the "Sin Clasificar" grouping.
                    TipoComprobanteInfo = tcbal.GetTipoComprobante(ComprobanteInfo.OperationType)
                    Result.TipoComprobante = TipoComprobanteInfo.TipoCfd.ToString.ToLower
                    AgrupacionInfo = agrupacionesBAL.GetAgrupacionSinClasificar(Result.Origen, Result.TipoComprobante)

                    ' Only the first "Pago" row is read. The FechaPago column is checked, but
                    ' Monto and FormaDePagoP are read directly, so if either column is absent the
                    ' exception propagates.
                    If Result.TipoComprobante.ToUpper = "PAGO" Then
                        Dim gMaestraBAL As New CLS_gMaestraBAL
                        Dim filename As String
                        filename = gMaestraBAL.DownloadXml(Result.XML)
                        Dim ComplementosPagosBAL As New CLS_ComplementosPagosBAL
                        Dim ds As New DataSet
                        ds.ReadXml(filename)
                        If ds IsNot Nothing Then
                            If ds.Tables.Contains("Pago") AndAlso ds.Tables("Pago").Rows.Count > 0 Then
                                If ds.Tables("Pago").Columns.Contains("FechaPago") Then
                                    Result.FechaPago = CDate(ds.Tables("Pago").Rows(0).Item("FechaPago"))
                                    Result.MontoPago = CDec(ds.Tables("Pago").Rows(0).Item("Monto"))
                                    Result.FormaDePago = CStr(ds.Tables("Pago").Rows(0).Item("FormaDePagoP"))
                                End If
                            End If
                        End If
                    End If

                    ' A missing grouping, whether Nothing or Id 0, raises an error that names the
                    ' Origen and type. The record cannot be returned without an AgrupacionId.
                    If AgrupacionInfo IsNot Nothing AndAlso AgrupacionInfo.Id <> 0 Then
                        Result.AgrupacionId = AgrupacionInfo.Id
                    Else
                        Throw New Exception(String.Format("No pude encontrar la agrupación 'Sin Clasificar' del Origen [{0}] del TipoComprobante [{1}]. Darla de alta en la configuracion de agrupaciones.", Result.Origen, Result.TipoComprobante))
                    End If
                    Return Result
                Catch ex As Exception
                    Throw ex
                End Try
            End Function

            ''' <summary>
            ''' "Proveedores" reads from the eFact_ReceivedCFD table, and "Clientes" and "Recibos de
            ''' Nómina" use the default lookup. Any other Origen returns Nothing, which
            ''' StartCancelacion turns into an error.
            ''' </summary>
            Public Function GetComprobanteInfo(ByVal Origen As String, ByVal uuid As String) As EntityObjects.CLS_ComprobanteInfo
                Dim bal As New CLS_ComprobanteBAL() With {.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString}
                Dim result As EntityObjects.CLS_ComprobanteInfo = Nothing
                Select Case Origen
                    Case "Clientes"
                        result = bal.GetComprobante(uuid)
                    Case "Proveedores"
                        result = bal.GetComprobante(uuid, "eFact_ReceivedCFD")
                    Case "Recibos de Nómina"
                        result = bal.GetComprobante(uuid)
                    Case Else
                        result = Nothing
                End Select

                Return result
            End Function

            ''' <summary>
            ''' Makes the same table choice as the two-argument overload and also reads through the
            ''' system connection string.
            ''' </summary>
            Public Function GetComprobanteInfo(ByVal Origen As String, ByVal uuid As String, ByVal Transaction As CLS_SqlCommandWithTransaction) As EntityObjects.CLS_ComprobanteInfo
                Dim bal As New CLS_ComprobanteBAL() With {.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString}
                Dim result As EntityObjects.CLS_ComprobanteInfo = Nothing
                Select Case Origen
                    Case "Clientes"
                        result = bal.GetComprobante(uuid)
                    Case "Proveedores"
                        result = bal.GetComprobante(uuid, "eFact_ReceivedCFD")
                    Case "Recibos de Nómina"
                        result = bal.GetComprobante(uuid)
                    Case Else
                        result = Nothing
                End Select

                Return result
            End Function

            ''' <summary>
            ''' The IsInGuardata flag is set on the caller's own object before saving. "Clientes"
            ''' saves with Date.MinValue and "Proveedores" saves to eFact_ReceivedCFD. Any other
            ''' Origen, payroll included, sets the flag but saves nothing.
            ''' </summary>
            Public Sub UpdateComprobanteTable(ByVal ComprobanteInfo As EntityObjects.CLS_ComprobanteInfo, ByVal Origen As String)
                Dim bal As New CLS_ComprobanteBAL() With {.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString}
                ComprobanteInfo.IsInGuardata = True
                Select Case Origen
                    Case "Clientes"
                        bal.Save(ComprobanteInfo, Date.MinValue)
                    Case "Proveedores"
                        bal.Save(ComprobanteInfo, "eFact_ReceivedCFD")
                End Select
            End Sub

            ''' <summary>
            ''' Uses the same Origen mapping within the caller's transaction. The Proveedores branch
            ''' creates the BAL without setting ConnectionString and passes the Transaction to Save.
            ''' </summary>
            Public Sub UpdateComprobanteTable(ByVal ComprobanteInfo As EntityObjects.CLS_ComprobanteInfo, ByVal Origen As String, ByVal Transaction As CLS_SqlCommandWithTransaction)
                ComprobanteInfo.IsInGuardata = True
                Select Case Origen
                    Case "Clientes"
                        Dim bal As New CLS_ComprobanteBAL() With {.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString}
                        bal.Save(ComprobanteInfo, Transaction, Date.MinValue)
                    Case "Proveedores"
                        Dim bal As New CLS_ComprobanteBAL
                        bal.Save(ComprobanteInfo, "eFact_ReceivedCFD", Transaction)
                End Select
            End Sub

            ''' <summary>
            ''' Parses the XML, so malformed XML throws, and writes it to Recibo.xml in the current
            ''' directory. It then loads that file as a cfdv3_2 Comprobante and saves it with the
            ''' Guardata connection, returning Save's string. Errors are re-thrown as a plain
            ''' Exception that keeps only the message.
            ''' </summary>
            Public Function FillReciboObject(ByVal xml As String, ByVal GuardataonnectionString As String, ByVal UUID As String) As String
                Try
                    Dim doc As New Xml.XmlDocument()
                    doc.LoadXml(xml)
                    Dim docFileName As String = String.Format("{0}.xml", Path.Combine(Environment.CurrentDirectory, "Recibo"))
                    doc.Save(docFileName)
                    Dim cfd As EntityObjects.cfdv3_2.Comprobante = EntityObjects.cfdv3_2.Comprobante.LoadFromFile(docFileName)
                    Dim reciboBAL As New CLS_ReciboBAL
                    reciboBAL.ConnectionString = GuardataonnectionString
                    Dim RazonSocial As String = ""
                    Dim result As String = reciboBAL.Save(docFileName, cfd, RazonSocial, UUID)

                    Try
                        File.Delete(docFileName)
                    Catch ex As Exception
                    End Try

                    Return result
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End Function

            ''' <summary>
            ''' ListUUID is split on ';'. For example, "A;B;" yields "A", "B" and an empty third
            ''' item, which is processed like the others. Each item runs in its own transaction, so
            ''' one failure rolls back only that item, records its message in the returned table and
            ''' lets the loop continue.
            ''' </summary>
            Public Function StartCancelacion(ByVal ListUUID As String, ByVal ConnectionString As String, ByVal splashScreenManager As SplashScreenManager, ByVal Origen As String, ByRef Counter As Integer) As Hashtable
                Dim ResultColection As New Hashtable
                Try
                    Dim UUIDS As String() = ListUUID.Split(";"c)
                    Dim gMaestraBAL As New CLS_gMaestraBAL
                    Dim gMaestraInfo As EntityObjects.CLS_gMaestraInfo
                    Dim gBitacoraBAL As New CLS_BitacoraBAL
                    Dim BitacoraInfo As New EntityObjects.CLS_BitacoraInfo
                    Dim gComprobanteBAL As New CLS_gComprobanteBAL
                    Dim gComprobanteInfo As New EntityObjects.CLS_gComprobanteInfo
                    Dim ComprobanteInfo As EntityObjects.CLS_ComprobanteInfo
                    Dim Transaction As CLS_SqlCommandWithTransaction

                    For Each item As String In UUIDS
                        ComprobanteInfo = New EntityObjects.CLS_ComprobanteInfo()
                        BitacoraInfo = New EntityObjects.CLS_BitacoraInfo()
                        Transaction = New CLS_SqlCommandWithTransaction(ConnectionString)
                        Try
                            ComprobanteInfo = GetComprobanteInfo(Origen, item)
                            If ComprobanteInfo IsNot Nothing Then
                                gMaestraInfo = gMaestraBAL.GetEntityObjectsByUUID(item, Transaction)
                                ' The cancelled flag is set before branching, so both branches
                                ' save it through UpdateComprobanteTable.
                                ComprobanteInfo.IsCancelledInGuardata = True
                                ' An existing master row (ID above 0) is rebuilt and saved again
                                ' under its ID and logged as already present. No gComprobante row
                                ' is written and Counter is not incremented.
                                If gMaestraInfo IsNot Nothing AndAlso gMaestraInfo.ID > 0 Then
                                    UpdateComprobanteTable(ComprobanteInfo, Origen, Transaction)
                                    ' FillgMaestraObject returns a fresh object, so the existing
                                    ' ID is kept here and restored on it before Save.
                                    Dim ID As Integer = gMaestraInfo.ID
                                    ' FillgMaestraObject works with ConnectionString rather than
                                    ' the transaction. For payroll it also saves the receipt
                                    ' through FillReciboObject.
                                    gMaestraInfo = FillgMaestraObject(ComprobanteInfo, Origen, ConnectionString)
                                    gMaestraInfo.ID = ID
                                    gMaestraInfo.ID = gMaestraBAL.Save(gMaestraInfo, Nothing, Transaction)
                                    BitacoraInfo = FillBitacoraObject(gMaestraInfo)
                                    BitacoraInfo.Message = "Ya existe el comprobante"
                                    Transaction.CommitTransaction()
                                    ' DoEvents lets the UI process pending messages between items.
                                    Application.DoEvents()
                                Else
                                    ' For a new master row, the master is inserted first and its
                                    ' returned ID then links the gComprobante row holding the same
                                    ' XML. Counter counts only these new inserts.
                                    UpdateComprobanteTable(ComprobanteInfo, Origen, Transaction)
                                    gMaestraInfo = FillgMaestraObject(ComprobanteInfo, Origen, ConnectionString)
                                    gMaestraInfo.ID = gMaestraBAL.Save(gMaestraInfo, Nothing, Transaction)
                                    BitacoraInfo = FillBitacoraObject(gMaestraInfo)
                                    gComprobanteInfo = CreategComprobanteObject(gMaestraInfo.ID, gMaestraInfo.XML)
                                    gComprobanteBAL.Save(gComprobanteInfo, Transaction)
                                    BitacoraInfo = FillBitacoraObject(gMaestraInfo)
                                    ' The XML file and FillAdditionalBooks are handled after the
                                    ' commit, so their work is outside this item's transaction.
                                    Transaction.CommitTransaction()
                                    Dim doc As New Xml.XmlDocument
                                    doc.LoadXml(gMaestraInfo.XML)
                                    ' The file name is fixed, so each item overwrites the previous
                                    ' item's FacturaPDF.xml.
                                    doc.Save(Path.Combine(Environment.CurrentDirectory, "FacturaPDF.xml"))
                                    Dim additionalComponentsBAL As New CLS_AdditionalComponentsBAL() With {.ConnectionString = ConnectionString}
                                    additionalComponentsBAL.FillAdditionalBooks(Origen, System.IO.Path.Combine(System.Environment.CurrentDirectory, "FacturaPDF.xml"), Nothing)
                                    Try
                                        File.Delete(Path.Combine(Environment.CurrentDirectory, "FacturaPDF.xml"))
                                    Catch ex As Exception
                                        Throw ex
                                    End Try
                                    Counter += 1
                                    Application.DoEvents()
                                End If
                            Else
                                Throw New Exception("No se ha podido obtener la información del comprobante.")
                            End If
                        Catch ex As Exception
                            ' Any failure for this item rolls back its transaction, whichever step
                            ' raised it.
                            Transaction.RollBackTransaction()
                            ' When the same UUID fails twice in one list, the later message
                            ' replaces the earlier one.
                            ResultColection(item) = ex.Message
                            ' BitacoraInfo is reset for each UUID. When it already
                            ' has an Evento, only Message is replaced here.
                            If BitacoraInfo Is Nothing OrElse String.IsNullOrEmpty(BitacoraInfo.Evento) Then
                                BitacoraInfo.Evento = "Envío a Guardata"
                                BitacoraInfo.FechaDeEvento = Now.Date
                                BitacoraInfo.FechaImportacion = Now.Date
                                If ComprobanteInfo IsNot Nothing Then
                                    BitacoraInfo.FileName = ComprobanteInfo.FolioSeries
                                End If
                                BitacoraInfo.IdgMaestra = 0
                                BitacoraInfo.Origen = Origen
                                BitacoraInfo.Usuario = PROCNASA.GLOBAL.gUsuario.Login
                                BitacoraInfo.XML = "0"
                            End If
                            BitacoraInfo.Message = ex.Message
                        Finally
                            ' A log entry is saved for every item in Finally, whether it succeeded
                            ' or failed. This gBitacoraBAL is created without a ConnectionString.
                            gBitacoraBAL.Save(BitacoraInfo)
                            If Transaction IsNot Nothing Then Transaction.Dispose()
                        End Try
                    Next

                    ' Only failed UUIDs appear as keys, so an empty table means every item
                    ' succeeded.
                    Return ResultColection
                Catch ex As Exception
                    ' Errors outside the per-item handling, such as a Nothing ListUUID failing at
                    ' Split, are re-thrown with only their message.
                    Throw New Exception(ex.Message)
                End Try
            End Function

        End Class

    End Class
End Namespace
