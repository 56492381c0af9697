' Imports a list of XML comprobante files in batches of up to 1000 into a set of in-memory book
' tables, and writes each batch with one InsertBooksG call. In each batch the files are first
' reduced to unique UUIDs, and one query then fetches the UUIDs already stored. Each remaining
' file is parsed by its version and appended to the books through BuildDataBooksG on a per-batch
' CLS_gMaestraDAL, whose Id counters number the rows. Nómina receipts also add gRecibos rows and
' may clone the maestra and comprobante rows once per payroll dataset. Progress and per-file
' results reach the caller through Callback events, and outcomes collect in XMLImportados,
' XLMErrorImport, ListXMLImport, ListXMLError, BitacoraInfo and BitacoraDetails, which are saved
' at the end when GuardarBitacora is set.
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.PROCNASA.Funciones
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports System.IO
Imports LORVAVEX.MINETRA.CoreFoundation.CoreFoundation.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.CoreFoundation.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports CFDLib.SATMethods.SAT
Imports LORVAVEX.eFacturas.v4.Entities
Imports System.Drawing.Imaging

Namespace BusinessLayer
    Partial Public Class CLS_IoXMLBAL

        ''' <summary>
        ''' Returns Me.XMLImportados, a comma-separated list of single-quoted file names for files
        ''' imported or found already stored; when Files is empty no Return is reached and the
        ''' String result is Nothing. MoveXML only decides whether the configured error path reaches
        ''' GetXmlFileInfo, and ShowAll decides which grid index the UPDATEROW events carry. An
        ''' exception escaping the per-file handling is rethrown with an "ImportarXMLBULK:" prefix,
        ''' after the Finally block has still written the log.
        ''' </summary>
        Public Function ImportarXMLBULK(Callback As PROCNASA.BackgroundTask.CLS_BackgroundCallBack, Files As List(Of FileInfo), MoveXML As Boolean, Optional ShowAll As Boolean = True) As String

            ' Status table passed to GetXmlFileInfo for each file; the rows it returns carry the
            ' Version, UUID, Origen, FileName, FullFileName, IsValid and ResultMessage values that
            ' every later decision for the file reads.
            Dim lstDocumentos As DataTable = Me.CreateSourceTableAndStatus
            Try
                ' UUID of the current file as parsed, captured before any payment suffix is
                ' applied; this plain value is what goes into uuidList.
                Dim uuid As String = String.Empty
                Dim TrasladoINFO As New CLS_gTrasladosInfo
                Dim RetencionINFO As New CLS_gRetencionesInfo
                ' Shared across files: only its XML property is set before the generic comprobante
                ' builder runs, and each version branch below then replaces it with the object
                ' CreategMaestraObject builds from the status row.
                Dim maestraInfo As New CLS_gMaestraInfo
                Dim objBAL As CLS_gMaestraBAL = New CLS_gMaestraBAL
                Dim objDAL As CLS_gMaestraDAL = New CLS_gMaestraDAL
                Dim compDAL As CLS_gComprobanteDAL = New CLS_gComprobanteDAL

                Dim eBookBAL As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL = New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL
                Dim eBookInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_CompaniaInfo = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_CompaniaInfo

                ' The company RFC read here is stamped on the log header and on every detail entry
                ' written below.
                eBookInfo = eBookBAL.GetCompaniaInfo

                Dim uuidList As New List(Of String)

                ' Empty tables shaped like each target book, created once and passed to
                ' AddDTToProcessG again for every batch; dtgRecibos is also filled directly by the
                ' nómina code, and dtGMaestra is iterated for validation after each insert.
                Dim dtGMaestra As DataTable = objBAL.GetTableSchemaG(objDAL.BookName, "1")
                Dim dtgComprobante As DataTable = objBAL.GetTableSchemaG(compDAL.BookName, "1")
                Dim dtgComprobanteDet As DataTable = objBAL.GetTableSchemaG(compDAL.BookName, "2")
                Dim dtgTraslados As DataTable = objBAL.GetTableSchemaG("gTraslados", "1")
                Dim dtgRetenciones As DataTable = objBAL.GetTableSchemaG("gRetenciones", "1")
                Dim dtgComplementosPagosPago As DataTable = objBAL.GetTableSchemaG("ComplementosPagosPago", "1")
                Dim dtgComplementosPagosDoctoRelacionado As DataTable = objBAL.GetTableSchemaG("ComplementosPagosDoctoRelacionado", "1")
                Dim dtgComplementosPagosImpuestos As DataTable = objBAL.GetTableSchemaG("ComplementosPagosImpuestos", "1")
                Dim dtgComplementosPagosTraslado As DataTable = objBAL.GetTableSchemaG("ComplementosPagosTraslado", "1")
                Dim dtgComplementosPagosRetencion As DataTable = objBAL.GetTableSchemaG("ComplementosPagosRetencion", "1")
                Dim dtgBitacora As DataTable = objBAL.GetTableSchemaG("gBitacora", "1")
                Dim dtgRecibos As DataTable = objBAL.GetTableSchemaG("gRecibos", "1")
                Dim dtgComercioExterior As DataTable = objBAL.GetTableSchemaG("gComercioExterior", "1")
                Dim dtgComercioExteriorMercancia As DataTable = objBAL.GetTableSchemaG("gComercioExteriorMercancia", "1")
                Dim dtgMercanciaDescripcionEspecifica As DataTable = objBAL.GetTableSchemaG("gMercanciaDescripcionEspecifica", "1")
                Dim dtgAddendaNumOrden As DataTable = Nothing
                Dim dtgValesDeDespensaENC As DataTable = Nothing
                Dim dtgValesDeDespensaDET As DataTable = Nothing
                ' These three extra books exist only when the configured license equals this one
                ' value; the same test guards their registration in each batch's book list, so
                ' both tests must change together.
                If CONFIG.CONN_STRING_LICENSE = "PACC-AR00-0000-0001" Then
                    dtgAddendaNumOrden = objBAL.GetTableSchemaG("AddendaNumOrden", "1")
                    dtgValesDeDespensaENC = objBAL.GetTableSchemaG("ValesDeDespensa", "1")
                    dtgValesDeDespensaDET = objBAL.GetTableSchemaG("ValesDeDespensa", "2")
                End If
                ' dbFILESATTACH is read with schema variant "3", whereas the other books use "1"
                ' for headers and "2" for details.
                Dim dtgFileAttach As DataTable = objBAL.GetTableSchemaG("dbFILESATTACH", "3")
                Dim dtgImpuestoProducto As DataTable = objBAL.GetTableSchemaG("gImpuestoProducto", "1")

                ' Replaced once per batch with the stored comprobantes whose UUID is in the batch
                ' list; each file is then checked against it in memory.
                Dim dtExist As DataTable = New DataTable
                ' Per-batch pairs of file path and UUID for files whose UUID was not seen before;
                ' it is cleared at the start of every batch.
                Dim UUIDFilesTable As DataTable = New DataTable
                UUIDFilesTable.Columns.Add("File")
                UUIDFilesTable.Columns.Add("UUID")

                ' The log header can already exist from an earlier call on this instance; it is
                ' only created when missing, and NumBuscados is added to rather than set, so
                ' several calls accumulate into one log.
                If Me.BitacoraInfo Is Nothing Then
                    Me.BitacoraInfo = New EntityObjects.Multiempresa.CLS_BitacoraMultiempresa_Info
                    Me.BitacoraInfo.FechaEjecucion = DateTime.Now
                    Me.BitacoraInfo.FechaInicio = DateTime.Now
                    Me.BitacoraInfo.FechaFin = DateTime.Now
                End If
                Me.BitacoraInfo.RFC = eBookInfo.Rfc
                Me.BitacoraInfo.NumBuscados += Files.Count

                ' Details likewise survive across calls; the outer Finally derives the final error
                ' count from them.
                If Me.BitacoraDetails Is Nothing Then
                    Me.BitacoraDetails = New List(Of EntityObjects.Multiempresa.CLS_BitacoraMultiempresa_Info.detailsInfo)
                End If

                ' With Nothing or an empty list all work is skipped, the Finally still stamps and
                ' may save the log, and the function returns Nothing.
                If Not Files Is Nothing AndAlso Files.Count > 0 Then

                    Dim GeneralConfigBAL As New CLS_GeneralConfigBAL
                    Dim generalConfig As CLS_GeneralConfigInfo = GeneralConfigBAL.GetGeneralConfig

                    'Si se elije mover archivos verificar que sean en las rutas indicadas en la configuracion
                    Dim errorPath As String = IIf(MoveXML, generalConfig.ImportErrorPath, String.Empty)
                    ' When MoveXML is False both this and errorPath are empty strings; errorPath
                    ' is handed to GetXmlFileInfo for every file.
                    Dim processedPath As String = IIf(MoveXML, generalConfig.ImportProcesedPath, String.Empty)

                    ' Filled per file; Pagos is set to Nothing for "3.2" and for any version other
                    ' than "3.3".
                    Dim Pagos As List(Of EntityObjects.Complementos.CLS_Pago)
                    Dim Retenciones As List(Of CLS_gRetencionesInfo)
                    Dim Traslados As List(Of CLS_gTrasladosInfo)

                    ' 1-based running count of UUID rows handled, kept across all batches; a - 1
                    ' is the grid index sent with UPDATEROW, and the end-of-pass test compares it
                    ' with the expected file count.
                    Dim a As Integer = 1
                    ' Comma-separated, single-quoted UUID list such as 'U1','U2', with embedded
                    ' quotes doubled. It is not reset between batches, so a UUID seen in an
                    ' earlier batch counts as a duplicate later, and each GetListaUUIDG call
                    ' receives every UUID gathered so far.
                    Dim rangeStr As String = String.Empty
                    ' Set after a batch once every file that yielded a unique UUID has been
                    ' processed; the While checks it only after the For has run all its batches.
                    Dim Varios As Boolean = False
                    Dim FileUUID As String = String.Empty
                    ' Counts files without a UUID and files whose UUID already appeared in
                    ' rangeStr; such files never get a status row, a log detail or an import
                    ' attempt.
                    Dim errorCnt As Integer = 0
                    Dim xmlPath As String = String.Empty
                    If Files.Count > 0 Then
                        ' The For walks the list in steps of 1000 and the While repeats the whole
                        ' pass until Varios is set. Example with 2500 files: batches start at i =
                        ' 0, 1000 and 2000, and the last one leaves the Do loop after 500 files
                        ' when i + counter reaches 2500.
                        While Not Varios
                            For i = 0 To Files.Count - 1 Step 1000

                                Dim bookRel As CLS_gMaestraDAL

                                ' Offset inside the current batch; the Do loop runs it from 0 to
                                ' at most 999, that is up to 1000 files, and leaves early at the
                                ' end of the list.
                                Dim counter As Integer = 0
                                UUIDFilesTable.Clear()
                                Do
                                    ' The progress text shows counter + 1, the position within the
                                    ' current batch, against the total number of files, and it is
                                    ' sent before the end-of-list test.
                                    Callback.FireEvent(New PROCNASA.BackgroundTask.CLS_BackgroundResponseInfo() With {.StepCustom = "MESSAGESPLASH", .MssgGral = "Espere un momento", .MssgDet = $"Verificando XML {counter + 1} de {Files.Count}"})
                                    ' Equality on the absolute index i + counter stops a final
                                    ' partial batch exactly at the end of the list.
                                    If i + counter = Files.Count Then Exit Do

                                    Dim itemFile As FileInfo = Files(i + counter)

                                    ' An empty UUID from GetUUID only increments errorCnt; the
                                    ' file is not added to this batch.
                                    FileUUID = GetUUID(itemFile.FullName)
                                    If String.IsNullOrEmpty(FileUUID) Then
                                        errorCnt += 1
                                    Else
                                        ' Wrapping the UUID in quotes keeps one UUID that is a
                                        ' substring of another from being taken as a duplicate,
                                        ' and quotes are doubled exactly as when appended below so
                                        ' the search matches the stored text.
                                        If Not rangeStr.Contains($"'{FileUUID.Replace("'", "''")}'") Then
                                            Dim NewTRow As DataRow = UUIDFilesTable.NewRow
                                            NewTRow("File") = itemFile.FullName
                                            NewTRow("UUID") = FileUUID
                                            UUIDFilesTable.Rows.Add(NewTRow)

                                            ' The first UUID opens the list without a leading
                                            ' comma; each later one appends ,'uuid'.
                                            If String.IsNullOrEmpty(rangeStr) Then
                                                rangeStr = $"'{NewTRow("UUID").ToString.Replace("'", "''")}'"
                                            Else
                                                rangeStr &= $",'{NewTRow("UUID").ToString.Replace("'", "''")}'"
                                            End If
                                        Else
                                            ' Repeated UUID: only the first file carrying it is
                                            ' imported; this one is counted and skipped.
                                            errorCnt += 1
                                        End If
                                    End If
                                    counter += 1

                                Loop While counter <= 999
                                ' Assignment, not addition: at this point NumError equals the
                                ' cumulative count of UUID-less and duplicate files; per-file
                                ' errors are added later, and the outer Finally recomputes the
                                ' value from the details.
                                Me.BitacoraInfo.NumError = errorCnt
                                ' One lookup per batch returns the already stored comprobantes
                                ' among the listed UUIDs, so the per-file existence check below
                                ' needs no further query.
                                dtExist = objDAL.GetListaUUIDG(rangeStr)

                                ' Holds the latest BuildDataBooksG result; an empty string means
                                ' that call succeeded.
                                Dim resultTxt As String = String.Empty

                                ' A fresh CLS_gMaestraDAL per batch gathers every book in
                                ' BooksList; BuildDataBooksG appends to these books and
                                ' InsertBooksG writes them after the batch. The nómina code looks
                                ' books up by name with BooksList.Find, so these registrations
                                ' must supply the names it searches for.
                                bookRel = New CLS_gMaestraDAL
                                bookRel.BooksList = New List(Of CLS_gMaestraDAL.GuardataBooks)
                                bookRel.BooksList.Add(bookRel.AddDTToProcessG(dtGMaestra, objDAL.BookName))
                                bookRel.BooksList.Add(bookRel.AddDTToProcessG(dtgComprobante, compDAL.BookName))
                                bookRel.BooksList.Add(bookRel.AddDTToProcessG(dtgComprobanteDet, compDAL.BookDetailName))
                                bookRel.BooksList.Add(bookRel.AddDTToProcessG(dtgTraslados, "gTraslados"))
                                bookRel.BooksList.Add(bookRel.AddDTToProcessG(dtgRetenciones, "gRetenciones"))
                                bookRel.BooksList.Add(bookRel.AddDTToProcessG(dtgComplementosPagosPago, "ComplementosPagosPago"))
                                bookRel.BooksList.Add(bookRel.AddDTToProcessG(dtgComplementosPagosDoctoRelacionado, "ComplementosPagosDoctoRelacionado"))
                                bookRel.BooksList.Add(bookRel.AddDTToProcessG(dtgComplementosPagosImpuestos, "ComplementosPagosImpuestos"))
                                bookRel.BooksList.Add(bookRel.AddDTToProcessG(dtgComplementosPagosTraslado, "ComplementosPagosTraslado"))
                                bookRel.BooksList.Add(bookRel.AddDTToProcessG(dtgComplementosPagosRetencion, "ComplementosPagosRetencion"))
                                bookRel.BooksList.Add(bookRel.AddDTToProcessG(dtgRecibos, "gRecibos"))
                                bookRel.BooksList.Add(bookRel.AddDTToProcessG(dtgBitacora, "gBitacora"))
                                bookRel.BooksList.Add(bookRel.AddDTToProcessG(dtgComercioExterior, "gComercioExterior"))
                                bookRel.BooksList.Add(bookRel.AddDTToProcessG(dtgComercioExteriorMercancia, "gComercioExteriorMercancia"))
                                bookRel.BooksList.Add(bookRel.AddDTToProcessG(dtgMercanciaDescripcionEspecifica, "gMercanciaDescripcionEspecifica"))
                                If CONFIG.CONN_STRING_LICENSE = "PACC-AR00-0000-0001" Then
                                    bookRel.BooksList.Add(bookRel.AddDTToProcessG(dtgAddendaNumOrden, "AddendaNumOrden"))
                                    bookRel.BooksList.Add(bookRel.AddDTToProcessG(dtgValesDeDespensaENC, "ValesDeDespensa"))
                                    bookRel.BooksList.Add(bookRel.AddDTToProcessG(dtgValesDeDespensaDET, "ValesDeDespensaDET"))
                                End If
                                bookRel.BooksList.Add(bookRel.AddDTToProcessG(dtgFileAttach, "dbFILESATTACH"))
                                bookRel.BooksList.Add(bookRel.AddDTToProcessG(dtgImpuestoProducto, "gImpuestoProducto"))

                                ' Every Id counter starts at 0 for the batch. The code below
                                ' treats each counter as the next id to assign and reads the
                                ' newest row of a book at index Id - 1, so the counters must
                                ' advance in step with the rows added.
                                bookRel.IdMaestra = 0
                                bookRel.IdComprobante = 0
                                bookRel.IdImpuestoTras = 0
                                bookRel.IdImpuestoRet = 0
                                bookRel.IdPago = 0
                                bookRel.IdPagoDocto = 0
                                bookRel.IdPagoImpuesto = 0
                                bookRel.IdPagoRet = 0
                                bookRel.IdPagoTras = 0
                                bookRel.IdRecibo = 0
                                bookRel.IdBitacora = 0
                                bookRel.IdComercioExterior = 0
                                bookRel.IdComercioExteriorMercancia = 0
                                bookRel.IdMercanciaDescripcionEspecifica = 0
                                bookRel.IdFileAttach = 0
                                bookRel.IdDetalleComprobante = 0
                                bookRel.IdImpuestoProducto = 0
                                bookRel.IdFileAttach = 0

                                'Verificar existencia de xml a traves de UUID
                                Dim interFileRow As DataRow
                                ' Each unique-UUID file of the batch is imported in its own Try,
                                ' so a failure marks only its own row and log entry; the Finally
                                ' then records the outcome, runs the additional-book import,
                                ' deletes the file and reports the row to the UI.
                                For Each itemFile As DataRow In UUIDFilesTable.Rows
                                    ' Stays empty on success; a caught exception's shortened and
                                    ' escaped message lands here and selects the ERROR branch in
                                    ' the Finally.
                                    Dim msgError As String = String.Empty
                                    Dim detailInfo As New EntityObjects.Multiempresa.CLS_BitacoraMultiempresa_Info.detailsInfo
                                    Try
                                        detailInfo.Archivo = itemFile("File")
                                        detailInfo.RealizadoPor = gUsuario.Nombre
                                        detailInfo.FechaCreacion = DateTime.Now
                                        detailInfo.RFCEmpresa = eBookInfo.Rfc
                                        detailInfo.UUID = itemFile("UUID")

                                        Dim bitacoraArchivo As CLS_BitacoraInfo = Nothing
                                        ' GetXmlFileInfo returns this file's status row, built
                                        ' with the configured date type and the error path.
                                        interFileRow = Me.GetXmlFileInfo(generalConfig.TipoFecha, itemFile("File"), errorPath, lstDocumentos, bitacoraArchivo, False)

                                        ' Origen is normalised to an empty string so that the
                                        ' Origen comparison and the Finally's Origen test do not
                                        ' meet DBNull.
                                        If interFileRow("Origen") Is DBNull.Value OrElse String.IsNullOrEmpty(interFileRow("Origen")) Then
                                            interFileRow("Origen") = String.Empty
                                        End If

                                        ' NEWROW hands the row to the UI before import; UPDATEROW
                                        ' in the Finally later reports its result by index.
                                        Callback.FireEvent(New PROCNASA.BackgroundTask.CLS_BackgroundResponseInfo() With {.StepCustom = "NEWROW", .Obj = interFileRow})
                                        ' The denominator is the total minus the files dropped so
                                        ' far by the UUID pass; for example, with 10 files and 2
                                        ' dropped it reads "Importando 1 de 8".
                                        Callback.FireEvent(New PROCNASA.BackgroundTask.CLS_BackgroundResponseInfo() With {.StepCustom = "MESSAGESPLASH", .MssgGral = $"Importando {a} de {Files.Count - errorCnt}", .MssgDet = itemFile("UUID")})
                                        ' The foreign-trade complement list comes from a class
                                        ' property as it stands and is passed unchanged to every
                                        ' BuildDataBooksG call for this file.
                                        Dim ListComercioEx As List(Of EntityObjects.Complementos.CLS_ComercioExteriorInfo) = Me.ComplementoComercioExteriorInfoFile
                                        xmlPath = itemFile("File")
                                        ' A UUID already in storage sets IsValid = 2 and throws.
                                        ' The Catch then replaces the "Ya existe ..." text with
                                        ' the exception message, and the Finally records an ERROR
                                        ' detail, adds the name to ListXMLError and also appends
                                        ' it to XMLImportados.
                                        If dtExist.Select(String.Format("UUID='{0}'", interFileRow("UUID"))).Count > 0 Then
                                            interFileRow("ResultMessage") = String.Format("Ya existe el comprobante {0}-{1}", interFileRow("Serie"), interFileRow("Folio"))
                                            interFileRow("IsValid") = 2 'Ya existe el comprobante
                                            ' Together with the increment in the Finally this adds
                                            ' 2 per existing file; when details exist, the outer
                                            ' Finally's recount replaces the total.
                                            Me.BitacoraInfo.NumError += 1

                                            Throw New Exception("El comprobante ya existe")
                                        Else
                                            ' Parsing happens only when IsValid accepts the path;
                                            ' otherwise the file reaches the Finally with no
                                            ' message set.
                                            If IsValid(xmlPath) Then
                                                Dim cfdv3_3 As New cfdv3_3.Comprobante
                                                Dim cfdv3_2 As New cfdv3_2.Comprobante

                                                ' The raw XML text is placed on maestraInfo before
                                                ' CreategComprobanteObject(Nothing, maestraInfo, 0)
                                                ' builds the initial compInfo, which the version
                                                ' branches then extend.
                                                maestraInfo.XML = ReadTextFile(xmlPath, Nothing)

                                                Dim compInfo As New CLS_gComprobanteInfo()

                                                compInfo = CreategComprobanteObject(Nothing, maestraInfo, 0)

                                                ' A non-empty ResultMessage on the row at this point
                                                ' stops this file before its fields are read.
                                                If Not String.IsNullOrEmpty(interFileRow("ResultMessage").ToString()) Then
                                                    Throw New Exception(interFileRow("ResultMessage").ToString())
                                                End If

                                                ' The Version column selects the model: "3.3" uses
                                                ' the 3.3 classes, and every other value, "3.2"
                                                ' included, is loaded with the 3.2 classes.
                                                Dim cfdiVersion As String = interFileRow("Version")
                                                Select Case cfdiVersion
                                                    Case "3.3"
                                                        'Cargar Archivo
                                                        cfdv3_3 = cfdv3_3.LoadFromFile(xmlPath)
                                                        ' The maestra object is rebuilt from the status row,
                                                        ' replacing the instance that carried the XML text.
                                                        maestraInfo = CreategMaestraObject(interFileRow)

                                                        ' The generic compInfo is passed into the 3.3
                                                        ' builder, and the object it returns is used from
                                                        ' here on.
                                                        compInfo = CreategComprobanteObject3_3(compInfo, cfdv3_3, xmlPath)

                                                        maestraInfo.Descuento = Convert.ToDouble(GetDescuento33(cfdv3_3))
                                                        ' Taken before any payment loop can change
                                                        ' maestraInfo.uuid.
                                                        uuid = maestraInfo.uuid
                                                    Case Else
                                                        cfdv3_2 = cfdv3_2.LoadFromFile(xmlPath)

                                                        maestraInfo = CreategMaestraObject(interFileRow)

                                                        ' On this path SetImpuestoISH updates maestraInfo
                                                        ' from the parsed 3.2 document before the
                                                        ' comprobante is built.
                                                        Me.SetImpuestoISH(maestraInfo, cfdv3_2)
                                                        compInfo = CreategComprobanteObject(compInfo, cfdv3_2, xmlPath)
                                                        uuid = maestraInfo.uuid
                                                        maestraInfo.Descuento = Convert.ToDouble(GetDescuento32(cfdv3_2))

                                                End Select

                                                ' Only "3.2" uses the 3.2 tax readers; payment
                                                ' complements are read from the file only when the
                                                ' version is exactly "3.3".
                                                Select Case cfdiVersion
                                                    Case "3.2"
                                                        Traslados = objDAL.GetImpuestosTrasladados32G(cfdv3_2)
                                                        Retenciones = objDAL.GetImpuestosRetenidos32G(cfdv3_2)
                                                        Pagos = Nothing
                                                    Case Else
                                                        Traslados = objDAL.GetImpuestosTrasladados33G(cfdv3_3)
                                                        Retenciones = objDAL.GetImpuestosRetenidos33G(cfdv3_3)
                                                        Pagos = If(cfdiVersion = "3.3", objDAL.GetPagosG(xmlPath), Nothing)
                                                End Select

                                                Dim rctBAL As CLS_ReciboBAL
                                                If cfdiVersion = "3.2" Then
                                                    ' BuildDataBooksG returns an empty string on success
                                                    ' and an error text otherwise; the text is thrown so
                                                    ' the file's row and log show it.
                                                    resultTxt = bookRel.BuildDataBooksG(maestraInfo, compInfo, Traslados, Retenciones, Pagos, ListComercioEx, "", Nothing, Nothing)

                                                    If Not String.IsNullOrEmpty(resultTxt) Then
                                                        Throw New Exception(resultTxt)
                                                    End If

                                                End If
                                                ' A 3.3 file without payments yields a single entry;
                                                ' with payments it yields one entry per payment.
                                                If cfdiVersion = "3.3" Then
                                                    If Pagos.Count = 0 Then
                                                        resultTxt = bookRel.BuildDataBooksG(maestraInfo, compInfo, Traslados, Retenciones, Pagos, ListComercioEx, "", Nothing, Nothing)

                                                        If Not String.IsNullOrEmpty(resultTxt) Then
                                                            Throw New Exception(resultTxt)
                                                        End If
                                                    Else
                                                        ' The original UUID is kept so that every suffix is
                                                        ' built from it and never from an already suffixed
                                                        ' value.
                                                        Dim stUUid As String = maestraInfo.uuid

                                                        'Se inserta un nuevo registro por cada pago realizado, mientras el uuid sea diferente
                                                        For uuidIndx = 0 To Pagos.Count - 1 Step 1

                                                            Dim pagoLst As New List(Of EntityObjects.Complementos.CLS_Pago)
                                                            pagoLst.Add(Pagos.Item(uuidIndx))

                                                            ' The first payment keeps the real UUID and later
                                                            ' ones get "-index": UUID U with three payments
                                                            ' gives entries U, U-1 and U-2, each built with a
                                                            ' list holding only its own payment. Afterwards
                                                            ' maestraInfo and compInfo keep the last suffix.
                                                            If uuidIndx > 0 Then
                                                                maestraInfo.uuid = String.Format("{0}-{1}", stUUid, uuidIndx.ToString())
                                                                compInfo.UUID = String.Format("{0}-{1}", stUUid, uuidIndx.ToString())
                                                            End If

                                                            ' The maestra, comprobante, tax and foreign-trade
                                                            ' data are the same on every call; only the
                                                            ' single-payment list and the UUID change.
                                                            resultTxt = bookRel.BuildDataBooksG(maestraInfo, compInfo, Traslados, Retenciones, pagoLst, ListComercioEx, "", Nothing, Nothing)

                                                            If Not String.IsNullOrEmpty(resultTxt) Then
                                                                Throw New Exception(resultTxt)
                                                            End If
                                                        Next

                                                    End If
                                                End If

                                                rctBAL = New CLS_ReciboBAL
                                                ' The nómina readers take a cfdv3_2.Comprobante, so
                                                ' a 3.3 file is first copied into this 3.2-shaped
                                                ' object.
                                                Dim hgCfdi32Comp As New cfdv3_2.Comprobante
                                                Dim lstComp32 As New List(Of CFDLib.Entities.Complementos.Nomina12.NominaEntity)
                                                ' Only an Origen equal to this exact text, accent
                                                ' included, selects the payroll-receipt handling
                                                ' that follows.
                                                Dim cfdiNomina As New CFDLib.Entities.NominaEntity

                                                'Si es recibo de pago

                                                If maestraInfo.Origen = "Recibos de Nómina" Then
                                                    Dim docXml As New DataSet
                                                    ' The 3.2 object is filled from the 3.3 one field by
                                                    ' field: complement nodes, issuer and receiver RFC
                                                    ' and name, a receiver address with every part
                                                    ' empty, series, folio, currency, exchange rate as
                                                    ' text, payment terms, totals and every concept,
                                                    ' with ClaveUnidad mapped into unidad.
                                                    If cfdiVersion = "3.3" Then
                                                        hgCfdi32Comp.Complemento = New cfdv3_2.ComprobanteComplemento
                                                        hgCfdi32Comp.Complemento.Any = cfdv3_3.Complemento.Any

                                                        hgCfdi32Comp.Emisor = New cfdv3_2.ComprobanteEmisor
                                                        hgCfdi32Comp.Emisor.rfc = cfdv3_3.Emisor.Rfc
                                                        hgCfdi32Comp.Emisor.nombre = cfdv3_3.Emisor.Nombre

                                                        hgCfdi32Comp.Receptor = New cfdv3_2.ComprobanteReceptor
                                                        hgCfdi32Comp.Receptor.rfc = cfdv3_3.Receptor.Rfc
                                                        hgCfdi32Comp.Receptor.nombre = cfdv3_3.Receptor.Nombre
                                                        hgCfdi32Comp.Receptor.Domicilio = New cfdv3_2.t_Ubicacion
                                                        hgCfdi32Comp.Receptor.Domicilio.calle = ""
                                                        hgCfdi32Comp.Receptor.Domicilio.noExterior = ""
                                                        hgCfdi32Comp.Receptor.Domicilio.noInterior = ""
                                                        hgCfdi32Comp.Receptor.Domicilio.referencia = ""
                                                        hgCfdi32Comp.Receptor.Domicilio.colonia = ""
                                                        hgCfdi32Comp.Receptor.Domicilio.localidad = ""
                                                        hgCfdi32Comp.Receptor.Domicilio.municipio = ""
                                                        hgCfdi32Comp.Receptor.Domicilio.estado = ""
                                                        hgCfdi32Comp.Receptor.Domicilio.pais = ""
                                                        hgCfdi32Comp.Receptor.Domicilio.codigoPostal = ""

                                                        hgCfdi32Comp.serie = cfdv3_3.Serie
                                                        hgCfdi32Comp.folio = cfdv3_3.Folio
                                                        hgCfdi32Comp.Moneda = cfdv3_3.Moneda
                                                        hgCfdi32Comp.TipoCambio = cfdv3_3.TipoCambio.ToString()

                                                        hgCfdi32Comp.metodoDePago = cfdv3_3.MetodoPago
                                                        hgCfdi32Comp.condicionesDePago = cfdv3_3.CondicionesDePago
                                                        hgCfdi32Comp.formaDePago = cfdv3_3.FormaPago
                                                        hgCfdi32Comp.subTotal = cfdv3_3.SubTotal
                                                        hgCfdi32Comp.total = cfdv3_3.Total

                                                        hgCfdi32Comp.Conceptos = New List(Of cfdv3_2.ComprobanteConcepto)
                                                        For Each elem As cfdv3_3.ComprobanteConcepto In cfdv3_3.Conceptos
                                                            Dim Newcfdv32Item As New cfdv3_2.ComprobanteConcepto
                                                            Newcfdv32Item.cantidad = elem.Cantidad
                                                            Newcfdv32Item.descripcion = elem.Descripcion
                                                            Newcfdv32Item.importe = elem.Importe
                                                            Newcfdv32Item.noIdentificacion = elem.NoIdentificacion
                                                            Newcfdv32Item.unidad = elem.ClaveUnidad
                                                            Newcfdv32Item.valorUnitario = elem.ValorUnitario

                                                            hgCfdi32Comp.Conceptos.Add(Newcfdv32Item)

                                                        Next

                                                        ' Indexing Conceptos(0) needs at least one concept;
                                                        ' that first description becomes the maestra
                                                        ' TipoNomina for every payroll dataset below.
                                                        hgCfdi32Comp.Conceptos(0).descripcion = cfdv3_3.Conceptos(0).Descripcion

                                                    Else
                                                        ' A 3.2 file is used exactly as parsed.
                                                        hgCfdi32Comp = cfdv3_2
                                                    End If


                                                    ' The file is also read into a DataSet only to find
                                                    ' a Nomina table and its Version value.
                                                    docXml.ReadXml(xmlPath)

                                                    Dim dsImportacion33 As List(Of CLS_BookDataset) = New List(Of CLS_BookDataset)
                                                    Dim VersionNomina As String = String.Empty

                                                    ' With no Nomina table, no rows or no Version column
                                                    ' the list stays empty and no receipt rows are
                                                    ' written. Version "1.2" can yield several datasets
                                                    ' through GetNomina12BookDataSet_List; any other
                                                    ' value is handled as 1.1 and yields exactly one.
                                                    If (docXml IsNot Nothing AndAlso docXml.Tables.Contains("Nomina") AndAlso docXml.Tables("Nomina").Rows.Count > 0) AndAlso docXml.Tables("Nomina").Columns.Contains("Version") Then
                                                        If docXml.Tables("Nomina").Rows(0)("Version").ToString() = "1.2" Then
                                                            VersionNomina = "1.2"
                                                            dsImportacion33 = rctBAL.GetNomina12BookDataSet_List(xmlPath, hgCfdi32Comp, maestraInfo.uuid)
                                                        Else
                                                            VersionNomina = "1.1"
                                                            Dim FinalNominaDS As CLS_BookDataset = rctBAL.GetNominaBookDataSet(xmlPath, hgCfdi32Comp, maestraInfo.uuid)
                                                            dsImportacion33.Add(FinalNominaDS)
                                                        End If
                                                    End If

                                                    If dsImportacion33.Count > 0 Then
                                                        ' 0 for the first dataset, which reuses the maestra
                                                        ' and comprobante rows BuildDataBooksG just added;
                                                        ' each later dataset gets cloned rows and a "-n"
                                                        ' UUID.
                                                        Dim nominaList12Cnt As Integer = 0

                                                        For Each itemNomina As CLS_BookDataset In dsImportacion33
                                                            ' ClaveNomina comes from the dataset's first header
                                                            ' row; from the second dataset on, the dash-less
                                                            ' UUID inside it gets the counter appended. Example:
                                                            ' for UUID AB-CD, a key X_ABCD becomes X_ABCD1 for
                                                            ' the second dataset and X_ABCD2 for the third.
                                                            Dim initialBookCveNomina As String = If(Not String.IsNullOrEmpty(itemNomina.HeaderTable.Rows(0)("ClaveNomina").ToString()), itemNomina.HeaderTable.Rows(0)("ClaveNomina").ToString(), String.Empty)
                                                            If Not nominaList12Cnt = 0 Then
                                                                initialBookCveNomina = initialBookCveNomina.Replace(maestraInfo.uuid.Replace("-", ""), $"{maestraInfo.uuid.Replace("-", "")}{nominaList12Cnt.ToString()}")
                                                            End If

                                                            Dim dateFormat As String
                                                            ' An empty FechaPago stays empty; otherwise it
                                                            ' becomes yyyy-MM-dd H:mm:ss text, with an hour that
                                                            ' has no leading zero, for the maestra row below.
                                                            If String.IsNullOrEmpty(itemNomina.HeaderTable.Rows(0)("FechaPago").ToString()) Then
                                                                dateFormat = String.Empty
                                                            Else
                                                                Dim Fecha_Pago As Date = Convert.ToDateTime(itemNomina.HeaderTable.Rows(0)("FechaPago"))
                                                                dateFormat = Fecha_Pago.ToString("yyyy-MM-dd H:mm:ss")
                                                            End If
                                                            Dim FechaPago As String = dateFormat
                                                            Dim PeriodicidadPago As String = If(Not String.IsNullOrEmpty(itemNomina.HeaderTable.Rows(0)("PeriodicidadPago").ToString()), itemNomina.HeaderTable.Rows(0)("PeriodicidadPago").ToString(), String.Empty)
                                                            ' One gRecibos row per header row of the dataset.
                                                            ' Each column is copied only when the source table
                                                            ' has it and is DBNull otherwise, so a dataset
                                                            ' lacking a column still produces a row.
                                                            For Each row_table As DataRow In itemNomina.HeaderTable.Rows
                                                                Dim drInsert As DataRow = dtgRecibos.NewRow
                                                                ' NUM_DOC takes the running receipt counter, which
                                                                ' advances after every row added.
                                                                drInsert("NUM_DOC") = bookRel.IdRecibo
                                                                drInsert("CVE_BLOQ") = 0
                                                                drInsert("FHA_ALTA") = DateTime.Now.ToString("yyyy-MM-dd H:mm:ss")
                                                                drInsert("USUARIO") = gUsuario.Iniciales
                                                                drInsert("NUMDOCPADRE") = 0
                                                                drInsert("BLQPADRE") = 0
                                                                drInsert("CONT_ENC") = 1
                                                                drInsert("ClaveNomina") = initialBookCveNomina
                                                                drInsert("ComprobanteBookId") = 0
                                                                ' Links the receipt to a comprobante id. The first
                                                                ' dataset's comprobante already exists, so it is
                                                                ' IdComprobante - 1; a later dataset's clone is
                                                                ' added only after these rows, at the current
                                                                ' IdComprobante. Example: if BuildDataBooksG leaves
                                                                ' IdComprobante = 5, dataset 0 links to 4 and
                                                                ' dataset 1 links to 5, the id its clone receives.
                                                                drInsert("ComprobanteId") = bookRel.IdComprobante - If(nominaList12Cnt = 0, 1, 0)
                                                                drInsert("TipoNomina") = If(row_table.Table.Columns.Contains("TipoNomina"), row_table("TipoNomina"), DBNull.Value)
                                                                drInsert("EmisorCurp") = If(row_table.Table.Columns.Contains("EmisorCurp"), row_table("EmisorCurp"), DBNull.Value)
                                                                drInsert("Sindicalizado") = If(row_table.Table.Columns.Contains("Sindicalizado"), row_table("Sindicalizado"), DBNull.Value)
                                                                drInsert("ClaveEntFed") = If(row_table.Table.Columns.Contains("ClaveEntFed"), row_table("ClaveEntFed"), DBNull.Value)
                                                                drInsert("SubRFCLabora") = If(row_table.Table.Columns.Contains("SubRFCLabora"), row_table("SubRFCLabora"), DBNull.Value)
                                                                drInsert("TipoOtroPago") = If(row_table.Table.Columns.Contains("TipoOtroPago"), row_table("TipoOtroPago"), DBNull.Value)
                                                                drInsert("OtroPagoClave") = If(row_table.Table.Columns.Contains("OtroPagoClave"), row_table("OtroPagoClave"), DBNull.Value)
                                                                drInsert("Version") = If(row_table.Table.Columns.Contains("Version"), row_table("Version"), DBNull.Value)
                                                                drInsert("Series_Folios") = If(row_table.Table.Columns.Contains("Series_Folios"), row_table("Series_Folios"), DBNull.Value)
                                                                drInsert("ConceptoPago") = If(row_table.Table.Columns.Contains("ConceptoPago"), row_table("ConceptoPago"), DBNull.Value)
                                                                drInsert("FormaPago") = If(row_table.Table.Columns.Contains("FormaPago"), row_table("FormaPago"), DBNull.Value)
                                                                drInsert("CondicionesDePago") = If(row_table.Table.Columns.Contains("CondicionesDePago"), row_table("CondicionesDePago"), DBNull.Value)
                                                                drInsert("MetodoPago") = If(row_table.Table.Columns.Contains("MetodoPago"), row_table("MetodoPago"), DBNull.Value)
                                                                drInsert("ErrorMessage") = If(row_table.Table.Columns.Contains("ErrorMessage"), row_table("ErrorMessage"), DBNull.Value)
                                                                drInsert("NoInterior") = If(row_table.Table.Columns.Contains("NoInterior"), row_table("NoInterior"), DBNull.Value)
                                                                drInsert("IdOperation") = If(row_table.Table.Columns.Contains("IdOperation"), row_table("IdOperation"), DBNull.Value)
                                                                drInsert("Folio") = If(row_table.Table.Columns.Contains("Folio"), row_table("Folio"), DBNull.Value)
                                                                drInsert("TipoRegimen") = If(row_table.Table.Columns.Contains("TipoRegimen"), row_table("TipoRegimen"), DBNull.Value)
                                                                drInsert("TipoPercepcion_Deduccion") = If(row_table.Table.Columns.Contains("TipoPercepcion_Deduccion"), row_table("TipoPercepcion_Deduccion"), DBNull.Value)
                                                                drInsert("TipoMovimiento") = If(row_table.Table.Columns.Contains("TipoMovimiento"), row_table("TipoMovimiento"), DBNull.Value)
                                                                drInsert("TipoJornada") = If(row_table.Table.Columns.Contains("TipoJornada"), row_table("TipoJornada"), DBNull.Value)
                                                                drInsert("TipoHorasExtra") = If(row_table.Table.Columns.Contains("TipoHorasExtra"), row_table("TipoHorasExtra"), DBNull.Value)
                                                                drInsert("TipoContrato") = If(row_table.Table.Columns.Contains("TipoContrato"), row_table("TipoContrato"), DBNull.Value)
                                                                drInsert("Sucursal") = If(row_table.Table.Columns.Contains("Sucursal"), row_table("Sucursal"), DBNull.Value)
                                                                drInsert("Serie") = If(row_table.Table.Columns.Contains("Serie"), row_table("Serie"), DBNull.Value)
                                                                drInsert("RiesgoPuesto") = If(row_table.Table.Columns.Contains("RiesgoPuesto"), row_table("RiesgoPuesto"), DBNull.Value)
                                                                drInsert("RFC") = If(row_table.Table.Columns.Contains("RFC"), row_table("RFC"), DBNull.Value)
                                                                drInsert("RegistroPatronal") = If(row_table.Table.Columns.Contains("RegistroPatronal"), row_table("RegistroPatronal"), DBNull.Value)
                                                                drInsert("RfcPatronOrigen") = If(row_table.Table.Columns.Contains("RfcPatronOrigen"), row_table("RfcPatronOrigen"), DBNull.Value)
                                                                drInsert("Referencia") = If(row_table.Table.Columns.Contains("Referencia"), row_table("Referencia"), DBNull.Value)
                                                                drInsert("RazonSocial") = If(row_table.Table.Columns.Contains("RazonSocial"), row_table("RazonSocial"), DBNull.Value)
                                                                drInsert("Puesto") = If(row_table.Table.Columns.Contains("Puesto"), row_table("Puesto"), DBNull.Value)
                                                                drInsert("PeriodicidadPago") = If(row_table.Table.Columns.Contains("PeriodicidadPago"), row_table("PeriodicidadPago"), DBNull.Value)
                                                                drInsert("Pais") = If(row_table.Table.Columns.Contains("Pais"), row_table("Pais"), DBNull.Value)
                                                                drInsert("NumSeguridadSocial") = If(row_table.Table.Columns.Contains("NumSeguridadSocial"), row_table("NumSeguridadSocial"), DBNull.Value)
                                                                drInsert("NumEmpleado") = If(row_table.Table.Columns.Contains("NumEmpleado"), row_table("NumEmpleado"), DBNull.Value)
                                                                drInsert("NoExterior") = If(row_table.Table.Columns.Contains("NoExterior"), row_table("NoExterior"), DBNull.Value)
                                                                drInsert("NoControl") = If(row_table.Table.Columns.Contains("NoControl"), row_table("NoControl"), DBNull.Value)
                                                                drInsert("Municipio") = If(row_table.Table.Columns.Contains("Municipio"), row_table("Municipio"), DBNull.Value)
                                                                drInsert("Moneda") = If(row_table.Table.Columns.Contains("Moneda"), row_table("Moneda"), DBNull.Value)
                                                                drInsert("Localidad") = If(row_table.Table.Columns.Contains("Localidad"), row_table("Localidad"), DBNull.Value)
                                                                drInsert("Estado") = If(row_table.Table.Columns.Contains("Estado"), row_table("Estado"), DBNull.Value)
                                                                drInsert("Email") = If(row_table.Table.Columns.Contains("Email"), row_table("Email"), DBNull.Value)
                                                                drInsert("Departamento") = If(row_table.Table.Columns.Contains("Departamento"), row_table("Departamento"), DBNull.Value)
                                                                drInsert("CURP") = If(row_table.Table.Columns.Contains("CURP"), row_table("CURP"), DBNull.Value)
                                                                drInsert("Concepto") = If(row_table.Table.Columns.Contains("Concepto"), row_table("Concepto"), DBNull.Value)
                                                                drInsert("Colonia") = If(row_table.Table.Columns.Contains("Colonia"), row_table("Colonia"), DBNull.Value)
                                                                drInsert("CodigoPostal") = If(row_table.Table.Columns.Contains("CodigoPostal"), row_table("CodigoPostal"), DBNull.Value)
                                                                drInsert("Clave") = If(row_table.Table.Columns.Contains("Clave"), row_table("Clave"), DBNull.Value)
                                                                drInsert("CLABE") = If(row_table.Table.Columns.Contains("CLABE"), row_table("CLABE"), DBNull.Value)
                                                                drInsert("Calle") = If(row_table.Table.Columns.Contains("Calle"), row_table("Calle"), DBNull.Value)
                                                                drInsert("Banco") = If(row_table.Table.Columns.Contains("Banco"), row_table("Banco"), DBNull.Value)
                                                                drInsert("CuentaBancaria") = If(row_table.Table.Columns.Contains("CuentaBancaria"), row_table("CuentaBancaria"), DBNull.Value)
                                                                drInsert("Antiguedad") = If(row_table.Table.Columns.Contains("Antiguedad"), row_table("Antiguedad"), DBNull.Value)
                                                                drInsert("OrigenRecurso") = If(row_table.Table.Columns.Contains("OrigenRecurso"), row_table("OrigenRecurso"), DBNull.Value)
                                                                drInsert("OtroPagoConcepto") = If(row_table.Table.Columns.Contains("OtroPagoConcepto"), row_table("OtroPagoConcepto"), DBNull.Value)
                                                                drInsert("FechaPago") = If(row_table.Table.Columns.Contains("FechaPago"), row_table("FechaPago"), DBNull.Value)
                                                                drInsert("FechaInicioRelLaboral") = If(row_table.Table.Columns.Contains("FechaInicioRelLaboral"), row_table("FechaInicioRelLaboral"), DBNull.Value)
                                                                ' FechaInicioRelLaboral is copied raw and, when not
                                                                ' empty, rewritten as yyyy-MM-dd H:mm:ss; FechaPago,
                                                                ' FechaInicialPago and FechaFinalPago in this table
                                                                ' keep their source values.
                                                                If Not String.IsNullOrEmpty(drInsert("FechaInicioRelLaboral").ToString()) Then
                                                                    drInsert("FechaInicioRelLaboral") = Convert.ToDateTime(row_table("FechaInicioRelLaboral")).ToString("yyyy-MM-dd H:mm:ss")
                                                                End If
                                                                drInsert("FechaInicialPago") = If(row_table.Table.Columns.Contains("FechaInicialPago"), row_table("FechaInicialPago"), DBNull.Value)
                                                                drInsert("FechaFinalPago") = If(row_table.Table.Columns.Contains("FechaFinalPago"), row_table("FechaFinalPago"), DBNull.Value)
                                                                drInsert("IsInGuardata") = If(row_table.Table.Columns.Contains("IsInGuardata"), row_table("IsInGuardata"), DBNull.Value)
                                                                drInsert("IsCanceled") = If(row_table.Table.Columns.Contains("IsCanceled"), row_table("IsCanceled"), DBNull.Value)
                                                                drInsert("IdBitacora") = If(row_table.Table.Columns.Contains("IdBitacora"), row_table("IdBitacora"), DBNull.Value)
                                                                drInsert("Procesado") = If(row_table.Table.Columns.Contains("Procesado"), row_table("Procesado"), DBNull.Value)
                                                                drInsert("Total") = If(row_table.Table.Columns.Contains("Total"), row_table("Total"), DBNull.Value)
                                                                drInsert("TipoIncapacidad") = If(row_table.Table.Columns.Contains("TipoIncapacidad"), row_table("TipoIncapacidad"), DBNull.Value)
                                                                drInsert("TipodeCambio") = If(row_table.Table.Columns.Contains("TipodeCambio"), row_table("TipodeCambio"), DBNull.Value)
                                                                drInsert("Subtotal") = If(row_table.Table.Columns.Contains("Subtotal"), row_table("Subtotal"), DBNull.Value)
                                                                drInsert("SalarioDiarioIntegrado") = If(row_table.Table.Columns.Contains("SalarioDiarioIntegrado"), row_table("SalarioDiarioIntegrado"), DBNull.Value)
                                                                drInsert("SalarioBaseCotApor") = If(row_table.Table.Columns.Contains("SalarioBaseCotApor"), row_table("SalarioBaseCotApor"), DBNull.Value)
                                                                drInsert("NumDiasPagados") = If(row_table.Table.Columns.Contains("NumDiasPagados"), row_table("NumDiasPagados"), DBNull.Value)
                                                                drInsert("IVAImporte") = If(row_table.Table.Columns.Contains("IVAImporte"), row_table("IVAImporte"), DBNull.Value)
                                                                drInsert("ImportePagadoHorasExtra") = If(row_table.Table.Columns.Contains("ImportePagadoHorasExtra"), row_table("ImportePagadoHorasExtra"), DBNull.Value)
                                                                drInsert("ImporteGravado") = If(row_table.Table.Columns.Contains("ImporteGravado"), row_table("ImporteGravado"), DBNull.Value)
                                                                drInsert("ImporteExento") = If(row_table.Table.Columns.Contains("ImporteExento"), row_table("ImporteExento"), DBNull.Value)
                                                                drInsert("HorasExtra") = If(row_table.Table.Columns.Contains("HorasExtra"), row_table("HorasExtra"), DBNull.Value)
                                                                drInsert("DiasIncapacidad") = If(row_table.Table.Columns.Contains("DiasIncapacidad"), row_table("DiasIncapacidad"), DBNull.Value)
                                                                drInsert("DiasHorasExtra") = If(row_table.Table.Columns.Contains("DiasHorasExtra"), row_table("DiasHorasExtra"), DBNull.Value)
                                                                drInsert("DescuentoIncapacidad") = If(row_table.Table.Columns.Contains("DescuentoIncapacidad"), row_table("DescuentoIncapacidad"), DBNull.Value)
                                                                drInsert("MontoRecursoPropio") = If(row_table.Table.Columns.Contains("MontoRecursoPropio"), row_table("MontoRecursoPropio"), DBNull.Value)
                                                                drInsert("SubPorcentajeTiempo") = If(row_table.Table.Columns.Contains("SubPorcentajeTiempo"), row_table("SubPorcentajeTiempo"), DBNull.Value)
                                                                drInsert("AccionValorMercado") = If(row_table.Table.Columns.Contains("AccionValorMercado"), row_table("AccionValorMercado"), DBNull.Value)
                                                                drInsert("AccionPrecioAlOtorgarse") = If(row_table.Table.Columns.Contains("AccionPrecioAlOtorgarse"), row_table("AccionPrecioAlOtorgarse"), DBNull.Value)
                                                                drInsert("JubTotalPagado") = If(row_table.Table.Columns.Contains("JubTotalPagado"), row_table("JubTotalPagado"), DBNull.Value)
                                                                drInsert("JubTotalParcialidad") = If(row_table.Table.Columns.Contains("JubTotalParcialidad"), row_table("JubTotalParcialidad"), DBNull.Value)
                                                                drInsert("JubMontoDiario") = If(row_table.Table.Columns.Contains("JubMontoDiario"), row_table("JubMontoDiario"), DBNull.Value)
                                                                drInsert("JubIngresoAcumulable") = If(row_table.Table.Columns.Contains("JubIngresoAcumulable"), row_table("JubIngresoAcumulable"), DBNull.Value)
                                                                drInsert("JubIngresoNoAcumulable") = If(row_table.Table.Columns.Contains("JubIngresoNoAcumulable"), row_table("JubIngresoNoAcumulable"), DBNull.Value)
                                                                drInsert("SepTotalPagado") = If(row_table.Table.Columns.Contains("SepTotalPagado"), row_table("SepTotalPagado"), DBNull.Value)
                                                                drInsert("SepNumAniosServicio") = If(row_table.Table.Columns.Contains("SepNumAniosServicio"), row_table("SepNumAniosServicio"), DBNull.Value)
                                                                drInsert("SepUltimoSueldoMensOrd") = If(row_table.Table.Columns.Contains("SepUltimoSueldoMensOrd"), row_table("SepUltimoSueldoMensOrd"), DBNull.Value)
                                                                drInsert("SepIngresoAcumulable") = If(row_table.Table.Columns.Contains("SepIngresoAcumulable"), row_table("SepIngresoAcumulable"), DBNull.Value)
                                                                drInsert("SepIngresoNoAcumulable") = If(row_table.Table.Columns.Contains("SepIngresoNoAcumulable"), row_table("SepIngresoNoAcumulable"), DBNull.Value)
                                                                drInsert("OtroPagoImporte") = If(row_table.Table.Columns.Contains("OtroPagoImporte"), row_table("OtroPagoImporte"), DBNull.Value)
                                                                drInsert("OtroPagoSubsidioCausado") = If(row_table.Table.Columns.Contains("OtroPagoSubsidioCausado"), row_table("OtroPagoSubsidioCausado"), DBNull.Value)
                                                                drInsert("CompensacionSaldoAFavor") = If(row_table.Table.Columns.Contains("CompensacionSaldoAFavor"), row_table("CompensacionSaldoAFavor"), DBNull.Value)
                                                                drInsert("CompensacionAnio") = If(row_table.Table.Columns.Contains("CompensacionAnio"), row_table("CompensacionAnio"), DBNull.Value)
                                                                drInsert("CompensacionRemanenteSalFav") = If(row_table.Table.Columns.Contains("CompensacionRemanenteSalFav"), row_table("CompensacionRemanenteSalFav"), DBNull.Value)
                                                                drInsert("DeduccionImporte") = If(row_table.Table.Columns.Contains("DeduccionImporte"), row_table("DeduccionImporte"), DBNull.Value)
                                                                drInsert("ImporteMonetario") = If(row_table.Table.Columns.Contains("ImporteMonetario"), row_table("ImporteMonetario"), DBNull.Value)
                                                                dtgRecibos.Rows.Add(drInsert)
                                                                ' Must advance with each added row, because the next
                                                                ' row's NUM_DOC is read from it.
                                                                bookRel.IdRecibo += 1
                                                            Next

                                                            ' Second and later datasets: AddGenericRowG adds a
                                                            ' new maestra row and a new comprobante header from
                                                            ' the previous ids, and the previous comprobante's
                                                            ' detail rows are copied under the new id. The
                                                            ' counters then advance so that index Id - 1
                                                            ' addresses the new rows.
                                                            If nominaList12Cnt > 0 Then
                                                                bookRel.BooksList.Find(Function(x) x.BookName = bookRel.BookName).DataContent.Rows.Add(bookRel.AddGenericRowG(bookRel.BooksList.Find(Function(x) x.BookName = bookRel.BookName).DataContent, bookRel.IdMaestra - 1))
                                                                ' IdMaestra advances right after its row is added;
                                                                ' IdComprobante advances only after the details are
                                                                ' copied, because the sources are selected at
                                                                ' IdComprobante - 1 and the copies take NUM_DOC =
                                                                ' IdComprobante.
                                                                bookRel.IdMaestra += 1
                                                                bookRel.BooksList.Find(Function(x) x.BookName = "gComprobanteENC").DataContent.Rows.Add(bookRel.AddGenericRowG(bookRel.BooksList.Find(Function(x) x.BookName = "gComprobanteENC").DataContent, bookRel.IdComprobante - 1))

                                                                ' Select returns an array of the existing matching
                                                                ' rows, so the copies added inside this loop are not
                                                                ' fed back into it.
                                                                For Each DetalleObj As DataRow In bookRel.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Select(String.Format("NUM_DOC={0}", bookRel.IdComprobante - 1))
                                                                    Dim DetalleObjNew As DataRow = bookRel.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.NewRow()

                                                                    For Each colDets As DataColumn In bookRel.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Columns
                                                                        ' Every column is copied as is; then only NUM_DOC is
                                                                        ' changed, on the row just added at the end of the
                                                                        ' table.
                                                                        DetalleObjNew(colDets.ColumnName) = DetalleObj(colDets.ColumnName)
                                                                    Next

                                                                    bookRel.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Rows.Add(DetalleObjNew)

                                                                    bookRel.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Rows(bookRel.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Rows.Count - 1).BeginEdit()
                                                                    bookRel.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Rows(bookRel.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Rows.Count - 1)("NUM_DOC") = bookRel.IdComprobante
                                                                    bookRel.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Rows(bookRel.BooksList.Find(Function(x) x.BookName = "gComprobanteDET").DataContent.Rows.Count - 1).EndEdit()
                                                                Next
                                                                bookRel.IdComprobante += 1
                                                                ' Rows(IdComprobante - 1) is addressed by position,
                                                                ' which reaches the new header only while row index
                                                                ' equals id; the header is tied to the new maestra
                                                                ' id and given the suffixed UUID.
                                                                bookRel.BooksList.Find(Function(x) x.BookName = "gComprobanteENC").DataContent.Rows(bookRel.IdComprobante - 1).BeginEdit()
                                                                bookRel.BooksList.Find(Function(x) x.BookName = "gComprobanteENC").DataContent.Rows(bookRel.IdComprobante - 1)("IdgMaestra") = bookRel.IdMaestra - 1
                                                                ' The suffix is the dataset counter: the second
                                                                ' dataset of UUID U gets U-1 and the third gets U-2.
                                                                bookRel.BooksList.Find(Function(x) x.BookName = "gComprobanteENC").DataContent.Rows(bookRel.IdComprobante - 1)("UUID") = $"{maestraInfo.uuid}-{nominaList12Cnt.ToString()}"
                                                                bookRel.BooksList.Find(Function(x) x.BookName = "gComprobanteENC").DataContent.Rows(bookRel.IdComprobante - 1).EndEdit()
                                                            End If

                                                            ' The newest maestra row (the one BuildDataBooksG
                                                            ' added, for the first dataset, or the clone for
                                                            ' later ones) receives the payroll key, the first
                                                            ' concept description as TipoNomina, the formatted
                                                            ' payment date and the periodicity.
                                                            bookRel.BooksList.Find(Function(x) x.BookName = bookRel.BookName).DataContent.Rows(bookRel.IdMaestra - 1).BeginEdit()
                                                            bookRel.BooksList.Find(Function(x) x.BookName = bookRel.BookName).DataContent.Rows(bookRel.IdMaestra - 1)("ClaveNomina") = initialBookCveNomina
                                                            bookRel.BooksList.Find(Function(x) x.BookName = bookRel.BookName).DataContent.Rows(bookRel.IdMaestra - 1)("TipoNomina") = hgCfdi32Comp.Conceptos(0).descripcion
                                                            bookRel.BooksList.Find(Function(x) x.BookName = bookRel.BookName).DataContent.Rows(bookRel.IdMaestra - 1)("FechaPago") = FechaPago
                                                            bookRel.BooksList.Find(Function(x) x.BookName = bookRel.BookName).DataContent.Rows(bookRel.IdMaestra - 1)("PeriodicidadPago") = PeriodicidadPago
                                                            If nominaList12Cnt > 0 Then
                                                                ' Same suffix as the cloned comprobante header, so
                                                                ' both rows carry one UUID.
                                                                bookRel.BooksList.Find(Function(x) x.BookName = bookRel.BookName).DataContent.Rows(bookRel.IdMaestra - 1)("UUID") = $"{maestraInfo.uuid}-{nominaList12Cnt.ToString()}"
                                                            End If
                                                            bookRel.BooksList.Find(Function(x) x.BookName = bookRel.BookName).DataContent.Rows(bookRel.IdMaestra - 1).EndEdit()

                                                            nominaList12Cnt += 1
                                                        Next
                                                    End If

                                                End If

                                                ' Only files that got this far are collected, and a
                                                ' non-empty uuidList is what makes the batch call
                                                ' InsertBooksG; the list is not cleared between
                                                ' batches.
                                                uuidList.Add(uuid)
                                                Dim impos As New CLS_AdditionalComponentsBAL
                                                Dim BaseCliDs As CLS_BookDataset
                                                Dim BaseProvDs As CLS_BookDataset
                                                Dim BaseOrigenDs As CLS_BookDataset
                                                Dim BaseTrabDs As CLS_BookDataset
                                                Dim BaseDestinoDs As CLS_BookDataset
                                                Dim BaseArticulosDs As CLS_BookDataset

                                                Try
                                                    ' Passes Origen, the path and the six Base...Ds
                                                    ' variables to FillAdditionalBooks; any exception is
                                                    ' swallowed so it cannot fail the file. The Finally
                                                    ' makes a second FillAdditionalBooks call using the
                                                    ' auto-import flags.
                                                    impos.FillAdditionalBooks(maestraInfo.Origen, xmlPath, BaseCliDs, BaseProvDs, BaseTrabDs, BaseDestinoDs, BaseOrigenDs, BaseArticulosDs)
                                                Catch ex As Exception

                                                End Try

                                                ' Names are appended as 'name' with a comma before
                                                ' each entry after the first, e.g. 'a.xml','b.xml';
                                                ' already stored files are appended the same way in
                                                ' the Finally.
                                                If String.IsNullOrEmpty(Me.XMLImportados) Then
                                                    Me.XMLImportados &= String.Format("'{0}'", interFileRow("FileName"))
                                                Else
                                                    Me.XMLImportados &= String.Format(",'{0}'", interFileRow("FileName"))
                                                End If

                                            End If
                                        End If
                                    Catch ex As Exception
                                        ' The message is cut to 100 characters with "..." and
                                        ' passed through sqlEscape; the Contains checks in the
                                        ' Finally test this shortened text.
                                        msgError = sqlEscape(StringLimit(ex.Message, 100, "..."))
                                        interFileRow("ResultMessage") = msgError
                                    Finally
                                        ' Status is preset to ERROR and switched to OK only when
                                        ' no message was caught.
                                        detailInfo.Status = "ERROR"
                                        ' Success: the row message becomes "Importado ok" and the
                                        ' file name goes to ListXMLImport.
                                        If String.IsNullOrEmpty(msgError) Then
                                            interFileRow("ResultMessage") = "Importado ok"
                                            detailInfo.Status = "OK"
                                            Me.ListXMLImport.Add(interFileRow("FileName"))
                                        Else
                                            ' A message containing the other-company text lists
                                            ' the file in XLMErrorImport, in the same quoted,
                                            ' comma-separated form as XMLImportados.
                                            If msgError.Contains("Este comprobante no fue emitido por, ni para esta empresa") Then
                                                If String.IsNullOrEmpty(Me.XLMErrorImport) Then
                                                    Me.XLMErrorImport &= String.Format("'{0}'", interFileRow("FileName"))
                                                Else
                                                    Me.XLMErrorImport &= String.Format(",'{0}'", interFileRow("FileName"))
                                                End If
                                            End If

                                            ' An already stored comprobante is still an ERROR
                                            ' detail in ListXMLError, but its name is also
                                            ' appended to XMLImportados, so the returned list
                                            ' covers new and already present files alike.
                                            If msgError.Contains("El comprobante ya existe") Then
                                                If String.IsNullOrEmpty(Me.XMLImportados) Then
                                                    Me.XMLImportados &= String.Format("'{0}'", interFileRow("FileName"))
                                                Else
                                                    Me.XMLImportados &= String.Format(",'{0}'", interFileRow("FileName"))
                                                End If
                                            End If

                                            Me.ListXMLError.Add(interFileRow("FileName"))

                                            ' Counted here per failed file; when details exist,
                                            ' the outer Finally's recount replaces this running
                                            ' total.
                                            Me.BitacoraInfo.NumError += 1

                                        End If

                                        ' Mensaje takes the row message as it stands now; a later
                                        ' failure of the additional-book import changes only the
                                        ' message shown in the grid.
                                        detailInfo.Mensaje = interFileRow("ResultMessage")
                                        Me.BitacoraDetails.Add(detailInfo)

                                        ' Runs for failed files too whenever Origen is set. The
                                        ' six flags go in this fixed order: client, supplier,
                                        ' worker, products, supplier products, worker products;
                                        ' the callee receives them only by position.
                                        If Not IsDBNull(interFileRow("Origen")) AndAlso Not String.IsNullOrEmpty(interFileRow("Origen")) Then
                                            Try
                                                Dim Parameters As New List(Of Boolean)
                                                Parameters.Add(generalConfig.AutoImportClient)
                                                Parameters.Add(generalConfig.AutoImportSupplier)
                                                Parameters.Add(generalConfig.AutoImportTrabajador)
                                                Parameters.Add(generalConfig.AutoImportProducts)
                                                Parameters.Add(generalConfig.AutoImportSupplierProducts)
                                                Parameters.Add(generalConfig.AutoImportTrabajadorProducts)

                                                Dim AdditionalImporter = New CLS_AdditionalComponentsBAL

                                                AdditionalImporter.FillAdditionalBooks(interFileRow("Origen"), interFileRow("FullFileName"), Parameters)

                                            Catch ex As Exception
                                                ' ex.ToString, the full text with the stack trace,
                                                ' replaces the grid message; the log detail keeps
                                                ' the earlier one.
                                                interFileRow("ResultMessage") = ex.ToString
                                            End Try
                                        End If
                                        Try
                                            ' Deletes the file at the row's FullFileName whatever
                                            ' the import outcome; a failed delete is ignored.
                                            IO.File.Delete(interFileRow("FullFileName"))
                                        Catch ex As Exception

                                        End Try

                                        ' With ShowAll the result updates grid row a - 1, which
                                        ' counts rows in the order their NEWROW events were sent;
                                        ' otherwise row 0 is updated each time.
                                        If ShowAll Then
                                            Callback.FireEvent(New PROCNASA.BackgroundTask.CLS_BackgroundResponseInfo() With {.StepCustom = "UPDATEROW", .IntValue = a - 1, .StrValue = interFileRow("IsValid"), .MssgGral = interFileRow("ResultMessage")})
                                        Else
                                            Callback.FireEvent(New PROCNASA.BackgroundTask.CLS_BackgroundResponseInfo() With {.StepCustom = "UPDATEROW", .IntValue = 0, .StrValue = interFileRow("IsValid"), .MssgGral = interFileRow("ResultMessage")})
                                        End If


                                    End Try

                                    ' Advances after every UUID row whatever its outcome, so
                                    ' failed and already stored files are counted too.
                                    a += 1
                                Next

                                ' InsertBooksG runs only when uuidList has entries, and an empty
                                ' result means success; with ValidarEstatusSAT set,
                                ' ValidarDocumento is then called for each row in dtGMaestra. When
                                ' uuidList is empty the If yields an empty string, so the
                                ' validation loop still runs over whatever dtGMaestra holds.
                                If String.IsNullOrEmpty(If(uuidList.Count > 0, bookRel.InsertBooksG(), String.Empty)) AndAlso generalConfig.ValidarEstatusSAT Then
                                    For Each row As DataRow In dtGMaestra.Rows
                                        ValidarDocumento(row)
                                    Next
                                End If

                                ' Sets Varios once a - 1 equals the number of files not dropped.
                                ' Example: 5 files, one without UUID, give errorCnt = 1; the four
                                ' rows leave a = 5, and 5 - 1 = 5 - 1 ends the While after the For
                                ' completes.
                                If Files.Count - errorCnt = a - 1 Then
                                    Varios = True
                                End If
                            Next
                        End While


                    End If

                    ' Returned inside the Try, so the Finally still records and may save the log
                    ' before the caller gets the list.
                    Return Me.XMLImportados
                End If
            Catch ex As Exception
                ' The new exception carries only the original message behind the method name; the
                ' original exception is not attached as an inner exception.
                Throw New Exception(String.Format("ImportarXMLBULK: {0}", ex.Message))
            Finally
                ' Runs on success and on failure: it attaches the details to the header and
                ' recomputes the counts from them.
                If Not Me.BitacoraInfo Is Nothing Then
                    Me.BitacoraInfo.details = Me.BitacoraDetails
                    If Not Me.BitacoraDetails Is Nothing AndAlso Me.BitacoraDetails.Count > 0 Then
                        ' NumError becomes the number of ERROR details, and NumImportados is the
                        ' searched count minus it; for example, 10 searched and 3 ERROR details
                        ' give 3 and 7. Files dropped in the UUID pass have no detail, so they are
                        ' not part of this error count.
                        Me.BitacoraInfo.NumError = Me.BitacoraDetails.FindAll(Function(x) x.Status = "ERROR").Count
                        Me.BitacoraInfo.NumImportados = Me.BitacoraInfo.NumBuscados - Me.BitacoraInfo.NumError
                    End If
                    Me.BitacoraInfo.FechaTerminacion = DateTime.Now

                    ' Saving happens only when GuardarBitacora is set; an exception from Save
                    ' propagates out of this Finally.
                    If Me.GuardarBitacora Then
                        Callback.FireEvent(New PROCNASA.BackgroundTask.CLS_BackgroundResponseInfo() With {.StepCustom = "MESSAGESPLASH", .MssgGral = "Por favor espere un momento..", .MssgDet = "Guardado Bitacora"})
                        Dim BitacoraBAL As New Multiempresa.CLS_BitacoraMultiempresa_BAL
                        BitacoraBAL.Save(Me.BitacoraInfo)
                    End If

                End If
            End Try

        End Function

    End Class

End Namespace
