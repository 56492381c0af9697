Imports CFDLib.Entities
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.CFDv3_3
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.CFD
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_2
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Complementos
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_3
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.eDocuments
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_2.Complementos
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer.Multiempresa
Namespace BusinessLayer
Partial Public Class CLS_IoXMLBAL
    ''' <summary>
    ''' Imports the files in DicFiles, whose value for each file is its cancellation flag as text.
    ''' Progress and grid updates are reported through Callback, and the import log is saved if
    ''' GuardarBitacora is set. The return value is the quoted list of imported and duplicate file
    ''' names.
    ''' </summary>
    Public Function ImportarXMLBULKAndStatus(ByVal Callback As PROCNASA.BackgroundTask.CLS_BackgroundCallBack, ByVal DicFiles As Dictionary(Of IO.FileInfo, String), ByVal MoveXML As Boolean, Optional ShowAll As Boolean = True) As String
        ' The six book datasets are declared here without a value and appear only as arguments to
        ' the FillAdditionalBooks call made once a document has been built. No later step in this
        ' method reads them, so whatever that call does with them stays inside it.
        Dim dtClient As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset
        Dim dtSupplier As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset
        Dim dtTrabajador As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset
        Dim dtProduct As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset
        Dim dtTrabajadorProduct As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset
        Dim dtSupplierProduct As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset
        ' drComprobante holds the current file's result row. It is reset to Nothing at the start
        ' of every file, so Catch can tell whether GetXmlFileInfo returned a row before the
        ' failure. Finally then reads the row for the log detail, the source file to delete and
        ' the grid update.
        Dim drComprobante As DataRow
        ' dtSource defines the shape of every result row. GetXmlFileInfo receives it, and Catch
        ' builds a fallback row from it with NewRow when a file fails before any row exists.
        ' Result rows reach the caller only through NEWROW events, never through the return value.
        Dim dtSource As DataTable = CreateSourceTableAndStatus()
        Try
            ' UUID is reused for two things. While files are collected it holds the UUID read from
            ' each file. During processing it is overwritten with that file's full path before the
            ' readers are called.
            Dim UUID As String = String.Empty
            ' Cancelado is compared as the exact text "1" in the duplicate check. A flag given as
            ' "True" therefore makes canceladoB True but never queues the archived document for a
            ' status update.
            Dim Cancelado As String
            ' FullPathXML ends up holding clsMaestra.uuid, taken right after the version mapping
            ' and before any payment suffix is added. It is this value, not a path, that goes into
            ' lstUUID.
            Dim FullPathXML As String = String.Empty
            ' Only the count test after each pass over the blocks sets Salir. Until then the outer
            ' Do loop runs the whole For over the blocks again.
            Dim Salir As Boolean = False
            ' clsMaestra lives across files. Each file first sets XML on the object left by the
            ' previous file (or on this initial one) and passes it to CreategComprobanteObject.
            ' The version branch then replaces the object with a fresh one from
            ' CreategMaestraObject.
            Dim clsMaestra As EntityObjects.CLS_gMaestraInfo = New EntityObjects.CLS_gMaestraInfo
            Dim clsMaestraBAL As CLS_gMaestraBAL = New CLS_gMaestraBAL
            ' clsMaestraDAL is used only for lookups: its book name, the archived UUID query, and
            ' the tax and payment readers. The rows to insert are built in a separate gn instance
            ' created for each block.
            Dim clsMaestraDAL = New CLS_gMaestraDAL
            ' gComprobantelDAL supplies only the two book names, BookName for the comprobante
            ' header book and BookDetailName for its detail book.
            Dim gComprobantelDAL As CLS_gComprobanteDAL = New CLS_gComprobanteDAL
            Dim CompaniaBAL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL
            Dim companiaInfoCurrentEnterprise As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_CompaniaInfo
            ' The New instance is replaced at once by GetCompaniaInfo. Its Rfc then stamps the
            ' log, every log detail and every result row produced by this call.
            companiaInfoCurrentEnterprise = CompaniaBAL.GetCompaniaInfo
            Dim lstUUID As List(Of String) = New List(Of String)
            ' Each schema table is fetched once per call and registered again in every block. The
            ' second argument picks a table within the book. For the comprobante book, table "2"
            ' is the one registered under BookDetailName.
            Dim dtMaestraSchema As DataTable = clsMaestraBAL.GetTableSchemaG(clsMaestraDAL.BookName, "1")
            Dim dtComprobanteSchema As DataTable = clsMaestraBAL.GetTableSchemaG(gComprobantelDAL.BookName, "1")
            Dim dtDetailSchema As DataTable = clsMaestraBAL.GetTableSchemaG(gComprobantelDAL.BookName, "2")
            Dim dtTrasladosSchema As DataTable = clsMaestraBAL.GetTableSchemaG("gTraslados", "1")
            Dim dtRetencionesSchema As DataTable = clsMaestraBAL.GetTableSchemaG("gRetenciones", "1")
            Dim dtComplementosPagosPagoSchema As DataTable = clsMaestraBAL.GetTableSchemaG("ComplementosPagosPago", "1")
            Dim dtComplementosPagosDoctoRelacionadoSchema As DataTable =
                    clsMaestraBAL.GetTableSchemaG("ComplementosPagosDoctoRelacionado", "1")
            Dim dtComplementosPagosImpuestosSchema As DataTable =
                    clsMaestraBAL.GetTableSchemaG("ComplementosPagosImpuestos", "1")
            Dim dtComplementosPagosTrasladoSchema As DataTable = clsMaestraBAL.GetTableSchemaG("ComplementosPagosTraslado", "1")
            Dim dtComplementosPagosRetencionSchema As DataTable = clsMaestraBAL.GetTableSchemaG("ComplementosPagosRetencion", "1")
            Dim dtBitacoraSchema As DataTable = clsMaestraBAL.GetTableSchemaG("gBitacora", "1")
            Dim dtRecibosSchema As DataTable = clsMaestraBAL.GetTableSchemaG("gRecibos", "1")
            Dim gImpuestoProductoSchema As DataTable = clsMaestraBAL.GetTableSchemaG("gImpuestoProducto", "1")
            Dim gComercioExteriorSchema As DataTable = clsMaestraBAL.GetTableSchemaG("gComercioExterior", "1")
            Dim gComercioExteriorMercanciaSchema As DataTable = clsMaestraBAL.GetTableSchemaG("gComercioExteriorMercancia", "1")
            Dim gMercanciaDescripcionEspecificaSchema As DataTable = clsMaestraBAL.GetTableSchemaG("gMercanciaDescripcionEspecifica", "1")
            ' These three tables stay Nothing unless the license test just below passes.
            Dim dtAddendaNumOrdenSchema As DataTable = Nothing
            Dim dtValesDeDespensa As DataTable = Nothing
            Dim dtValesDeDespensaDET As DataTable = Nothing
            ' The extra schemas exist only under this license. The same test at 159 must stay
            ' identical, or AddDTToProcessG would receive Nothing.
            If PROCNASA.[GLOBAL].CONFIG.CONN_STRING_LICENSE = "PACC-AR00-0000-0001" Then
                dtAddendaNumOrdenSchema = clsMaestraBAL.GetTableSchemaG("AddendaNumOrden", "1")
                dtValesDeDespensa = clsMaestraBAL.GetTableSchemaG("ValesDeDespensa", "1")
                dtValesDeDespensaDET = clsMaestraBAL.GetTableSchemaG("ValesDeDespensa", "2")
            End If
            Dim dtFilesAttachedSchema As DataTable = clsMaestraBAL.GetTableSchemaG("dbFILESATTACH", "3")
            ' dtUUIDs is replaced in every block by the lookup result. A file is matched against
            ' it with Select on its UUID column.
            Dim dtUUIDs As DataTable = New DataTable
            ' lstUUIDStatus gathers archived UUIDs across all blocks of the call. They are sent
            ' together in one UpdateStatus_UUIDs call after the block loop ends.
            Dim lstUUIDStatus As List(Of String) = New List(Of String)
            ' The status table holds one row per accepted UUID of the current block. File is the
            ' full path and Cancelado the caller's flag text. The columns are added by name only,
            ' so they are String columns.
            Dim dtSourceGuardataUUIDStatus As DataTable = New DataTable
            dtSourceGuardataUUIDStatus.Columns.Add("File")
            dtSourceGuardataUUIDStatus.Columns.Add("UUID")
            dtSourceGuardataUUIDStatus.Columns.Add("Cancelado")
            ' BitacoraInfo and BitacoraDetails persist across calls, so NumBuscados accumulates
            ' the file counts of every call.
            If BitacoraInfo Is Nothing Then
                ' A new log starts with the same timestamp for execution, start and end. FechaFin
                ' is not touched again in this method. Only FechaTerminacion is refreshed at the
                ' end of each call.
                BitacoraInfo = New EntityObjects.Multiempresa.CLS_BitacoraMultiempresa_Info
                BitacoraInfo.FechaEjecucion = Date.Now
                BitacoraInfo.FechaInicio = Date.Now
                BitacoraInfo.FechaFin = Date.Now
            End If
            ' The RFC is overwritten on every call with the current enterprise's RFC. Counts and
            ' dates carried over from earlier calls are kept.
            BitacoraInfo.RFC = companiaInfoCurrentEnterprise.Rfc
            ' NumBuscados counts every file handed in, including those later dropped. A repeated
            ' UUID gets no log detail, so the final NumImportados = NumBuscados - NumError counts
            ' it as imported. A missing UUID gets an ERROR detail and is subtracted.
            BitacoraInfo.NumBuscados += DicFiles.Count
            If BitacoraDetails Is Nothing Then
                BitacoraDetails = New List(Of EntityObjects.Multiempresa.CLS_BitacoraMultiempresa_Info.detailsInfo)
            End If
            ' With an empty dictionary nothing is imported and the function returns Nothing.
            If Not DicFiles Is Nothing AndAlso DicFiles.Count > 0 Then
                ' The general configuration is read once per call. It supplies the date type for
                ' GetXmlFileInfo, the error path, the six auto-import flags and the SAT validation
                ' switch.
                Dim ClsConfig As CLS_GeneralConfigBAL = New CLS_GeneralConfigBAL
                Dim ConfigInfo As EntityObjects.CLS_GeneralConfigInfo = ClsConfig.GetGeneralConfig
                ' Without MoveXML, empty paths are passed, so GetXmlFileInfo receives no error
                ' folder.
                Dim ImportErrorPath As String = IIf(MoveXML = True, ConfigInfo.ImportErrorPath, String.Empty)
                Dim ImportProcesedPath As String = IIf(MoveXML = True, ConfigInfo.ImportProcesedPath, String.Empty)
                Dim clsgTrasladosInfo As EntityObjects.CLS_gTrasladosInfo = New EntityObjects.CLS_gTrasladosInfo
                Dim clsgRetencionesInfo As EntityObjects.CLS_gRetencionesInfo = New EntityObjects.CLS_gRetencionesInfo
                ' conta starts at 1 and counts, across all blocks, the files that reach the row
                ' loop, whether they succeed or fail. It numbers the progress text, gives the
                ' UPDATEROW index and feeds the exit test. Dropped files never advance it.
                Dim conta As Integer = 1
                ' UUIDList also detects repeats. A UUID already in it, from this block or an
                ' earlier one, is counted as an error and skipped.
                Dim UUIDList As String = String.Empty
                ' countError counts the files dropped before processing, either for a missing UUID
                ' or for a UUID already listed. It is cumulative over blocks and is subtracted
                ' from DicFiles.Count in the progress totals and in the exit test.
                Dim countError As Integer = 0
                Dim currentEnterpriseRFC As String = String.Empty

                If DicFiles.Count > 0 Then
                    Do Until Salir
                        ' Files are handled in blocks of at most 1000. Each block collects UUIDs,
                        ' checks which already exist, builds book rows in memory and inserts them
                        ' once at the end of the block.
                        For j As Integer = 0 To DicFiles.Count - 1 Step 1000
                            Dim gn As CLS_gMaestraDAL
                            ' Only this block's files may be processed by the row loop below, so
                            ' the status table is emptied first. UUIDList is not emptied: each
                            ' lookup at 138 covers every UUID gathered so far.
                            dtSourceGuardataUUIDStatus.Clear()
                            Callback.FireEvent(New PROCNASA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "MESSAGESPLASH", .MssgGral = "Espere un momento", .MssgDet = "Verificando XML"})
                            ' i is the offset within the block and j + i the absolute index into
                            ' DicFiles. For the block starting at 1000 with i = 3, the file read
                            ' is number 1003.
                            Dim i As Integer = 0

                            Do Until False
                                ' The counter shown is i + 1, relative to the block, so the block
                                ' starting at 1000 shows "1 de" the total again. The message is
                                ' fired before the end test, so one extra message goes out on the
                                ' pass that only finds the end.
                                Callback.FireEvent(New PROCNASA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "MESSAGESPLASH", .MssgGral = "Espere un momento", .MssgDet = String.Format("Verificando XML {0} de {1}", i + 1, DicFiles.Count)})
                                ' This is tested before indexing, so the last block stops exactly
                                ' at the final file. With 2500 files, the blocks start at 0, 1000
                                ' and 2000, and the last one reads 500 files.
                                If j + i = DicFiles.Count Then Exit Do
                                ' VB indexes Keys and Values through their enumeration. Pairing
                                ' Keys(n) with Values(n) holds only while the dictionary is not
                                ' modified during the call.
                                Dim key As IO.FileInfo = DicFiles.Keys(j + i)
                                ' GetUUID reads the UUID from the file at its full path. A null or
                                ' empty result sends the file to the error branch below.
                                UUID = GetUUID(key.FullName)
                                ' Values(j + i) is that file's cancellation text. It is stored in
                                ' the status row, so each file keeps its own flag through
                                ' processing.
                                Cancelado = DicFiles.Values(j + i)
                                ' A file without a UUID is counted in countError and never enters
                                ' the status table. It gets an ERROR log detail and is left out of the
                                ' totals in the progress messages and in the exit test at 612.
                                If String.IsNullOrEmpty(UUID) Then
                                    countError += 1
                                    BitacoraDetails.Add(New EntityObjects.Multiempresa.CLS_BitacoraMultiempresa_Info.detailsInfo With {.Archivo = key.FullName, .RealizadoPor = PROCNASA.[GLOBAL].gUsuario.Nombre, .FechaCreacion = Date.Now, .RFCEmpresa = companiaInfoCurrentEnterprise.Rfc, .Status = "ERROR"})
                                Else
                                    ' The test searches for the quoted and escaped form. UUID A
                                    ' therefore matches only a whole entry 'A' in the list, never
                                    ' a longer UUID that merely contains A, because the closing
                                    ' quote must follow right after.
                                    If Not UUIDList.Contains("'" & UUID.Replace("'", "''") & "'") Then
                                        Dim drRow As DataRow = dtSourceGuardataUUIDStatus.NewRow()
                                        drRow("File") = key.FullName
                                        drRow("UUID") = UUID
                                        drRow("Cancelado") = Cancelado
                                        dtSourceGuardataUUIDStatus.Rows.Add(drRow)
                                        If String.IsNullOrEmpty(UUIDList) Then
                                            ' Single quotes are doubled so that UUIDList can serve
                                            ' as a quoted SQL list. Two UUIDs A and B give
                                            ' "'A','B'", and a UUID a'b becomes 'a''b'.
                                            UUIDList = "'" & drRow("UUID").ToString.Replace("'", "''") & "'"
                                        Else
                                            UUIDList &= ",'" & drRow("UUID").ToString.Replace("'", "''") & "'"
                                        End If
                                    Else
                                        ' A repeated UUID is dropped here and counted in
                                        ' countError. Unlike a missing UUID, it gets no log detail
                                        ' and no grid row.
                                        countError += 1
                                    End If
                                End If


                                i = i + 1
                                ' This caps a block at 1000 files (i from 0 to 999), matching the
                                ' Step of the outer For.
                                If i > 999 Then
                                    Exit Do
                                End If
                            Loop

                            ' The assignment replaces NumError rather than adding to it. Any
                            ' per-file increments from earlier blocks are overwritten. When
                            ' details exist, the final recount from the details decides the stored
                            ' value anyway.
                            BitacoraInfo.NumError = countError

                            ' Rows found here are documents already archived. Item(0) is compared
                            ' as the UUID and Item(1) as its stored status in the duplicate check
                            ' below.
                            dtUUIDs = clsMaestraDAL.GetListaUUIDGStatus(UUIDList)
                            ' Terminado receives InsertBooksG's result. An empty string comes back
                            ' either on success or when lstUUID was empty and no insert ran.
                            Dim Terminado As String = String.Empty

                            ' A fresh gn per block, with its books emptied below, keeps each
                            ' block's rows and ids apart, so InsertBooksG writes only that block.
                            gn = New CLS_gMaestraDAL
                            ' Each entry pairs a schema table with the name its rows are written
                            ' under. Later steps find books by name: the maestra book by
                            ' gn.BookName, which must equal the clsMaestraDAL.BookName used here,
                            ' and the header and detail books by "gComprobanteENC" and
                            ' "gComprobanteDET".
                            gn.BooksList = New List(Of CLS_gMaestraDAL.GuardataBooks)
                            gn.BooksList.Add(gn.AddDTToProcessG(dtMaestraSchema, clsMaestraDAL.BookName))
                            gn.BooksList.Add(gn.AddDTToProcessG(dtComprobanteSchema, gComprobantelDAL.BookName))
                            gn.BooksList.Add(gn.AddDTToProcessG(dtDetailSchema, gComprobantelDAL.BookDetailName))
                            gn.BooksList.Add(gn.AddDTToProcessG(dtTrasladosSchema, "gTraslados"))
                            gn.BooksList.Add(gn.AddDTToProcessG(dtRetencionesSchema, "gRetenciones"))
                            gn.BooksList.Add(gn.AddDTToProcessG(dtComplementosPagosPagoSchema, "ComplementosPagosPago"))
                            gn.BooksList.Add(gn.AddDTToProcessG(dtComplementosPagosDoctoRelacionadoSchema, "ComplementosPagosDoctoRelacionado"))
                            gn.BooksList.Add(gn.AddDTToProcessG(dtComplementosPagosImpuestosSchema, "ComplementosPagosImpuestos"))
                            gn.BooksList.Add(gn.AddDTToProcessG(dtComplementosPagosTrasladoSchema, "ComplementosPagosTraslado"))
                            gn.BooksList.Add(gn.AddDTToProcessG(dtComplementosPagosRetencionSchema, "ComplementosPagosRetencion"))
                            gn.BooksList.Add(gn.AddDTToProcessG(dtRecibosSchema, "gRecibos"))
                            gn.BooksList.Add(gn.AddDTToProcessG(dtBitacoraSchema, "gBitacora"))
                            gn.BooksList.Add(gn.AddDTToProcessG(gImpuestoProductoSchema, "gImpuestoProducto"))
                            gn.BooksList.Add(gn.AddDTToProcessG(gComercioExteriorSchema, "gComercioExterior"))
                            gn.BooksList.Add(gn.AddDTToProcessG(gComercioExteriorMercanciaSchema, "gComercioExteriorMercancia"))
                            gn.BooksList.Add(gn.AddDTToProcessG(gMercanciaDescripcionEspecificaSchema, "gMercanciaDescripcionEspecifica"))
                            If PROCNASA.[GLOBAL].CONFIG.CONN_STRING_LICENSE = "PACC-AR00-0000-0001" Then
                                gn.BooksList.Add(gn.AddDTToProcessG(dtAddendaNumOrdenSchema, "AddendaNumOrden"))
                                gn.BooksList.Add(gn.AddDTToProcessG(dtValesDeDespensa, "ValesDeDespensa"))
                                gn.BooksList.Add(gn.AddDTToProcessG(dtValesDeDespensaDET, "ValesDeDespensaDET"))
                            End If
                            gn.BooksList.Add(gn.AddDTToProcessG(dtFilesAttachedSchema, "dbFILESATTACH"))
                            ' Every book starts the block empty, so each book's row count matches
                            ' its Id counter, which is reset to 0 below.
                            For Each book As CLS_gMaestraDAL.GuardataBooks In gn.BooksList
                                book.DataContent.Clear()
                            Next
                            ' Receipt rows are appended straight to dtRecibosSchema, the table the
                            ' gRecibos book was registered with. It is therefore cleared here as
                            ' well, so it holds only this block's receipts.
                            dtRecibosSchema.Clear()
                            ' The code below treats Id - 1 as the row index of the last row added
                            ' to a book. These counters must therefore stay equal to the row
                            ' counts of their books, and they restart at 0 because gn is new for
                            ' every block.
                            gn.IdMaestra = 0
                            gn.IdComprobante = 0
                            gn.IdImpuestoTras = 0
                            gn.IdImpuestoRet = 0
                            gn.IdPago = 0
                            gn.IdPagoDocto = 0
                            gn.IdPagoImpuesto = 0
                            gn.IdPagoRet = 0
                            gn.IdPagoTras = 0
                            ' IdRecibo also becomes NUM_DOC of each receipt row, so the receipts
                            ' of every block are numbered from 0 again.
                            gn.IdRecibo = 0

                            gn.IdBitacora = 0
                            gn.IdComercioExterior = 0
                            gn.IdComercioExteriorMercancia = 0
                            gn.IdMercanciaDescripcionEspecifica = 0

                            ' Each status row is processed in its own Try. A failing file does not
                            ' stop the block, and Finally still logs it, deletes its source and
                            ' updates its grid row.
                            For Each dr As DataRow In dtSourceGuardataUUIDStatus.Rows
                                Dim Mensaje As String = String.Empty
                                ' The detail is filled in while the file is processed and is added
                                ' to BitacoraDetails only once, in Finally.
                                Dim detalleDTO = New EntityObjects.Multiempresa.CLS_BitacoraMultiempresa_Info.detailsInfo
                                drComprobante = Nothing
                                Try
                                    detalleDTO.Archivo = dr("File")
                                    detalleDTO.RealizadoPor = PROCNASA.[GLOBAL].gUsuario.Nombre
                                    detalleDTO.FechaCreacion = Date.Now
                                    detalleDTO.RFCEmpresa = companiaInfoCurrentEnterprise.Rfc
                                    ' detalleDTO.UUID is the UUID read during collection. The
                                    ' duplicate lookup below uses the UUID in the row returned by
                                    ' GetXmlFileInfo instead.
                                    detalleDTO.UUID = dr("UUID")
                                    ' The flag from the status row takes precedence when it is not
                                    ' DBNull.
                                    If Not IsDBNull(dr("Cancelado")) Then Cancelado = dr("Cancelado").ToString
                                    Dim canceladoB As Boolean
                                    ' A numeric flag counts as cancelled when it is non-zero. Any
                                    ' other text must be "True" or "False", or CBool throws and
                                    ' the file ends up in Catch.
                                    If IsNumeric(Cancelado) Then
                                        ' Numeric text is read as an integer, and zero means not
                                        ' cancelled. For example, "0" gives False and both "1" and
                                        ' "2" give True.
                                        canceladoB = Convert.ToBoolean(Convert.ToInt64(Cancelado))
                                    Else
                                        canceladoB = CBool(Cancelado)
                                    End If


                                    ' GetXmlFileInfo returns this file's result row.
                                    ' ResultMessage, IsValid, Origen, UUID, Serie, Folio, Version,
                                    ' FileName and FullFileName are all read from it later. It
                                    ' also receives the date type, the error folder, dtSource and
                                    ' the boolean cancellation flag.
                                    drComprobante = GetXmlFileInfo(ConfigInfo.TipoFecha, dr("File"), ImportErrorPath, dtSource, Nothing, canceladoB)
                                    ' An empty ResultMessage lets the file continue. Any other
                                    ' text is thrown later, after the duplicate check and the
                                    ' version mapping, unless the "not issued" case below throws
                                    ' first.
                                    Dim ResultMessage = drComprobante("ResultMessage").ToString
                                    ' The message is normalised without the trailing period so
                                    ' that the Contains test at 558 matches it. IsValid = 2 marks
                                    ' the row as rejected in the caller's grid.
                                    If ResultMessage.Contains("no fue emitido") Or ResultMessage = "Este Comprobante no fue emitido por, ni para esta empresa." Then
                                        drComprobante("ResultMessage") = "Este Comprobante no fue emitido por, ni para esta empresa"
                                        drComprobante("IsValid") = 2
                                        ' This increment and the one in Finally are replaced by
                                        ' the recount from the details at the end, whenever any
                                        ' detail exists.
                                        BitacoraInfo.NumError += 1
                                        drComprobante("RFCEmpresa") = companiaInfoCurrentEnterprise.Rfc
                                        ' The rejected row still gets its NEWROW before the throw.
                                        ' Catch then skips its own NEWROW because drComprobante is
                                        ' set, so the grid still holds exactly one row per
                                        ' processed file.
                                        Callback.FireEvent(New PROCNASA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "NEWROW", .Obj = drComprobante})
                                        ' The total shown is DicFiles.Count minus the files
                                        ' dropped so far. With 1200 files and 5 dropped, the
                                        ' seventh file shows "Importando 7 de 1195".
                                        Callback.FireEvent(New PROCNASA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "MESSAGESPLASH", .MssgGral = String.Format("Importando {0} de {1}", conta, DicFiles.Count - countError), .MssgDet = dr("UUID")})
                                        ' Throwing sends the file to Catch and Finally, so it is
                                        ' logged as ERROR and its file name goes to
                                        ' XLMErrorImport.
                                        Throw New Exception("Este Comprobante no fue emitido por, ni para esta empresa")
                                    Else
                                        ' Origen is made an empty string so that the test at 577
                                        ' and later string use never see DBNull.
                                        If drComprobante("Origen") Is DBNull.Value OrElse String.IsNullOrEmpty(drComprobante("Origen")) Then
                                            drComprobante("Origen") = String.Empty
                                        End If
                                        ' The enterprise RFC is stamped on the row before the grid
                                        ' receives it, whatever RFC the file itself carries.
                                        drComprobante("RFCEmpresa") = companiaInfoCurrentEnterprise.Rfc
                                        ' NEWROW adds the grid row now. UPDATEROW in Finally later
                                        ' fills in its final status at position conta - 1, so the
                                        ' two events must be fired in the same order.
                                        Callback.FireEvent(New PROCNASA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "NEWROW", .Obj = drComprobante})
                                        Callback.FireEvent(New PROCNASA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "MESSAGESPLASH", .MssgGral = String.Format("Importando {0} de {1}", conta, DicFiles.Count - countError), .MssgDet = dr("UUID")})
                                    End If

                                    ' ComplementoComercioExteriorInfoFile is read once per file,
                                    ' after GetXmlFileInfo. The same value is passed to every
                                    ' BuildDataBooksG call for this file, including each payment
                                    ' build.
                                    Dim lstComercioExterior = ComplementoComercioExteriorInfoFile
                                    ' From here on UUID holds the file's full path, not its UUID.
                                    ' IsValid, ReadTextFile, both LoadFromFile calls, GetPagosG,
                                    ' the nomina readers and ReadXml all receive this path.
                                    UUID = dr("File")
                                    ' The match uses the UUID in drComprobante, as read by
                                    ' GetXmlFileInfo, against the archived rows returned for the
                                    ' UUIDs gathered so far.
                                    Dim ra = dtUUIDs.Select(String.Format("UUID='{0}'", drComprobante("UUID")))
                                    If ra.Count > 0 Then
                                        Dim estatusImported = ra(0).Item(1).ToString
                                        ' An archived document with status "0" that arrives
                                        ' flagged as cancelled ("1") is queued for the status
                                        ' update after all blocks. It is still reported as a
                                        ' duplicate.
                                        If ra(0).Item(1).ToString = "0" And Cancelado = "1" Then
                                            lstUUIDStatus.Add(ra(0).Item(0).ToString)
                                        End If
                                        ' Catch later overwrites this message with the thrown
                                        ' text. The grid and the log detail therefore show "El
                                        ' comprobante ya existe", not the Serie-Folio text, while
                                        ' IsValid 2 remains.
                                        drComprobante("ResultMessage") = String.Format("Ya existe el comprobante {0}-{1}", drComprobante("Serie"), drComprobante("Folio"))
                                        drComprobante("IsValid") = 2
                                        BitacoraInfo.NumError += 1
                                        ' This message text is matched at 565, where duplicates
                                        ' are added to the returned list of imported files. Both
                                        ' places must change together.
                                        Throw New Exception("El comprobante ya existe")
                                    End If
                                    ' IsValid here is a method that takes the file path. When it
                                    ' returns False the file skips all building and throws
                                    ' nothing. Finally then logs it as OK with "Importado ok", but
                                    ' nothing is added to lstUUID or XMLImportados.
                                    If IsValid(UUID) Then
                                        Dim cfdi33 As New LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_3.Comprobante
                                        Dim cfdi32 As New LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_2.Comprobante
                                        ' ReadTextFile fills XML on the clsMaestra object from the
                                        ' previous file before CreategComprobanteObject builds the
                                        ' first gComprobanteInfo from it. That gComprobanteInfo is
                                        ' then passed into the version-specific builder.
                                        clsMaestra.XML = ReadTextFile(UUID, Nothing)
                                        Dim gComprobanteInfo As New EntityObjects.CLS_gComprobanteInfo
                                        gComprobanteInfo = CreategComprobanteObject(Nothing, clsMaestra, 0)

                                        ' CStr on a DBNull Version throws, so such a file goes to
                                        ' Catch with that cast message.
                                        Dim VersionCFDI As String = CStr(drComprobante("Version"))
                                        ' Any version other than "3.3" is loaded and mapped as a
                                        ' 3.2 comprobante.
                                        Select Case VersionCFDI
                                            Case "3.3"
                                                ' LoadFromFile is called on the fresh instance, and
                                                ' the object it returns replaces that instance.
                                                cfdi33 = cfdi33.LoadFromFile(UUID)
                                                clsMaestra = CreategMaestraObject(drComprobante)
                                                gComprobanteInfo = CreategComprobanteObject3_3(gComprobanteInfo, cfdi33, UUID)
                                                clsMaestra.Descuento = GetDescuento33(cfdi33)
                                                FullPathXML = clsMaestra.uuid
                                            Case Else
                                                cfdi32 = cfdi32.LoadFromFile(UUID)
                                                clsMaestra = CreategMaestraObject(drComprobante)
                                                SetImpuestoISH(clsMaestra, cfdi32)
                                                gComprobanteInfo = CreategComprobanteObject(gComprobanteInfo, cfdi32, UUID)
                                                FullPathXML = clsMaestra.uuid
                                                clsMaestra.Descuento = GetDescuento32(cfdi32)
                                        End Select

                                        ' Avoid import comprobante info with errors
                                        If Not String.IsNullOrEmpty(drComprobante("ResultMessage").ToString) Then
                                            ' The check comes after the version mapping, so a file
                                            ' carrying a message is still loaded first. If the
                                            ' load itself fails, its exception is reported instead
                                            ' of the row's message.
                                            Throw New Exception(drComprobante("ResultMessage").ToString)
                                        End If
                                        ' Taxes come from the 3.2 or the 3.3 reader according to
                                        ' the version. The comprobante of the other version is
                                        ' still the empty instance created above and is not read.
                                        Dim gImpuestosTras As List(Of EntityObjects.CLS_gTrasladosInfo) = If(VersionCFDI <> "3.3", clsMaestraDAL.GetImpuestosTrasladados32G(cfdi32), clsMaestraDAL.GetImpuestosTrasladados33G(cfdi33))
                                        Dim gImpuestosRet As List(Of EntityObjects.CLS_gRetencionesInfo) = If(VersionCFDI <> "3.3", clsMaestraDAL.GetImpuestosRetenidos32G(cfdi32), clsMaestraDAL.GetImpuestosRetenidos33G(cfdi33))
                                        ' Payment complements are read only for 3.3. For 3.2,
                                        ' Nothing is passed to BuildDataBooksG.
                                        Dim GetPagosG As List(Of EntityObjects.Complementos.CLS_Pago) = If(VersionCFDI = "3.3", clsMaestraDAL.GetPagosG(UUID), Nothing)
                                        If VersionCFDI <> "3.3" Then
                                            ' BuildDataBooksG appends this document's rows to gn's
                                            ' books and advances gn's Id counters. A non-empty
                                            ' return is a message that is thrown, so the file ends
                                            ' in Catch.
                                            Dim ImportMessage As String = gn.BuildDataBooksG(clsMaestra, gComprobanteInfo, gImpuestosTras, gImpuestosRet, GetPagosG, lstComercioExterior, "", Nothing, Nothing)
                                            If Not String.IsNullOrEmpty(ImportMessage) Then Throw New Exception(ImportMessage)
                                        End If
                                        If VersionCFDI = "3.3" Then
                                            ' A 3.3 document with payments is built once per
                                            ' payment, each time with a one-element list. Every
                                            ' payment after the first gets the UUID suffix "-i2",
                                            ' so UUID X with three payments yields X, X-1 and X-2.
                                            ' clsMaestra.uuid keeps the last suffix after the
                                            ' loop.
                                            If GetPagosG.Count = 0 Then
                                                Dim ImportMessage As String = gn.BuildDataBooksG(clsMaestra, gComprobanteInfo, gImpuestosTras, gImpuestosRet, GetPagosG, lstComercioExterior, "", Nothing, Nothing)
                                                If Not String.IsNullOrEmpty(ImportMessage) Then Throw New Exception(ImportMessage)
                                            Else
                                                Dim origId = clsMaestra.uuid
                                                For i2 = 0 To GetPagosG.Count - 1
                                                    Dim lstPago = New List(Of EntityObjects.Complementos.CLS_Pago)
                                                    lstPago.Add(GetPagosG(i2))
                                                    If i2 > 0 Then
                                                        ' Both the maestra object and the comprobante object
                                                        ' get the suffix, so every row from this build
                                                        ' carries the same suffixed UUID.
                                                        clsMaestra.uuid = String.Format("{0}-{1}", origId, i2.ToString)
                                                        gComprobanteInfo.UUID = String.Format("{0}-{1}", origId, i2.ToString)
                                                    End If
                                                    Dim ImportMessage As String = gn.BuildDataBooksG(clsMaestra, gComprobanteInfo, gImpuestosTras, gImpuestosRet, lstPago, lstComercioExterior, "", Nothing, Nothing)
                                                    If Not String.IsNullOrEmpty(ImportMessage) Then Throw New Exception(ImportMessage)
                                                Next
                                            End If
                                        End If

                                        ' cRecibo and ComprobanteN are used only inside the
                                        ' receipt branch. The nomina readers there receive
                                        ' ComprobanteN, not the two objects created right after.
                                        Dim cRecibo = New CLS_ReciboBAL
                                        Dim ComprobanteN = New EntityObjects.cfdv3_2.Comprobante
                                        Dim ComplementoNomina As List(Of CFDLib.Entities.Complementos.Nomina12.NominaEntity)
                                        Dim Nomina As CFDLib.Entities.NominaEntity
                                        ComplementoNomina = New List(Of CFDLib.Entities.Complementos.Nomina12.NominaEntity)
                                        Nomina = New CFDLib.Entities.NominaEntity
                                        ' Receipts are stored only when Origen equals this exact
                                        ' text.
                                        If clsMaestra.Origen = "Recibos de Nómina" Then

                                            ' The receipt readers take a 3.2 Comprobante, so the
                                            ' 3.3 fields are copied into one. The address fields
                                            ' are set to empty strings, and Conceptos(0) below
                                            ' requires at least one concept.
                                            If VersionCFDI = "3.3" Then
                                                ' Complemento.Any is taken from the 3.3 comprobante,
                                                ' so the nomina readers see that document's
                                                ' complement nodes.
                                                ComprobanteN.Complemento = New EntityObjects.cfdv3_2.ComprobanteComplemento
                                                ComprobanteN.Complemento.Any = cfdi33.Complemento.Any
                                                ComprobanteN.Emisor = New EntityObjects.cfdv3_2.ComprobanteEmisor
                                                ComprobanteN.Emisor.rfc = cfdi33.Emisor.Rfc
                                                ComprobanteN.Emisor.nombre = cfdi33.Emisor.Nombre
                                                ComprobanteN.Receptor = New EntityObjects.cfdv3_2.ComprobanteReceptor
                                                ComprobanteN.Receptor.rfc = cfdi33.Receptor.Rfc
                                                ComprobanteN.Receptor.nombre = cfdi33.Receptor.Nombre
                                                ComprobanteN.Receptor.Domicilio = New EntityObjects.cfdv3_2.t_Ubicacion
                                                ComprobanteN.Receptor.Domicilio.calle = ""
                                                ComprobanteN.Receptor.Domicilio.noExterior = ""
                                                ComprobanteN.Receptor.Domicilio.noInterior = ""
                                                ComprobanteN.Receptor.Domicilio.referencia = ""
                                                ComprobanteN.Receptor.Domicilio.colonia = ""
                                                ComprobanteN.Receptor.Domicilio.localidad = ""
                                                ComprobanteN.Receptor.Domicilio.municipio = ""
                                                ComprobanteN.Receptor.Domicilio.estado = ""
                                                ComprobanteN.Receptor.Domicilio.pais = ""
                                                ComprobanteN.Receptor.Domicilio.codigoPostal = ""
                                                ComprobanteN.serie = cfdi33.Serie
                                                ComprobanteN.folio = cfdi33.Folio
                                                ComprobanteN.Moneda = cfdi33.Moneda
                                                ComprobanteN.TipoCambio = cfdi33.TipoCambio.ToString
                                                ComprobanteN.metodoDePago = cfdi33.MetodoPago
                                                ComprobanteN.condicionesDePago = cfdi33.CondicionesDePago
                                                ComprobanteN.formaDePago = cfdi33.FormaPago
                                                ComprobanteN.subTotal = cfdi33.SubTotal
                                                ComprobanteN.total = cfdi33.Total
                                                ComprobanteN.Conceptos = New List(Of EntityObjects.cfdv3_2.ComprobanteConcepto)
                                                ' Each 3.3 concept becomes one 3.2 concept, with
                                                ' ClaveUnidad stored as unidad and the remaining
                                                ' fields copied across by name.
                                                For Each concepto33 As EntityObjects.cfdv3_3.ComprobanteConcepto In cfdi33.Conceptos
                                                    Dim concepto32 As New EntityObjects.cfdv3_2.ComprobanteConcepto
                                                    concepto32.cantidad = concepto33.Cantidad
                                                    concepto32.descripcion = concepto33.Descripcion
                                                    concepto32.importe = concepto33.Importe
                                                    concepto32.noIdentificacion = concepto33.NoIdentificacion
                                                    concepto32.unidad = concepto33.ClaveUnidad
                                                    concepto32.valorUnitario = concepto33.ValorUnitario
                                                    ComprobanteN.Conceptos.Add(concepto32)
                                                Next
                                                ' TipoNomina on every maestra row of this document
                                                ' is later read from this first concept's
                                                ' description.
                                                ComprobanteN.Conceptos(0).descripcion = cfdi33.Conceptos(0).Descripcion
                                            Else
                                                ' For 3.2 the loaded comprobante itself is used, so
                                                ' the readers see all of its fields, including the
                                                ' address fields.
                                                ComprobanteN = cfdi32
                                            End If

                                            ' A file that cannot be read as a DataSet leaves dsXML
                                            ' without tables. No receipts are stored, but the
                                            ' comprobante itself is still imported.
                                            Dim dsXML As DataSet = New DataSet
                                            Try
                                                dsXML.ReadXml(UUID)
                                            Catch ex As Exception

                                            End Try

                                            Dim lstNomina = New List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset)
                                            Dim DataVersionTable As String = String.Empty
                                            ' Receipts are read only when the XML yields a Nomina
                                            ' table that has at least one row and a Version
                                            ' column. Otherwise lstNomina stays empty and no
                                            ' receipts are added.
                                            If (dsXML IsNot Nothing) AndAlso dsXML.Tables.Contains("Nomina") AndAlso dsXML.Tables("Nomina").Rows.Count > 0 Then
                                                If dsXML.Tables("Nomina").Columns.Contains("Version") Then
                                                    ' Nomina version "1.2" may hold several complements
                                                    ' and yields one dataset each. Any other version
                                                    ' value is read as a single 1.1 complement.
                                                    If dsXML.Tables("Nomina").Rows(0)("Version").ToString = "1.2" Then
                                                        DataVersionTable = "1.2"
                                                        ' Both readers receive the file path, the possibly
                                                        ' converted comprobante and clsMaestra.uuid. For a
                                                        ' 3.3 document with several payments, that uuid
                                                        ' still carries the last payment suffix, such as
                                                        ' X-2.
                                                        lstNomina = cRecibo.GetNomina12BookDataSet_List(UUID, ComprobanteN, clsMaestra.uuid)

                                                    Else
                                                        DataVersionTable = "1.1"
                                                        Dim Dataset As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset = cRecibo.GetNominaBookDataSet(UUID, ComprobanteN, clsMaestra.uuid)
                                                        lstNomina.Add(Dataset)
                                                    End If
                                                End If
                                            End If

                                            If lstNomina.Count > 0 Then

                                                ' This i2 is a new counter for the nomina
                                                ' complements. It has nothing to do with the payment
                                                ' loop variable of the same name.
                                                Dim i2 As Integer = 0

                                                For Each DataSetN As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset In lstNomina
                                                    ' The receipt key is ClaveNomina from the dataset's
                                                    ' first header row. If it is empty the key stays
                                                    ' empty, and the Replace below then has nothing to
                                                    ' change for later complements.
                                                    Dim xmlFileNameUUID As String = If(Not String.IsNullOrEmpty(DataSetN.HeaderTable.Rows(0)("ClaveNomina").ToString), DataSetN.HeaderTable.Rows(0)("ClaveNomina").ToString, String.Empty)

                                                    If i2 > 0 Then
                                                        ' Extra complements make the key unique by appending
                                                        ' i2 to the hyphen-free UUID inside it. For UUID
                                                        ' "AB-CD" and i2 = 2, "ABCD" becomes "ABCD2". Note
                                                        ' that no hyphen is added here, unlike the UUID at
                                                        ' 517 and 527.
                                                        xmlFileNameUUID = xmlFileNameUUID.Replace(clsMaestra.uuid.Replace("-", ""), String.Format("{0}{1}", clsMaestra.uuid.Replace("-", ""), i2.ToString))
                                                    End If

                                                    Dim FechaPago As String = ""
                                                    If Not String.IsNullOrEmpty(DataSetN.HeaderTable.Rows(0)("FechaPago").ToString) Then
                                                        ' Convert.ToDateTime parses with the current
                                                        ' culture. A value it cannot parse throws after the
                                                        ' earlier books were built, and the file ends in
                                                        ' Catch.
                                                        Dim fechaFinal As DateTime = Convert.ToDateTime(DataSetN.HeaderTable.Rows(0)("FechaPago"))
                                                        ' The format is a 24-hour clock with no leading zero
                                                        ' on the hour.
                                                        FechaPago = fechaFinal.ToString("yyyy-MM-dd H:mm:ss")
                                                    End If
                                                    ' PeriodicidadPago is taken from the first header
                                                    ' row only and is written to this complement's
                                                    ' maestra row below.
                                                    Dim PeriodicidadPago As String = If(Not String.IsNullOrEmpty(DataSetN.HeaderTable.Rows(0)("PeriodicidadPago").ToString), DataSetN.HeaderTable.Rows(0)("PeriodicidadPago").ToString, String.Empty)
                                                    ' Every header row becomes one gRecibos row. Columns
                                                    ' missing from the source are stored as DBNull, so
                                                    ' both nomina versions fit one layout.
                                                    For Each dr3 As DataRow In DataSetN.HeaderTable.Rows
                                                        Dim dr2 As DataRow = dtRecibosSchema.NewRow()
                                                        ' NUM_DOC numbers receipts within the block;
                                                        ' IdRecibo advances once per stored row.
                                                        dr2("NUM_DOC") = gn.IdRecibo
                                                        ' These are fixed bookkeeping values: block 0, no
                                                        ' parent, one header. FHA_ALTA is the current time
                                                        ' in the same 24-hour text pattern used for
                                                        ' FechaPago.
                                                        dr2("CVE_BLOQ") = 0
                                                        dr2("FHA_ALTA") = DateTime.Now.ToString("yyyy-MM-dd H:mm:ss")
                                                        dr2("USUARIO") = PROCNASA.[GLOBAL].gUsuario.Iniciales
                                                        dr2("NUMDOCPADRE") = 0
                                                        dr2("BLQPADRE") = 0
                                                        dr2("CONT_ENC") = 1
                                                        dr2("ClaveNomina") = xmlFileNameUUID
                                                        dr2("ComprobanteBookId") = 0
                                                        ' Each receipt must point at its comprobante header.
                                                        ' After BuildDataBooksG, IdComprobante is one past
                                                        ' the last header. For example, if it is 5, receipt
                                                        ' 0 gets 4. Receipt 1 gets 5, and the clone added
                                                        ' below becomes row 5, after which IdComprobante is
                                                        ' 6. Receipt 2 then gets 6.
                                                        dr2("ComprobanteId") = gn.IdComprobante - If(i2 = 0, 1, 0)
                                                        dr2("TipoNomina") = If(dr3.Table.Columns.Contains("TipoNomina"), dr3("TipoNomina"), DBNull.Value)
                                                        dr2("EmisorCurp") = If(dr3.Table.Columns.Contains("EmisorCurp"), dr3("EmisorCurp"), DBNull.Value)
                                                        dr2("Sindicalizado") = If(dr3.Table.Columns.Contains("Sindicalizado"), dr3("Sindicalizado"), DBNull.Value)
                                                        dr2("ClaveEntFed") = If(dr3.Table.Columns.Contains("ClaveEntFed"), dr3("ClaveEntFed"), DBNull.Value)
                                                        dr2("SubRFCLabora") = If(dr3.Table.Columns.Contains("SubRFCLabora"), dr3("SubRFCLabora"), DBNull.Value)
                                                        dr2("TipoOtroPago") = If(dr3.Table.Columns.Contains("TipoOtroPago"), dr3("TipoOtroPago"), DBNull.Value)
                                                        dr2("OtroPagoClave") = If(dr3.Table.Columns.Contains("OtroPagoClave"), dr3("OtroPagoClave"), DBNull.Value)
                                                        dr2("Version") = If(dr3.Table.Columns.Contains("Version"), dr3("Version"), DBNull.Value)
                                                        dr2("Series_Folios") = If(dr3.Table.Columns.Contains("Series_Folios"), dr3("Series_Folios"), DBNull.Value)
                                                        dr2("ConceptoPago") = If(dr3.Table.Columns.Contains("ConceptoPago"), dr3("ConceptoPago"), DBNull.Value)
                                                        dr2("FormaPago") = If(dr3.Table.Columns.Contains("FormaPago"), dr3("FormaPago"), DBNull.Value)
                                                        dr2("CondicionesDePago") = If(dr3.Table.Columns.Contains("CondicionesDePago"), dr3("CondicionesDePago"), DBNull.Value)
                                                        dr2("MetodoPago") = If(dr3.Table.Columns.Contains("MetodoPago"), dr3("MetodoPago"), DBNull.Value)
                                                        dr2("ErrorMessage") = If(dr3.Table.Columns.Contains("ErrorMessage"), dr3("ErrorMessage"), DBNull.Value)
                                                        dr2("NoInterior") = If(dr3.Table.Columns.Contains("NoInterior"), dr3("NoInterior"), DBNull.Value)
                                                        dr2("IdOperation") = If(dr3.Table.Columns.Contains("IdOperation"), dr3("IdOperation"), DBNull.Value)
                                                        dr2("Folio") = If(dr3.Table.Columns.Contains("Folio"), dr3("Folio"), DBNull.Value)
                                                        dr2("TipoRegimen") = If(dr3.Table.Columns.Contains("TipoRegimen"), dr3("TipoRegimen"), DBNull.Value)
                                                        dr2("TipoPercepcion_Deduccion") = If(dr3.Table.Columns.Contains("TipoPercepcion_Deduccion"), dr3("TipoPercepcion_Deduccion"), DBNull.Value)
                                                        dr2("TipoMovimiento") = If(dr3.Table.Columns.Contains("TipoMovimiento"), dr3("TipoMovimiento"), DBNull.Value)
                                                        dr2("TipoJornada") = If(dr3.Table.Columns.Contains("TipoJornada"), dr3("TipoJornada"), DBNull.Value)
                                                        dr2("TipoHorasExtra") = If(dr3.Table.Columns.Contains("TipoHorasExtra"), dr3("TipoHorasExtra"), DBNull.Value)
                                                        dr2("TipoContrato") = If(dr3.Table.Columns.Contains("TipoContrato"), dr3("TipoContrato"), DBNull.Value)
                                                        dr2("Sucursal") = If(dr3.Table.Columns.Contains("Sucursal"), dr3("Sucursal"), DBNull.Value)
                                                        dr2("Serie") = If(dr3.Table.Columns.Contains("Serie"), dr3("Serie"), DBNull.Value)
                                                        dr2("RiesgoPuesto") = If(dr3.Table.Columns.Contains("RiesgoPuesto"), dr3("RiesgoPuesto"), DBNull.Value)
                                                        dr2("RFC") = If(dr3.Table.Columns.Contains("RFC"), dr3("RFC"), DBNull.Value)
                                                        dr2("RegistroPatronal") = If(dr3.Table.Columns.Contains("RegistroPatronal"), dr3("RegistroPatronal"), DBNull.Value)
                                                        dr2("RfcPatronOrigen") = If(dr3.Table.Columns.Contains("RfcPatronOrigen"), dr3("RfcPatronOrigen"), DBNull.Value)
                                                        dr2("Referencia") = If(dr3.Table.Columns.Contains("Referencia"), dr3("Referencia"), DBNull.Value)
                                                        dr2("RazonSocial") = If(dr3.Table.Columns.Contains("RazonSocial"), dr3("RazonSocial"), DBNull.Value)
                                                        dr2("Puesto") = If(dr3.Table.Columns.Contains("Puesto"), dr3("Puesto"), DBNull.Value)
                                                        dr2("PeriodicidadPago") = If(dr3.Table.Columns.Contains("PeriodicidadPago"), dr3("PeriodicidadPago"), DBNull.Value)
                                                        dr2("Pais") = If(dr3.Table.Columns.Contains("Pais"), dr3("Pais"), DBNull.Value)
                                                        dr2("NumSeguridadSocial") = If(dr3.Table.Columns.Contains("NumSeguridadSocial"), dr3("NumSeguridadSocial"), DBNull.Value)
                                                        dr2("NumEmpleado") = If(dr3.Table.Columns.Contains("NumEmpleado"), dr3("NumEmpleado"), DBNull.Value)
                                                        dr2("NoExterior") = If(dr3.Table.Columns.Contains("NoExterior"), dr3("NoExterior"), DBNull.Value)
                                                        dr2("NoControl") = If(dr3.Table.Columns.Contains("NoControl"), dr3("NoControl"), DBNull.Value)
                                                        dr2("Municipio") = If(dr3.Table.Columns.Contains("Municipio"), dr3("Municipio"), DBNull.Value)
                                                        dr2("Moneda") = If(dr3.Table.Columns.Contains("Moneda"), dr3("Moneda"), DBNull.Value)
                                                        dr2("Localidad") = If(dr3.Table.Columns.Contains("Localidad"), dr3("Localidad"), DBNull.Value)
                                                        dr2("Estado") = If(dr3.Table.Columns.Contains("Estado"), dr3("Estado"), DBNull.Value)
                                                        dr2("Email") = If(dr3.Table.Columns.Contains("Email"), dr3("Email"), DBNull.Value)
                                                        dr2("Departamento") = If(dr3.Table.Columns.Contains("Departamento"), dr3("Departamento"), DBNull.Value)
                                                        dr2("CURP") = If(dr3.Table.Columns.Contains("CURP"), dr3("CURP"), DBNull.Value)
                                                        dr2("Concepto") = If(dr3.Table.Columns.Contains("Concepto"), dr3("Concepto"), DBNull.Value)
                                                        dr2("Colonia") = If(dr3.Table.Columns.Contains("Colonia"), dr3("Colonia"), DBNull.Value)
                                                        dr2("CodigoPostal") = If(dr3.Table.Columns.Contains("CodigoPostal"), dr3("CodigoPostal"), DBNull.Value)
                                                        dr2("Clave") = If(dr3.Table.Columns.Contains("Clave"), dr3("Clave"), DBNull.Value)
                                                        dr2("CLABE") = If(dr3.Table.Columns.Contains("CLABE"), dr3("CLABE"), DBNull.Value)
                                                        dr2("Calle") = If(dr3.Table.Columns.Contains("Calle"), dr3("Calle"), DBNull.Value)
                                                        dr2("Banco") = If(dr3.Table.Columns.Contains("Banco"), dr3("Banco"), DBNull.Value)
                                                        dr2("CuentaBancaria") = If(dr3.Table.Columns.Contains("CuentaBancaria"), dr3("CuentaBancaria"), DBNull.Value)
                                                        dr2("Antiguedad") = If(dr3.Table.Columns.Contains("Antiguedad"), dr3("Antiguedad"), DBNull.Value)
                                                        dr2("OrigenRecurso") = If(dr3.Table.Columns.Contains("OrigenRecurso"), dr3("OrigenRecurso"), DBNull.Value)
                                                        dr2("OtroPagoConcepto") = If(dr3.Table.Columns.Contains("OtroPagoConcepto"), dr3("OtroPagoConcepto"), DBNull.Value)
                                                        dr2("FechaPago") = If(dr3.Table.Columns.Contains("FechaPago"), dr3("FechaPago"), DBNull.Value)
                                                        dr2("FechaInicioRelLaboral") = If(dr3.Table.Columns.Contains("FechaInicioRelLaboral"), dr3("FechaInicioRelLaboral"), DBNull.Value)
                                                        ' The value is reformatted only when the copied
                                                        ' value gives non-empty text, so DBNull and "" are
                                                        ' left as they are. A date with no time part becomes
                                                        ' text in the yyyy-MM-dd H:mm:ss pattern, with the
                                                        ' time shown as 0:00:00.
                                                        If Not String.IsNullOrEmpty(dr2("FechaInicioRelLaboral").ToString) Then dr2("FechaInicioRelLaboral") = Convert.ToDateTime(dr3("FechaInicioRelLaboral")).ToString("yyyy-MM-dd H:mm:ss")
                                                        dr2("FechaInicialPago") = If(dr3.Table.Columns.Contains("FechaInicialPago"), dr3("FechaInicialPago"), DBNull.Value)
                                                        dr2("FechaFinalPago") = If(dr3.Table.Columns.Contains("FechaFinalPago"), dr3("FechaFinalPago"), DBNull.Value)
                                                        dr2("IsInGuardata") = If(dr3.Table.Columns.Contains("IsInGuardata"), dr3("IsInGuardata"), DBNull.Value)
                                                        dr2("IsCanceled") = If(dr3.Table.Columns.Contains("IsCanceled"), dr3("IsCanceled"), DBNull.Value)
                                                        dr2("IdBitacora") = If(dr3.Table.Columns.Contains("IdBitacora"), dr3("IdBitacora"), DBNull.Value)
                                                        dr2("Procesado") = If(dr3.Table.Columns.Contains("Procesado"), dr3("Procesado"), DBNull.Value)
                                                        dr2("Total") = If(dr3.Table.Columns.Contains("Total"), dr3("Total"), DBNull.Value)
                                                        dr2("TipoIncapacidad") = If(dr3.Table.Columns.Contains("TipoIncapacidad"), dr3("TipoIncapacidad"), DBNull.Value)
                                                        dr2("TipodeCambio") = If(dr3.Table.Columns.Contains("TipodeCambio"), dr3("TipodeCambio"), DBNull.Value)
                                                        dr2("Subtotal") = If(dr3.Table.Columns.Contains("Subtotal"), dr3("Subtotal"), DBNull.Value)
                                                        dr2("SalarioDiarioIntegrado") = If(dr3.Table.Columns.Contains("SalarioDiarioIntegrado"), dr3("SalarioDiarioIntegrado"), DBNull.Value)
                                                        dr2("SalarioBaseCotApor") = If(dr3.Table.Columns.Contains("SalarioBaseCotApor"), dr3("SalarioBaseCotApor"), DBNull.Value)
                                                        dr2("NumDiasPagados") = If(dr3.Table.Columns.Contains("NumDiasPagados"), dr3("NumDiasPagados"), DBNull.Value)
                                                        dr2("IVAImporte") = If(dr3.Table.Columns.Contains("IVAImporte"), dr3("IVAImporte"), DBNull.Value)
                                                        dr2("ImportePagadoHorasExtra") = If(dr3.Table.Columns.Contains("ImportePagadoHorasExtra"), dr3("ImportePagadoHorasExtra"), DBNull.Value)
                                                        dr2("ImporteGravado") = If(dr3.Table.Columns.Contains("ImporteGravado"), dr3("ImporteGravado"), DBNull.Value)
                                                        dr2("ImporteExento") = If(dr3.Table.Columns.Contains("ImporteExento"), dr3("ImporteExento"), DBNull.Value)
                                                        dr2("HorasExtra") = If(dr3.Table.Columns.Contains("HorasExtra"), dr3("HorasExtra"), DBNull.Value)
                                                        dr2("DiasIncapacidad") = If(dr3.Table.Columns.Contains("DiasIncapacidad"), dr3("DiasIncapacidad"), DBNull.Value)
                                                        dr2("DiasHorasExtra") = If(dr3.Table.Columns.Contains("DiasHorasExtra"), dr3("DiasHorasExtra"), DBNull.Value)
                                                        dr2("DescuentoIncapacidad") = If(dr3.Table.Columns.Contains("DescuentoIncapacidad"), dr3("DescuentoIncapacidad"), DBNull.Value)
                                                        dr2("MontoRecursoPropio") = If(dr3.Table.Columns.Contains("MontoRecursoPropio"), dr3("MontoRecursoPropio"), DBNull.Value)
                                                        dr2("SubPorcentajeTiempo") = If(dr3.Table.Columns.Contains("SubPorcentajeTiempo"), dr3("SubPorcentajeTiempo"), DBNull.Value)
                                                        dr2("AccionValorMercado") = If(dr3.Table.Columns.Contains("AccionValorMercado"), dr3("AccionValorMercado"), DBNull.Value)
                                                        dr2("AccionPrecioAlOtorgarse") = If(dr3.Table.Columns.Contains("AccionPrecioAlOtorgarse"), dr3("AccionPrecioAlOtorgarse"), DBNull.Value)
                                                        dr2("JubTotalPagado") = If(dr3.Table.Columns.Contains("JubTotalPagado"), dr3("JubTotalPagado"), DBNull.Value)
                                                        dr2("JubTotalParcialidad") = If(dr3.Table.Columns.Contains("JubTotalParcialidad"), dr3("JubTotalParcialidad"), DBNull.Value)
                                                        dr2("JubMontoDiario") = If(dr3.Table.Columns.Contains("JubMontoDiario"), dr3("JubMontoDiario"), DBNull.Value)
                                                        dr2("JubIngresoAcumulable") = If(dr3.Table.Columns.Contains("JubIngresoAcumulable"), dr3("JubIngresoAcumulable"), DBNull.Value)
                                                        dr2("JubIngresoNoAcumulable") = If(dr3.Table.Columns.Contains("JubIngresoNoAcumulable"), dr3("JubIngresoNoAcumulable"), DBNull.Value)
                                                        dr2("SepTotalPagado") = If(dr3.Table.Columns.Contains("SepTotalPagado"), dr3("SepTotalPagado"), DBNull.Value)
                                                        dr2("SepNumAniosServicio") = If(dr3.Table.Columns.Contains("SepNumAniosServicio"), dr3("SepNumAniosServicio"), DBNull.Value)
                                                        dr2("SepUltimoSueldoMensOrd") = If(dr3.Table.Columns.Contains("SepUltimoSueldoMensOrd"), dr3("SepUltimoSueldoMensOrd"), DBNull.Value)
                                                        dr2("SepIngresoAcumulable") = If(dr3.Table.Columns.Contains("SepIngresoAcumulable"), dr3("SepIngresoAcumulable"), DBNull.Value)
                                                        dr2("SepIngresoNoAcumulable") = If(dr3.Table.Columns.Contains("SepIngresoNoAcumulable"), dr3("SepIngresoNoAcumulable"), DBNull.Value)
                                                        dr2("OtroPagoImporte") = If(dr3.Table.Columns.Contains("OtroPagoImporte"), dr3("OtroPagoImporte"), DBNull.Value)
                                                        dr2("OtroPagoSubsidioCausado") = If(dr3.Table.Columns.Contains("OtroPagoSubsidioCausado"), dr3("OtroPagoSubsidioCausado"), DBNull.Value)
                                                        dr2("CompensacionSaldoAFavor") = If(dr3.Table.Columns.Contains("CompensacionSaldoAFavor"), dr3("CompensacionSaldoAFavor"), DBNull.Value)
                                                        dr2("CompensacionAnio") = If(dr3.Table.Columns.Contains("CompensacionAnio"), dr3("CompensacionAnio"), DBNull.Value)
                                                        dr2("CompensacionRemanenteSalFav") = If(dr3.Table.Columns.Contains("CompensacionRemanenteSalFav"), dr3("CompensacionRemanenteSalFav"), DBNull.Value)
                                                        dr2("DeduccionImporte") = If(dr3.Table.Columns.Contains("DeduccionImporte"), dr3("DeduccionImporte"), DBNull.Value)
                                                        dr2("ImporteMonetario") = If(dr3.Table.Columns.Contains("ImporteMonetario"), dr3("ImporteMonetario"), DBNull.Value)

                                                        ' The row goes into dtRecibosSchema, the table
                                                        ' registered for gRecibos in this block. IdRecibo
                                                        ' then advances, so the next receipt's NUM_DOC is
                                                        ' one higher.
                                                        dtRecibosSchema.Rows.Add(dr2)
                                                        gn.IdRecibo += 1
                                                    Next

                                                    ' Every nomina complement after the first gets its
                                                    ' own copies of the maestra row, the comprobante
                                                    ' header and its detail rows. That way each receipt
                                                    ' has its own document to point at.
                                                    If i2 > 0 Then
                                                        ' The row is added before IdMaestra is incremented,
                                                        ' so afterwards IdMaestra - 1 is the new row. The
                                                        ' edits at the end of this loop rely on that.
                                                        gn.BooksList.Find(Function(x) x.BookName = gn.BookName).DataContent.Rows.Add(gn.AddGenericRowG(gn.BooksList.Find(Function(x) x.BookName = gn.BookName).DataContent, gn.IdMaestra - 1))
                                                        gn.IdMaestra += 1
                                                        ' The header clone copies row IdComprobante - 1,
                                                        ' which is the last header added. The counter is
                                                        ' advanced only after the detail rows are copied.
                                                        gn.BooksList.Find(Function(x) x.BookName = "gComprobanteENC").DataContent.Rows.Add(gn.AddGenericRowG(gn.BooksList.Find(Function(x) x.BookName = "gComprobanteENC").DataContent, gn.IdComprobante - 1))

                                                        ' Rows Details in gComprobanteDet (Compulsory)
                                                        For Each drCFDI As DataRow In gn.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Select(String.Format("NUM_DOC={0}", gn.IdComprobante - 1))
                                                            ' Select returns a fixed array. The copies added
                                                            ' inside this loop are therefore never visited
                                                            ' again, even though they land in the same table.
                                                            Dim newCFDIRow As DataRow = gn.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.NewRow
                                                            For Each col As DataColumn In gn.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Columns
                                                                newCFDIRow(col.ColumnName) = drCFDI(col.ColumnName)
                                                            Next
                                                            gn.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Rows.Add(newCFDIRow)
                                                            'Change IdComprobante BookId To Get It correctly Id Operation this is necessary for Details
                                                            gn.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Rows(gn.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Rows.Count - 1).BeginEdit()
                                                            gn.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Rows(gn.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Rows.Count - 1)("NUM_DOC") = gn.IdComprobante
                                                            gn.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Rows(gn.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Rows.Count - 1).EndEdit()
                                                        Next

                                                        gn.IdComprobante += 1
                                                        ' After the increment, Rows(IdComprobante - 1) is
                                                        ' the cloned header. It is linked to the cloned
                                                        ' maestra row and given the UUID with a hyphen
                                                        ' suffix: for UUID X and i2 = 1 it becomes "X-1".
                                                        gn.BooksList.Find(Function(x) x.BookName = "gComprobanteENC").DataContent.Rows(gn.IdComprobante - 1).BeginEdit()
                                                        gn.BooksList.Find(Function(x) x.BookName = "gComprobanteENC").DataContent.Rows(gn.IdComprobante - 1)("IdgMaestra") = gn.IdMaestra - 1
                                                        gn.BooksList.Find(Function(x) x.BookName = "gComprobanteENC").DataContent.Rows(gn.IdComprobante - 1)("UUID") = String.Format("{0}-{1}", clsMaestra.uuid, i2.ToString)
                                                        gn.BooksList.Find(Function(x) x.BookName = "gComprobanteENC").DataContent.Rows(gn.IdComprobante - 1).EndEdit()
                                                    End If

                                                    ' For i2 = 0 this edits the maestra row built by
                                                    ' BuildDataBooksG; for later complements it edits
                                                    ' the clone added above. The payroll type is taken
                                                    ' from the first concept's description.
                                                    gn.BooksList.Find(Function(x) x.BookName = gn.BookName).DataContent.Rows(gn.IdMaestra - 1).BeginEdit()
                                                    gn.BooksList.Find(Function(x) x.BookName = gn.BookName).DataContent.Rows(gn.IdMaestra - 1)("ClaveNomina") = xmlFileNameUUID
                                                    ' For 3.2 this reads cfdi32's first concept. A
                                                    ' comprobante without concepts throws here, after
                                                    ' its receipts were already added, and the file goes
                                                    ' to Catch.
                                                    gn.BooksList.Find(Function(x) x.BookName = gn.BookName).DataContent.Rows(gn.IdMaestra - 1)("TipoNomina") = ComprobanteN.Conceptos(0).descripcion
                                                    gn.BooksList.Find(Function(x) x.BookName = gn.BookName).DataContent.Rows(gn.IdMaestra - 1)("FechaPago") = FechaPago
                                                    gn.BooksList.Find(Function(x) x.BookName = gn.BookName).DataContent.Rows(gn.IdMaestra - 1)("PeriodicidadPago") = PeriodicidadPago
                                                    If i2 > 0 Then
                                                        ' Later complements get the hyphen suffix on the
                                                        ' maestra row too. The third complement of UUID X
                                                        ' becomes X-2, the same as its cloned header.
                                                        gn.BooksList.Find(Function(x) x.BookName = gn.BookName).DataContent.Rows(gn.IdMaestra - 1)("UUID") = String.Format("{0}-{1}", clsMaestra.uuid, i2.ToString)
                                                    End If
                                                    gn.BooksList.Find(Function(x) x.BookName = gn.BookName).DataContent.Rows(gn.IdMaestra - 1).EndEdit()
                                                    i2 += 1
                                                Next
                                            End If
                                        End If
                                        ' lstUUID decides at 604 whether InsertBooksG runs.
                                        ' Entries are added only when a file got this far without
                                        ' throwing, and the list is never cleared between blocks.
                                        lstUUID.Add(FullPathXML)

                                        ' Any exception from this first FillAdditionalBooks call
                                        ' is swallowed, so it never changes the file's outcome.
                                        ' Finally makes a second call with the configured
                                        ' auto-import flags.
                                        Dim additionalComponents = New CLS_AdditionalComponentsBAL
                                        Try
                                            additionalComponents.FillAdditionalBooks(clsMaestra.Origen, UUID, dtClient, dtSupplier, dtTrabajador, dtProduct, dtSupplierProduct, dtTrabajadorProduct)
                                        Catch ex As Exception
                                        End Try
                                        'Si el xml fue correctamente leido, se formatea la cadena, para guardarse en la BD
                                        If String.IsNullOrEmpty(XMLImportados) Then
                                            ' XMLImportados is a comma-separated list of quoted
                                            ' file names, for example "'a.xml','b.xml'". It is
                                            ' appended to and never reset in this method, and it
                                            ' is what the method returns.
                                            XMLImportados &= String.Format("'{0}'", drComprobante("FileName"))
                                        Else
                                            XMLImportados &= String.Format(",'{0}'", drComprobante("FileName"))
                                        End If
                                    End If
                                Catch ex As Exception
                                    ' The message is cut to 100 characters with "..." and escaped
                                    ' with sqlEscape. It is written into the row and the log
                                    ' detail.
                                    Mensaje = PROCNASA.Funciones.sqlEscape(PROCNASA.Funciones.StringLimit(ex.Message, 100, "..."))
                                    ' When GetXmlFileInfo itself failed, a minimal row is built so
                                    ' that Finally has FileName, FullFileName and IsValid 2. Its
                                    ' NEWROW keeps the grid's rows in step with conta.
                                    If drComprobante Is Nothing Then
                                        drComprobante = dtSource.NewRow
                                        drComprobante("FileName") = IO.Path.GetFileName(CStr(dr("File")))
                                        drComprobante("FullFileName") = CStr(dr("File"))
                                        drComprobante("IsValid") = 2
                                        Callback.FireEvent(New PROCNASA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "NEWROW", .Obj = drComprobante})
                                    End If
                                    ' Whatever message the row had, including the Serie-Folio
                                    ' duplicate text, is replaced by the escaped and shortened
                                    ' exception message.
                                    drComprobante("ResultMessage") = Mensaje
                                Finally
                                    ' Status starts as ERROR and becomes OK only when no exception
                                    ' set Mensaje.
                                    detalleDTO.Status = "ERROR"
                                    If String.IsNullOrEmpty(Mensaje) Then
                                        drComprobante("ResultMessage") = "Importado ok"
                                        detalleDTO.Status = "OK"
                                        ' ListXMLImport and ListXMLError are kept outside this
                                        ' method, which only appends to them. Each processed file
                                        ' ends up in exactly one of the two.
                                        ListXMLImport.Add(drComprobante("FileName"))
                                    Else
                                        ' This text must match the message thrown at 208.
                                        If Mensaje.Contains("Este Comprobante no fue emitido por, ni para esta empresa") Then
                                            ' XLMErrorImport uses the same quoted, comma-separated
                                            ' format as XMLImportados, for example
                                            ' 'a.xml','b.xml'.
                                            If String.IsNullOrEmpty(XLMErrorImport) Then
                                                XLMErrorImport &= String.Format("'{0}'", drComprobante("FileName"))
                                            Else
                                                XLMErrorImport &= String.Format(",'{0}'", drComprobante("FileName"))
                                            End If
                                        End If
                                        If Mensaje.Contains("El comprobante ya existe") Then
                                            ' A duplicate therefore appears in the returned
                                            ' XMLImportados list and also in ListXMLError, and it
                                            ' counts as an ERROR in the log.
                                            If String.IsNullOrEmpty(XMLImportados) Then
                                                XMLImportados &= String.Format("'{0}'", drComprobante("FileName"))
                                            Else
                                                XMLImportados &= String.Format(",'{0}'", drComprobante("FileName"))
                                            End If
                                        End If
                                        ListXMLError.Add(drComprobante("FileName"))
                                        BitacoraInfo.NumError += 1
                                    End If
                                    detalleDTO.Mensaje = drComprobante("ResultMessage")
                                    BitacoraDetails.Add(detalleDTO)
                                    ' This runs for every file with an Origen, whether it was
                                    ' imported, rejected or a duplicate. A failure replaces the
                                    ' row's message but not the detail already logged.
                                    If Not IsDBNull(drComprobante("Origen")) AndAlso Not String.IsNullOrEmpty(drComprobante("Origen")) Then
                                        Try
                                            ' These flags are positional: client, supplier,
                                            ' trabajador, products, supplier products, trabajador
                                            ' products.
                                            Dim lstRecepcion = New List(Of Boolean)
                                            lstRecepcion.Add(ConfigInfo.AutoImportClient)
                                            lstRecepcion.Add(ConfigInfo.AutoImportSupplier)
                                            lstRecepcion.Add(ConfigInfo.AutoImportTrabajador)
                                            lstRecepcion.Add(ConfigInfo.AutoImportProducts)
                                            lstRecepcion.Add(ConfigInfo.AutoImportSupplierProducts)
                                            lstRecepcion.Add(ConfigInfo.AutoImportTrabajadorProducts)

                                            Dim additionalComponents = New CLS_AdditionalComponentsBAL
                                            ' This overload receives the row's Origen, its full
                                            ' path and the six flags. Its exceptions go into the
                                            ' row's message as ex.ToString, which includes the
                                            ' exception type and stack trace.
                                            additionalComponents.FillAdditionalBooks(drComprobante("Origen"), drComprobante("FullFileName"), lstRecepcion)
                                        Catch ex As Exception
                                            drComprobante("ResultMessage") = ex.ToString
                                        End Try
                                    End If

                                    ' The source file is deleted for every file that reaches
                                    ' Finally, whatever its outcome. A failed delete is ignored.
                                    Try
                                        IO.File.Delete(drComprobante("FullFileName"))
                                    Catch
                                    End Try
                                    ' With ShowAll, the grid row at conta - 1 is updated, which
                                    ' matches the order of the NEWROW events. Without it, row 0 is
                                    ' always updated.
                                    If ShowAll Then Callback.FireEvent(New PROCNASA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "UPDATEROW", .IntValue = conta - 1, .StrValue = drComprobante("IsValid"), .MssgGral = drComprobante("ResultMessage")}) Else Callback.FireEvent(New PROCNASA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "UPDATEROW", .IntValue = 0, .StrValue = drComprobante("IsValid"), .MssgGral = drComprobante("ResultMessage")})
                                End Try
                                ' conta advances once per processed row, whatever the outcome.
                                ' UPDATEROW at conta - 1 therefore lines up with the order of the
                                ' NEWROW events.
                                conta += 1
                            Next

                            'Insertar los XML Correctos
                            Terminado = If(lstUUID.Count > 0, gn.InsertBooksG(), String.Empty)
                            ' InsertBooksG runs when any file in the whole call has reached
                            ' lstUUID. A non-empty result only skips SAT validation. It is not
                            ' thrown and does not change the return value.
                            If String.IsNullOrEmpty(Terminado) Then
                                ' SAT status validation is optional and runs only after a
                                ' successful insert.
                                If ConfigInfo.ValidarEstatusSAT Then
                                    ' ValidarDocumento is called once for each row of
                                    ' dtMaestraSchema, the maestra table registered for this
                                    ' block's book.
                                    For Each dr As DataRow In dtMaestraSchema.Rows
                                        ValidarDocumento(dr)
                                    Next
                                End If
                            End If
                            ' The outer Do loop ends only when every file that produced a UUID has
                            ' gone through the row loop. For example, with 2500 files of which 10
                            ' had no UUID, it stops when conta - 1 reaches 2490.
                            If DicFiles.Count - countError = conta - 1 Then
                                Salir = True
                            End If
                        Next
                    Loop
                End If

                ' Archived documents now reported as cancelled are updated in a single call, with
                ' the list written as 'A','B'.
                If lstUUIDStatus.Count > 0 Then
                    Dim CurrentUuid As String = String.Join("','", lstUUIDStatus)
                    clsMaestraBAL.UpdateStatus_UUIDs("'" & CurrentUuid & "'")
                End If
                ' The whole XMLImportados string is returned, including entries added before this
                ' call, because it is never reset here. With an empty or Nothing DicFiles, this
                ' assignment is skipped and the function returns Nothing.
                ImportarXMLBULKAndStatus = XMLImportados
            End If
        Catch ex As Exception
            ' Callers receive only the message, prefixed with the method name. The original
            ' exception is not attached.
            Throw New Exception(String.Format("ImportarXMLBULK: {0}", ex.Message))
        Finally
            ' The log totals are completed even when the import failed. NumError is recounted from
            ' the ERROR details, and NumImportados is what remains: 50 searched with 3 errors
            ' gives 47.
            If Not BitacoraInfo Is Nothing Then
                ' details is set to the shared BitacoraDetails list. Later calls add to that same
                ' list, so a log saved by a later call also holds this call's details.
                BitacoraInfo.details = BitacoraDetails
                If Not BitacoraDetails Is Nothing AndAlso BitacoraDetails.Count > 0 Then
                    'Toma el número de errores a partir de los detalles
                    BitacoraInfo.NumError = BitacoraDetails.FindAll(Function(x) x.Status = "ERROR").Count
                    BitacoraInfo.NumImportados = BitacoraInfo.NumBuscados - BitacoraInfo.NumError
                End If
                ' FechaTerminacion is refreshed on every call. FechaInicio keeps the value from
                ' the call that created the log.
                BitacoraInfo.FechaTerminacion = Date.Now
                ' Saving the log depends on GuardarBitacora; the totals above are filled in either
                ' way.
                If GuardarBitacora Then
                    Callback.FireEvent(New PROCNASA.BackgroundTask.CLS_BackgroundResponseInfo With {.StepCustom = "MESSAGESPLASH", .MssgGral = "Por favor espere un momento..", .MssgDet = "Guardado Bitacora"})
                    Dim cBitacoraMulti = New CLS_BitacoraMultiempresa_BAL
                    ' Save runs inside Finally. If it throws, that exception replaces any
                    ' exception the import was already raising, so the caller sees only the save
                    ' error.
                    cBitacoraMulti.Save(BitacoraInfo)
                End If
            End If
        End Try
    End Function
End Class
End Namespace
