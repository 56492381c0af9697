' Imports CFDI XML files into the gMaestra book and its related books. File lists are split into
' batches by size. Each batch is parsed by an ImportCore loader into a DataSet, renumbered against
' the database folios, bulk-copied inside one transaction, and then its successfully imported
' files are saved to document storage. With overwrite on, rows whose UUIDs already exist are
' deleted in that same transaction before the insert, and their stored files are removed
' afterwards. Customer, supplier, employee and product rows gathered by the loader take a separate
' path: they are deduplicated, copied into a temporary table built from the book template, then
' passed to a stored procedure. Per-batch results accumulate in public DataTables, and the shared
' field dtUUIDsExistentes carries each batch's existing UUIDs from the loader to the delete steps,
' so batches run strictly one after another.
Imports System.Data.SqlClient
Imports System.IO
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.EVRERA.DataAccess
Imports DayOfWeek = System.DayOfWeek
Imports ImportCore.Import
Imports ImportCore.Loader
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Importacion
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports MinetraStorage.Entities

Namespace BusinessLayer.Importacion

    ''' <summary>
    ''' Per-instance state such as dtUUIDsExistentes, Message and the accumulated tables is shared
    ''' across batches and across calls, so one instance runs one import at a time.
    ''' </summary>
    Public Class CLS_ImportarCFDIv2

#Region " Declaration "

        Dim _MaestraDAL As CLS_MAESTRA
        Private gMaestraBAL As New CLS_gMaestraBAL
        Private ImpProductosBAL As New CLS_ImpuestoProducto_BAL
        Private ConfGeneralBAL As CLS_GeneralConfigBAL
        Private _ConfGeneralInfo As CLS_GeneralConfigInfo
        Private ReadOnly _CompaniaBAL As LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL
        Private ReadOnly _CompaniaInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_CompaniaInfo
        Private ReadOnly _AgrupacionesBAL As CLS_AgrupacionesBAL
        Private ReadOnly _Agrupaciones As List(Of CLS_AgrupacionesInfo)
        ''' <summary>
        ''' Progress object handed to the loader at the start of every batch; StartImport and
        ''' ImportBulk set its Title, and StartImport sets its Total to the file count.
        ''' </summary>
        Public Property Message As ImportMessagesDto = New ImportMessagesDto
        ''' <summary>
        ''' Lowered inside StartImport to the number of files still left, when that number is below
        ''' it.
        ''' </summary>
        Dim LIMIT_XML As Long = 1000
        ''' <summary>
        ''' Batch size threshold in bytes: 1024 * 1024 * 10 = 10,485,760. A batch is closed once the
        ''' summed length of its files reaches this value, so a batch can go over it by the size of
        ''' its last file.
        ''' </summary>
        Dim LIMIT_XML_MB As Long = 1024 * 1024 * 10
        Private _ConfigFields_BAL As CLS_FieldsImport_BAL
        Private _ConfigFields As List(Of CLS_FieldsImport_Info)
        Private _BookBAL As LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book
        Private ConnectionString As String
        ''' <summary>
        ''' When True, SetIds leaves EstadoDeCuentaCombustible rows with the loader's local numbers
        ''' even if the general configuration enables that book.
        ''' </summary>
        Public Property IsNullEstadoDeCuentaCombustible As Boolean
        Dim _gMaestraDAL As CLS_gMaestraDAL
        ''' <summary>
        ''' Existing-UUID rows for the batch being imported. They are replaced at the start of each
        ''' batch from the loader, then read by ImportBulk for the database delete and by
        ''' DeleteExistingFilesOnDB for the storage delete, which relies on their NUM_DOC column.
        ''' </summary>
        Dim dtUUIDsExistentes As New DataTable
        ''' <summary>
        ''' dtMaestra, dtBitacora and dtResumen collect the rows of every batch, and of every call
        ''' on this instance; nothing in this class clears them.
        ''' </summary>
        Public dtMaestra As DataTable = TablesSchemas.gMaestra()
        Public dtBitacora As DataTable = TablesSchemas.gBitacora()
        Public dtResumen As DataTable = TablesSchemas.ResumenImport()
        Private ReadOnly _storage As MinetraStorage.StorageManager
        ''' <summary>
        ''' Book id of the gMaestra header table, resolved once here and used as the storage key for
        ''' every Xml document saved or deleted.
        ''' </summary>
        Private ReadOnly _gMaestraBookId As Integer

#End Region

        Public Sub New(Optional connectionString As String = "")
            ' VB names are case-insensitive, so inside this constructor ConnectionString means the
            ' parameter. The fallback to the system connection string is written back into the
            ' parameter, the next line copies it to the field, and every object below is built
            ' with that resolved value.
            ConnectionString = If(String.IsNullOrWhiteSpace(connectionString), EVRERA.GLOBAL.Config.SystemConnectionString, connectionString)
            Me.ConnectionString = connectionString
            _MaestraDAL = New CLS_MAESTRA() With {.ConnectionString = ConnectionString}
            _gMaestraDAL = New CLS_gMaestraDAL() With {.ConnectionString = ConnectionString}
            ConfGeneralBAL = New CLS_GeneralConfigBAL With {.ConnectionString = ConnectionString}
            ' General configuration, field-mapping books, company data and default groupings are
            ' read once here, so an existing instance keeps the values it loaded at construction.
            _ConfGeneralInfo = ConfGeneralBAL.GetGeneralConfig
            _ConfigFields_BAL = New CLS_FieldsImport_BAL("") With {.ConnectionString = ConnectionString}
            ' _ConfigFields drives the rest of the import. Its order is the order in which SetIds
            ' assigns folios. Its BookOrigen, BookDestino, BookDestinoInterno and Detalle values
            ' choose which DataSet tables are renumbered, where they are bulk-copied and how their
            ' columns map.
            _ConfigFields = _ConfigFields_BAL.GetFieldsByProduct("Guardata")
            _BookBAL = New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book() With {.ConnectionString = ConnectionString}
            _CompaniaBAL = New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL() With {.ConnectionString = ConnectionString}
            _CompaniaInfo = _CompaniaBAL.GetCompaniaInfo()
            _AgrupacionesBAL = New CLS_AgrupacionesBAL() With {.ConnectionString = ConnectionString}
            _Agrupaciones = _AgrupacionesBAL.GetAgreupacionesDefault
            _storage = New MinetraStorage.StorageManager(ConnectionString)
            _gMaestraBookId = _MaestraDAL.GetBookIdbyTableName(_MaestraDAL.GetHeaderTableName(_gMaestraDAL.BookName))
        End Sub

#Region "Import XML Files"
        ''' <summary>
        ''' Sends all paths as a single batch, with none of the size splitting done by the FileInfo
        ''' overload.
        ''' </summary>
        Public Function StartImport(ByVal OverWrite As Boolean, ByVal files As List(Of String)) As String
            Dim filesList As New List(Of List(Of String))
            filesList.Add(files)
            Return ProcessImportXML(OverWrite, filesList)
        End Function

        ''' <summary>
        ''' Splits the files into batches by cumulative size and imports those batches in order. It
        ''' returns the failure text gathered by ProcessImportXML, which is empty when every batch
        ''' succeeds, or the exception message prefixed with StartImport if the batching itself
        ''' throws. An empty list creates no batch and returns an empty string.
        ''' </summary>
        Public Function StartImport(ByVal OverWrite As Boolean, ByVal files As List(Of FileInfo)) As String
            Try

                Dim result As String
                Dim MaxXmlToRead As Integer = 0
                Dim FileProcessed As Integer = 0
                Dim FilesTotals = files.Count
                Dim filesList As New List(Of List(Of String))
                Dim filesListTemp As New List(Of String)

                Message.Title = "Leyendo información del directorio..."
                Message.Total = FilesTotals

                Dim TotalFiles As Integer = 0
                Dim FilesSumSize As Int64 = 0

                For Each file As FileInfo In files

                    ' The size check runs before the current file is added, so the file that
                    ' pushes the total past the limit stays in the current batch. With 4 MB files
                    ' the sum reaches 12 MB after files 1 to 3, so file 4 starts a new batch and
                    ' each full batch holds three files.
                    If FilesSumSize >= LIMIT_XML_MB Then
                        filesList.Add(filesListTemp)
                        filesListTemp = New List(Of String)
                        MaxXmlToRead = 0
                        FilesSumSize = 0
                        TotalFiles = FilesTotals - FileProcessed

                        If TotalFiles < LIMIT_XML Then
                            LIMIT_XML = TotalFiles
                        End If
                    End If

                    filesListTemp.Add(file.FullName.Trim)

                    MaxXmlToRead += 1
                    FileProcessed += 1
                    FilesSumSize += file.Length

                    ' The final batch is closed here, because no later iteration runs that could
                    ' add it through the size check.
                    If FilesTotals = FileProcessed Then
                        filesList.Add(filesListTemp)
                    End If
                Next

                result = ProcessImportXML(OverWrite, filesList)

                Return result

            Catch ex As Exception
                Return String.Format("StartImport: {0}", ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Copies the default groupings into the DTOs the loader expects. A Nothing or empty source
        ''' makes the comparison false and yields an empty list, never Nothing.
        ''' </summary>
        Private Function GetAgrupaciones() As List(Of AroupingsDto)
            Dim agrupaciones As New List(Of AroupingsDto)
            If _Agrupaciones?.Count > 0 Then
                For Each agrupacion In _Agrupaciones
                    Dim item As New AroupingsDto With {
                        .Id = agrupacion.Id,
                        .Name = agrupacion.Nombre,
                        .Source = agrupacion.Origen,
                        .TypeCFDI = agrupacion.TipoComprobante
                    }
                    agrupaciones.Add(item)
                Next
            End If
            Return agrupaciones
        End Function

        ''' <summary>
        ''' Imports each batch in turn and returns the concatenated messages and stack traces of the
        ''' batches that failed. A failed batch does not stop later ones, and batches already
        ''' committed stay in the database.
        ''' </summary>
        Private Function ProcessImportXML(ByVal OverWrite As Boolean, ByVal listFilesToImport As List(Of List(Of String))) As String

            ' '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' 1. Convertimos Archivos a DataSet                                                                                      '
            ' 2. Se obtiene el listado de los UUIDs existentes en la tabla gMaestra(Xmls Results)                                    '
            ' 3. Si OverWrite = True: se eliminan Archivos existentes en la Table gMaestra(Xml)                                      '
            ' 4. Campos Homologados: CVE_BLOQ y FHA_ALTA                                                                            '
            ' 5. Se remueven los Xml del DataSet que se va a Inportar a Table gMaestra para no afectar FolioOnly                     '
            ' 5. Se actualiza el NUM_DOC en gMaestra, de los UUIDs repetidos en Tablas Maestras de los DataSet para ser sobre escritos('
            ' 6. Se hace un BulkCopy al DataSet de eXML esto para evitar regustro basura                                            '
            ' 7. Se hace un BulkCopy a los Detallas del DataSet eXML_Det                                                            '
            ' 8. Se agregan los XmlFiles al Storage los cuales fueron importados (success)                                           '
            ' 9. Se eliminan los archivos en el storage de los UUIDs repetidos olos cuales se van a sobre escribir                  '
            ' '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
            ' '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

            ' Init Messages 
            InitResume()

            Dim Failresult As String = String.Empty
            ' A single loader is configured once and reused for every batch; InitConfig is called
            ' again at the start of each batch.
            Dim myPackage As ImportCore.Loader.LoaderDataSet = New ImportCore.Loader.LoaderDataSet(ConnectionString)
            myPackage.SetConfigImport(New LoaderSettingsDto() With {
                .ImportType = TypesEnums.TypeImport.Xml,
                .Overwrite = OverWrite,
                .IdSolicitud = "0",
                .Clients = _ConfGeneralInfo.AutoImportClient,
                .Suppliers = _ConfGeneralInfo.AutoImportSupplier,
                .Employees = _ConfGeneralInfo.AutoImportTrabajador,
                .Products = _ConfGeneralInfo.AutoImportProducts,
                .ProductSuppliers = _ConfGeneralInfo.AutoImportSupplierProducts,
                .ProductEmployees = _ConfGeneralInfo.AutoImportTrabajadorProducts,
                .SolicitudId = 0,
                .KeepFiles = True,
                .FolderErrorsDefault = _ConfGeneralInfo.ImportErrorPath,
                .TipoFecha = _ConfGeneralInfo.TipoFecha,
                .RFCCompany = _CompaniaInfo.Rfc,
                .Aroupings = GetAgrupaciones(),
                .User = EVRERA.GLOBAL.gUsuario.Iniciales
            })

            myPackage.IdSucursal = IDSucursal

            ' For "NUM_DOC" is Maestra Table...
            Dim gMaestraHeaderTableName As String = _MaestraDAL.GetHeaderTableName("gMaestra")

            ' DataSet to Load Files
            myPackage.SetLoaderQuery(ConnectionString, gMaestraHeaderTableName, "UUID")


            Dim index As Integer = 0

            For Each files In listFilesToImport
                Try

                    ' Each batch runs on a task that is waited on at once, so batches never
                    ' overlap. The order of steps inside matters. dtUUIDsExistentes must be set
                    ' before ImportBulk reads it. ImportBulk assigns the final NUM_DOC values, and
                    ' UploadXMLFiles reads those values from gMaestra to key the stored files, so
                    ' the upload must come after the insert.
                    Dim importTask = Task.Factory.StartNew(
                        Function()
                            ' Fresh tables for each batch gather that batch's summary, gMaestra
                            ' and log rows, which are then merged into the instance-wide tables.
                            Dim dataSetToImport As New DataSet
                            dataSetToImport.Tables.Add(TablesSchemas.gBitacora)
                            dataSetToImport.Tables.Add(TablesSchemas.gMaestra)
                            dataSetToImport.Tables.Add(TablesSchemas.ResumenImport)

                            myPackage.ImportMessage = Message
                            myPackage.InitConfig()

                            If index > 0 Then
                                myPackage.Counter = listFilesToImport(index - 1).Count
                            End If

                            Dim result As DataSet = myPackage.Load(files)

                            ' Reset before reading the loader so that a batch with no existing
                            ' UUIDs cannot reuse the previous batch's rows for its deletes.
                            dtUUIDsExistentes = New DataTable

                            If myPackage.dtUUIDsExistentes IsNot Nothing Then
                                dtUUIDsExistentes = myPackage.dtUUIDsExistentes
                            End If

                            SetCamposHomologados(result)

                            ' The file content is not written to the database row. UploadXMLFiles
                            ' keeps it in document storage under the row's NUM_DOC instead.
                            RemoveXMLField(result)

                            ImportBulk(result, OverWrite, ConnectionString)

                            Dim data1 = result.Tables("ResumeImport")
                            Dim data2 = result.Tables("gMaestra")
                            Dim data3 = result.Tables("gBitacora")

                            dataSetToImport.Tables("ResumeImport").Merge(data1)
                            dataSetToImport.Tables("gMaestra").Merge(data2)
                            dataSetToImport.Tables("gBitacora").Merge(data3)

                            ' Additional books use their own connections after the gMaestra
                            ' transaction has committed, so an error there cannot roll back the
                            ' CFDI rows already written.
                            ImportBooksAdicionales(myPackage.GetDsAditionals, ConnectionString)

                            UploadXMLFiles(result, files)

                            ' The files of replaced rows are deleted by their old NUM_DOC values,
                            ' after the new files have been saved under the new numbers assigned
                            ' by SetIds.
                            If OverWrite Then
                                DeleteExistingFilesOnDB(dtUUIDsExistentes)
                            End If

                            Return dataSetToImport
                        End Function)

                    ' Wait rethrows an exception from the task wrapped in an AggregateException,
                    ' so the message recorded in the Catch below is the wrapper's.
                    importTask.Wait()

                    System.Threading.Thread.Sleep(1)

                    ' dtResume is filled only while the summary is active, whereas dtResumen
                    ' further down receives the same rows either way.
                    If ActiveResume Then
                        If importTask.Result IsNot Nothing AndAlso importTask.Result.Tables.Contains("ResumeImport") AndAlso importTask.Result.Tables("ResumeImport").Rows.Count > 0 Then
                            dtResume.Merge(importTask.Result.Tables("ResumeImport"))
                        End If

                    End If

                    If importTask.Result IsNot Nothing AndAlso importTask.Result.Tables.Contains("gMaestra") AndAlso importTask.Result.Tables("gMaestra").Rows.Count > 0 Then
                        dtMaestra.Merge(importTask.Result.Tables("gMaestra"))
                    End If

                    If importTask.Result IsNot Nothing AndAlso importTask.Result.Tables.Contains("gBitacora") AndAlso importTask.Result.Tables("gBitacora").Rows.Count > 0 Then
                        dtBitacora.Merge(importTask.Result.Tables("gBitacora"))
                    End If

                    If importTask.Result IsNot Nothing AndAlso importTask.Result.Tables.Contains("ResumeImport") AndAlso importTask.Result.Tables("ResumeImport").Rows.Count > 0 Then
                        dtResumen.Merge(importTask.Result.Tables("ResumeImport"))
                    End If

                    ' Forces a collection after each batch so that the batch's DataSets are
                    ' reclaimed before the next batch is loaded.
                    GC.Collect()

                Catch ex As Exception
                    Failresult += ex.Message & Environment.NewLine & ex.StackTrace
                    Console.WriteLine(ex.Message)
                End Try
            Next

            Return Failresult

        End Function

        ''' <summary>
        ''' Removes each existing row's stored Xml document, keyed by the gMaestra book id, section
        ''' E, field Xml and the row's NUM_DOC. A NUM_DOC that is not numeric throws. Documents
        ''' deleted before a failure stay deleted, and the error is rethrown with the method name so
        ''' that the whole batch is recorded as failed.
        ''' </summary>
        Private Sub DeleteExistingFilesOnDB(ByVal dtUUIDsExistentes As DataTable)
            Try

                For Each row As DataRow In dtUUIDsExistentes.Rows
                    ' Borramos el archivo del storage
                    _storage.DeleteDocument(New Filter() With {
                        .BookId = _gMaestraBookId,
                        .BookSection = "E",
                        .FieldName = "Xml",
                        .DocumentId = Convert.ToInt32(row("NUM_DOC").ToString()),
                        .ProjectId = EVRERA.GLOBAL.CONFIG.ProjectCode
                    })
                Next

            Catch ex As Exception
                Throw New Exception(String.Format("DeleteExistingFilesOnDB: {0}", ex.Message))
            End Try
        End Sub

        ' Agrega los archivos Xml que pudieron ser importados al storage de BD de la tabla gMaestra
        Private Sub UploadXMLFiles(ByVal importationData As DataSet, ByVal filePaths As List(Of String))
            Try

                Dim dtMessage = importationData.Tables("ResumeImport")
                Dim dtgMaestra = importationData.Tables("gMaestra")

                ' Only files the loader marked with Resultado='OK' are stored; files that failed
                ' to import never reach storage.
                Dim filesSuccess = dtMessage.Select("Resultado='OK'")

                For Each rowSuccess In filesSuccess
                    Dim fileNameSuccess = rowSuccess("FileName").ToString()
                    ' Files are matched by name. If several paths have the same name, the first
                    ' in the list is used. With no match, File.OpenRead receives Nothing and
                    ' throws.
                    Dim xmlFilePath = filePaths.Find(Function(x) Path.GetFileName(x) = fileNameSuccess)
                    Dim uuidSuccess = rowSuccess("UUID").ToString()
                    ' Takes the first gMaestra row carrying this UUID; if there is none, indexing
                    ' (0) throws and the rest of the upload stops. That row's NUM_DOC has already
                    ' been turned into the database number by SetIds, which links the stored file
                    ' to the inserted row.
                    Dim rowsUUIDgMaestra = dtgMaestra.Select(String.Format("UUID='{0}'", uuidSuccess))(0)
                    Dim documentIdUUID = Convert.ToInt32(rowsUUIDgMaestra("NUM_DOC").ToString())

                    ' Save Document to Storage
                    Dim document As New Document With {
                        .BookId = _gMaestraBookId,
                        .BookSection = "E",
                        .FieldName = "Xml",
                        .DocumentId = documentIdUUID,
                        .FileName = fileNameSuccess,
                        .FileData = File.OpenRead(xmlFilePath),
                        .UserName = EVRERA.GLOBAL.gUsuario.Iniciales,
                        .ProjectId = EVRERA.GLOBAL.CONFIG.ProjectCode
                    }

                    ' The database rows are already committed at this point, so a failure on a
                    ' later file leaves the earlier documents saved and the remaining files
                    ' unstored.
                    _storage.SaveDocument(document)

                Next


            Catch ex As Exception
                Throw New Exception(String.Format("UploadXMLFiles: {0}", ex.Message))
            End Try
        End Sub

        ''' <summary>
        ''' Every gMaestra row is blanked, including rows whose file later fails to upload.
        ''' </summary>
        Private Sub RemoveXMLField(ByVal dataToImport As DataSet)
            Dim dtgMaestra = dataToImport.Tables("gMaestra")

            For Each row As DataRow In dtgMaestra.Rows
                row("Xml") = String.Empty
            Next

        End Sub

#End Region

        ''' <summary>
        ''' Turns the loader's batch-local NUM_DOC values into database folios and shifts foreign
        ''' keys by the same bases. For each configured book that has rows, the base is the value
        ''' from GetFolioOnly minus one, added to every local number. With GetFolioOnly = 501 the
        ''' base is 500, so local 1 becomes 501 and local 3 becomes 503. Child keys add the parent's
        ''' base, so a parent book must come before its children in _ConfigFields; otherwise the
        ''' parent's base is still 0 and the key keeps its local value.
        ''' </summary>
        Private Sub SetIds(ByVal dataToImport As DataSet, ByRef connection As SqlConnection, ByRef transacConnection As SqlTransaction)
            ' Without field-mapping configuration no destination folio can be looked up, so the
            ' batch is stopped before anything is renumbered.
            If _ConfigFields Is Nothing Then
                Throw New Exception(String.Format("No se a configurado el book de equivalencia de campo [{0}]", "gFieldsImport"))
            End If

            Dim gMaestraStartFolio As Integer = 0

            Dim gComprobanteENCStartFolio As Integer = 0
            Dim gComprobanteDETStartFolio As Integer = 0
            Dim gImpuestoProductoStartFolio As Integer = 0
            Dim gImpuestosTrasladosStartFolio As Integer = 0
            Dim gImpuestosRetencionesStartFolio As Integer = 0

            Dim gComplementosPagosPago As Integer = 0
            Dim gComplementosPagosDoctoRelacionadoStartFolio As Integer = 0
            Dim gComplementosPagosImpuestos As Integer = 0
            Dim gComplementosPagosTraslado As Integer = 0
            Dim gComplementosPagosRetencion As Integer = 0
            Dim gComplementosPagosTotales As Integer = 0


            Dim gRecibos As Integer = 0

            Dim gImpuestosLocalesStartFolio As Integer = 0
            Dim gImpuestosTrasladosLocalesStartFolio As Integer = 0
            Dim gImpuestosRetencionesLocalesStartFolio As Integer = 0

            Dim gAddendaNumOrden As Integer = 0

            Dim gComercioExterior As Integer = 0
            Dim gComercioExteriorMercancia As Integer = 0
            Dim gMercanciaDescripcionEspecifica As Integer = 0

            Dim gValesDeDespensaENC As Integer = 0
            Dim gValesDeDespensaDET As Integer = 0

            Dim gEstadoDeCuentaCombustibles As Integer = 0

            Dim gACuentaTerceros As Integer = 0

            Dim gTipoRelacionCFDI As Integer = 0
            Dim gUUIDRelacionadoCFDI As Integer = 0

            Dim gBitacora As Integer = 0

            Dim gFailImportXMLStartFolio As Integer = 0

            For Each config As CLS_FieldsImport_Info In _ConfigFields
                Dim table As DataTable = dataToImport.Tables(config.BookOrigen)

                If table IsNot Nothing AndAlso table.Rows.Count > 0 Then
                    Select Case config.BookOrigen
                        Case "gMaestra"
                            ' The gMaestra base is reused below for keys such as IdgMaestra,
                            ' OperacionId, IdOperation, IdOperacion and gMaestraID, so gMaestra
                            ' has to be handled before any of those books.
                            gMaestraStartFolio = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                            gMaestraStartFolio -= 1

                            For Each row As DataRow In dataToImport.Tables("gMaestra").Rows
                                row("NUM_DOC") = gMaestraStartFolio + Convert.ToInt32(row("NUM_DOC").ToString())
                            Next

                            Exit Select
                        Case "gComprobanteENC"
                            gComprobanteENCStartFolio = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                            gComprobanteENCStartFolio -= 1

                            For Each row As DataRow In dataToImport.Tables("gComprobanteENC").Rows
                                row("NUM_DOC") = gComprobanteENCStartFolio + Convert.ToInt32(row("NUM_DOC").ToString())
                                row("IdgMaestra") = gMaestraStartFolio + Convert.ToInt32(row("IdgMaestra").ToString())
                            Next

                            Exit Select
                        Case "gComprobanteDET"
                            ' Detail rows take the header base of gComprobanteENC, so each
                            ' detail's NUM_DOC points at its header's folio rather than counting
                            ' detail rows.
                            gComprobanteDETStartFolio = _gMaestraDAL.GetNextId(New CLS_MAESTRA().GetDetailTableName(config.BookDestino), connection, transacConnection) - 1
                            For Each row As DataRow In dataToImport.Tables("gComprobanteDET").Rows
                                row("NUM_DOC") = gComprobanteENCStartFolio + Convert.ToInt32(row("NUM_DOC").ToString())
                            Next
                            Exit Select
                        Case "ImpuestoProducto"
                            gImpuestoProductoStartFolio = _gMaestraDAL.GetFolioOnly("ImpuestoProducto", connection, transacConnection)
                            gImpuestoProductoStartFolio -= 1

                            For Each row As DataRow In dataToImport.Tables("ImpuestoProducto").Rows
                                row("NUM_DOC") = gImpuestoProductoStartFolio + Convert.ToInt32(row("NUM_DOC").ToString())
                            Next
                            Exit Select
                        Case "ImpuestosTraslados"
                            gImpuestosTrasladosStartFolio = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                            gImpuestosTrasladosStartFolio -= 1

                            For Each row As DataRow In dataToImport.Tables("ImpuestosTraslados").Rows
                                row("NUM_DOC") = gImpuestosTrasladosStartFolio + Convert.ToInt32(row("NUM_DOC").ToString())
                                row("IdComprobante") = gComprobanteENCStartFolio + Convert.ToInt32(row("IdComprobante").ToString())
                            Next
                            Exit Select
                        Case "ImpuestosRetenciones"
                            gImpuestosRetencionesStartFolio = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                            gImpuestosRetencionesStartFolio -= 1

                            For Each row As DataRow In dataToImport.Tables("ImpuestosRetenciones").Rows
                                row("NUM_DOC") = gImpuestosRetencionesStartFolio + Convert.ToInt32(row("NUM_DOC").ToString())
                                row("IdComprobante") = gComprobanteENCStartFolio + Convert.ToInt32(row("IdComprobante").ToString())
                            Next
                            Exit Select
                        Case "ComplementosPagosPago"
                            gComplementosPagosPago = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                            gComplementosPagosPago -= 1

                            For Each row As DataRow In dataToImport.Tables("ComplementosPagosPago").Rows
                                row("NUM_DOC") = gComplementosPagosPago + Convert.ToInt32(row("NUM_DOC").ToString())
                                row("OperacionId") = gMaestraStartFolio + Convert.ToInt32(row("OperacionId").ToString())
                            Next

                            Exit Select
                        Case "ComplementosPagosDoctoRelacionado"
                            gComplementosPagosDoctoRelacionadoStartFolio = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                            gComplementosPagosDoctoRelacionadoStartFolio -= 1

                            For Each row As DataRow In dataToImport.Tables("ComplementosPagosDoctoRelacionado").Rows
                                row("NUM_DOC") = gComplementosPagosDoctoRelacionadoStartFolio + Convert.ToInt32(row("NUM_DOC").ToString())
                                row("OperacionId") = gComplementosPagosPago + Convert.ToInt32(row("OperacionId").ToString())
                            Next
                            Exit Select
                        Case "ComplementosPagosImpuestos"
                            gComplementosPagosImpuestos = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                            gComplementosPagosImpuestos -= 1

                            For Each row As DataRow In dataToImport.Tables("ComplementosPagosImpuestos").Rows
                                row("NUM_DOC") = gComplementosPagosImpuestos + Convert.ToInt32(row("NUM_DOC").ToString())
                                row("OperacionId") = gComplementosPagosPago + Convert.ToInt32(row("OperacionId").ToString())
                            Next
                            Exit Select
                        Case "ComplementosPagosTraslado"
                            gComplementosPagosTraslado = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                            gComplementosPagosTraslado -= 1

                            For Each row As DataRow In dataToImport.Tables("ComplementosPagosTraslado").Rows
                                row("NUM_DOC") = gComplementosPagosTraslado + Convert.ToInt32(row("NUM_DOC").ToString())
                                ' Transfer rows are tied to ComplementosPagosImpuestos when that
                                ' book received a base in this batch, and to ComplementosPagosPago
                                ' otherwise. A base of 0 means that book had no rows, or it comes
                                ' later in _ConfigFields.
                                row("OperacionId") = If(gComplementosPagosImpuestos > 0, gComplementosPagosImpuestos, gComplementosPagosPago) + Convert.ToInt32(row("OperacionId").ToString())
                            Next
                            Exit Select
                        Case "ComplementosPagosRetencion"
                            gComplementosPagosRetencion = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                            gComplementosPagosRetencion -= 1
                            For Each row As DataRow In dataToImport.Tables("ComplementosPagosRetencion").Rows
                                row("NUM_DOC") = gComplementosPagosRetencion + Convert.ToInt32(row("NUM_DOC").ToString())
                                row("OperacionId") = If(gComplementosPagosImpuestos > 0, gComplementosPagosImpuestos, gComplementosPagosPago) + Convert.ToInt32(row("OperacionId").ToString())
                            Next
                            Exit Select
                        Case "ComplementosPagosTotales"
                            gComplementosPagosTotales = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                            gComplementosPagosTotales -= 1
                            For Each row As DataRow In dataToImport.Tables("ComplementosPagosTotales").Rows
                                row("NUM_DOC") = gComplementosPagosTotales + Convert.ToInt32(row("NUM_DOC").ToString())
                                row("OperacionId") = gMaestraStartFolio + Convert.ToInt32(row("OperacionId").ToString())
                            Next
                            Exit Select
                        Case "gRecibos"
                            gRecibos = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                            gRecibos -= 1
                            For Each row As DataRow In dataToImport.Tables("gRecibos").Rows
                                row("NUM_DOC") = gRecibos + Convert.ToInt32(row("NUM_DOC").ToString())
                                row("ComprobanteId") = gComprobanteENCStartFolio + Convert.ToInt32(row("ComprobanteId").ToString())
                                row("IdOperation") = gMaestraStartFolio + Convert.ToInt32(row("IdOperation").ToString())
                            Next
                            Exit Select
                        Case "ImpuestosLocales"
                            gImpuestosLocalesStartFolio = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                            gImpuestosLocalesStartFolio -= 1

                            For Each row As DataRow In dataToImport.Tables("ImpuestosLocales").Rows
                                row("NUM_DOC") = gImpuestosLocalesStartFolio + Convert.ToInt32(row("NUM_DOC").ToString())
                                row("IdgMaestra") = gMaestraStartFolio + Convert.ToInt32(row("IdgMaestra").ToString())
                            Next
                            Exit Select
                        Case "ImpuestosTrasladosLocales"
                            gImpuestosTrasladosLocalesStartFolio = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                            gImpuestosTrasladosLocalesStartFolio -= 1

                            For Each row As DataRow In dataToImport.Tables("ImpuestosTrasladosLocales").Rows
                                row("NUM_DOC") = gImpuestosTrasladosLocalesStartFolio + Convert.ToInt32(row("NUM_DOC").ToString())
                                row("IdgMaestra") = gMaestraStartFolio + Convert.ToInt32(row("IdgMaestra").ToString())
                                row("IdImpuestoLocal") = gImpuestosLocalesStartFolio + Convert.ToInt32(row("IdImpuestoLocal").ToString())
                            Next
                            Exit Select
                        Case "ImpuestosRetencionesLocales"
                            gImpuestosRetencionesLocalesStartFolio = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                            gImpuestosRetencionesLocalesStartFolio -= 1

                            For Each row As DataRow In dataToImport.Tables("ImpuestosRetencionesLocales").Rows
                                row("NUM_DOC") = gImpuestosRetencionesLocalesStartFolio + Convert.ToInt32(row("NUM_DOC").ToString())
                                row("IdgMaestra") = gMaestraStartFolio + Convert.ToInt32(row("IdgMaestra").ToString())
                                row("IdImpuestoLocal") = gImpuestosLocalesStartFolio + Convert.ToInt32(row("IdImpuestoLocal").ToString())
                            Next
                            Exit Select
                        Case "AddendaNumOrden"
                            gAddendaNumOrden = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                            gAddendaNumOrden -= 1

                            For Each row As DataRow In dataToImport.Tables("AddendaNumOrden").Rows
                                ' A null local NUM_DOC counts as 0, so that row receives the base
                                ' itself, which is one below the value GetFolioOnly returned.
                                row("NUM_DOC") = gAddendaNumOrden + If(Not IsDBNull(row("NUM_DOC")), Convert.ToInt32(row("NUM_DOC").ToString()), 0)
                            Next
                            Exit Select
                        Case "ComercioExterior"
                            gComercioExterior = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                            gComercioExterior -= 1

                            For Each row As DataRow In dataToImport.Tables("ComercioExterior").Rows
                                row("NUM_DOC") = gComercioExterior + Convert.ToInt32(row("NUM_DOC").ToString())
                                row("OperacionId") = gMaestraStartFolio + Convert.ToInt32(row("OperacionId").ToString())
                            Next
                            Exit Select
                        Case "ComercioExteriorMercancia"
                            gComercioExteriorMercancia = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                            gComercioExteriorMercancia -= 1

                            For Each row As DataRow In dataToImport.Tables("ComercioExteriorMercancia").Rows
                                row("NUM_DOC") = gComercioExteriorMercancia + Convert.ToInt32(row("NUM_DOC").ToString())
                                row("OperacionId") = gComercioExterior + Convert.ToInt32(row("OperacionId").ToString())
                            Next
                            Exit Select
                        Case "MercanciaDescripcionEspecifica"
                            gMercanciaDescripcionEspecifica = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                            gMercanciaDescripcionEspecifica -= 1

                            For Each row As DataRow In dataToImport.Tables("MercanciaDescripcionEspecifica").Rows
                                row("NUM_DOC") = gMercanciaDescripcionEspecifica + Convert.ToInt32(row("NUM_DOC").ToString())
                                row("OperacionId") = gComercioExteriorMercancia + Convert.ToInt32(row("OperacionId").ToString())
                            Next
                            Exit Select
                        Case "ValesDeDespensaENC"
                            gValesDeDespensaENC = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                            gValesDeDespensaENC -= 1

                            For Each row As DataRow In dataToImport.Tables("ValesDeDespensaENC").Rows
                                row("NUM_DOC") = gValesDeDespensaENC + Convert.ToInt32(row("NUM_DOC").ToString())
                            Next
                            Exit Select
                        Case "ValesDeDespensaDET"
                            ' Like gComprobanteDET, the detail NUM_DOC values take the
                            ' ValesDeDespensaENC header base, so each detail points at its header.
                            gValesDeDespensaDET = gValesDeDespensaENC - 1
                            For Each row As DataRow In dataToImport.Tables("ValesDeDespensaDET").Rows
                                row("NUM_DOC") = gValesDeDespensaENC + Convert.ToInt32(row("NUM_DOC").ToString())
                            Next
                            Exit Select
                        Case "EstadoDeCuentaCombustible"
                            ' Renumbered only when the configuration enables this book and
                            ' IsNullEstadoDeCuentaCombustible is False; otherwise the rows are
                            ' bulk-copied with their local numbers.
                            If _ConfGeneralInfo.EstadoDeCuentaCombustible AndAlso Not IsNullEstadoDeCuentaCombustible Then
                                gEstadoDeCuentaCombustibles = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                                gEstadoDeCuentaCombustibles -= 1

                                For Each row As DataRow In dataToImport.Tables("EstadoDeCuentaCombustible").Rows
                                    row("NUM_DOC") = gEstadoDeCuentaCombustibles + Convert.ToInt32(row("NUM_DOC").ToString())
                                Next
                            End If
                            Exit Select
                        Case "ACuentaTerceros"
                            gACuentaTerceros = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                            gACuentaTerceros -= 1

                            For Each row As DataRow In dataToImport.Tables("ACuentaTerceros").Rows
                                row("NUM_DOC") = gACuentaTerceros + Convert.ToInt32(row("NUM_DOC").ToString())
                                row("gMaestraID") = gMaestraStartFolio + Convert.ToInt32(row("gMaestraID").ToString())
                            Next
                            Exit Select
                        Case "TipoRelacionCFDI"
                            gTipoRelacionCFDI = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                            gTipoRelacionCFDI -= 1
                            For Each row As DataRow In dataToImport.Tables("TipoRelacionCFDI").Rows
                                row("NUM_DOC") = gTipoRelacionCFDI + Convert.ToInt32(row("NUM_DOC").ToString())
                                row("IdOperacion") = gMaestraStartFolio + Convert.ToInt32(row("IdOperacion").ToString())
                            Next
                            Exit Select
                        Case "UUIDRelacionadoCFDI"
                            gUUIDRelacionadoCFDI = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                            gUUIDRelacionadoCFDI -= 1

                            For Each row As DataRow In dataToImport.Tables("UUIDRelacionadoCFDI").Rows
                                row("NUM_DOC") = gUUIDRelacionadoCFDI + Convert.ToInt32(row("NUM_DOC").ToString())
                                row("IdTipo") = gTipoRelacionCFDI + Convert.ToInt32(row("IdTipo").ToString())
                                row("IdOperacion") = gMaestraStartFolio + Convert.ToInt32(row("IdOperacion").ToString())
                            Next
                            Exit Select
                        Case "gBitacora"
                            gBitacora = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                            gBitacora -= 1

                            For Each row As DataRow In dataToImport.Tables("gBitacora").Rows
                                ' Log numbers are converted as 64-bit. A blank IdgMaestra stays
                                ' blank instead of being shifted by the gMaestra base.
                                row("NUM_DOC") = gBitacora + Convert.ToInt64(row("NUM_DOC").ToString())
                                If Not String.IsNullOrWhiteSpace(row("IdgMaestra").ToString()) Then
                                    row("IdgMaestra") = gMaestraStartFolio + Convert.ToInt32(row("IdgMaestra").ToString())
                                End If
                            Next
                            Exit Select
                        Case "FailImportXml"
                            gFailImportXMLStartFolio = _gMaestraDAL.GetFolioOnly(config.BookDestino, connection, transacConnection)
                            gFailImportXMLStartFolio -= 1

                            For Each row As DataRow In dataToImport.Tables("FailImportXml").Rows
                                row("NUM_DOC") = gFailImportXMLStartFolio + Convert.ToInt64(row("NUM_DOC").ToString())
                            Next
                            Exit Select

                        ' Books with no case here keep the numbers the loader gave them.
                        Case Else
                            Exit Select
                    End Select
                End If

            Next
        End Sub

        ''' <summary>
        ''' Replaces the CVE_BLOQ and FHA_ALTA columns on every configured table present in the
        ''' DataSet. Dropping and re-adding them lets the column defaults fill the values: CVE_BLOQ
        ''' with the Id of the destination book, FHA_ALTA with a timestamp taken when the column is
        ''' built, so all rows of one table share the same time.
        ''' </summary>
        Private Sub SetCamposHomologados(ByVal dataSet As DataSet)
            Try
                For Each config As CLS_FieldsImport_Info In _ConfigFields
                    Dim table As DataTable = dataSet.Tables(config.BookOrigen)

                    If table IsNot Nothing Then
                        If table.Columns.Contains("CVE_BLOQ") Then table.Columns.Remove("CVE_BLOQ")
                        If table.Columns.Contains("FHA_ALTA") Then table.Columns.Remove("FHA_ALTA")
                        table.Columns.Add(New DataColumn With {
                                .ColumnName = "CVE_BLOQ",
                                .DataType = GetType(Decimal),
                                .DefaultValue = _BookBAL.GetBook(config.BookDestino)?.Id
                        })
                        table.Columns.Add(New DataColumn With {
                                .ColumnName = "FHA_ALTA",
                                .DataType = GetType(DateTime),
                                .DefaultValue = DateTime.Now
                        })
                    End If
                Next
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Writes one batch inside a single ReadCommitted transaction: the optional delete of
        ''' existing UUIDs, the folio assignment, then one bulk copy per configured table. Any
        ''' exception rolls all of it back, including the delete, and is rethrown for
        ''' ProcessImportXML to record.
        ''' </summary>
        Private Sub ImportBulk(ByVal dataSet As DataSet, ByVal OverWrite As Boolean, ByVal ConnectionString As String)
            Dim connection As SqlConnection = Nothing
            Dim transacConnection As SqlTransaction = Nothing

            ' The appended timeout=9999 is read as the connect timeout, in seconds.
            connection = New SqlConnection(String.Format("{0}; timeout=9999", ConnectionString))

            Try
                connection.Open()

                transacConnection = connection.BeginTransaction(IsolationLevel.ReadCommitted)

                Message.Title = "Importando Xmls..."
                Dim failuresResult As String = String.Empty

                ' #UUIDExistentes is a session temporary table, so creating it, filling it,
                ' running the delete and dropping it all go through the same connection and
                ' transaction.
                If OverWrite AndAlso dtUUIDsExistentes IsNot Nothing AndAlso dtUUIDsExistentes.Rows.Count > 0 Then
                    gMaestraBAL.CreateTableUUIDS_TMP(transacConnection)

                    ImportBulkUUID_TMP(dtUUIDsExistentes, connection, transacConnection)

                    gMaestraBAL.ExecDeleteUUIDs(transacConnection)
                    gMaestraBAL.DROPTableUUIDS_TMP(transacConnection)
                End If

                ' Set Ids
                SetIds(dataSet, connection, transacConnection)

                For Each table As DataTable In dataSet.Tables
                    ' ResumeImport holds per-file results that the caller reads back, and it is
                    ' not written to the database.
                    If table.TableName <> "ResumeImport" Then
                        Using bulkCopy As New SqlBulkCopy(connection, SqlBulkCopyOptions.Default, transacConnection)

                            ' Insert
                            If table.Rows.Count > 0 Then
                                ' Tables without rows, or without a config entry whose BookOrigen
                                ' matches their name, are not written. Columns are mapped from
                                ' CampoOrigen to CampoDestino; with an empty Detalle, SqlBulkCopy
                                ' falls back to mapping by ordinal.
                                Dim configTable As CLS_FieldsImport_Info = _ConfigFields.Find(Function(x) x.BookOrigen = table.TableName)

                                If configTable IsNot Nothing Then
                                    bulkCopy.DestinationTableName = configTable.BookDestinoInterno

                                    ' Destino, Origen
                                    configTable.Detalle?.ForEach(Sub(config) bulkCopy.ColumnMappings.Add(config.CampoOrigen, config.CampoDestino))

                                    bulkCopy.BulkCopyTimeout = 9999
                                    bulkCopy.WriteToServer(table)

                                    ' Books whose origin name contains DET do not advance a folio,
                                    ' which fits SetIds giving detail rows their header's numbers.
                                    ' For every other book, GetFolio receives the row count after
                                    ' the rows are written, inside the same transaction as the
                                    ' GetFolioOnly reads.
                                    If Not configTable.BookOrigen.Contains("DET") Then
                                        _gMaestraDAL.GetFolio(configTable.BookDestino, table.Rows.Count, connection, transacConnection)
                                    ElseIf configTable.BookOrigen = "gComprobanteDET" Then
                                        Dim folioDET As String = configTable.BookDestinoInterno

                                    End If

                                End If
                            End If
                        End Using
                    End If
                Next

                ' Only here do the delete, the inserts and the folio updates become visible
                ' together.
                transacConnection.Commit()
            Catch ex As Exception
                If transacConnection IsNot Nothing Then transacConnection.Rollback()
                Throw ex
            Finally
                If connection IsNot Nothing Then
                    connection.Close()
                    connection.Dispose()
                End If
                If transacConnection IsNot Nothing Then transacConnection.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Works on a connection and transaction owned by the caller. It neither commits nor rolls
        ''' back, does not skip ResumeImport, and passes the row count plus one to GetFolio.
        ''' </summary>
        Private Sub ImportBulk(ByVal dataSet As DataSet, ByRef Connection As SqlConnection, ByRef transacConnection As SqlTransaction)

            ' Insert Bulk array
            Try
                For Each table As DataTable In dataSet.Tables
                    Using bulkCopy As New SqlBulkCopy(Connection, SqlBulkCopyOptions.Default, transacConnection)
                        ' Insert
                        If table.Rows.Count > 0 Then
                            Dim configTable As CLS_FieldsImport_Info = _ConfigFields.Find(Function(x) x.BookOrigen = table.TableName)

                            If configTable IsNot Nothing Then
                                bulkCopy.DestinationTableName = configTable.BookDestinoInterno

                                ' Destino, Origen
                                configTable.Detalle?.ForEach(Sub(config) bulkCopy.ColumnMappings.Add(config.CampoOrigen, config.CampoDestino))

                                bulkCopy.BulkCopyTimeout = 9999
                                bulkCopy.WriteToServer(table)

                                If Not configTable.BookOrigen.Contains("DET") Then
                                    _gMaestraDAL.GetFolio(configTable.BookDestino, table.Rows.Count + 1, Connection, transacConnection)
                                End If

                            End If
                        End If
                    End Using
                Next

            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Fills #UUIDExistentes. With no column mappings SqlBulkCopy maps by ordinal, so the
        ''' column order of dtUUIDs must match the table built by CreateTableUUIDS_TMP. It must also
        ''' run on the connection and transaction that created that table.
        ''' </summary>
        Private Sub ImportBulkUUID_TMP(ByVal dtUUIDs As DataTable, ByVal Connection As SqlConnection, ByVal transacConnection As SqlTransaction)
            Try
                Using bulkCopy As New SqlBulkCopy(Connection, SqlBulkCopyOptions.Default, transacConnection)
                    bulkCopy.DestinationTableName = "#UUIDExistentes"
                    bulkCopy.BulkCopyTimeout = 9999
                    bulkCopy.WriteToServer(dtUUIDs)
                End Using
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Insert a DataTable into a DB Table
        ''' </summary>
        ''' <param name="dt"></param>
        ''' <param name="DestinationTable">Table name</param>
        ''' <param name="connection"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function InsertTable(ByVal dt As DataTable, ByVal DestinationTable As String, ByRef connection As SqlConnection) As String
            ' Returns an empty string on success and also when there is nothing to write; a
            ' bulk-copy error comes back as its message instead of an exception. It runs outside
            ' any transaction and maps columns by ordinal.
            If dt Is Nothing Then
                Return String.Empty
            End If
            If String.IsNullOrEmpty(DestinationTable) Then
                Return String.Empty
            End If

            Using bulkCopy As New SqlBulkCopy(connection)
                Try
                    bulkCopy.DestinationTableName = DestinationTable
                    bulkCopy.WriteToServer(dt)
                    bulkCopy.Close()
                    Return String.Empty
                Catch ex As Exception
                    Return ex.Message
                End Try
            End Using

        End Function

        ''' <summary>
        ''' For each book listed in AditionalBooksMaster that has rows, this creates a temporary
        ''' table from the book template, inserts the book's deduplicated rows into it, and runs
        ''' SP_BulkInsertToTables to move them into the book. The errors of all books are returned
        ''' together in one string.
        ''' </summary>
        Public Function ImportBooksAdicionales(ByVal _dsAditionals As DataSet, ByVal ConnectionString As String) As String
            Try
                Dim result As String = String.Empty

                If _dsAditionals IsNot Nothing AndAlso _dsAditionals.Tables IsNot Nothing AndAlso _dsAditionals.Tables.Count > 0 AndAlso _dsAditionals.Tables("AditionalBooksMaster") IsNot Nothing Then

                    For Each row As DataRow In _dsAditionals.Tables("AditionalBooksMaster").Rows()
                        ' Books whose table has no rows are skipped.
                        If _dsAditionals.Tables(row("Book").ToString()).Rows?.Count > 0 Then
                            ' Each book has its own connection and its own Try block, so an error
                            ' in one book is recorded and the loop moves on to the next.
                            Dim connection As New SqlConnection(ConnectionString)
                            Try

                                'Validar si existe la tabla Temp, si no existe la creamos
                                connection.Open()

                                ' CreateBookTemp has to run first. It creates the temporary table
                                ' and writes the Fields list that the procedure receives, and the
                                ' DataRow it updates is this same loop row.
                                CreateBookTemp(row("Book").ToString(), row("TableTemp").ToString(), _dsAditionals, connection)


                                Dim resultImportBulkCopy As String = InsertTable(GetDataTempByBookName(row("Book").ToString(), _dsAditionals), row("TableTemp").ToString(), connection)

                                If String.IsNullOrEmpty(resultImportBulkCopy) Then
                                    Dim resultSP As New DataTable
                                    ' The procedure receives the temporary table, the target book,
                                    ' the column list, the key columns and the overwrite flag. A
                                    ' non-empty first cell in its first result row is treated as
                                    ' an error message.
                                    Using command As New SqlCommand("EXEC [dbo].[SP_BulkInsertToTables] @Usuario, @TableTemp, @Book, @Fields, @FieldsKey, @Overwrite", connection)
                                        command.Parameters.AddWithValue("@Usuario", If(EVRERA.GLOBAL.gUsuario.Iniciales, String.Empty))
                                        command.Parameters.AddWithValue("@TableTemp", row("TableTemp").ToString())
                                        command.Parameters.AddWithValue("@Book", row("Book").ToString())
                                        command.Parameters.AddWithValue("@Fields", row("Fields").ToString())
                                        command.Parameters.AddWithValue("@FieldsKey", row("FieldsKey").ToString())
                                        command.Parameters.AddWithValue("@Overwrite", row("Overwrite").ToString())
                                        Using adapter As New SqlDataAdapter(command)
                                            adapter.Fill(resultSP)
                                        End Using
                                    End Using

                                    If resultSP IsNot Nothing AndAlso resultSP.Rows.Count > 0 AndAlso Not IsDBNull(resultSP.Rows(0)(0)) AndAlso Not String.IsNullOrEmpty(resultSP.Rows(0)(0).ToString()) Then
                                        Throw New Exception(resultSP.Rows(0)(0).ToString())
                                    End If
                                Else
                                    Throw New Exception(resultImportBulkCopy)
                                End If
                            Catch ex As Exception
                                ' Messages pile up with a trailing separator; two failing books
                                ' give "msg1|msg2|".
                                result += String.Format("{0}|", ex.Message)
                            Finally
                                connection.Close()
                                connection.Dispose()
                            End Try
                        End If
                    Next

                    ' The additional-books DataSet is disposed once all of its books are handled,
                    ' so it cannot be read after this call.
                    _dsAditionals.Dispose()
                End If

                Return result
            Catch
                ' Any exception outside the per-book block ends the loop and returns an empty
                ' string. One example is a book name in AditionalBooksMaster that has no table in
                ' the DataSet.
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Builds the CREATE TABLE statement for a book's temporary table. Each DataSet column that
        ''' the book template also defines becomes a typed SQL column. The chosen field names are
        ''' then stored in the master row's Fields column for the stored procedure.
        ''' </summary>
        Private Sub CreateBookTemp(ByVal BookName As String, ByVal TableNameTemp As String, ByRef _dsAditionals As DataSet, ByRef connection As SqlConnection)
            Dim listCols As New List(Of String)
            Dim listColsName As New List(Of String)
            Dim _template As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_Template(New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book().GetBook(BookName).TemplateId)

            If _template IsNot Nothing Then
                Dim columns As Data.DataColumnCollection = GetColsTableTempByBookName(BookName, _dsAditionals)
                For Each col As Data.DataColumn In columns
                    If _template.Fields.Contains(col.ColumnName) Then
                        Dim __field As CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields = _template.Fields.GetField(col.ColumnName, "E"c)

                        If __field IsNot Nothing Then
                            listColsName.Add(__field.FieldName)

                            ' A length over 4000 becomes MAX: a TEXTO field of length 5000 gives
                            ' "Name nvarchar(MAX)", and one of length 13 gives "Name
                            ' nvarchar(13)". A type not listed adds no column to the table.
                            Select Case __field.FieldType.ToUpper()
                                Case "CLAVE"
                                    listCols.Add(String.Format("{0} nvarchar({1})", __field.FieldName, If(__field.Length > 4000, "MAX", __field.Length.ToString())))
                                    Exit Select
                                Case "TEXTO"
                                    listCols.Add(String.Format("{0} nvarchar({1})", __field.FieldName, If(__field.Length > 4000, "MAX", __field.Length.ToString())))
                                    Exit Select
                                Case "NUMERO"
                                    listCols.Add(String.Format("{0} float", __field.FieldName))
                                    Exit Select
                                Case "FECHA"
                                    listCols.Add(String.Format("{0} datetime", __field.FieldName))
                                    Exit Select
                                Case "SINO"
                                    listCols.Add(String.Format("{0} bit", __field.FieldName))
                                    Exit Select
                                Case "ARCHIVO"
                                    listCols.Add(String.Format("{0} nvarchar({1})", __field.FieldName, If(__field.Length > 4000, "MAX", __field.Length.ToString())))
                                    Exit Select
                                Case Else
                                    Exit Select
                            End Select
                        End If
                    End If
                Next

                ' Create Table
                SqlHelper.ExecuteNonQuery(String.Format("CREATE TABLE [dbo].[{0}] ({1});", TableNameTemp, String.Join(",", listCols)), connection, Nothing, 0)

                ' Rows.Find needs AditionalBooksMaster to have a primary key on the book name; the
                ' stored list is what the procedure later receives as @Fields.
                _dsAditionals.Tables("AditionalBooksMaster").Rows.Find(BookName).BeginEdit()
                _dsAditionals.Tables("AditionalBooksMaster").Rows.Find(BookName)("Fields") = String.Join(",", listColsName)
                _dsAditionals.Tables("AditionalBooksMaster").Rows.Find(BookName).EndEdit()
            End If
        End Sub

        ''' <summary>
        ''' Chooses the key columns used to deduplicate each known book before insertion, for
        ''' example RFC for clients and suppliers. Any other book yields Nothing, which InsertTable
        ''' treats as nothing to write.
        ''' </summary>
        Private Function GetDataTempByBookName(ByVal BookName As String, ByRef _dsAditionals As DataSet) As DataTable

            Dim result As DataTable
            Dim dt As DataTable = _dsAditionals.Tables(BookName)

            Select Case BookName
                Case "eClient"
                    result = GetReadyData(dt, {"RFC"})
                    Exit Select
                Case "eSupplier"
                    result = GetReadyData(dt, {"RFC"})
                    Exit Select
                Case "eEmployee"
                    result = GetReadyData(dt, {"NumEmpleado"})
                    Exit Select
                Case "eProduct"
                    result = GetReadyData(dt, {"Clave"})
                    Exit Select
                Case "eProductSupplier"
                    result = GetReadyData(dt, {"Clave", "RFCProveedor"})
                    Exit Select
                Case "eProductTrabajador"
                    result = GetReadyData(dt, {"Clave", "CodigoProducto"})
                    Exit Select
                Case Else
                    result = Nothing
            End Select

            Return result
        End Function

        ''' <summary>
        ''' Keeps one row for each distinct key combination. For example, rows with RFC A, B, A
        ''' produce two rows: one for A and one for B. Each key is found again through a Select
        ''' filter with single quotes doubled, so an RFC such as O'X becomes 'O''X'. The result has
        ''' the same columns as dt, and it also replaces the ByRef dt.
        ''' </summary>
        Private Function GetReadyData(ByRef dt As DataTable, colsName As String()) As DataTable
            Dim distinctTable As DataTable = dt.DefaultView.ToTable(True, colsName)

            Dim ResultTable As New DataTable
            For Each colTable As DataColumn In dt.Columns
                ResultTable.Columns.Add(New DataColumn(colTable.ColumnName, colTable.DataType))
            Next

            For Each rowDistinct As DataRow In distinctTable.Rows
                Dim arrWhere As New List(Of String)

                For i As Integer = 0 To colsName.Length - 1
                    arrWhere.Add(String.Format("{0}='{1}'", colsName(i), rowDistinct(i).ToString().Replace("'", "''")))
                Next

                ResultTable.ImportRow(dt.Select(String.Join(" AND ", arrWhere))(0))
            Next

            dt = ResultTable

            Return dt
        End Function

        ''' <summary>
        ''' Returns the column set of the book's table for the six known books and Nothing for any
        ''' other. CreateBookTemp matches these column names against the template fields.
        ''' </summary>
        Private Function GetColsTableTempByBookName(ByVal BookName As String, ByRef _dsAditionals As DataSet) As Data.DataColumnCollection
            Select Case BookName
                Case "eClient"
                    Return _dsAditionals.Tables("eClient").Columns
                Case "eSupplier"
                    Return _dsAditionals.Tables("eSupplier").Columns
                Case "eEmployee"
                    Return _dsAditionals.Tables("eEmployee").Columns
                Case "eProduct"
                    Return _dsAditionals.Tables("eProduct").Columns
                Case "eProductSupplier"
                    Return _dsAditionals.Tables("eProductSupplier").Columns
                Case "eProductTrabajador"
                    Return _dsAditionals.Tables("eProductTrabajador").Columns
                Case Else
                    Return Nothing
            End Select
        End Function

        Private _ActiveResumen As Boolean = False
        ''' <summary>
        ''' Must be set before an import starts, because InitResume checks it only at the start of
        ''' ProcessImportXML.
        ''' </summary>
        Public Property ActiveResume As Boolean
            Get
                Return Me._ActiveResumen
            End Get
            Set(ByVal value As Boolean)
                Me._ActiveResumen = value
            End Set
        End Property

        ''' <summary>
        ''' Passed to the loader as IdSucursal before the batches run.
        ''' </summary>
        Public Property IDSucursal As Integer

        ''' <summary>
        ''' Starts a new summary table for each import while active. When inactive, dtResume keeps
        ''' its previous value, which is Nothing on a new instance.
        ''' </summary>
        Private Sub InitResume()
            If Me._ActiveResumen Then
                dtResume = New DataTable
            End If
        End Sub

        Private _dtResume As DataTable
        Private Property dtResume As DataTable
            Get
                Return Me._dtResume
            End Get
            Set(ByVal value As DataTable)
                Me._dtResume = value
            End Set
        End Property

        ''' <summary>
        ''' Returns Nothing unless ActiveResume was True when an import ran. The table has no
        ''' columns of its own and takes its schema from the first ResumeImport table merged into
        ''' it.
        ''' </summary>
        Public Function GetResumenImport() As DataTable
            Return dtResume
        End Function
    End Class

End Namespace
