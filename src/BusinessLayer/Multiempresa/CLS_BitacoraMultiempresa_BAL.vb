' Registers and maintains the "BitacoraMultiempresa" book. It describes the book and its
' fifteen-field template, saves log entries through a data-layer object, and creates the SQL
' reports and subset that display them. One data-layer instance, made in the constructor, backs
' the connection string, external book name, saving and querying.
' GetOrCreateSubsetGenericBitacoraMultiempresa ties the parts together: it looks up the subset by
' code and, only when the subset is missing and the book is registered, builds it from a header
' report and a detail report, creating or refreshing each on the way. Several methods rethrow
' failures as a plain Exception whose message starts with the method name.
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.Multiempresa
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Multiempresa
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.eFacturacion
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.eFacturacion

Namespace BusinessLayer.Multiempresa
    Public Class CLS_BitacoraMultiempresa_BAL
        ''' <summary>
        ''' Serves as the book's Name and as the key for looking up both its header table name and
        ''' its book id.
        ''' </summary>
        Public Const BookName As String = "BitacoraMultiempresa"
        ''' <summary>
        ''' Passed as the template Version in GetBookStructure.
        ''' </summary>
        Public Const TemplateVersion As String = "1.0.0.2"

        'Datalayers
        Private BitacoraMultiempresaDAL As CLS_BitacoraMultimepresa_DAL
        ' Reportes
        Public Const ReporteBitacora As String = "HistorialImportacionGuardata"
        ''' <summary>
        ''' Both report names are lookup keys for ReportBAL.GetReport, so an existing report with
        ''' the same name is reused and refreshed instead of duplicated.
        ''' </summary>
        Public Const ReporteBitacoraDet As String = "HistorialImportacionGuardataDet"
        ' Book Internes
        Public Const SubSetName As String = "SubSet-BitacoraMultiempresa"

        ''' <summary>
        ''' Save, GetEntityObject, UpdateStatuImport and the two properties all go through this
        ''' instance; GetOrCreateReporteBitacoraDet creates its own.
        ''' </summary>
        Public Sub New()
            BitacoraMultiempresaDAL = New CLS_BitacoraMultimepresa_DAL()
        End Sub

        ''' <summary>
        ''' Nothing is stored in this class; the value is read from and written to the data-layer
        ''' object used by Save, GetEntityObject and UpdateStatuImport.
        ''' </summary>
        Public Property ConnectionString As String
            Get
                Return BitacoraMultiempresaDAL.ConnectionString
            End Get
            Set(value As String)
                BitacoraMultiempresaDAL.ConnectionString = value
            End Set
        End Property

        ''' <summary>
        ''' Same pass-through to the shared data-layer object as ConnectionString.
        ''' </summary>
        Public Property ExternalBookName As String
            Get
                Return BitacoraMultiempresaDAL.ExternalBookName
            End Get
            Set(value As String)
                BitacoraMultiempresaDAL.ExternalBookName = value
            End Set
        End Property

        ''' <summary>
        ''' Builds the structure that registers the book: a book record with Status 0 and a template
        ''' versioned by TemplateVersion whose fields come from GetTemplateFields. The caller's
        ''' assembly name and the text "Book: BitacoraMultiempresa" are passed along with them.
        ''' </summary>
        Public Function GetBookStructure(AssemblyName As String) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
            Dim templateFields As CLS_Template_Field_Collection
            Dim book As CoreFoundation.eBOOK.EntityObjects.CLS_BookInfo
            Dim template As CoreFoundation.eBOOK.BusinessLayer.CLS_Template
            Dim Response As String

            Try
                Response = $"Book: {BookName}"
                book = New CoreFoundation.eBOOK.EntityObjects.CLS_BookInfo With {
                    .Name = BookName,
                    .Description = "Bitacora de Multiempresas Guardata",
                    .Status = 0
                }

                template = New CoreFoundation.eBOOK.BusinessLayer.CLS_Template With {
                    .Version = TemplateVersion,
                    .Description = BookName,
                    .Fields = GetTemplateFields()
                }
                Return New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure(AssemblyName, book, Response, template)
            Catch ex As Exception
                ' Errors are rewrapped with the method name, so a failure while building fields
                ' reads "GetBookStructure: GetTemplateFields: ...".
                Throw New Exception($"GetBookStructure: {ex.Message}")
            End Try
        End Function
        ''' <summary>
        ''' Returns fifteen fields in display order, all in one column at Coord_X 5 and width 112.
        ''' Coord_Y rises mostly in steps of 26 (5, 31, 57, ...) and TabIndex in steps of 4 (0, 4,
        ''' 8, ... 56), giving top-to-bottom placement and tab order.
        ''' </summary>
        Public Shared Function GetTemplateFields() As CLS_Template_Field_Collection
            Dim Fields As New CLS_Template_Field_Collection
            Dim FieldTemporal As New eBook.BusinessLayer.CLS_Template_Fields
            Try

                FieldTemporal = New eBook.BusinessLayer.CLS_Template_Fields
                'Fecha Ejecucion
                FieldTemporal.Description = "Fecha Ejecucion"
                ' SectionType "E" applies to this field and the seven after it; "D" starts at
                ' FechaCreacion.
                FieldTemporal.SectionType = "E"
                FieldTemporal.FieldType = "FECHA"
                FieldTemporal.ActualizaChecka = True
                FieldTemporal.Length = 50
                ' All four date fields in the "E" section are mandatory; RFC and the three count
                ' fields are optional.
                FieldTemporal.isMandatory = True
                FieldTemporal.TabIndex = 0
                FieldTemporal.FieldName = "FechaEjecucion"
                FieldTemporal.Coord_X = 5
                FieldTemporal.Coord_Y = 5
                FieldTemporal.Width = 112
                Fields.Add(FieldTemporal)


                'Fecha Terminacion
                FieldTemporal = New eBook.BusinessLayer.CLS_Template_Fields
                FieldTemporal.Description = "Fecha Terminacion"
                FieldTemporal.SectionType = "E"
                FieldTemporal.FieldType = "FECHA"
                FieldTemporal.ActualizaChecka = True
                FieldTemporal.Length = 50
                FieldTemporal.isMandatory = True
                FieldTemporal.TabIndex = 4
                FieldTemporal.FieldName = "FechaTerminacion"
                FieldTemporal.Coord_X = 5
                FieldTemporal.Coord_Y = 31
                FieldTemporal.Width = 112
                Fields.Add(FieldTemporal)


                'Fecha Inicio
                FieldTemporal = New eBook.BusinessLayer.CLS_Template_Fields
                FieldTemporal.Description = "Fecha Inicio"
                FieldTemporal.SectionType = "E"
                FieldTemporal.FieldType = "FECHA"
                FieldTemporal.ActualizaChecka = True
                FieldTemporal.Length = 50
                FieldTemporal.isMandatory = True
                FieldTemporal.TabIndex = 8
                FieldTemporal.FieldName = "FechaInicio"
                FieldTemporal.Coord_X = 5
                FieldTemporal.Coord_Y = 57
                FieldTemporal.Width = 112
                Fields.Add(FieldTemporal)

                'Fecha Fin
                FieldTemporal = New eBook.BusinessLayer.CLS_Template_Fields
                FieldTemporal.Description = "Fecha Fin"
                FieldTemporal.SectionType = "E"
                FieldTemporal.FieldType = "FECHA"
                FieldTemporal.ActualizaChecka = True
                FieldTemporal.Length = 50
                FieldTemporal.isMandatory = True
                FieldTemporal.TabIndex = 12
                FieldTemporal.FieldName = "FechaFin"
                FieldTemporal.Coord_X = 5
                FieldTemporal.Coord_Y = 83
                FieldTemporal.Width = 112
                Fields.Add(FieldTemporal)

                'cRFC 
                FieldTemporal = New eBook.BusinessLayer.CLS_Template_Fields
                FieldTemporal.Description = "RFC"
                FieldTemporal.SectionType = "E"
                FieldTemporal.FieldType = "TEXTO"
                FieldTemporal.ActualizaChecka = True
                ' Length 15 here, while RFCEmpresa further down allows 13.
                FieldTemporal.Length = 15
                FieldTemporal.isMandatory = False
                FieldTemporal.TabIndex = 16
                FieldTemporal.FieldName = "RFC"
                FieldTemporal.Coord_X = 5
                FieldTemporal.Coord_Y = 109
                FieldTemporal.Width = 112
                Fields.Add(FieldTemporal)


                'Numero de buscados
                FieldTemporal = New eBook.BusinessLayer.CLS_Template_Fields
                FieldTemporal.Description = "NumBuscados"
                FieldTemporal.SectionType = "E"
                ' NumBuscados, NumError and NumImportados are the only NUMERO fields, each with
                ' length 15.
                FieldTemporal.FieldType = "NUMERO"
                FieldTemporal.ActualizaChecka = True
                FieldTemporal.Length = 15
                FieldTemporal.isMandatory = False
                FieldTemporal.TabIndex = 20
                FieldTemporal.FieldName = "NumBuscados"
                FieldTemporal.Coord_X = 5
                FieldTemporal.Coord_Y = 161
                FieldTemporal.Width = 112
                Fields.Add(FieldTemporal)

                'Número de comprobantes con error
                FieldTemporal = New eBook.BusinessLayer.CLS_Template_Fields
                FieldTemporal.Description = "NumError"
                FieldTemporal.SectionType = "E"
                FieldTemporal.FieldType = "NUMERO"
                FieldTemporal.ActualizaChecka = True
                FieldTemporal.Length = 15
                FieldTemporal.isMandatory = False
                FieldTemporal.TabIndex = 24
                FieldTemporal.FieldName = "NumError"
                FieldTemporal.Coord_X = 5
                FieldTemporal.Coord_Y = 187
                FieldTemporal.Width = 112
                Fields.Add(FieldTemporal)

                'Numero de comprobantes importados
                FieldTemporal = New eBook.BusinessLayer.CLS_Template_Fields
                FieldTemporal.Description = "NumImportados"
                FieldTemporal.SectionType = "E"
                FieldTemporal.FieldType = "NUMERO"
                FieldTemporal.ActualizaChecka = True
                FieldTemporal.Length = 15
                FieldTemporal.isMandatory = False
                FieldTemporal.TabIndex = 28
                FieldTemporal.FieldName = "NumImportados"
                FieldTemporal.Coord_X = 5
                FieldTemporal.Coord_Y = 213
                FieldTemporal.Width = 112
                Fields.Add(FieldTemporal)


                FieldTemporal = New eBook.BusinessLayer.CLS_Template_Fields
                FieldTemporal.Description = "Fecha Creación"
                ' In the "D" section, FechaCreacion, RealizadoPor and UUID are optional; Archivo,
                ' RFCEmpresa, Status and Mensaje are mandatory.
                FieldTemporal.SectionType = "D"
                FieldTemporal.FieldType = "FECHA"
                FieldTemporal.ActualizaChecka = True
                FieldTemporal.Length = 50
                FieldTemporal.isMandatory = False
                FieldTemporal.TabIndex = 32
                FieldTemporal.FieldName = "FechaCreacion"
                FieldTemporal.Coord_X = 5
                FieldTemporal.Coord_Y = 239
                FieldTemporal.Width = 112
                Fields.Add(FieldTemporal)


                'RealizadoPor
                FieldTemporal = New eBook.BusinessLayer.CLS_Template_Fields
                FieldTemporal.Description = "RealizadoPor"
                FieldTemporal.SectionType = "D"
                FieldTemporal.FieldType = "TEXTO"
                FieldTemporal.ActualizaChecka = True
                FieldTemporal.Length = 50
                FieldTemporal.isMandatory = False
                FieldTemporal.TabIndex = 36
                FieldTemporal.FieldName = "RealizadoPor"
                FieldTemporal.Coord_X = 5
                FieldTemporal.Coord_Y = 265
                FieldTemporal.Width = 112
                Fields.Add(FieldTemporal)

                'UUID
                FieldTemporal = New eBook.BusinessLayer.CLS_Template_Fields
                FieldTemporal.Description = "UUID"
                FieldTemporal.SectionType = "D"
                FieldTemporal.FieldType = "TEXTO"
                FieldTemporal.ActualizaChecka = True
                FieldTemporal.Length = 50
                FieldTemporal.isMandatory = False
                FieldTemporal.TabIndex = 40
                FieldTemporal.FieldName = "UUID"
                FieldTemporal.Coord_X = 5
                FieldTemporal.Coord_Y = 291
                FieldTemporal.Width = 112
                Fields.Add(FieldTemporal)


                'Archivo a importar
                FieldTemporal = New eBook.BusinessLayer.CLS_Template_Fields
                FieldTemporal.Description = "Archivo"
                FieldTemporal.SectionType = "D"
                FieldTemporal.isMandatory = True
                FieldTemporal.FieldType = "TEXTO"
                FieldTemporal.ActualizaChecka = True
                FieldTemporal.TabIndex = 44
                ' Archivo and Mensaje allow 800 characters, the largest lengths in the template;
                ' most other text fields allow 50.
                FieldTemporal.Length = 800
                FieldTemporal.FieldName = "Archivo"
                FieldTemporal.Coord_X = 5
                FieldTemporal.Coord_Y = 317
                FieldTemporal.Width = 112
                Fields.Add(FieldTemporal)

                'RFC Relacionado
                FieldTemporal = New eBook.BusinessLayer.CLS_Template_Fields
                FieldTemporal.Description = "RFCEmpresa"
                FieldTemporal.SectionType = "D"
                FieldTemporal.isMandatory = True
                FieldTemporal.FieldType = "TEXTO"
                FieldTemporal.ActualizaChecka = True
                FieldTemporal.TabIndex = 48
                FieldTemporal.Length = 13
                FieldTemporal.FieldName = "RFCEmpresa"
                FieldTemporal.Coord_X = 5
                FieldTemporal.Coord_Y = 343
                FieldTemporal.Width = 112
                Fields.Add(FieldTemporal)

                'Estado del import
                FieldTemporal = New eBook.BusinessLayer.CLS_Template_Fields
                FieldTemporal.Description = "Estatus"
                FieldTemporal.SectionType = "D"
                FieldTemporal.isMandatory = True
                FieldTemporal.FieldType = "TEXTO"
                FieldTemporal.ActualizaChecka = True
                FieldTemporal.TabIndex = 52
                FieldTemporal.Length = 50
                FieldTemporal.FieldName = "Status"
                FieldTemporal.Coord_X = 5
                FieldTemporal.Coord_Y = 369
                FieldTemporal.Width = 112
                Fields.Add(FieldTemporal)

                'Mensaje de import
                FieldTemporal = New eBook.BusinessLayer.CLS_Template_Fields
                FieldTemporal.Description = "Mensaje"
                FieldTemporal.SectionType = "D"
                FieldTemporal.isMandatory = True
                FieldTemporal.FieldType = "TEXTO"
                FieldTemporal.ActualizaChecka = True
                FieldTemporal.TabIndex = 56
                FieldTemporal.Length = 800
                FieldTemporal.FieldName = "Mensaje"
                FieldTemporal.Coord_X = 5
                FieldTemporal.Coord_Y = 394
                FieldTemporal.Width = 112
                Fields.Add(FieldTemporal)

                Return Fields
            Catch ex As Exception
                Throw New Exception($"GetTemplateFields: {ex.Message}")
            End Try
        End Function

        ''' <summary>
        ''' Passes the three strings unchanged to the data layer; unlike Save, failures are not
        ''' rewrapped here and keep the data layer's message.
        ''' </summary>
        Public Function UpdateStatuImport(List As String, ColumnKey As String, ValueUpdate As String)
            BitacoraMultiempresaDAL.UpdateStatuImport(List, ColumnKey, ValueUpdate)
        End Function

        ''' <summary>
        ''' An Id above zero is treated as an existing row and updated; zero or negative is
        ''' inserted. For example, Id 15 goes to Update and Id 0 goes to Insert, and the data
        ''' layer's integer is returned either way.
        ''' </summary>
        Public Function Save(BitacoraMultiempresaInfo As CLS_BitacoraMultiempresa_Info) As Integer
            Try
                If BitacoraMultiempresaInfo.Id > 0 Then
                    Return BitacoraMultiempresaDAL.Update(BitacoraMultiempresaInfo)
                Else
                    Return BitacoraMultiempresaDAL.Insert(BitacoraMultiempresaInfo)
                End If
            Catch ex As Exception
                Throw New Exception($"Save: {ex.Message}")
            End Try
        End Function

        ''' <summary>
        ''' Returns the table from the data layer's GetEntityObjectEnc and prefixes any failure with
        ''' the method name.
        ''' </summary>
        Public Function GetEntityObject() As DataTable
            Try
                Return BitacoraMultiempresaDAL.GetEntityObjectEnc()
            Catch ex As Exception
                Throw New Exception($"GetEntityObject: {ex.Message}")
            End Try
        End Function


        ''' <summary>
        ''' Creates or refreshes the SQL report named ReporteBitacora and returns its id. The query
        ''' comes from the data layer with its "&lt;Bitacora&gt;" placeholder replaced by the header
        ''' table name that CLS_MAESTRA gives for BookName, so the report reads the table that backs
        ''' this book.
        ''' </summary>
        Public Function GetOrCreateReporteBitacoraEnc() As Integer
            Dim Query As String
            Dim Report As eBook.EntityObjects.CLS_ReportInfo
            Dim ReportBAL As CLS_ReportBAL
            Dim Id As Integer = 0
            Dim cMaestraBAL As New eBOOK.DataLayer.CLS_MAESTRA
            Dim cTableName As String = cMaestraBAL.GetHeaderTableName(BookName)

            Query = CLS_BitacoraMultimepresa_DAL.GetQueryBitacoraByExecute()
            ' String.Replace substitutes every occurrence of the placeholder, not only the first.
            Query = Query.Replace("<Bitacora>", cTableName)

            ' Creando gBOOK_Report

            ReportBAL = New CLS_ReportBAL()

            Report = ReportBAL.GetReport(ReporteBitacora)

            ' A missing report (Nothing or Id not positive) is replaced by a new empty one.
            ' Otherwise the stored report is kept, and its name, description, type and SQL are
            ' overwritten with the current values.
            If (Report Is Nothing) OrElse (Report.Id <= 0) Then
                Report = New eBook.EntityObjects.CLS_ReportInfo
            End If

            With Report
                .Name = ReporteBitacora
                .Description = "Bitacora de comprobantes importados desde Guardata"
                .ReportType = CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.SQL
                .SQLStatement = Query

                ' Creando gBOOK_ReportQuestion

                Dim ReportQuestionInfoCollection As New List(Of CLS_ReportQuestionInfo)

                ' Two mandatory date prompts are attached, with filter names @FechaInicio and
                ' @FechaFin and the "=" operator.
                Dim gBOOK_ReportQuestionInfoRIF As New CLS_ReportQuestionInfo()

                gBOOK_ReportQuestionInfoRIF.FilterName = "@FechaInicio"
                gBOOK_ReportQuestionInfoRIF.FilterPrompt = "Fecha Inicio"
                gBOOK_ReportQuestionInfoRIF.FieldType = "Fecha"
                gBOOK_ReportQuestionInfoRIF.CompareOperator = "="
                gBOOK_ReportQuestionInfoRIF.Obligatorio = True

                ReportQuestionInfoCollection.Add(gBOOK_ReportQuestionInfoRIF)

                Dim gBOOK_ReportQuestionInfoRazonSocial As New CLS_ReportQuestionInfo()

                gBOOK_ReportQuestionInfoRazonSocial.FilterName = "@FechaFin"
                gBOOK_ReportQuestionInfoRazonSocial.FilterPrompt = "Fecha Fin"
                gBOOK_ReportQuestionInfoRazonSocial.FieldType = "FECHA"
                gBOOK_ReportQuestionInfoRazonSocial.CompareOperator = "="
                gBOOK_ReportQuestionInfoRazonSocial.Obligatorio = True

                ReportQuestionInfoCollection.Add(gBOOK_ReportQuestionInfoRazonSocial)

                ' Guardando

                If .ActualizarPorChk Then
                    ' The report and its questions are persisted only when ActualizarPorChk is
                    ' true; otherwise nothing is written.
                    Id = ReportBAL.Save(Report, ReportQuestionInfoCollection)
                End If

                ' A positive stored Id takes precedence over Save's result. For example, an
                ' existing report with Id 7 returns 7. A new report whose Save returns 12 returns
                ' 12 if its Id stayed 0. A new report with ActualizarPorChk false returns 0.
                If .Id > 0 Then
                    Id = .Id
                Else
                    Id = Id
                End If
            End With

            Return Id

        End Function

        ''' <summary>
        ''' Follows the same create-or-refresh flow as GetOrCreateReporteBitacoraEnc for
        ''' ReporteBitacoraDet. Its SQL comes from a separately created data-layer object and is
        ''' stored as returned, with no table-name substitution.
        ''' </summary>
        Public Function GetOrCreateReporteBitacoraDet() As Integer
            Dim QueryBitacorasDet As String
            Dim ReportInfo As eBook.EntityObjects.CLS_ReportInfo
            Dim ReportBAL As CLS_ReportBAL
            Dim reporteId As Integer = 0
            Dim daoBitacora As LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.Multiempresa.CLS_BitacoraMultimepresa_DAL = New CLS_BitacoraMultimepresa_DAL()
            QueryBitacorasDet = daoBitacora.GetQueryBitacoraByExecuteDet()

            ' Creando gBOOK_Report

            ReportBAL = New CLS_ReportBAL()

            ReportInfo = ReportBAL.GetReport(ReporteBitacoraDet)

            ' Same reuse rule as the header report: only a found report with a positive Id is
            ' kept.
            If (ReportInfo Is Nothing) OrElse (ReportInfo.Id <= 0) Then
                ReportInfo = New eBook.EntityObjects.CLS_ReportInfo
            End If

            With ReportInfo
                .Name = ReporteBitacoraDet
                .Description = "Bitacora de comprobantes importados desde Guardata"
                .ReportType = CoreFoundation.eBook.EntityObjects.CLS_ReportInfo.eReportType.SQL
                .SQLStatement = QueryBitacorasDet

                ' Creando gBOOK_ReportQuestion

                Dim ReportQuestionInfoCollection As New List(Of CLS_ReportQuestionInfo)

                Dim gBOOK_ReportQuestionInfoRIF As New CLS_ReportQuestionInfo()

                gBOOK_ReportQuestionInfoRIF.FilterName = "@FechaInicio"
                gBOOK_ReportQuestionInfoRIF.FilterPrompt = "Fecha Inicio"
                gBOOK_ReportQuestionInfoRIF.FieldType = "Fecha"
                gBOOK_ReportQuestionInfoRIF.CompareOperator = "="
                gBOOK_ReportQuestionInfoRIF.Obligatorio = True

                ReportQuestionInfoCollection.Add(gBOOK_ReportQuestionInfoRIF)

                Dim gBOOK_ReportQuestionInfoRazonSocial As New CLS_ReportQuestionInfo()

                gBOOK_ReportQuestionInfoRazonSocial.FilterName = "@FechaFin"
                gBOOK_ReportQuestionInfoRazonSocial.FilterPrompt = "Fecha Fin"
                gBOOK_ReportQuestionInfoRazonSocial.FieldType = "FECHA"
                gBOOK_ReportQuestionInfoRazonSocial.CompareOperator = "="
                gBOOK_ReportQuestionInfoRazonSocial.Obligatorio = True

                ReportQuestionInfoCollection.Add(gBOOK_ReportQuestionInfoRazonSocial)

                ' Guardando

                If .ActualizarPorChk Then
                    ' As with the header report, saving depends on ActualizarPorChk.
                    reporteId = ReportBAL.Save(ReportInfo, ReportQuestionInfoCollection)
                End If

                ' Same id precedence: a positive stored Id wins; otherwise Save's result or 0 is
                ' returned.
                If .Id > 0 Then
                    reporteId = .Id
                Else
                    reporteId = reporteId
                End If
            End With

            Return reporteId

        End Function

        ''' <summary>
        ''' Returns the subset stored under SubSetName if one exists. Otherwise it creates the
        ''' subset only when the book is registered, and returns Nothing when the book is not.
        ''' </summary>
        Public Function GetOrCreateSubsetGenericBitacoraMultiempresa() As CLS_SubsetInfo
            Dim SubsetInfo As CLS_SubsetInfo = Nothing
            Dim SubsetSearch As CLS_SubsetInfo
            Dim SubsetBAL As New CLS_SubSet
            Dim Book As CLS_Book

            SubsetSearch = SubsetBAL.GetSubSetConfiguration(SubSetName)

            ' An existing subset is returned as found; its reports are neither recreated nor
            ' refreshed.
            If SubsetSearch IsNot Nothing Then

                SubsetInfo = SubsetSearch
            Else

                Book = New CLS_Book()

                Book.GetBook(BookName)

                ' A book id of zero or less means the book is not registered; in that case no
                ' reports are created and Nothing is returned.
                If (Book.GetId(BookName) > 0) Then

                    SubsetInfo = New CLS_SubsetInfo

                    With SubsetInfo
                        .AllowEdit = True
                        .AllowNew = False
                        .[ReadOnly] = True
                        .Code = SubSetName
                        .DisplayEmailButton = False
                        .DisplayExcelButton = True
                        .DisplayPreviewButton = True
                        ' Building the subset may save the header report and then the detail
                        ' report. A 0 returned by either call is stored as its source id.
                        .SourceId = GetOrCreateReporteBitacoraEnc()
                        .SourceType = 3
                        .SourceDetail = True
                        .SourceIdDetail = GetOrCreateReporteBitacoraDet()
                        .SourceTypeDetail = 3
                        ' Header rows and detail rows are related through the NUM_DOC column on
                        ' both sides.
                        .RelationShipFieldEnc = "NUM_DOC"
                        .RelationShipFieldDet = "NUM_DOC"
                        .Title = "Bitacora Multiempresa"

                        ' The id returned by SubsetBAL.Save is written back, so the returned
                        ' object carries its stored id.
                        .Id = SubsetBAL.Save(SubsetInfo)
                    End With

                End If
            End If

            Return SubsetInfo

        End Function

    End Class
End Namespace
