' Imports invoice records read from .txt layout files into the Guardata tables. Import_by_sucursal
' loads the company and general configuration, finds the branch's import folder in the
' aud_sucursales book and passes it to GetDirectoryFiles, which collects every .txt file below
' that folder for ProcessFiles. For each file, ImportDocument parses the records through
' CLS_ImportTxtFileBAL and turns them into rows of a DataTable. ImportComprobante then sends each
' row to one or more databases by swapping the global connection string around calls to Import,
' which creates the master and voucher records unless the UUID is already stored. The fields are
' shared state: Import's RFC check uses the CompanyInfo loaded by Import_by_sucursal, and
' ProcessFiles reuses generalConfigInfo when it is already set. Progress and errors are written
' through SetProgramMessage to a daily log file.
Imports System.IO
Imports Ionic.Zip
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Utilities
Imports System.Data.SqlClient
Imports System.Linq
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports System.Xml

Namespace BusinessLayer
Public Class CLS_ImportLayoutTxt
    ''' <summary>
    ''' Cached general configuration. Import_by_sucursal always reloads it, while ProcessFiles loads
    ''' it only when it is still Nothing, so both paths end up using the same instance of the folder
    ''' settings.
    ''' </summary>
    Private generalConfigBAL As CLS_GeneralConfigBAL
    Private generalConfigInfo As CLS_GeneralConfigInfo
    ''' <summary>
    ''' Company data used by Import to accept only vouchers where the company's RFC is the issuer or
    ''' the receiver. It starts as an empty object and is filled only by Import_by_sucursal.
    ''' </summary>
    Private CompanyBAL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL
    Private CompanyInfo As New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_CompaniaInfo

#Region "Propiedades"

    ''' <summary>
    ''' Base folder for the GuardataTMP log directory. When it is blank, SetProgramMessage falls
    ''' back to the process's current directory.
    ''' </summary>
    Private _ExecutionPath As String
    Public Property ExecutionPath() As String
        Get
            Return _ExecutionPath
        End Get
        Set(ByVal value As String)
            _ExecutionPath = value
        End Set
    End Property
#End Region

#Region "Metodos y funciones"

    ''' <summary>
    ''' Entry point for a single branch. It validates the configuration, resolves the branch's
    ''' ImportFilePath and imports every .txt file under it, with file moving enabled. Any failure
    ''' is logged and rethrown as a new Exception that carries only the message, and the Finally
    ''' block always writes the closing banner.
    ''' </summary>
    Public Sub Import_by_sucursal(SucursalId As Object)
        Try

            SetProgramMessage("===|IMPORTACIÓN POR SUCURSAL INICIADA|===========================================================================================")

            ' SucursalId is typed Object, so this comparison is late-bound. A value that cannot be
            ' converted to a number throws here and takes the Catch path below.
            If SucursalId <= 0 Then
                Throw New Exception("No se recibió el id de la sucursal.")
            End If

            'Se carga la configuracion de compañia, el FEL tendra esta llave
            SetProgramMessage("Cargando datos de la compañia... ")
            ' This must run before any Import call, because Import compares CompanyInfo.Rfc
            ' against each row's issuer and receiver RFCs.
            CompanyInfo = CompanyBAL.GetCompaniaInfo()

            If CompanyInfo Is Nothing Then
                Throw New Exception("No se encontró la configuración de la compañia...")
            End If

            SetProgramMessage("Cargando configuración general...")
            generalConfigBAL = New CLS_GeneralConfigBAL
            generalConfigInfo = generalConfigBAL.GetGeneralConfig()

            If generalConfigInfo Is Nothing Then
                Throw New Exception("No se encontró la configuración general.")
            End If

            ' Both folders are created up front, so the later moves into the monthly subfolders
            ' under them only have to create those subfolders.
            With generalConfigInfo
                If Not Directory.Exists(.ImportErrorPath) Then
                    Directory.CreateDirectory(.ImportErrorPath)
                End If

                If Not Directory.Exists(.ImportProcesedPath) Then
                    Directory.CreateDirectory(.ImportProcesedPath)
                End If
            End With

            SetProgramMessage("Verificando sucursal...")

            Dim chk_book As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.CLS_Book
            If Not chk_book.ChkifBookExists("aud_sucursales") Then
                Throw New Exception("No existe el book de sucursales.")
            End If

            ' Loads the whole aud_sucursales header table, and the branch is then found in memory
            ' with DataTable.Select.
            Dim sucursal_bookds As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_BookDataset("aud_sucursales", String.Empty)
            If sucursal_bookds Is Nothing OrElse sucursal_bookds.HeaderTable.Rows.Count <= 0 Then
                Throw New Exception("No se encontraron sucursales configuradas.")
            End If

            ' Without the ImportFilePath column there is no folder to scan. The method only logs a
            ' notice and returns, without throwing, and the Finally banner is still written.
            If Not sucursal_bookds.HeaderTable.Columns.Contains("ImportFilePath") Then
                SetProgramMessage(String.Format("Esta opción no funcionará correctamente si no crea y configura el campo [ImportFilePath] del book [{0}].", "aud_sucursales"))
                Exit Sub
            End If

            ' Builds a DataTable filter expression on NUM_DOC. For example, an id of 7 gives
            ' "NUM_DOC = 7".
            Dim sq = String.Format("NUM_DOC = {0}", SucursalId)

            Dim sucursal_array() As DataRow = sucursal_bookds.HeaderTable.Select(sq, "", DataViewRowState.CurrentRows)

            If sucursal_array Is Nothing OrElse sucursal_array.Length <= 0 Then
                Throw New Exception(String.Format("No se encontró la sucursal con el Id [{0}]", SucursalId))
            End If

            ' When several rows match, only the first one's path is used. A blank path is rejected
            ' later by GetDirectoryFiles.
            Dim import_filepath = sucursal_array(0).Item("ImportFilePath").ToString

            GetDirectoryFiles(import_filepath, True)

        Catch ex As Exception
            SetProgramMessage(ex.Message)
            ' Wrapping the error in a new Exception keeps the message for callers but drops the
            ' original exception type and stack trace.
            Throw New Exception(ex.Message)
        Finally
            SetProgramMessage("===|IMPORTACIÓN POR SUCURSAL FINALIZADA|=========================================================================================" & Environment.NewLine)
        End Try
    End Sub

    ''' <summary>
    ''' Every column is created from its name alone, so each one gets the default String data type.
    ''' Dates, amounts and flags therefore travel as text until CreategMaestraObject and Import
    ''' assign them back to typed properties through implicit conversion.
    ''' </summary>
    Private Function CreateSourceTable() As DataTable

        Dim dt As New DataTable
        Dim columns() As String = {
            "FechaFacturacion", "FechaTimbrado", "IsValid", "Origen", "uuid", "Serie", "RFCEmisor", "RFCReceptor", "RazonSocialEmisor", "RazonSocialReceptor", "Subtotal", "FullFileName",
            "Iva", "Total", "XML", "Folio", "TipoComprobante", "ResultMessage", "FileName", "IdBitacora", "Anio", "Mes", "Moneda", "TipoCambio", "Sucursal", "Version",
            "FormaDePago", "MetodoDePago", "TipoNomina", "ClaveNomina", "PeriocidadPago", "Cancelado"
        }

        ' The column names must match the names read by cargaSourceTable, CreategMaestraObject and
        ' Import. Renaming one here throws an ArgumentException when one of those methods accesses
        ' the column.
        For Each col In columns
            Dim tmp_col As New DataColumn(col)
            dt.Columns.Add(tmp_col)
        Next

        Return dt
    End Function

    ''' <summary>
    ''' Parses one file and returns one row per record found. BitacoraInfo is passed through but is
    ''' not touched here.
    ''' </summary>
    Private Function ImportDocument(ByVal GeneralConfigInfo As CLS_GeneralConfigInfo, ByVal FilePath As String, ByVal ProcessedPath As String, ByVal ErrorPath As String, ByRef BitacoraInfo As CLS_BitacoraInfo) As DataTable

        Dim ImportTxtFileBAL As New CLS_ImportTxtFileBAL
        Dim gMaestra As New List(Of CLS_gMaestraInfo)

        ' ProcessedPath and ErrorPath arrive as empty strings when ProcessFiles runs with
        ' MoveFiles off.
        gMaestra = ImportTxtFileBAL.ImportTxtFile(FilePath, ProcessedPath, ErrorPath)

        Dim DT As DataTable = CreateSourceTable()
        Dim DR As DataRow

        ' Each parsed record becomes exactly one row. An empty result gives an empty table, so the
        ' caller simply reports zero vouchers.
        For Each cfdi In gMaestra
            DR = cargaSourceTable(cfdi, DT, FilePath)
            DT.Rows.Add(DR)
        Next

        Return DT
    End Function
    ''' <summary>
    ''' Passing Nothing for the Date parameters gives the default Date value. ProcessFiles treats
    ''' that value as "no limit", so this overload applies no date filtering.
    ''' </summary>
    Private Sub GetDirectoryFiles(ByVal Directory As String, ByVal MoveFiles As Boolean)
        GetDirectoryFiles(Directory, MoveFiles, Nothing, Nothing)
    End Sub
    ''' <summary>
    ''' Validates the folder and hands every .txt file found under it, including subfolders, to
    ''' ProcessFiles.
    ''' </summary>
    Private Sub GetDirectoryFiles(ByVal Directory As String, ByVal MoveFiles As Boolean, ByVal FechaInicial As Date, ByVal FechaFinal As Date)
        If String.IsNullOrWhiteSpace(Directory) Then
            Throw New Exception("No se recibió el directorio de entrada.")
        End If

        If Not System.IO.Directory.Exists(Directory) Then
            Throw New Exception(String.Format("No se encontró el directorio de entrada: {0}", Directory))
        End If

        SetProgramMessage(String.Format("Obteniendo información del directorio: {0}", Directory.Trim))

        Dim DI As New IO.DirectoryInfo(Directory)
        ' AllDirectories makes the search recursive, so layout files in nested subfolders are
        ' processed too.
        Dim xmlFiles() As System.IO.FileInfo = DI.GetFiles("*.txt", System.IO.SearchOption.AllDirectories)

        ProcessFiles(xmlFiles, MoveFiles, FechaInicial, FechaFinal)

    End Sub
    ''' <summary>
    ''' Imports each file in turn. A failure on one voucher is logged and the loop continues. A
    ''' failure on a whole file is logged and, when MoveFiles is set, moves that file to the monthly
    ''' error folder. Neither kind of failure stops the remaining files.
    ''' </summary>
    Private Sub ProcessFiles(ByVal Files() As System.IO.FileInfo, ByVal MoveFiles As Boolean, ByVal FechaInicial As Date, ByVal FechaFinal As Date)

        SetProgramMessage(String.Format("Archivos encontrados: {0}", If(Files Is Nothing, 0, Files.Length)))

        If Files Is Nothing OrElse Files.Length <= 0 Then
            Exit Sub
        End If

        ' Reached without Import_by_sucursal when other callers use this path, so the
        ' configuration objects are created lazily here.
        If generalConfigBAL Is Nothing Then
            generalConfigBAL = New CLS_GeneralConfigBAL
        End If
        Dim ErrorPath As String

        ' The folders are only created when the configuration is loaded here. When it was loaded
        ' by Import_by_sucursal, that method has already created them.
        If generalConfigInfo Is Nothing Then
            SetProgramMessage("Obteniendo información de la configuración general...")

            generalConfigInfo = generalConfigBAL.GetGeneralConfig()
            If generalConfigInfo Is Nothing Then
                Throw New Exception("No se encontró la configuración general")
            End If

            With generalConfigInfo
                If Not Directory.Exists(.ImportErrorPath) Then
                    Directory.CreateDirectory(.ImportErrorPath)
                End If

                If Not Directory.Exists(.ImportProcesedPath) Then
                    Directory.CreateDirectory(.ImportProcesedPath)
                End If
            End With
        End If

        If generalConfigInfo Is Nothing Then
            Throw New Exception("No se encontró la configuración general.")
        End If

        ' With MoveFiles off, both paths are empty. That makes MoverArchivoExcepcion return early,
        ' and the parser receives no target folders.
        ErrorPath = If(MoveFiles, generalConfigInfo.ImportErrorPath, String.Empty)
        Dim ProcessedPath As String = If(MoveFiles, generalConfigInfo.ImportProcesedPath, String.Empty)

        SetProgramMessage("Inicia el ciclo entre los documentos..." & Environment.NewLine)

        ' The 1-based position of the file. It is used in the progress message and passed to
        ' ImportComprobante, and it advances even for files skipped by the date filter.
        Dim Counter As Int32 = 1

        For Each File As System.IO.FileInfo In Files
            Try
                ' A Date compared with Nothing tests against the default Date value, so a limit is
                ' active only when a real date was given. The two single-sided checks that follow
                ' also cover the case where only one limit is set.
                If FechaInicial <> Nothing AndAlso FechaFinal <> Nothing Then
                    If File.CreationTime < FechaInicial OrElse File.CreationTime > FechaFinal Then
                        Continue For
                    End If
                End If

                If FechaInicial <> Nothing AndAlso File.CreationTime < FechaInicial Then
                    Continue For
                End If

                If FechaFinal <> Nothing AndAlso File.CreationTime > FechaFinal Then
                    Continue For
                End If

                SetProgramMessage(String.Format("Procesando archivo {0} de {1}: {2}", Counter, Files.Count, File.FullName))

                ' Starts as Nothing. ImportComprobante creates its own log object for each row, so
                ' this variable itself stays Nothing.
                Dim BitacoraIdent = DirectCast(Nothing, CLS_BitacoraInfo)
                Dim DT As DataTable = ImportDocument(generalConfigInfo, File.FullName, ProcessedPath, ErrorPath, BitacoraIdent)

                SetProgramMessage(String.Format("Comprobantes encontrados: {0}", DT.Rows.Count))

                Dim Contador As Int32 = 1
                ' Each row has its own Try, so a failing voucher is reported with its UUID and
                ' exception message, and the remaining rows in the file are still imported.
                For Each DR As DataRow In DT.Rows
                    Try
                        ' The row's ResultMessage is filled in by Import, which is why it is read
                        ' only after this call returns.
                        ImportComprobante(DR, Counter, BitacoraIdent, ProcessedPath, ErrorPath)
                        SetProgramMessage(String.Format("Importado ({0})({1})... {2}", Contador, DR("uuid").ToString(), DR("ResultMessage").ToString()))
                    Catch ex As Exception
                        SetProgramMessage(String.Format("Importado ({0})({1})... {2}", Contador, DR("uuid").ToString(), ex.Message))
                    End Try
                    Contador += 1
                Next

            Catch ex As Exception
                SetProgramMessage(String.Format("Error al procesar archivo: {0}", ex.Message))
                ' Only failures at file level, such as a parse error or a missing column, reach
                ' this point. Failures of individual vouchers were already caught inside the inner
                ' loop.
                If MoveFiles Then
                    MoverToErrorPath(File.DirectoryName, ErrorPath, File.Name)
                End If
            Finally
                SetProgramMessage(Environment.NewLine)
            End Try

            Counter += 1
        Next
    End Sub

    ''' <summary>
    ''' Decides which database or databases receive the row. The global SystemConnectionString is
    ''' pointed at the issuer's company database, then at the receiver's, running Import once for
    ''' each match. When both RFCs match, the voucher is imported twice, once in each database.
    ''' </summary>
    Private Sub ImportComprobante(ByVal Row As DataRow, ByVal Counter As Int32,
                                  ByVal BitacoraInfo As CLS_BitacoraInfo,
                                  ByVal ProcessedPath As String, ByVal ErrorPath As String)
        ' Holds the connection string in effect on entry, so the Finally block can put it back
        ' after any swaps.
        Dim PrimaryConnectionString As String = Nothing
        Try
            'Toda la rutina de importación debe usar esta cadena de conexión.
            PrimaryConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString
            ' One log record is shared by every Import call for this row. A second call therefore
            ' overwrites the IdgMaestra and Message written by the first before saving again.
            BitacoraInfo = New CLS_BitacoraInfo

            Dim ComConBAL As New LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer.CLS_ComConBAL
            Dim lista As New List(Of LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.CLS_CompConInfo)
            Dim ConnStringEmisor As String = ""
            Dim ConnStringReceptor As String = ""

            ' When an RFC appears in several entries of the list, the last matching entry's
            ' connection string is the one used.
            Try
                lista = ComConBAL.GetEntityObjects()
                For Each item In lista
                    If item.RFC = Row("RFCEmisor") Then
                        ConnStringEmisor = item.Conn
                    End If
                    If item.RFC = Row("RFCReceptor") Then
                        ConnStringReceptor = item.Conn
                    End If
                Next
            Catch ex As Exception
                Throw
            End Try

            ' If neither RFC maps to a company connection, the row is imported into the primary
            ' database.
            If ConnStringEmisor = "" AndAlso ConnStringReceptor = "" Then
                Call Import(Row, Counter, BitacoraInfo, ProcessedPath, ErrorPath)
            End If

            ' The connection string is changed before Import runs because Import and the BAL
            ' classes it creates read the global configuration, not a parameter.
            If ConnStringEmisor <> "" Then
                LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString = ConnStringEmisor
                Call Import(Row, Counter, BitacoraInfo, ProcessedPath, ErrorPath)
            End If

            If ConnStringReceptor <> "" Then
                LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString = ConnStringReceptor
                Call Import(Row, Counter, BitacoraInfo, ProcessedPath, ErrorPath)
            End If

        Finally
            ' Always restores the entry connection string, even when Import or the lookup throws,
            ' so later rows and files start from the primary database.
            LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString = PrimaryConnectionString
        End Try
    End Sub

    ''' <summary>
    ''' Imports one row into the database selected by the current global connection string. A new
    ''' voucher is saved only when its UUID has no voucher yet and the company is a party to it.
    ''' Otherwise the row is marked IsValid 2 with a reason. In every case, the log record is saved
    ''' in the Finally block.
    ''' </summary>
    Private Sub Import(ByVal Row As DataRow, ByVal Counter As Int32,
                        ByVal BitacoraInfo As CLS_BitacoraInfo,
                        ByVal ProcessedPath As String, ByVal ErrorPath As String)

        Dim gMaestraBAL As New CLS_gMaestraBAL
        Dim gComprobanteInfo As CLS_gComprobanteInfo = Nothing
        Dim gComprobanteBAL As New CLS_gComprobanteBAL
        Dim BitacoraBAL As New CLS_BitacoraBAL
        Dim gTrasladosBAL As New CLS_gTrasladosBAL
        Dim gRetencionesBAL As New CLS_gRetencionesBAL
        Dim IoXMLBAL As New LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer.CLS_IoXMLBAL
        Dim IdgMaestra As Int32 = 0

        Try

            ' The UUID is the duplicate key. A master record found here makes IdgMaestra non-zero,
            ' and the voucher lookup that follows decides whether the row counts as already
            ' imported.
            Dim gMaestra As CLS_gMaestraInfo = gMaestraBAL.GetEntityObjectsByUUID(Row("UUID"))

            ' A new master object is only built in memory here. It is saved further down, and only
            ' when the voucher is actually created.
            If gMaestra Is Nothing Then
                gMaestra = CreategMaestraObject(Row)
            Else
                IdgMaestra = gMaestra.ID
                gComprobanteInfo = gComprobanteBAL.GetEntityObject(IdgMaestra)
            End If

            ' A master record with no voucher is completed rather than rejected, because the
            ' voucher is created against the existing IdgMaestra.
            If gComprobanteInfo Is Nothing Then

                ' The RFC test runs against the company loaded by Import_by_sucursal. If that
                ' method never ran, CompanyInfo holds an empty object and the test fails unless a
                ' row's RFC equals that empty value.
                If CompanyInfo.Rfc = Row("RFCEmisor") OrElse CompanyInfo.Rfc = Row("RFCReceptor") Then

                    gComprobanteInfo = New CLS_gComprobanteInfo
                    gComprobanteInfo.CondicionesDePago = ""
                    gComprobanteInfo.Descuento = 0
                    gComprobanteInfo.EmisorCalle = ""
                    gComprobanteInfo.EmisorCodigoPostal = ""
                    gComprobanteInfo.EmisorColonia = ""
                    gComprobanteInfo.EmisorEstado = ""
                    gComprobanteInfo.EmisorMunicipio = ""
                    gComprobanteInfo.EmisorNoExterior = ""
                    gComprobanteInfo.EmisorPais = ""
                    gComprobanteInfo.EmisorRazonSocial = Row("RazonSocialEmisor")
                    gComprobanteInfo.EmisorRFC = Row("RFCEmisor")
                    gComprobanteInfo.InvoiceDate = Row("FechaFacturacion")
                    gComprobanteInfo.FechaTimbrado = Row("FechaTimbrado")
                    gComprobanteInfo.Folio = Row("Folio")
                    gComprobanteInfo.FormaDePago = Row("FormaDePago")
                    ' The master record is saved only when none existed, and the id it returns
                    ' links the new voucher. An existing master is reused through its id.
                    gComprobanteInfo.IdgMaestra = If(IdgMaestra > 0, IdgMaestra, gMaestraBAL.Save(gMaestra, Row("FullFileName"), Nothing))
                    gComprobanteInfo.NoCertificadoSAT = ""
                    gComprobanteInfo.ReceptorCalle = ""
                    gComprobanteInfo.ReceptorCodigoPostal = ""
                    gComprobanteInfo.ReceptorColonia = ""
                    gComprobanteInfo.ReceptorEstado = ""
                    gComprobanteInfo.ReceptorMunicipio = ""
                    gComprobanteInfo.ReceptorNoExterior = ""
                    gComprobanteInfo.ReceptorPais = ""
                    gComprobanteInfo.ReceptorRazonSocial = Row("RazonSocialReceptor")
                    gComprobanteInfo.ReceptorRFC = Row("RFCReceptor")
                    gComprobanteInfo.SelloCFD = ""
                    gComprobanteInfo.SelloSAT = ""
                    gComprobanteInfo.Serie = Row("Serie")
                    gComprobanteInfo.Subtotal = Row("Subtotal")
                    gComprobanteInfo.Total = Row("Total")
                    ' The UUID is stored in upper case, matching the normalisation in
                    ' cargaSourceTable and CreategMaestraObject.
                    gComprobanteInfo.UUID = Row("UUID").ToString.ToUpper

                    gComprobanteBAL.SaveLayout(gComprobanteInfo)

                    Row("ResultMessage") = "Importado ok"

                    BitacoraInfo.IdgMaestra = gComprobanteInfo.IdgMaestra
                    BitacoraInfo.Message = Row("ResultMessage")
                Else
                    Row("ResultMessage") = "El comprobante no fue emitido por ni para esta empresa"
                    Row("IsValid") = 2
                    BitacoraInfo.IdgMaestra = IdgMaestra
                    BitacoraInfo.Message = Row("ResultMessage")
                    ' IsValid 2 marks a rejected row. The file is moved from the monthly processed
                    ' folder to the monthly error folder only when both paths are set.
                    MoverArchivoExcepcion(ProcessedPath, ErrorPath, Row("FileName"))
                End If
            Else
                ' Duplicate vouchers are reported by series and folio. For example, series A and
                ' folio 15 give "Ya existe el comprobante A-15".
                Row("ResultMessage") = String.Format("Ya existe el comprobante {0}-{1}", Row("Serie"), Row("Folio"))
                Row("IsValid") = 2
                BitacoraInfo.IdgMaestra = IdgMaestra
                BitacoraInfo.Message = Row("ResultMessage")
                MoverArchivoExcepcion(ProcessedPath, ErrorPath, Row("FileName"))
            End If

        Catch ex As Exception
            Row("ResultMessage") = ex.Message
            Row("IsValid") = 2
            BitacoraInfo.Message = Row("ResultMessage")
        Finally
            ' Runs on success, rejection and error alike, so every Import call leaves one saved
            ' log entry carrying the last message set above.
            BitacoraBAL.Save(BitacoraInfo)
        End Try
    End Sub

    ''' <summary>
    ''' Copies one parsed record into a new, unattached row of DT. The caller adds the row to the
    ''' table.
    ''' </summary>
    Private Function cargaSourceTable(ByVal gMaestra As CLS_gMaestraInfo, ByVal DT As DataTable, ByVal FilePath As String) As DataRow

        Dim DR As DataRow = DT.NewRow
        Dim FI As New System.IO.FileInfo(FilePath)
        Dim FileName As String = FI.Name
        Dim y As Integer
        Dim m As String = ""

        Dim GCBAL As New LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.CLS_GeneralConfigDAL
        Dim GCI As LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.CLS_GeneralConfigInfo
        ' The general configuration is read once for every record, and its TipoFecha setting picks
        ' which date supplies the year and month.
        GCI = GCBAL.GetEntityObjects()
        If GCI IsNot Nothing Then
            ' For example, a stamp date in month 7 with this setting gives Mes "Julio" and Anio
            ' equal to that date's year. If no configuration is found, Anio stays 0 and Mes stays
            ' empty.
            If GCI.TipoFecha = "Fecha de Timbrado" Then
                y = Year(gMaestra.FechaTimbrado)
                m = MesEsp(Month(gMaestra.FechaTimbrado))
            Else
                y = Year(gMaestra.FechaFacturacion)
                m = MesEsp(Month(gMaestra.FechaFacturacion))
            End If
        End If

        With gMaestra
            DR("FechaFacturacion") = .FechaFacturacion
            DR("FechaTimbrado") = .FechaTimbrado
            ' The flag is stored as the text "1" or "0" because every column in the table is a
            ' string.
            DR("IsValid") = If(.IsValid, "1", "0")
            DR("Origen") = .Origen
            ' Upper-casing here keeps the UUID in the same form that Import later looks up and
            ' stores.
            DR("uuid") = .uuid.ToUpper
            DR("Serie") = .Serie
            DR("RFCEmisor") = .RFCEmisor
            DR("RFCReceptor") = .RFCReceptor
            DR("RazonSocialEmisor") = .RazonSocialEmisor
            DR("RazonSocialReceptor") = .RazonSocialReceptor
            DR("Subtotal") = .Subtotal
            DR("FullFileName") = FilePath
            DR("Iva") = .Iva
            DR("Total") = .Total
            DR("XML") = ""
            DR("Folio") = .Folio
            DR("TipoComprobante") = .TipoComprobante
            DR("ResultMessage") = ""
            DR("FileName") = FileName
            DR("IdBitacora") = ""
            DR("Anio") = y
            DR("Mes") = m
            DR("Moneda") = .Moneda
            DR("TipoCambio") = .TipoDeCambio
            DR("Sucursal") = ""
            DR("Version") = .Version
            DR("FormaDePago") = .FormaDePago
            DR("MetodoDePago") = .MetodoDePago
            DR("TipoNomina") = .TipoNomina
            DR("ClaveNomina") = .ClaveNomina
            DR("PeriocidadPago") = .PeriodicidadPago
            DR("Cancelado") = .Cancelado
        End With

        Return DR
    End Function

    ''' <summary>
    ''' Builds the in-memory master record from a table row, normalising its text fields and
    ''' resolving an unclassified grouping. It returns Nothing when Row is Nothing, and any
    ''' exception is rethrown to Import.
    ''' </summary>
    Private Shared Function CreategMaestraObject(ByVal Row As DataRow) As LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.CLS_gMaestraInfo
        Try
            If Row IsNot Nothing Then
                Dim gMaestra As New CLS_gMaestraInfo
                Dim AgrupacionesBAL As New CLS_AgrupacionesBAL

                With gMaestra
                    .FechaTimbrado = Row("FechaTimbrado")
                    .Folio = If(Row("Folio") IsNot DBNull.Value, Row("Folio").ToString.Trim, "")
                    .FechaFacturacion = Row("FechaFacturacion")
                    .Iva = Row("Iva")

                    ' The match ignores case. For example, "PROVEEDOR" becomes "Proveedores". A
                    ' value outside these cases leaves Origen unset, and that unset value is then
                    ' used in the grouping lookup.
                    Select Case Row("Origen").ToString.ToLower
                        Case "cliente", "clientes"
                            .Origen = "Clientes"
                        Case "proveedor", "proveedores"
                            .Origen = "Proveedores"
                        Case "pagos"
                            .Origen = "Pagos"
                        Case "recibonomina"
                            .Origen = "Recibos de Nómina"
                    End Select

                    .RazonSocialEmisor = Row("RazonSocialEmisor").ToString.Trim
                    .RazonSocialReceptor = Row("RazonSocialReceptor").ToString.Trim
                    .RFCEmisor = Row("RFCEmisor").ToString.Trim
                    .RFCReceptor = Row("RFCReceptor").ToString.Trim
                    .Serie = If(Row("Serie") IsNot DBNull.Value, Row("Serie").ToString, "")
                    .Subtotal = Row("Subtotal")
                    .Total = Row("Total")
                    .uuid = Row("uuid").ToString.ToUpper
                    .XML = Row("XML").ToString
                    .VersionCFDI = Row("Version").ToString
                    .ClaveNomina = Row("ClaveNomina")
                    .TipoNomina = Row("TipoNomina")
                    .Cancelado = Row("Cancelado")

                    ' Single-letter codes are expanded after trimming and upper-casing. For
                    ' example, " n " becomes "nomina". Any other value is kept, lowercased, such
                    ' as "Ingreso" becoming "ingreso".
                    If UCase(Trim(Row("TipoComprobante"))) = "I" Then
                        .TipoComprobante = "ingreso"
                    ElseIf UCase(Trim(Row("TipoComprobante"))) = "E" Then
                        .TipoComprobante = "egreso"
                    ElseIf UCase(Trim(Row("TipoComprobante"))) = "T" Then
                        .TipoComprobante = "traslado"
                    ElseIf UCase(Trim(Row("TipoComprobante"))) = "N" Then
                        .TipoComprobante = "nomina"
                    ElseIf UCase(Trim(Row("TipoComprobante"))) = "P" Then
                        .TipoComprobante = "pago"
                    Else
                        .TipoComprobante = Row("TipoComprobante").ToString.ToLower
                    End If

                    .Año = Row("Anio")
                    .Mes = Row("Mes")
                    .Moneda = Row("Moneda").ToString.Trim
                    ' A non-numeric or empty exchange rate leaves TipoDeCambio at whatever value
                    ' the new object started with.
                    If IsNumeric(Row("TipoCambio")) Then
                        .TipoDeCambio = If(IsDBNull(Row("TipoCambio")), 0, Row("TipoCambio"))
                    End If
                    .Informacion = "No se ha validado este documento."

                    ' Grouping fallback order: the voucher's own type first, then "egreso" only
                    ' for payroll vouchers ("N"), then "ingreso" for any type. AgrupacionId stays
                    ' unset if all of these lookups come back empty.
                    Dim AgrupacionInfo = AgrupacionesBAL.GetAgrupacionSinClasificar(.Origen, .TipoComprobante)
                    If UCase(Trim(Row("TipoComprobante"))) = "N" AndAlso AgrupacionInfo Is Nothing Then
                        AgrupacionInfo = AgrupacionesBAL.GetAgrupacionSinClasificar(.Origen, "egreso")
                    End If
                    If AgrupacionInfo Is Nothing Then AgrupacionInfo = AgrupacionesBAL.GetAgrupacionSinClasificar(.Origen, "ingreso")
                    If AgrupacionInfo IsNot Nothing Then
                        .AgrupacionId = AgrupacionInfo.Id
                    End If

                    .FormaDePago = Row("FormaDePago")
                    .MetodoDePago = Row("MetodoDePago")
                End With
                Return gMaestra
            End If
        Catch ex As Exception
            Throw ex
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Maps month numbers 1 to 12 to Spanish month names. Any other number returns an empty string.
    ''' </summary>
    Private Function MesEsp(ByVal Op As Integer) As String

        MesEsp = ""
        Select Case Op
            Case 1
                MesEsp = "Enero"
            Case 2
                MesEsp = "Febrero"
            Case 3
                MesEsp = "Marzo"
            Case 4
                MesEsp = "Abril"
            Case 5
                MesEsp = "Mayo"
            Case 6
                MesEsp = "Junio"
            Case 7
                MesEsp = "Julio"
            Case 8
                MesEsp = "Agosto"
            Case 9
                MesEsp = "Septiembre"
            Case 10
                MesEsp = "Octubre"
            Case 11
                MesEsp = "Noviembre"
            Case 12
                MesEsp = "Diciembre"
        End Select
    End Function

    ''' <summary>
    ''' Moves a rejected voucher's file from the current month's subfolder of the processed path to
    ''' the same subfolder of the error path. It does nothing when any argument is blank or when the
    ''' file is not in that processed subfolder.
    ''' </summary>
    Private Sub MoverArchivoExcepcion(ByVal ProcessedPath As String, ByVal ErrorPath As String, ByVal FileName As String)
        Try

            If String.IsNullOrWhiteSpace(ProcessedPath) OrElse String.IsNullOrWhiteSpace(ErrorPath) OrElse String.IsNullOrWhiteSpace(FileName) Then
                Exit Sub
            End If

            ' Format with "_yyyyMM" gives an underscore followed by the four-digit year and the
            ' two-digit month, so files are grouped by the month in which the move happens.
            Dim ArchivoOriginal As String = Path.Combine(ProcessedPath, Format(Now, "_yyyyMM"))
            Dim ArchivoDestino As String = Path.Combine(ErrorPath, Format(Now, "_yyyyMM"))

            If Not System.IO.Directory.Exists(ArchivoDestino) Then
                System.IO.Directory.CreateDirectory(ArchivoDestino)
            End If

            Dim FileOriginalToMove As String = Path.Combine(ArchivoOriginal, FileName)
            Dim FileDestinoToMove As String = Path.Combine(ArchivoDestino, FileName)

            ' An existing file with the same name at the destination is deleted first, because
            ' File.Move throws when the destination file already exists.
            If System.IO.File.Exists(FileOriginalToMove) Then
                If System.IO.File.Exists(FileDestinoToMove) Then
                    System.IO.File.Delete(FileDestinoToMove)
                End If
                System.IO.File.Move(FileOriginalToMove, FileDestinoToMove)
            End If

        Catch ex As Exception
            SetProgramMessage(String.Format("Error al tratar de mover archivo: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Moves a file that failed as a whole from its own folder into the current month's subfolder
    ''' of the error path. Errors are logged rather than thrown, so they never interrupt the file
    ''' loop.
    ''' </summary>
    Private Sub MoverToErrorPath(ByVal FilePath As String, ByVal ErrorPath As String, ByVal FileName As String)
        Try

            If (String.IsNullOrWhiteSpace(FilePath) _
                OrElse String.IsNullOrWhiteSpace(ErrorPath) _
                OrElse String.IsNullOrWhiteSpace(FileName)) Then

                Exit Sub
            End If

            Dim ArchivoDestino As String = Path.Combine(ErrorPath, Format(Now, "_yyyyMM"))

            If Not System.IO.Directory.Exists(ArchivoDestino) Then
                System.IO.Directory.CreateDirectory(ArchivoDestino)
            End If

            ' FilePath is the file's directory and FileName is its bare name, so they are combined
            ' here to rebuild the source path.
            Dim FileOriginalToMove As String = Path.Combine(FilePath, FileName)
            Dim FileDestinoToMove As String = Path.Combine(ArchivoDestino, FileName)

            If System.IO.File.Exists(FileOriginalToMove) Then
                If System.IO.File.Exists(FileDestinoToMove) Then
                    System.IO.File.Delete(FileDestinoToMove)
                End If
                System.IO.File.Move(FileOriginalToMove, FileDestinoToMove)
            End If

        Catch ex As Exception
            SetProgramMessage(String.Format("Error al tratar de mover archivo: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Appends a timestamped line to a daily log file under GuardataTMP. Its own errors are caught
    ''' and written to the console, so logging never throws to callers.
    ''' </summary>
    Private Sub SetProgramMessage(ByVal msg As String)
        Try
            Dim logDirectory As String = Path.Combine(Environment.CurrentDirectory, "GuardataTMP")

            ' A non-blank ExecutionPath replaces the current directory as the log's base folder.
            If Not String.IsNullOrWhiteSpace(ExecutionPath) Then
                logDirectory = Path.Combine(ExecutionPath, "GuardataTMP")
            End If

            ' The file name changes with the day. For example, "LOG_GAV_" is followed by the
            ' eight-digit date, giving one file per day.
            Dim LogFileName As String = String.Format("LOG_GAV_{0}.txt", Now.ToString("yyyyMMdd"))

            If Not Directory.Exists(logDirectory) Then
                Directory.CreateDirectory(logDirectory)
            End If

            Dim LogContent As String = String.Format("{0} - {1}{2}", Now.ToString("HH:mm:ss fff"), msg, Environment.NewLine, String.Empty)

            ' A bare newline is written without a timestamp, so the separators between files
            ' appear in the log as blank lines.
            If msg = Environment.NewLine Then
                LogContent = msg
            End If

            File.AppendAllText(Path.Combine(logDirectory, LogFileName), LogContent)

        Catch ex As Exception
            ' Reached when the folder cannot be created or the file cannot be written. The message
            ' goes to the console only.
            Console.WriteLine(String.Format("Log: {0}", ex.Message))
        End Try
    End Sub


#End Region

End Class
End Namespace
