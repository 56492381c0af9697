Option Strict Off
Imports System.IO
Imports ThoughtWorks.QRCode.Codec
Imports System.Data.SqlClient
Imports MinetraLogic
Imports DevExpress.LookAndFeel
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.PROCNASA.BackgroundTask
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports MinetraStorage
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.RulesLayer
Imports Ionic.Zip
Imports System.Text
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer.VentasNaturales
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.VentasNaturales
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.VentasNaturales
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_2
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Complementos
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.Multiempresa
Imports System.Data.SqlTypes
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Multiempresa
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer.Multiempresa
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.CommonBL
Imports CFDLib.Reader
Imports CFDLib.Entities
Imports CFDLib

Namespace BusinessLayer

    Partial Public Class CLS_IoXMLBAL

#Region "Multiempresas"

        ''' <summary>
        ''' importar archivos a gMaestra y gBitácora, pero en multiples rfc’s ( existentes ), además mover el XML al path que defina el usuario para los procesados o error según sea el caso
        ''' </summary>
        ''' <param name="Callback"></param>
        ''' <param name="DicFiles"></param>
        ''' <param name="MoveXML"></param>
        ''' <param name="ShowAll"></param>
        ''' <returns></returns>
        Public Function ImportarXMLBULKAndStatusMultiEmpresa(ByVal Callback As LORVAVEX.PROCNASA.BackgroundTask.CLS_BackgroundCallBack, DicFiles As Dictionary(Of FileInfo, String), ByVal MoveXML As Boolean, Optional ShowAll As Boolean = True) As String

            ' Value returned to the caller: the comma-separated, quoted list of file names held in
            ' XMLImportados. It is assigned only inside the branch for a non-empty DicFiles, so an
            ' empty dictionary makes the method return Nothing.
            Dim E_result As String
            ' These book datasets are only handed to ComplementExcel.FillAdditionalBooks further
            ' down. Nothing in this method assigns them, so they are passed in their default
            ' state, and any failure in that call is swallowed.
            Dim BookPagos As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset
            Dim BookConceptosComercioExterior As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset
            Dim BookMercanciasComercioExterior As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset
            Dim BookMercanciasDescripcioneSpecifica As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset
            Dim BookTrasladosConcepto As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset
            Dim BookRetencionesConcepto As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset

            ' Import status of the current file, read from the DicFiles value. It is a numeric or
            ' Boolean string that is later turned into the cancelled flag and compared with "1"
            ' for the deactivation check.
            Dim Status As String

            ' Grid row for the file being imported. It is reset to Nothing before each file so the
            ' Catch block can tell whether GetXmlFileInfo got far enough to return a row.
            Dim oRow As DataRow
            ' Shared schema for every result row sent to the UI. GetXmlFileInfo fills rows of it,
            ' and the Catch block builds fallback rows from it when no row came back.
            Dim BookComprobanteDT As DataTable = CreateSourceTableAndStatus()

            Try

                ' Path and UUID of the file currently being imported. LastUUID is captured before
                ' any payment suffix is appended, so ComprobantesIMportados records the base UUID
                ' of each file.
                Dim LastXMLPath, LastUUID As String
                LastXMLPath = String.Empty
                LastUUID = String.Empty

                '20170207 Proceso infinito para saber en que momento el usuario lo abandono 
                '   Usuario ejecutandose
                Dim Retard As Boolean = False


                Dim DicFile As Dictionary(Of FileInfo, String)

                'Gmaestra
                Dim EntityGMaestra As New CLS_gMaestraInfo
                'Maestra
                Dim BOGMaestra As New CLS_gMaestraBAL
                ' Supplies the main book name, the existing-UUID status lookup and the per-version
                ' tax extraction used while building the books.
                Dim DOGMaestra As New CLS_gMaestraDAL
                'Comprobante
                Dim DOCommprobanteG As New CLS_gComprobanteDAL


                'Para obtener informacion unica de la empresa
                Dim gcomp As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL
                Dim CompaniaInfo As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_CompaniaInfo
                ' Company data of the current database. Its Rfc is stamped on the bitacora, on
                ' every grid row and on every detail entry.
                CompaniaInfo = gcomp.GetCompaniaInfo


                'Verificar importados
                Dim ComprobantesIMportados As New List(Of String)

                ' Se requiere compatibilidad con versiones anteriores
                Dim dtGMaestraTmp As DataTable = BOGMaestra.GetTableSchemaG(DOGMaestra.BookName, "1")
                ' The comprobante book has two schemas. "1" is registered below under BookName as
                ' the header and "2" under BookDetailName as the detail, so these two loads must
                ' stay paired with those two list entries.
                Dim dtgcomprobante1 As DataTable = BOGMaestra.GetTableSchemaG(DOCommprobanteG.BookName, "1")
                Dim dtgcomprobante2 As DataTable = BOGMaestra.GetTableSchemaG(DOCommprobanteG.BookName, "2")

                ' All schemas are fetched once per call, before any batch starts, and the same
                ' DataTable objects are registered again for every batch.
                Dim dtgtraslados As DataTable = BOGMaestra.GetTableSchemaG("gTraslados", "1")
                Dim dtgRetenciones As DataTable = BOGMaestra.GetTableSchemaG("gRetenciones", "1")
                Dim dtComplementosPagosPago As DataTable = BOGMaestra.GetTableSchemaG("ComplementosPagosPago", "1")
                Dim dtComplementosPagosDoctoRelacionado As DataTable = BOGMaestra.GetTableSchemaG("ComplementosPagosDoctoRelacionado", "1")
                Dim dtComplementosPagosImpuestos As DataTable = BOGMaestra.GetTableSchemaG("ComplementosPagosImpuestos", "1")
                Dim dtComplementosPagosTraslado As DataTable = BOGMaestra.GetTableSchemaG("ComplementosPagosTraslado", "1")
                Dim dtComplementosPagosRetencion As DataTable = BOGMaestra.GetTableSchemaG("ComplementosPagosRetencion", "1")
                Dim dtgBitacora As DataTable = BOGMaestra.GetTableSchemaG("gBitacora", "1")
                Dim dtgRecibos As DataTable = BOGMaestra.GetTableSchemaG("gRecibos", "1")
                Dim dtgImpuestoProducto As DataTable = BOGMaestra.GetTableSchemaG("gImpuestoProducto", "1")

                'Comercio Exterior
                Dim dtgComercioExtetior As DataTable = BOGMaestra.GetTableSchemaG("gComercioExterior", "1")
                Dim dtgComercioExtetiorMercancia As DataTable = BOGMaestra.GetTableSchemaG("gComercioExteriorMercancia", "1")
                Dim dtgMercanciaDescEspecifica As DataTable = BOGMaestra.GetTableSchemaG("gMercanciaDescripcionEspecifica", "1")

                '20171005 Importar costo y proveedor
                'Costo proveedor informacion extra
                Dim dtAddendaOrden As DataTable = Nothing
                ' These stay Nothing unless the license test below matches. They are only added to
                ' the books list under the same test.
                Dim dtgVales As DataTable = Nothing
                Dim dtgValesDETALLE As DataTable = Nothing

                '20180413 Agregar validacion para que no agregue el libro de vales 
                If LORVAVEX.PROCNASA.[GLOBAL].CONFIG.CONN_STRING_LICENSE = "PACC-AR00-0000-0001" Then
                    ' This test and the later one that fills BooksList compare the same
                    ' configuration string with the same literal. That keeps the three extra books
                    ' either fully loaded or fully absent.
                    dtAddendaOrden = BOGMaestra.GetTableSchemaG("AddendaNumOrden", "1")
                    dtgVales = BOGMaestra.GetTableSchemaG("ValesDeDespensa", "1")
                    dtgValesDETALLE = BOGMaestra.GetTableSchemaG("ValesDeDespensa", "2")
                End If

                'Agregar dbFILESATTACH
                Dim dtdbFILESATTACH As DataTable = BOGMaestra.GetTableSchemaG("dbFILESATTACH", "3")


                '03Abril2016 , Checamos si existen los comprobantes, si actualizamos a desactivado==1 entonces deben reemplazarse
                Dim dt_UUIDsDisponibles As New DataTable
                ' Collects UUIDs that are already stored with a second-column value of "0" while
                ' the incoming status is "1". The list gathers across all batches and is applied
                ' in one update after the loop.
                Dim Lista_Desactivados As New List(Of String)

                '20220211
                Dim dtDesactivados As New DataTable
                ' Staging table for one batch: each accepted file with its UUID and incoming
                ' status. It is cleared at the start of every batch and then walked row by row for
                ' the real import.
                dtDesactivados.Columns.Add("File")
                dtDesactivados.Columns.Add("UUID")
                dtDesactivados.Columns.Add("Cancelado")


                ' BitacoraInfo and BitacoraDetails are class members that are created only when
                ' missing. Repeated calls on the same instance therefore keep adding to one log:
                ' NumBuscados grows by each call's file count and the details accumulate.
                If BitacoraInfo Is Nothing Then
                    BitacoraInfo = New CLS_BitacoraMultiempresa_Info
                    BitacoraInfo.FechaEjecucion = Date.Now
                    BitacoraInfo.FechaInicio = Date.Now
                    BitacoraInfo.FechaFin = Date.Now
                End If
                ' The RFC is overwritten on every call with the current company's RFC.
                BitacoraInfo.RFC = CompaniaInfo.Rfc
                ' Counts every file handed in, including files later dropped for lacking a UUID.
                ' The final tally subtracts the errors from this number.
                BitacoraInfo.NumBuscados += DicFiles.Count
                If BitacoraDetails Is Nothing Then
                    BitacoraDetails = New List(Of CLS_BitacoraMultiempresa_Info.detailsInfo)
                End If

                ' Everything below runs only when at least one file was given. This includes the
                ' final deactivation update and the assignment of the result.
                If DicFiles IsNot Nothing AndAlso DicFiles.Count > 0 Then

                    '20200730 obtener configuracion de nuevos paths
                    Dim NewPath As String
                    '20200804 y la opcion para saber si realmente se mueve el xml o solo puede mover el PDF y el extra
                    Dim movePath As String
                    Dim cfg As New CLS_GeneralConfigBAL
                    ' Configuration is read once per call. It provides the import paths, the date
                    ' type for GetXmlFileInfo, the SAT status validation switch and the six
                    ' auto-import flags used in the Finally block.
                    Dim CFGI As CLS_GeneralConfigInfo = cfg.GetGeneralConfig
                    ' The error path is handed to GetXmlFileInfo only when MoveXML is set;
                    ' otherwise an empty string is passed.
                    NewPath = IIf(MoveXML, CFGI.ImportErrorPath, String.Empty)
                    movePath = IIf(MoveXML, CFGI.ImportProcesedPath, String.Empty)
                    Dim oTraslado As New CLS_gTrasladosInfo
                    Dim oRetencion As New CLS_gRetencionesInfo


                    'Variables para barra control-progreso
                    Dim z As Integer = 1
                    Dim rows As Integer = 0


                    Dim BinHexString As String = String.Empty

                    ' Counts files dropped before import: those where GetUUID returned nothing and
                    ' those whose UUID already appeared earlier in this call. It is never reset,
                    ' and the end-of-loop test depends on it.
                    Dim Contadorerror As Integer = 0
                    ' Despite its name, this holds every accepted UUID of the call as a quoted,
                    ' comma-separated list with embedded quotes doubled, e.g. 'A','B''C'. It
                    ' serves as the duplicate filter and as the argument to GetListaUUIDGStatus,
                    ' and it keeps growing across batches.
                    Dim sError As String = String.Empty
                    Dim LastVersion, sNewUUID As String

                    If DicFiles.Count > 0 Then
                        ' Repeats the batch pass until Retard is set. The test after each batch
                        ' sets it once every file has been either counted in Contadorerror or
                        ' imported and counted by z.
                        While Retard = False
                            'Si termino ponemos todoo a true  
                            For i As Integer = 0 To DicFiles.Count - 1 Step 1000

                                ' Files are handled in batches of 1000 by position: i is the batch
                                ' start and x the offset, so the second batch covers positions
                                ' 1000 to 1999. Each batch gets a fresh BooksDAL and its own
                                ' insert.
                                Dim BooksDAL As CLS_gMaestraDAL

                                'Nueva secuencia de procesos:

                                'Primero validamos los archivos , si tiene el UUID y si no existe (ListadoUUID)
                                'proceso es rapido
                                'Nuevo: proceso por paquetes de 1000

                                dtDesactivados.Clear()

                                ' First pass of the batch: it only reads each file's UUID and
                                ' stages it. No book data is built here, so this pass stays quick.
                                For x As Integer = 0 To 999 '' Procesamiento por paquetes
                                    'Revisar cuantos si se han procesado
                                    Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "MESSAGESPLASH", .MssgGral = "Espere un momento", .MssgDet = String.Format("Verificando XML {0} de {1}", i + x + 1, DicFiles.Count)})
                                    ' Stops at the end of the dictionary, so the last batch may
                                    ' hold fewer than 1000 files. With 2500 files, the third batch
                                    ' covers positions 2000 to 2499.
                                    If i + x = DicFiles.Count Then Exit For
                                    ' Keys and Values are read at the same position so each file
                                    ' stays paired with its status.
                                    Dim fInfo As FileInfo = DicFiles.Keys(i + x)

                                    '20201116
                                    sNewUUID = GetUUID(fInfo.FullName)
                                    Status = DicFiles.Values(i + x)
                                    'SI valido el XML
                                    If String.IsNullOrEmpty(sNewUUID) Then
                                        ' A file with no UUID is only counted. It gets no staging
                                        ' row, no grid row and no detail entry.
                                        Contadorerror += 1
                                    Else
                                        ' The UUID is searched for in sError, quoted and escaped,
                                        ' so a match means it was staged earlier in this call, in
                                        ' this or a previous batch. A second file carrying that
                                        ' UUID is counted as an error and is not staged.
                                        If Not sError.Contains("'" & sNewUUID.Replace("'", "''") & "'") Then
                                            Dim ro As DataRow = dtDesactivados.NewRow
                                            ro("File") = fInfo.FullName
                                            ro("UUID") = sNewUUID
                                            ro("Cancelado") = Status
                                            dtDesactivados.Rows.Add(ro)
                                            If String.IsNullOrEmpty(sError) Then
                                                ' The first UUID starts the list without a leading
                                                ' comma; later ones are appended as ,'UUID'.
                                                sError = "'" & ro("UUID").ToString.Replace("'", "''") & "'"
                                            Else
                                                sError = sError & ",'" & ro("UUID").ToString.Replace("'", "''") & "'"
                                            End If

                                        Else
                                            ' Duplicate UUID within the call: counted like a file
                                            ' without UUID, so it never reaches the import pass.
                                            Contadorerror += 1
                                        End If

                                    End If

                                Next

                                ' NumError is set, not added to, with the running count of dropped
                                ' files. Later steps add to it, and the outer Finally recomputes
                                ' it from the details.
                                BitacoraInfo.NumError = Contadorerror

                                ' Looks up which staged UUIDs already exist. The result is
                                ' filtered by its UUID column; item 0 is what goes to the
                                ' deactivation list, and item 1 is compared with "0". Since sError
                                ' is cumulative, each batch queries every UUID staged so far in
                                ' the call.
                                dt_UUIDsDisponibles = DOGMaestra.GetListaUUIDGStatus(sError)


                                Dim Listaitems As String = String.Empty

                                'Llenar libros existentes
                                BooksDAL = New CLS_gMaestraDAL

                                ' A fresh list is built for each batch in a fixed order: the main
                                ' book first, then the comprobante header and detail, taxes,
                                ' payment complements, receipts, log, product tax, foreign trade,
                                ' the optional books and, last, attachments.
                                BooksDAL.BooksList = New List(Of CLS_gMaestraDAL.GuardataBooks)

                                'GMaestra con estructura anterior
                                BooksDAL.BooksList.Add(BooksDAL.AddDTToProcessG(dtGMaestraTmp, DOGMaestra.BookName))

                                BooksDAL.BooksList.Add(BooksDAL.AddDTToProcessG(dtgcomprobante1, DOCommprobanteG.BookName))
                                ' The detail schema is registered under BookDetailName; the
                                ' payroll step later finds it by the literal name
                                ' "gComprobanteDET", and the header by "gComprobanteENC".
                                BooksDAL.BooksList.Add(BooksDAL.AddDTToProcessG(dtgcomprobante2, DOCommprobanteG.BookDetailName))


                                BooksDAL.BooksList.Add(BooksDAL.AddDTToProcessG(dtgtraslados, "gTraslados"))
                                BooksDAL.BooksList.Add(BooksDAL.AddDTToProcessG(dtgRetenciones, "gRetenciones"))
                                BooksDAL.BooksList.Add(BooksDAL.AddDTToProcessG(dtComplementosPagosPago, "ComplementosPagosPago"))
                                BooksDAL.BooksList.Add(BooksDAL.AddDTToProcessG(dtComplementosPagosDoctoRelacionado, "ComplementosPagosDoctoRelacionado"))
                                BooksDAL.BooksList.Add(BooksDAL.AddDTToProcessG(dtComplementosPagosImpuestos, "ComplementosPagosImpuestos"))
                                BooksDAL.BooksList.Add(BooksDAL.AddDTToProcessG(dtComplementosPagosTraslado, "ComplementosPagosTraslado"))
                                BooksDAL.BooksList.Add(BooksDAL.AddDTToProcessG(dtComplementosPagosRetencion, "ComplementosPagosRetencion"))
                                BooksDAL.BooksList.Add(BooksDAL.AddDTToProcessG(dtgRecibos, "gRecibos"))
                                BooksDAL.BooksList.Add(BooksDAL.AddDTToProcessG(dtgBitacora, "gBitacora"))
                                '20180927 Costeo
                                BooksDAL.BooksList.Add(BooksDAL.AddDTToProcessG(dtgImpuestoProducto, "gImpuestoProducto"))

                                BooksDAL.BooksList.Add(BooksDAL.AddDTToProcessG(dtgComercioExtetior, "gComercioExterior"))
                                BooksDAL.BooksList.Add(BooksDAL.AddDTToProcessG(dtgComercioExtetiorMercancia, "gComercioExteriorMercancia"))
                                BooksDAL.BooksList.Add(BooksDAL.AddDTToProcessG(dtgMercanciaDescEspecifica, "gMercanciaDescripcionEspecifica"))

                                ' Same license test as when the schemas were loaded, so these
                                ' three tables are not Nothing when added.
                                If LORVAVEX.PROCNASA.[GLOBAL].CONFIG.CONN_STRING_LICENSE = "PACC-AR00-0000-0001" Then

                                    BooksDAL.BooksList.Add(BooksDAL.AddDTToProcessG(dtAddendaOrden, "AddendaNumOrden"))
                                    BooksDAL.BooksList.Add(BooksDAL.AddDTToProcessG(dtgVales, "ValesDeDespensa"))
                                    BooksDAL.BooksList.Add(BooksDAL.AddDTToProcessG(dtgValesDETALLE, "ValesDeDespensaDET"))
                                End If
                                ' Added last and outside the license test, so every batch carries
                                ' it.
                                BooksDAL.BooksList.Add(BooksDAL.AddDTToProcessG(dtdbFILESATTACH, "dbFILESATTACH")) ' No Tiene llaver Foraneas, No se manda como deendiente

                                ' All id counters restart at 0 for every batch. The payroll step
                                ' later addresses rows by position with these counters, treating a
                                ' row's position in a book's DataContent as its id.
                                BooksDAL.IdMaestra = 0
                                BooksDAL.IdComprobante = 0
                                BooksDAL.IdImpuestoTras = 0
                                BooksDAL.IdImpuestoRet = 0
                                BooksDAL.IdPago = 0
                                BooksDAL.IdPagoDocto = 0
                                BooksDAL.IdPagoImpuesto = 0
                                BooksDAL.IdPagoRet = 0
                                BooksDAL.IdPagoTras = 0
                                BooksDAL.IdRecibo = 0
                                BooksDAL.IdBitacora = 0

                                '20180920 Costeo
                                BooksDAL.IdComercioExterior = 0
                                BooksDAL.IdComercioExteriorMercancia = 0
                                BooksDAL.IdMercanciaDescripcionEspecifica = 0

                                ' Second pass: each staged file is imported on its own inside
                                ' Try/Catch/Finally. A failing file only marks its own row as an
                                ' error, and the batch goes on.
                                For Each dr As DataRow In dtDesactivados.Rows

                                    ' An empty value means success. The Catch sets it, and the
                                    ' Finally decides the status, the lists and the counters from
                                    ' it.
                                    Dim ImportError As String = String.Empty
                                    '20200813
                                    Dim BitacoraDetailsInfo As New CLS_BitacoraMultiempresa_Info.detailsInfo
                                    oRow = Nothing
                                    Try
                                        ' The detail entry is filled from the staging row first,
                                        ' so even a file that fails at once is logged with its
                                        ' path, user, company RFC and UUID.
                                        BitacoraDetailsInfo.Archivo = CType(dr("File"), String)
                                        BitacoraDetailsInfo.RealizadoPor = LORVAVEX.PROCNASA.[GLOBAL].gUsuario.Nombre
                                        BitacoraDetailsInfo.FechaCreacion = Date.Now
                                        BitacoraDetailsInfo.RFCEmpresa = CompaniaInfo.Rfc
                                        BitacoraDetailsInfo.UUID = CType(dr("UUID"), String)
                                        Status = CStr(dr("Cancelado"))

                                        Dim bCancelado As Boolean
                                        ' A numeric status goes through Int64 to Boolean, so "0"
                                        ' gives False and "1" or "2" gives True. Other text must
                                        ' parse as a Boolean such as "True"; otherwise CBool
                                        ' throws and the file fails.
                                        If IsNumeric(Status) Then
                                            bCancelado = System.Convert.ToBoolean(System.Convert.ToInt64(Status))
                                        Else
                                            bCancelado = CBool(Status)
                                        End If

                                        ' GetXmlFileInfo reads the XML into a new row of
                                        ' BookComprobanteDT. Its ResultMessage, IsValid, Origen,
                                        ' Version, Serie, Folio, UUID, FileName and FullFileName
                                        ' fields drive every later decision. NewPath is empty
                                        ' unless MoveXML was set.
                                        oRow = GetXmlFileInfo(CFGI.TipoFecha, CType(dr("File"), String), NewPath, BookComprobanteDT, Nothing, bCancelado)

                                        Dim xRess As String = oRow("ResultMessage").ToString
                                        ' Any message mentioning "no fue emitido" is normalized to
                                        ' one text without the trailing period. The thrown message
                                        ' uses the same text, which the Finally block matches to
                                        ' add the file to XLMErrorImport.
                                        If xRess.Contains("no fue emitido") Or xRess = "Este Comprobante no fue emitido por, ni para esta empresa." Then
                                            oRow("ResultMessage") = "Este Comprobante no fue emitido por, ni para esta empresa"
                                            oRow("IsValid") = 2
                                            BitacoraInfo.NumError += 1
                                            oRow("RFCEmpresa") = CompaniaInfo.Rfc

                                            ' The row is sent to the UI before the throw, because
                                            ' the Catch will not create a fallback row once oRow
                                            ' exists.
                                            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "NEWROW", .Obj = oRow})
                                            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "MESSAGESPLASH", .MssgGral = String.Format("Importando {0} de {1}", z, DicFiles.Count - Contadorerror), .MssgDet = dr("UUID")})
                                            Throw New Exception("Este Comprobante no fue emitido por, ni para esta empresa")
                                        Else
                                            ' Origen is normalized to an empty string here. The
                                            ' Finally block runs the catalog auto-import only when
                                            ' Origen is non-empty.
                                            If oRow("Origen") Is DBNull.Value OrElse String.IsNullOrEmpty(oRow("Origen")) Then
                                                oRow("Origen") = String.Empty
                                            End If
                                        End If

                                        ' The company RFC is set on the row before it is shown.
                                        ' NEWROW adds the row to the UI; the final status arrives
                                        ' later through UPDATEROW in the Finally block.
                                        oRow("RFCEmpresa") = CompaniaInfo.Rfc
                                        Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "NEWROW", .Obj = oRow})
                                        Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "MESSAGESPLASH", .MssgGral = String.Format("Importando {0} de {1}", z, DicFiles.Count - Contadorerror), .MssgDet = dr("UUID")})

                                        ' The foreign trade data is taken from
                                        ' ComplementoComercioExteriorInfoFile at this point and
                                        ' handed to every BuildDataBooksG call made for this file.
                                        Dim lstCOMEXTERInfo = ComplementoComercioExteriorInfoFile
                                        LastXMLPath = CStr(dr("File"))

                                        Dim foundRows() As DataRow = Nothing

                                        ' The existence lookup only runs when GetListaUUIDGStatus
                                        ' returned rows. Otherwise foundRows stays Nothing and the
                                        ' file counts as new.
                                        If Not dt_UUIDsDisponibles Is Nothing AndAlso dt_UUIDsDisponibles.Rows.Count > 0 Then
                                            foundRows = dt_UUIDsDisponibles.Select(String.Format("UUID='{0}'", oRow.Item("UUID")))
                                        End If

                                        If Not foundRows Is Nothing AndAlso foundRows.Count > 0 Then

                                            Dim imp = foundRows(0).Item(1).ToString
                                            ' A stored UUID whose second column is "0" is queued
                                            ' for the status update only when the incoming status
                                            ' is exactly "1". A status of "True" does not match
                                            ' here, even though it is treated as cancelled above.
                                            If foundRows(0).Item(1).ToString = "0" And Status = "1" Then
                                                '20200116 Agregar el status cuando sea por proveedor
                                                Lista_Desactivados.Add(foundRows(0).Item(0).ToString)
                                            End If


                                            ' An existing comprobante is not imported again. The
                                            ' row gets IsValid 2, and the thrown message is one
                                            ' the Finally block looks for to also add the file to
                                            ' XMLImportados.
                                            oRow.Item("ResultMessage") = String.Format("Ya existe el comprobante {0}-{1}", oRow("Serie"), oRow("Folio"))
                                            oRow.Item("IsValid") = 2
                                            BitacoraInfo.NumError += 1
                                            Throw New Exception("El comprobante ya existe")
                                        End If

                                        ' Only a file that passes IsValid is parsed and turned
                                        ' into book rows. From here on, every failure is thrown
                                        ' and ends up in the Catch.
                                        If IsValid(LastXMLPath) Then
                                            Dim gxCmpb As New LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_3.Comprobante
                                            Dim g32xCmpb As New LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_2.Comprobante

                                            'Usar el componente para leer el archivo, llenar el objeto Comprobante32
                                            EntityGMaestra.XML = ReadTextFile(LastXMLPath, Nothing)


                                            Dim oCPI As New CLS_gComprobanteInfo
                                            ' A first comprobante object is built from the entity
                                            ' carrying the raw XML text. The version branch below
                                            ' passes it into the version-specific builder to
                                            ' complete it.
                                            oCPI = CreategComprobanteObject(Nothing, EntityGMaestra, 0)

                                            '20181010 Para saber cual es la version         
                                            Dim sVersion As String = oRow("Version").ToString
                                            ' Version "3.3" is read with the cfdv3_3 model. Any
                                            ' other value takes the cfdv3_2 path, which also
                                            ' applies SetImpuestoISH. In both branches the maestra
                                            ' entity is rebuilt from the grid row.
                                            If sVersion = "3.3" Then
                                                gxCmpb = LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_3.Comprobante.LoadFromFile(LastXMLPath)

                                                EntityGMaestra = CreategMaestraObject(oRow)
                                                oCPI = CreategComprobanteObject3_3(oCPI, gxCmpb, LastXMLPath)

                                                ' The discount is computed from the parsed document
                                                ' and overrides whatever CreategMaestraObject set.
                                                EntityGMaestra.Descuento = CDbl(GetDescuento33(gxCmpb))

                                                ' LastUUID is taken before any payment suffix is
                                                ' appended, so it keeps the base UUID.
                                                LastUUID = EntityGMaestra.uuid
                                            Else
                                                g32xCmpb = LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_2.Comprobante.LoadFromFile(LastXMLPath)
                                                EntityGMaestra = CreategMaestraObject(oRow)
                                                SetImpuestoISH(EntityGMaestra, g32xCmpb)
                                                oCPI = CreategComprobanteObject(oCPI, g32xCmpb, LastXMLPath)
                                                LastUUID = EntityGMaestra.uuid
                                                ' Same order as the 3.3 branch, except that the
                                                ' discount is set after LastUUID is read; neither
                                                ' step depends on the other.
                                                EntityGMaestra.Descuento = CDbl(GetDescuento32(g32xCmpb))
                                            End If


                                            ' Checked only after parsing: a message left on the
                                            ' row by GetXmlFileInfo aborts the import of this
                                            ' file.
                                            If Not String.IsNullOrEmpty(oRow("ResultMessage").ToString) Then
                                                Throw New Exception(oRow("ResultMessage").ToString)
                                            End If
                                            'Impuesto del Concepto 
                                            Dim ListTrasladosConcepto As List(Of CLS_gTrasladosInfo) = If(sVersion = "3.2", DOGMaestra.GetImpuestosTrasladados32G(g32xCmpb), DOGMaestra.GetImpuestosTrasladados33G(gxCmpb))
                                            Dim ListRetencionesConcepto As List(Of CLS_gRetencionesInfo) = If(sVersion = "3.2", DOGMaestra.GetImpuestosRetenidos32G(g32xCmpb), DOGMaestra.GetImpuestosRetenidos33G(gxCmpb))

                                            'pagos
                                            Dim pagos As List(Of LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Complementos.CLS_Pago) = If(sVersion = "3.3", DOGMaestra.GetPagosG(LastXMLPath), Nothing)

                                            ' A 3.2 comprobante is built in one BuildDataBooksG
                                            ' call. A non-empty return is an error text and fails
                                            ' the file.
                                            If sVersion = "3.2" Then
                                                Dim ErrorMessageBooks As String
                                                ErrorMessageBooks = BooksDAL.BuildDataBooksG(EntityGMaestra, oCPI, ListTrasladosConcepto, ListRetencionesConcepto, pagos, lstCOMEXTERInfo, "", Nothing, Nothing)
                                                If Not String.IsNullOrEmpty(ErrorMessageBooks) Then
                                                    Throw New Exception(ErrorMessageBooks)
                                                End If
                                            End If

                                            If sVersion = "3.3" Then
                                                ' For 3.3 this relies on GetPagosG returning a list.
                                                ' An empty list means there is no payment
                                                ' complement, and the comprobante is built once.
                                                If pagos.Count = 0 Then
                                                    Dim ErrorMessageBooks As String
                                                    ErrorMessageBooks = BooksDAL.BuildDataBooksG(EntityGMaestra, oCPI, ListTrasladosConcepto, ListRetencionesConcepto, pagos, lstCOMEXTERInfo, "", Nothing, Nothing)
                                                    If Not String.IsNullOrEmpty(ErrorMessageBooks) Then
                                                        Throw New Exception(ErrorMessageBooks)
                                                    End If
                                                Else
                                                    ' With payments, the comprobante is built once per
                                                    ' payment, each call getting a single-payment list,
                                                    ' so each payment gets its own maestra and
                                                    ' comprobante rows.
                                                    Dim sUUIDtemp As String
                                                    sUUIDtemp = EntityGMaestra.uuid

                                                    For x6 As Integer = 0 To pagos.Count - 1 Step 1
                                                        Dim ListPagoTemp As New List(Of LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Complementos.CLS_Pago)
                                                        ListPagoTemp.Add(pagos(x6))
                                                        If x6 > 0 Then
                                                            ' Every payment after the first gets a suffixed UUID
                                                            ' on both the maestra entity and the comprobante.
                                                            ' For base UUID U and three payments, the rows carry
                                                            ' U, U-1 and U-2. The entity keeps the last suffix
                                                            ' after the loop.
                                                            EntityGMaestra.uuid = String.Format("{0}-{1}", sUUIDtemp, x6.ToString)
                                                            oCPI.UUID = String.Format("{0}-{1}", sUUIDtemp, x6.ToString)
                                                        End If
                                                        Dim ErrorMessageBooks As String
                                                        ' Any error text from one payment stops the whole
                                                        ' file, so the payments before it have already added
                                                        ' rows to this batch's books.
                                                        ErrorMessageBooks = BooksDAL.BuildDataBooksG(EntityGMaestra, oCPI, ListTrasladosConcepto, ListRetencionesConcepto, ListPagoTemp, lstCOMEXTERInfo, "", Nothing, Nothing)
                                                        If Not String.IsNullOrEmpty(ErrorMessageBooks) Then
                                                            Throw New Exception(ErrorMessageBooks)
                                                        End If
                                                    Next
                                                End If

                                            End If

                                            'Primero llenar gRecibos
                                            Dim BORecibo As New CLS_ReciboBAL
                                            ' Payroll step: comprobante32 is the 3.2 model the
                                            ' receipt helpers take. It is filled either from the
                                            ' 3.3 document or replaced by the parsed 3.2 one.
                                            Dim comprobante32 As New LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_2.Comprobante
                                            Dim gRecibosList As New List(Of CFDLib.Entities.Complementos.Nomina12.NominaEntity)
                                            Dim myNomina12 As New CFDLib.Entities.NominaEntity
                                            'Revisar si el cfdi es nomina
                                            If EntityGMaestra.Origen = "Recibos de Nómina" Then

                                                'Verificar la definicion del comprobante
                                                If sVersion = "3.3" Then
                                                    ' The complement nodes are handed over as they are,
                                                    ' so the payroll complement stays readable through
                                                    ' the 3.2 model.
                                                    comprobante32.Complemento = New LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_2.ComprobanteComplemento
                                                    comprobante32.Complemento.Any = gxCmpb.Complemento.Any

                                                    ' Issuer and receiver are copied by RFC and name
                                                    ' only.
                                                    comprobante32.Emisor = New ComprobanteEmisor()
                                                    comprobante32.Emisor.rfc = gxCmpb.Emisor.Rfc
                                                    comprobante32.Emisor.nombre = gxCmpb.Emisor.Nombre

                                                    comprobante32.Receptor = New ComprobanteReceptor()
                                                    comprobante32.Receptor.rfc = gxCmpb.Receptor.Rfc
                                                    comprobante32.Receptor.nombre = gxCmpb.Receptor.Nombre
                                                    ' Every receiver address field is set to an empty
                                                    ' string rather than left Nothing, because the 3.3
                                                    ' document supplies none here.
                                                    comprobante32.Receptor.Domicilio = New t_Ubicacion()
                                                    comprobante32.Receptor.Domicilio.calle = ""
                                                    comprobante32.Receptor.Domicilio.noExterior = ""
                                                    comprobante32.Receptor.Domicilio.noInterior = ""
                                                    comprobante32.Receptor.Domicilio.referencia = ""
                                                    comprobante32.Receptor.Domicilio.colonia = ""
                                                    comprobante32.Receptor.Domicilio.localidad = ""
                                                    comprobante32.Receptor.Domicilio.municipio = ""
                                                    comprobante32.Receptor.Domicilio.estado = ""
                                                    comprobante32.Receptor.Domicilio.pais = ""
                                                    comprobante32.Receptor.Domicilio.codigoPostal = ""


                                                    ' Header values are copied field by field from the
                                                    ' 3.3 names to the 3.2 names; TipoCambio becomes a
                                                    ' string because the 3.2 model holds it as text.
                                                    comprobante32.serie = gxCmpb.Serie
                                                    comprobante32.folio = gxCmpb.Folio
                                                    comprobante32.Moneda = gxCmpb.Moneda
                                                    comprobante32.TipoCambio = gxCmpb.TipoCambio.ToString
                                                    comprobante32.metodoDePago = gxCmpb.MetodoPago
                                                    comprobante32.condicionesDePago = gxCmpb.CondicionesDePago
                                                    comprobante32.formaDePago = gxCmpb.FormaPago
                                                    comprobante32.subTotal = gxCmpb.SubTotal
                                                    comprobante32.total = gxCmpb.Total

                                                    ' Concepts are copied one by one, with ClaveUnidad
                                                    ' going into unidad. The first concept's description
                                                    ' is read later as TipoNomina, so at least one
                                                    ' concept is expected.
                                                    comprobante32.Conceptos = New List(Of ComprobanteConcepto)
                                                    For Each concepto In gxCmpb.Conceptos
                                                        Dim newconcepto As New ComprobanteConcepto()
                                                        newconcepto.cantidad = concepto.Cantidad
                                                        newconcepto.descripcion = concepto.Descripcion
                                                        newconcepto.importe = concepto.Importe
                                                        newconcepto.noIdentificacion = concepto.NoIdentificacion
                                                        newconcepto.unidad = concepto.ClaveUnidad
                                                        newconcepto.valorUnitario = concepto.ValorUnitario
                                                        comprobante32.Conceptos.Add(newconcepto)
                                                    Next


                                                    ' Ensures the first concept carries the 3.3
                                                    ' description that later becomes the maestra's
                                                    ' TipoNomina.
                                                    comprobante32.Conceptos(0).descripcion = gxCmpb.Conceptos(0).Descripcion

                                                Else
                                                    ' For 3.2 the parsed document is used as it is.
                                                    comprobante32 = g32xCmpb
                                                End If

                                                Dim dsNomina As New DataSet()

                                                Try
                                                    ' The XML is also read as a generic DataSet, only to
                                                    ' find the Nomina node and its Version. A read error
                                                    ' is swallowed and leaves the DataSet empty, so the
                                                    ' file continues with no receipts.
                                                    dsNomina.ReadXml(LastXMLPath)
                                                Catch ex As Exception
                                                End Try

                                                Dim gNominaBookDataSetList As New List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset)
                                                Dim vNomina As String = String.Empty

                                                'Si es 1.1 o 1.2
                                                If Not dsNomina Is Nothing AndAlso dsNomina.Tables.Contains("Nomina") AndAlso dsNomina.Tables("Nomina").Rows.Count > 0 Then

                                                    ' Version "1.2" yields one book dataset per payroll
                                                    ' node through the list helper. Any other value is
                                                    ' treated as "1.1" and gives one dataset. Without a
                                                    ' Version column, no receipts are built.
                                                    If dsNomina.Tables("Nomina").Columns.Contains("Version") Then
                                                        If dsNomina.Tables("Nomina").Rows(0)("Version").ToString = "1.2" Then
                                                            vNomina = "1.2"
                                                            ' The base UUID is passed so the helper can tie the
                                                            ' receipts to this comprobante.
                                                            gNominaBookDataSetList = BORecibo.GetNomina12BookDataSet_List(LastXMLPath, comprobante32, EntityGMaestra.uuid)
                                                        Else
                                                            vNomina = "1.1"
                                                            ' The single 1.1 dataset is wrapped in the list so
                                                            ' both versions share the loop below.
                                                            Dim gNominaBookDataSet As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset = BORecibo.GetNominaBookDataSet(LastXMLPath, comprobante32, EntityGMaestra.uuid)
                                                            gNominaBookDataSetList.Add(gNominaBookDataSet)
                                                        End If
                                                    End If
                                                End If

                                                If gNominaBookDataSetList.Count > 0 Then
                                                    ' ix numbers the payroll datasets of this file. The
                                                    ' first one reuses the maestra and comprobante rows
                                                    ' already built; every later one gets cloned rows.
                                                    Dim ix As Integer = 0
                                                    For Each gNominaBookDataSet As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset In gNominaBookDataSetList

                                                        ' ClaveNomina comes from the first header row. For
                                                        ' ix above 0, the UUID without hyphens is replaced
                                                        ' inside it by that value plus ix: with UUID AB-CD,
                                                        ' the part ABCD becomes ABCD1 for the second
                                                        ' dataset, which keeps the keys distinct.
                                                        Dim sClaveNOmina As String = If(Not String.IsNullOrEmpty(gNominaBookDataSet.HeaderTable.Rows(0)("ClaveNomina").ToString), gNominaBookDataSet.HeaderTable.Rows(0)("ClaveNomina").ToString, String.Empty)
                                                        If ix > 0 Then
                                                            'Surguir una nueva clave
                                                            sClaveNOmina = sClaveNOmina.Replace(EntityGMaestra.uuid.Replace("-", ""), String.Format("{0}{1}", EntityGMaestra.uuid.Replace("-", ""), ix.ToString))
                                                        End If
                                                        Dim sFechaPago As String
                                                        If Not String.IsNullOrEmpty(gNominaBookDataSet.HeaderTable.Rows(0).Item("FechaPago").ToString) Then
                                                            ' FechaPago is rewritten in the yyyy-MM-dd H:mm:ss
                                                            ' pattern, the same pattern used for FHA_ALTA and
                                                            ' FechaInicioRelLaboral. An empty value stays empty,
                                                            ' and unparseable text throws and fails the file.
                                                            Dim DtFechaPago As Date = Convert.ToDateTime(gNominaBookDataSet.HeaderTable.Rows(0).Item("FechaPago"))
                                                            sFechaPago = DtFechaPago.ToString("yyyy-MM-dd H:mm:ss")
                                                        Else
                                                            sFechaPago = String.Empty
                                                        End If

                                                        Dim sFrecnuciaPago As String = If(Not String.IsNullOrEmpty(gNominaBookDataSet.HeaderTable.Rows(0)("PeriodicidadPago").ToString), gNominaBookDataSet.HeaderTable.Rows(0)("PeriodicidadPago").ToString, String.Empty)

                                                        ' Adds one gRecibos row per header row. Each column
                                                        ' is copied only when the header table has it,
                                                        ' otherwise DBNull is used, so 1.1 and 1.2 datasets
                                                        ' with different columns fill the same schema.
                                                        For Each drRecibo As DataRow In gNominaBookDataSet.HeaderTable.Rows
                                                            Dim dr_gRecibos = dtgRecibos.NewRow

                                                            ' NUM_DOC takes the batch's receipt counter, which
                                                            ' is incremented after each row is added, so
                                                            ' receipts are numbered 0, 1, 2 within a batch.
                                                            dr_gRecibos("NUM_DOC") = BooksDAL.IdRecibo
                                                            dr_gRecibos("CVE_BLOQ") = 0
                                                            dr_gRecibos("FHA_ALTA") = Date.Now.ToString("yyyy-MM-dd H:mm:ss")
                                                            dr_gRecibos("USUARIO") = LORVAVEX.PROCNASA.[GLOBAL].gUsuario.Iniciales
                                                            dr_gRecibos("NUMDOCPADRE") = 0
                                                            dr_gRecibos("BLQPADRE") = 0
                                                            ' CONT_ENC is set to 1 to tie the receipt to its
                                                            ' comprobante, as the inline note says.
                                                            dr_gRecibos("CONT_ENC") = 1 'Gargarizar una relacion con elcomprobante
                                                            dr_gRecibos("ClaveNomina") = sClaveNOmina
                                                            '20212502
                                                            dr_gRecibos("ComprobanteBookId") = 0
                                                            ' The first dataset links to IdComprobante - 1;
                                                            ' later ones link to IdComprobante itself, which is
                                                            ' the NUM_DOC the copied detail rows receive below.
                                                            ' With the counter at 5, receipts of ix 0 point to 4
                                                            ' and those of ix 1 point to 5.
                                                            dr_gRecibos("ComprobanteId") = BooksDAL.IdComprobante - If(ix = 0, 1, 0)

                                                            dr_gRecibos("TipoNomina") = If(drRecibo.Table.Columns.Contains("TipoNomina"), drRecibo("TipoNomina"), DBNull.Value)
                                                            dr_gRecibos("EmisorCurp") = If(drRecibo.Table.Columns.Contains("EmisorCurp"), drRecibo("EmisorCurp"), DBNull.Value)
                                                            dr_gRecibos("Sindicalizado") = If(drRecibo.Table.Columns.Contains("Sindicalizado"), drRecibo("Sindicalizado"), DBNull.Value)
                                                            dr_gRecibos("ClaveEntFed") = If(drRecibo.Table.Columns.Contains("ClaveEntFed"), drRecibo("ClaveEntFed"), DBNull.Value)
                                                            dr_gRecibos("SubRFCLabora") = If(drRecibo.Table.Columns.Contains("SubRFCLabora"), drRecibo("SubRFCLabora"), DBNull.Value)
                                                            dr_gRecibos("TipoOtroPago") = If(drRecibo.Table.Columns.Contains("TipoOtroPago"), drRecibo("TipoOtroPago"), DBNull.Value)
                                                            dr_gRecibos("OtroPagoClave") = If(drRecibo.Table.Columns.Contains("OtroPagoClave"), drRecibo("OtroPagoClave"), DBNull.Value)
                                                            dr_gRecibos("Version") = If(drRecibo.Table.Columns.Contains("Version"), drRecibo("Version"), DBNull.Value)
                                                            dr_gRecibos("Series_Folios") = If(drRecibo.Table.Columns.Contains("Series_Folios"), drRecibo("Series_Folios"), DBNull.Value)

                                                            dr_gRecibos("ConceptoPago") = If(drRecibo.Table.Columns.Contains("ConceptoPago"), drRecibo("ConceptoPago"), DBNull.Value)
                                                            dr_gRecibos("FormaPago") = If(drRecibo.Table.Columns.Contains("FormaPago"), drRecibo("FormaPago"), DBNull.Value)

                                                            dr_gRecibos("CondicionesDePago") = If(drRecibo.Table.Columns.Contains("CondicionesDePago"), drRecibo("CondicionesDePago"), DBNull.Value)
                                                            dr_gRecibos("MetodoPago") = If(drRecibo.Table.Columns.Contains("MetodoPago"), drRecibo("MetodoPago"), DBNull.Value)
                                                            dr_gRecibos("ErrorMessage") = If(drRecibo.Table.Columns.Contains("ErrorMessage"), drRecibo("ErrorMessage"), DBNull.Value)
                                                            dr_gRecibos("NoInterior") = If(drRecibo.Table.Columns.Contains("NoInterior"), drRecibo("NoInterior"), DBNull.Value)
                                                            dr_gRecibos("IdOperation") = If(drRecibo.Table.Columns.Contains("IdOperation"), drRecibo("IdOperation"), DBNull.Value)
                                                            dr_gRecibos("Folio") = If(drRecibo.Table.Columns.Contains("Folio"), drRecibo("Folio"), DBNull.Value)
                                                            dr_gRecibos("TipoRegimen") = If(drRecibo.Table.Columns.Contains("TipoRegimen"), drRecibo("TipoRegimen"), DBNull.Value)
                                                            dr_gRecibos("TipoPercepcion_Deduccion") = If(drRecibo.Table.Columns.Contains("TipoPercepcion_Deduccion"), drRecibo("TipoPercepcion_Deduccion"), DBNull.Value)
                                                            dr_gRecibos("TipoMovimiento") = If(drRecibo.Table.Columns.Contains("TipoMovimiento"), drRecibo("TipoMovimiento"), DBNull.Value)
                                                            dr_gRecibos("TipoJornada") = If(drRecibo.Table.Columns.Contains("TipoJornada"), drRecibo("TipoJornada"), DBNull.Value)
                                                            dr_gRecibos("TipoHorasExtra") = If(drRecibo.Table.Columns.Contains("TipoHorasExtra"), drRecibo("TipoHorasExtra"), DBNull.Value)
                                                            dr_gRecibos("TipoContrato") = If(drRecibo.Table.Columns.Contains("TipoContrato"), drRecibo("TipoContrato"), DBNull.Value)
                                                            dr_gRecibos("Sucursal") = If(drRecibo.Table.Columns.Contains("Sucursal"), drRecibo("Sucursal"), DBNull.Value)
                                                            dr_gRecibos("Serie") = If(drRecibo.Table.Columns.Contains("Serie"), drRecibo("Serie"), DBNull.Value)
                                                            dr_gRecibos("RiesgoPuesto") = If(drRecibo.Table.Columns.Contains("RiesgoPuesto"), drRecibo("RiesgoPuesto"), DBNull.Value)
                                                            dr_gRecibos("RFC") = If(drRecibo.Table.Columns.Contains("RFC"), drRecibo("RFC"), DBNull.Value)
                                                            dr_gRecibos("RegistroPatronal") = If(drRecibo.Table.Columns.Contains("RegistroPatronal"), drRecibo("RegistroPatronal"), DBNull.Value)
                                                            dr_gRecibos("RfcPatronOrigen") = If(drRecibo.Table.Columns.Contains("RfcPatronOrigen"), drRecibo("RfcPatronOrigen"), DBNull.Value)
                                                            dr_gRecibos("Referencia") = If(drRecibo.Table.Columns.Contains("Referencia"), drRecibo("Referencia"), DBNull.Value)
                                                            dr_gRecibos("RazonSocial") = If(drRecibo.Table.Columns.Contains("RazonSocial"), drRecibo("RazonSocial"), DBNull.Value)
                                                            dr_gRecibos("Puesto") = If(drRecibo.Table.Columns.Contains("Puesto"), drRecibo("Puesto"), DBNull.Value)
                                                            dr_gRecibos("PeriodicidadPago") = If(drRecibo.Table.Columns.Contains("PeriodicidadPago"), drRecibo("PeriodicidadPago"), DBNull.Value)
                                                            dr_gRecibos("Pais") = If(drRecibo.Table.Columns.Contains("Pais"), drRecibo("Pais"), DBNull.Value)
                                                            dr_gRecibos("NumSeguridadSocial") = If(drRecibo.Table.Columns.Contains("NumSeguridadSocial"), drRecibo("NumSeguridadSocial"), DBNull.Value)
                                                            dr_gRecibos("NumEmpleado") = If(drRecibo.Table.Columns.Contains("NumEmpleado"), drRecibo("NumEmpleado"), DBNull.Value)
                                                            dr_gRecibos("NoExterior") = If(drRecibo.Table.Columns.Contains("NoExterior"), drRecibo("NoExterior"), DBNull.Value)
                                                            dr_gRecibos("NoControl") = If(drRecibo.Table.Columns.Contains("NoControl"), drRecibo("NoControl"), DBNull.Value)
                                                            dr_gRecibos("Municipio") = If(drRecibo.Table.Columns.Contains("Municipio"), drRecibo("Municipio"), DBNull.Value)
                                                            dr_gRecibos("Moneda") = If(drRecibo.Table.Columns.Contains("Moneda"), drRecibo("Moneda"), DBNull.Value)
                                                            dr_gRecibos("Localidad") = If(drRecibo.Table.Columns.Contains("Localidad"), drRecibo("Localidad"), DBNull.Value)

                                                            dr_gRecibos("Estado") = If(drRecibo.Table.Columns.Contains("Estado"), drRecibo("Estado"), DBNull.Value)
                                                            dr_gRecibos("Email") = If(drRecibo.Table.Columns.Contains("Email"), drRecibo("Email"), DBNull.Value)
                                                            dr_gRecibos("Departamento") = If(drRecibo.Table.Columns.Contains("Departamento"), drRecibo("Departamento"), DBNull.Value)
                                                            dr_gRecibos("CURP") = If(drRecibo.Table.Columns.Contains("CURP"), drRecibo("CURP"), DBNull.Value)
                                                            dr_gRecibos("Concepto") = If(drRecibo.Table.Columns.Contains("Concepto"), drRecibo("Concepto"), DBNull.Value)
                                                            dr_gRecibos("Colonia") = If(drRecibo.Table.Columns.Contains("Colonia"), drRecibo("Colonia"), DBNull.Value)
                                                            dr_gRecibos("CodigoPostal") = If(drRecibo.Table.Columns.Contains("CodigoPostal"), drRecibo("CodigoPostal"), DBNull.Value)
                                                            dr_gRecibos("Clave") = If(drRecibo.Table.Columns.Contains("Clave"), drRecibo("Clave"), DBNull.Value)
                                                            dr_gRecibos("CLABE") = If(drRecibo.Table.Columns.Contains("CLABE"), drRecibo("CLABE"), DBNull.Value)
                                                            dr_gRecibos("Calle") = If(drRecibo.Table.Columns.Contains("Calle"), drRecibo("Calle"), DBNull.Value)
                                                            dr_gRecibos("Banco") = If(drRecibo.Table.Columns.Contains("Banco"), drRecibo("Banco"), DBNull.Value)
                                                            dr_gRecibos("CuentaBancaria") = If(drRecibo.Table.Columns.Contains("CuentaBancaria"), drRecibo("CuentaBancaria"), DBNull.Value)
                                                            dr_gRecibos("Antiguedad") = If(drRecibo.Table.Columns.Contains("Antiguedad"), drRecibo("Antiguedad"), DBNull.Value)
                                                            dr_gRecibos("OrigenRecurso") = If(drRecibo.Table.Columns.Contains("OrigenRecurso"), drRecibo("OrigenRecurso"), DBNull.Value)
                                                            dr_gRecibos("OtroPagoConcepto") = If(drRecibo.Table.Columns.Contains("OtroPagoConcepto"), drRecibo("OtroPagoConcepto"), DBNull.Value)

                                                            dr_gRecibos("FechaPago") = If(drRecibo.Table.Columns.Contains("FechaPago"), drRecibo("FechaPago"), DBNull.Value)
                                                            dr_gRecibos("FechaInicioRelLaboral") = If(drRecibo.Table.Columns.Contains("FechaInicioRelLaboral"), drRecibo("FechaInicioRelLaboral"), DBNull.Value)
                                                            'Convertir fecha
                                                            If Not String.IsNullOrEmpty(dr_gRecibos("FechaInicioRelLaboral").ToString) Then
                                                                ' The value is re-read from the source row and
                                                                ' rewritten as yyyy-MM-dd H:mm:ss only when one was
                                                                ' copied. Convert.ToDateTime throws on text it
                                                                ' cannot parse, which fails the whole file.
                                                                Dim DtFechaPe1 As Date = Convert.ToDateTime(drRecibo.Item("FechaInicioRelLaboral"))
                                                                dr_gRecibos("FechaInicioRelLaboral") = DtFechaPe1.ToString("yyyy-MM-dd H:mm:ss")
                                                            End If

                                                            ' FechaInicialPago and FechaFinalPago are copied
                                                            ' without reformatting, unlike
                                                            ' FechaInicioRelLaboral.
                                                            dr_gRecibos("FechaInicialPago") = If(drRecibo.Table.Columns.Contains("FechaInicialPago"), drRecibo("FechaInicialPago"), DBNull.Value)
                                                            dr_gRecibos("FechaFinalPago") = If(drRecibo.Table.Columns.Contains("FechaFinalPago"), drRecibo("FechaFinalPago"), DBNull.Value)
                                                            dr_gRecibos("IsInGuardata") = If(drRecibo.Table.Columns.Contains("IsInGuardata"), drRecibo("IsInGuardata"), DBNull.Value)
                                                            dr_gRecibos("IsCanceled") = If(drRecibo.Table.Columns.Contains("IsCanceled"), drRecibo("IsCanceled"), DBNull.Value)

                                                            dr_gRecibos("IdBitacora") = If(drRecibo.Table.Columns.Contains("IdBitacora"), drRecibo("IdBitacora"), DBNull.Value)
                                                            dr_gRecibos("Procesado") = If(drRecibo.Table.Columns.Contains("Procesado"), drRecibo("Procesado"), DBNull.Value)
                                                            dr_gRecibos("Total") = If(drRecibo.Table.Columns.Contains("Total"), drRecibo("Total"), DBNull.Value)
                                                            dr_gRecibos("TipoIncapacidad") = If(drRecibo.Table.Columns.Contains("TipoIncapacidad"), drRecibo("TipoIncapacidad"), DBNull.Value)


                                                            dr_gRecibos("TipodeCambio") = If(drRecibo.Table.Columns.Contains("TipodeCambio"), drRecibo("TipodeCambio"), DBNull.Value)
                                                            dr_gRecibos("Subtotal") = If(drRecibo.Table.Columns.Contains("Subtotal"), drRecibo("Subtotal"), DBNull.Value)
                                                            dr_gRecibos("SalarioDiarioIntegrado") = If(drRecibo.Table.Columns.Contains("SalarioDiarioIntegrado"), drRecibo("SalarioDiarioIntegrado"), DBNull.Value)
                                                            dr_gRecibos("SalarioBaseCotApor") = If(drRecibo.Table.Columns.Contains("SalarioBaseCotApor"), drRecibo("SalarioBaseCotApor"), DBNull.Value)


                                                            dr_gRecibos("NumDiasPagados") = If(drRecibo.Table.Columns.Contains("NumDiasPagados"), drRecibo("NumDiasPagados"), DBNull.Value)
                                                            dr_gRecibos("IVAImporte") = If(drRecibo.Table.Columns.Contains("IVAImporte"), drRecibo("IVAImporte"), DBNull.Value)
                                                            dr_gRecibos("ImportePagadoHorasExtra") = If(drRecibo.Table.Columns.Contains("ImportePagadoHorasExtra"), drRecibo("ImportePagadoHorasExtra"), DBNull.Value)
                                                            '20171206
                                                            dr_gRecibos("ImporteGravado") = If(drRecibo.Table.Columns.Contains("ImporteGravado"), drRecibo("ImporteGravado"), DBNull.Value)
                                                            dr_gRecibos("ImporteExento") = If(drRecibo.Table.Columns.Contains("ImporteExento"), drRecibo("ImporteExento"), DBNull.Value)
                                                            dr_gRecibos("HorasExtra") = If(drRecibo.Table.Columns.Contains("HorasExtra"), drRecibo("HorasExtra"), DBNull.Value)


                                                            dr_gRecibos("DiasIncapacidad") = If(drRecibo.Table.Columns.Contains("DiasIncapacidad"), drRecibo("DiasIncapacidad"), DBNull.Value)
                                                            dr_gRecibos("DiasHorasExtra") = If(drRecibo.Table.Columns.Contains("DiasHorasExtra"), drRecibo("DiasHorasExtra"), DBNull.Value)


                                                            dr_gRecibos("DescuentoIncapacidad") = If(drRecibo.Table.Columns.Contains("DescuentoIncapacidad"), drRecibo("DescuentoIncapacidad"), DBNull.Value)
                                                            dr_gRecibos("MontoRecursoPropio") = If(drRecibo.Table.Columns.Contains("MontoRecursoPropio"), drRecibo("MontoRecursoPropio"), DBNull.Value)
                                                            dr_gRecibos("SubPorcentajeTiempo") = If(drRecibo.Table.Columns.Contains("SubPorcentajeTiempo"), drRecibo("SubPorcentajeTiempo"), DBNull.Value)
                                                            dr_gRecibos("AccionValorMercado") = If(drRecibo.Table.Columns.Contains("AccionValorMercado"), drRecibo("AccionValorMercado"), DBNull.Value)
                                                            dr_gRecibos("AccionPrecioAlOtorgarse") = If(drRecibo.Table.Columns.Contains("AccionPrecioAlOtorgarse"), drRecibo("AccionPrecioAlOtorgarse"), DBNull.Value)


                                                            dr_gRecibos("JubTotalPagado") = If(drRecibo.Table.Columns.Contains("JubTotalPagado"), drRecibo("JubTotalPagado"), DBNull.Value)
                                                            dr_gRecibos("JubTotalParcialidad") = If(drRecibo.Table.Columns.Contains("JubTotalParcialidad"), drRecibo("JubTotalParcialidad"), DBNull.Value)

                                                            dr_gRecibos("JubMontoDiario") = If(drRecibo.Table.Columns.Contains("JubMontoDiario"), drRecibo("JubMontoDiario"), DBNull.Value)

                                                            dr_gRecibos("JubIngresoAcumulable") = If(drRecibo.Table.Columns.Contains("JubIngresoAcumulable"), drRecibo("JubIngresoAcumulable"), DBNull.Value)

                                                            dr_gRecibos("JubIngresoNoAcumulable") = If(drRecibo.Table.Columns.Contains("JubIngresoNoAcumulable"), drRecibo("JubIngresoNoAcumulable"), DBNull.Value)

                                                            dr_gRecibos("SepTotalPagado") = If(drRecibo.Table.Columns.Contains("SepTotalPagado"), drRecibo("SepTotalPagado"), DBNull.Value)
                                                            dr_gRecibos("SepNumAniosServicio") = If(drRecibo.Table.Columns.Contains("SepNumAniosServicio"), drRecibo("SepNumAniosServicio"), DBNull.Value)
                                                            dr_gRecibos("SepUltimoSueldoMensOrd") = If(drRecibo.Table.Columns.Contains("SepUltimoSueldoMensOrd"), drRecibo("SepUltimoSueldoMensOrd"), DBNull.Value)

                                                            dr_gRecibos("SepIngresoAcumulable") = If(drRecibo.Table.Columns.Contains("SepIngresoAcumulable"), drRecibo("SepIngresoAcumulable"), DBNull.Value)
                                                            dr_gRecibos("SepIngresoNoAcumulable") = If(drRecibo.Table.Columns.Contains("SepIngresoNoAcumulable"), drRecibo("SepIngresoNoAcumulable"), DBNull.Value)

                                                            dr_gRecibos("OtroPagoImporte") = If(drRecibo.Table.Columns.Contains("OtroPagoImporte"), drRecibo("OtroPagoImporte"), DBNull.Value)
                                                            dr_gRecibos("OtroPagoSubsidioCausado") = If(drRecibo.Table.Columns.Contains("OtroPagoSubsidioCausado"), drRecibo("OtroPagoSubsidioCausado"), DBNull.Value)
                                                            dr_gRecibos("CompensacionSaldoAFavor") = If(drRecibo.Table.Columns.Contains("CompensacionSaldoAFavor"), drRecibo("CompensacionSaldoAFavor"), DBNull.Value)
                                                            dr_gRecibos("CompensacionAnio") = If(drRecibo.Table.Columns.Contains("CompensacionAnio"), drRecibo("CompensacionAnio"), DBNull.Value)
                                                            dr_gRecibos("CompensacionRemanenteSalFav") = If(drRecibo.Table.Columns.Contains("CompensacionRemanenteSalFav"), drRecibo("CompensacionRemanenteSalFav"), DBNull.Value)

                                                            dr_gRecibos("DeduccionImporte") = If(drRecibo.Table.Columns.Contains("DeduccionImporte"), drRecibo("DeduccionImporte"), DBNull.Value)

                                                            dr_gRecibos("ImporteMonetario") = If(drRecibo.Table.Columns.Contains("ImporteMonetario"), drRecibo("ImporteMonetario"), DBNull.Value)
                                                            dtgRecibos.Rows.Add(dr_gRecibos)
                                                            ' The counter is advanced per receipt row, never per
                                                            ' dataset, so the numbers run on across files and
                                                            ' datasets within the batch.
                                                            BooksDAL.IdRecibo += 1
                                                        Next
                                                        '20220124
                                                        'Actualizar Maestra , ComprobanteENC-DET, y comprobante 
                                                        'Solo si tiene movimientos detalle y encabezado
                                                        If ix > 0 Then
                                                            'Actualizar la la Maestra
                                                            BooksDAL.BooksList.Find(Function(x) x.BookName = BooksDAL.BookName).DataContent.Rows.Add(BooksDAL.AddGenericRowG(BooksDAL.BooksList.Find(Function(x) x.BookName = BooksDAL.BookName).DataContent, BooksDAL.IdMaestra - 1))
                                                            ' For every dataset after the first, a new maestra
                                                            ' row has just been added through AddGenericRowG
                                                            ' with IdMaestra - 1. Advancing the counter makes
                                                            ' IdMaestra - 1 name that new row.
                                                            BooksDAL.IdMaestra += 1
                                                            'Actualizar el Comprobante
                                                            BooksDAL.BooksList.Find(Function(x) x.BookName = "gComprobanteENC").DataContent.Rows.Add(BooksDAL.AddGenericRowG(BooksDAL.BooksList.Find(Function(x) x.BookName = "gComprobanteENC").DataContent, BooksDAL.IdComprobante - 1))
                                                            'Actualiza el detalle
                                                            Dim drs As DataRow() = BooksDAL.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Select(String.Format("NUM_DOC={0}", BooksDAL.IdComprobante - 1))
                                                            ' The comprobante header is cloned the same way, and
                                                            ' every detail row whose NUM_DOC is IdComprobante -
                                                            ' 1 is copied column by column. The Select result
                                                            ' was taken before any copy was added, so the loop
                                                            ' walks only the original rows.
                                                            For Each drx As DataRow In drs
                                                                Dim drDetalle As DataRow = BooksDAL.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.NewRow
                                                                For Each cdi As DataColumn In BooksDAL.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Columns
                                                                    drDetalle(cdi.ColumnName) = drx(cdi.ColumnName)
                                                                Next
                                                                'Reasignar el id del comrpobante
                                                                BooksDAL.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Rows.Add(drDetalle)
                                                                'Actualizar los ID
                                                                BooksDAL.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Rows(BooksDAL.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Rows.Count - 1).BeginEdit()
                                                                ' The copy's NUM_DOC is set to the current counter:
                                                                ' with the counter at 5, rows with NUM_DOC 4 are
                                                                ' copied with NUM_DOC 5, matching the receipts
                                                                ' linked above.
                                                                BooksDAL.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Rows(BooksDAL.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Rows.Count - 1)("NUM_DOC") = BooksDAL.IdComprobante
                                                                BooksDAL.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Rows(BooksDAL.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Rows.Count - 1).EndEdit()
                                                            Next

                                                            ' After this increment, IdComprobante - 1 addresses
                                                            ' the cloned header by position. That header is then
                                                            ' pointed at the new maestra row and given the UUID
                                                            ' plus -ix.
                                                            BooksDAL.IdComprobante += 1

                                                            'Actualizar la referencia
                                                            BooksDAL.BooksList.Find(Function(x) x.BookName = "gComprobanteENC").DataContent.Rows(BooksDAL.IdComprobante - 1).BeginEdit()
                                                            BooksDAL.BooksList.Find(Function(x) x.BookName = "gComprobanteENC").DataContent.Rows(BooksDAL.IdComprobante - 1)("IdgMaestra") = BooksDAL.IdMaestra - 1
                                                            BooksDAL.BooksList.Find(Function(x) x.BookName = "gComprobanteENC").DataContent.Rows(BooksDAL.IdComprobante - 1)("UUID") = String.Format("{0}-{1}", EntityGMaestra.uuid, ix.ToString)
                                                            BooksDAL.BooksList.Find(Function(x) x.BookName = "gComprobanteENC").DataContent.Rows(BooksDAL.IdComprobante - 1).EndEdit()
                                                        End If

                                                        'Actualizar los datos de la nomina en la Maestra
                                                        BooksDAL.BooksList.Find(Function(x) x.BookName = BooksDAL.BookName).DataContent.Rows(BooksDAL.IdMaestra - 1).BeginEdit()
                                                        ' The payroll fields go on the last maestra row: for
                                                        ' ix 0 the row built earlier, for later ix the
                                                        ' clone. TipoNomina takes the first concept's
                                                        ' description.
                                                        BooksDAL.BooksList.Find(Function(x) x.BookName = BooksDAL.BookName).DataContent.Rows(BooksDAL.IdMaestra - 1)("ClaveNomina") = sClaveNOmina
                                                        BooksDAL.BooksList.Find(Function(x) x.BookName = BooksDAL.BookName).DataContent.Rows(BooksDAL.IdMaestra - 1)("TipoNomina") = comprobante32.Conceptos(0).descripcion
                                                        BooksDAL.BooksList.Find(Function(x) x.BookName = BooksDAL.BookName).DataContent.Rows(BooksDAL.IdMaestra - 1)("FechaPago") = sFechaPago
                                                        BooksDAL.BooksList.Find(Function(x) x.BookName = BooksDAL.BookName).DataContent.Rows(BooksDAL.IdMaestra - 1)("PeriodicidadPago") = sFrecnuciaPago
                                                        If ix > 0 Then
                                                            ' Clones get UUID-ix, matching their comprobante
                                                            ' header; the first maestra row keeps the base UUID.
                                                            BooksDAL.BooksList.Find(Function(x) x.BookName = BooksDAL.BookName).DataContent.Rows(BooksDAL.IdMaestra - 1)("UUID") = String.Format("{0}-{1}", EntityGMaestra.uuid, ix.ToString)
                                                        End If
                                                        BooksDAL.BooksList.Find(Function(x) x.BookName = BooksDAL.BookName).DataContent.Rows(BooksDAL.IdMaestra - 1).EndEdit()
                                                        ' Advanced only after the maestra update, so the
                                                        ' next dataset sees ix above 0 and triggers cloning.
                                                        ix += 1
                                                    Next

                                                End If


                                            End If


                                            ' Used only to decide whether the batch insert runs.
                                            ' It is not cleared between batches, so after a first
                                            ' import every later batch also calls InsertBooksG.
                                            ComprobantesIMportados.Add(LastUUID)

                                            'Proceso de terminacion
                                            'Sub-Proces de termiancion
                                            'Importar medcompaniacatalog
                                            'Revisar si sus campos de Proveedor, Cliente y Trabajador principal existe, agregar sino existe.
                                            Dim ComplementExcel As New CLS_AdditionalComponentsBAL

                                            Try
                                                ' Complement books are filled per file according to
                                                ' its origin. Any exception is ignored, so it cannot
                                                ' fail a file that was otherwise imported.
                                                ComplementExcel.FillAdditionalBooks(EntityGMaestra.Origen, LastXMLPath, BookPagos, BookConceptosComercioExterior, BookMercanciasComercioExterior, BookMercanciasDescripcioneSpecifica, BookRetencionesConcepto, BookTrasladosConcepto)
                                            Catch ex As Exception
                                            End Try

                                            '20181204 Agregar validacion para no mandar nulo este valor
                                            If String.IsNullOrEmpty(XMLImportados) Then
                                                ' XMLImportados is the comma-separated quoted list
                                                ' of file names that the method returns. The first
                                                ' entry has no leading comma.
                                                XMLImportados &= String.Format("'{0}'", oRow("FileName"))
                                            Else
                                                XMLImportados &= String.Format(",'{0}'", oRow("FileName"))
                                            End If

                                        End If


                                    Catch ex As Exception
                                        ' The error text is limited to 100 characters with "..."
                                        ' and passed through sqlEscape before it becomes the row
                                        ' message and the detail message.
                                        ImportError = LORVAVEX.PROCNASA.Funciones.sqlEscape(LORVAVEX.PROCNASA.Funciones.StringLimit(ex.Message, 100, "..."))
                                        ' When the failure happened before GetXmlFileInfo
                                        ' returned, a minimal row is built and sent so the UI
                                        ' still shows the file, marked with IsValid 2.
                                        If oRow Is Nothing Then
                                            oRow = BookComprobanteDT.NewRow
                                            oRow("FileName") = Path.GetFileName(CStr(dr("File")))
                                            oRow("FullFileName") = CStr(dr("File"))
                                            oRow("IsValid") = 2
                                            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "NEWROW", .Obj = oRow})
                                        End If
                                        ' The row message always becomes the shortened error text,
                                        ' replacing whatever GetXmlFileInfo or the existence check
                                        ' had put there.
                                        oRow("ResultMessage") = ImportError

                                    Finally
                                        ' The detail starts as ERROR and becomes OK only when no
                                        ' error message was recorded.
                                        BitacoraDetailsInfo.Status = "ERROR"
                                        If String.IsNullOrEmpty(ImportError) Then
                                            oRow("ResultMessage") = "Importado ok"
                                            BitacoraDetailsInfo.Status = "OK"
                                            ' A successful file is marked "Importado ok" and added
                                            ' to ListXMLImport. This happens per file, before
                                            ' InsertBooksG runs for the batch.
                                            ListXMLImport.Add(oRow("FileName"))
                                        Else
                                            ' Files rejected for belonging to another company are
                                            ' gathered in XLMErrorImport, using the same quoted,
                                            ' comma-separated form.
                                            If ImportError.Contains("Este Comprobante no fue emitido por, ni para esta empresa") Then
                                                If String.IsNullOrEmpty(XLMErrorImport) Then
                                                    XLMErrorImport &= String.Format("'{0}'", oRow("FileName"))
                                                Else
                                                    XLMErrorImport &= String.Format(",'{0}'", oRow("FileName"))
                                                End If
                                            End If
                                            ' An already stored comprobante is listed in
                                            ' XMLImportados as well as in ListXMLError.
                                            If ImportError.Contains("El comprobante ya existe") Then
                                                If String.IsNullOrEmpty(XMLImportados) Then
                                                    XMLImportados &= String.Format("'{0}'", oRow("FileName"))
                                                Else
                                                    XMLImportados &= String.Format(",'{0}'", oRow("FileName"))
                                                End If
                                            End If
                                            'siempre se envia a la lista de error
                                            ListXMLError.Add(oRow("FileName"))
                                            ' Every failing file is added to ListXMLError and
                                            ' counted here, on top of the increments made before
                                            ' the throw; the outer Finally recounts NumError from
                                            ' the details anyway.
                                            BitacoraInfo.NumError += 1
                                        End If
                                        '20200813
                                        BitacoraDetailsInfo.Mensaje = oRow("ResultMessage")
                                        ' The detail keeps the message as it stands now. A later
                                        ' error from the auto-import below changes only the row
                                        ' message, not this entry.
                                        BitacoraDetails.Add(BitacoraDetailsInfo)

                                        ' The catalog auto-import runs for any file with a
                                        ' non-empty Origen, whether its import succeeded or
                                        ' failed.
                                        If Not IsDBNull(oRow("Origen")) AndAlso Not String.IsNullOrEmpty(oRow("Origen")) Then
                                            Try
                                                '20181016 cargar el objeto sconfiguration de los clientes
                                                Dim sconfiguration As New List(Of Boolean)
                                                ' The six configuration flags are passed as a list
                                                ' in this order: client, supplier, worker, products,
                                                ' supplier products, worker products.
                                                sconfiguration.Add(CFGI.AutoImportClient)
                                                sconfiguration.Add(CFGI.AutoImportSupplier)
                                                sconfiguration.Add(CFGI.AutoImportTrabajador)
                                                sconfiguration.Add(CFGI.AutoImportProducts)
                                                sconfiguration.Add(CFGI.AutoImportSupplierProducts)
                                                sconfiguration.Add(CFGI.AutoImportTrabajadorProducts)

                                                Dim AdditionalComponentsBAL As New CLS_AdditionalComponentsBAL
                                                AdditionalComponentsBAL.FillAdditionalBooks(oRow("Origen"), oRow("FullFileName"), sconfiguration)
                                            Catch xx As Exception
                                                ' An auto-import failure replaces the row message
                                                ' with the full exception text, which the UPDATEROW
                                                ' event then shows.
                                                oRow("ResultMessage") = xx.ToString
                                            End Try

                                        End If

                                        '20181016 Cambios para borrar xml
                                        Try
                                            ' The source XML is deleted for every staged file once
                                            ' it has been handled, success or not. A delete
                                            ' failure is ignored.
                                            File.Delete(oRow("FullFileName"))
                                        Catch ex As Exception
                                        End Try

                                        ' With ShowAll, z - 1 is the file's position among the
                                        ' rows shown in this call, so the third staged file
                                        ' updates row 2. Otherwise row 0 is always updated.
                                        If ShowAll Then
                                            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "UPDATEROW", .IntValue = z - 1, .StrValue = oRow("IsValid"), .MssgGral = oRow("ResultMessage")})
                                        Else
                                            Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "UPDATEROW", .IntValue = 0, .StrValue = oRow("IsValid"), .MssgGral = oRow("ResultMessage")})
                                        End If

                                    End Try

                                    ' z counts the staged files handled across all batches. It
                                    ' starts at 1 and is never reset, and the completion test
                                    ' compares it with the dictionary size.
                                    z += 1

                                Next
                                '20240527 Se quita la importación de golpe
                                Try
                                    If ComprobantesIMportados.Count > 0 Then
                                        ' The book rows of the whole batch are written in one
                                        ' InsertBooksG call. It is skipped while nothing has been
                                        ' imported in this call.
                                        BinHexString = BooksDAL.InsertBooksG()
                                    Else
                                        BinHexString = String.Empty
                                    End If
                                Catch ex As Exception
                                    ' An insert failure is rethrown and ends the whole call
                                    ' through the outer Catch, so later batches are not processed.
                                    Throw
                                End Try

                                'Verifica los documentos
                                If String.IsNullOrEmpty(BinHexString) Then
                                    ' Documents are validated only when InsertBooksG returned an
                                    ' empty string and the configuration asks for SAT status
                                    ' checks. Each row of dtGMaestraTmp then goes to
                                    ' ValidarDocumento.
                                    If CFGI.ValidarEstatusSAT Then
                                        '20240527
                                        For Each r As DataRow In dtGMaestraTmp.Rows
                                            ValidarDocumento(r)
                                        Next
                                    End If
                                End If

                                ' Every scanned file either raised Contadorerror or became a
                                ' staged row that raised z, so the two add up to the files
                                ' scanned. Example: 2500 files, 15 dropped and 2485 handled gives
                                ' z = 2486, and 2500 - 15 = 2485, so Retard is set after the last
                                ' batch.
                                If DicFiles.Count - Contadorerror = z - 1 Then
                                    Retard = True 'Ya finalizo
                                End If

                            Next 'For

                        End While

                    End If

                    If Lista_Desactivados.Count > 0 Then
                        ' Quotes are doubled and the UUIDs joined with ',' between them, then
                        ' wrapped in outer quotes: A and B'C become 'A','B''C'. All batches are
                        ' applied in one call.
                        Dim xbux = String.Join("','", Lista_Desactivados.Select(Function(s) s.Replace("'", "''")))
                        BOGMaestra.UpdateStatus_UUIDs("'" + xbux + "'")
                    End If

                    'emitimos una respuesta
                    E_result = XMLImportados


                End If

            Catch ex As Exception
                ' Any error that escapes the file loop, including insert failures, is rethrown
                ' with the ImportarXMLBULK prefix and only its message.
                Throw New Exception(String.Format("ImportarXMLBULK: {0}", ex.Message))
            Finally
                If BitacoraInfo IsNot Nothing Then
                    ' Runs even on failure, so the log of a partial run is still completed and can
                    ' be saved.
                    BitacoraInfo.details = BitacoraDetails
                    If BitacoraDetails IsNot Nothing AndAlso BitacoraDetails.Count > 0 Then
                        ' When details exist, NumError is recounted as the number of ERROR
                        ' details, and NumImportados is NumBuscados minus that number: 100
                        ' searched with 7 ERROR details gives 93.
                        BitacoraInfo.NumError = BitacoraDetails.FindAll(Function(x) x.Status = "ERROR").Count
                        BitacoraInfo.NumImportados = BitacoraInfo.NumBuscados - BitacoraInfo.NumError
                    End If
                    BitacoraInfo.FechaTerminacion = Date.Now


                    ' The log is saved only when the GuardarBitacora member is set; the splash
                    ' message tells the UI that the save is in progress.
                    If GuardarBitacora Then
                        Callback.FireEvent(New CLS_BackgroundResponseInfo With {.StepCustom = "MESSAGESPLASH", .MssgGral = "Por favor espere un momento..", .MssgDet = "Guardado Bitacora"})
                        Dim Bitacora_BAL As New CLS_BitacoraMultiempresa_BAL
                        Bitacora_BAL.Save(BitacoraInfo)
                    End If
                End If

            End Try

            Return E_result


        End Function

#End Region


    End Class

End Namespace
