' Imports CFDI invoice and payroll XML files (the Mexican electronic invoice format) into the
' eClient, eSupplier, eEmployee/eTrabajador, eProduct, eProductSupplier and eProductTrabajador
' books, adding only records the database does not already hold. FillMissingInformation downloads
' each stored XML to a temporary path, passes that path and the record's origin label to
' FillAdditionalBooks, and then deletes the file. FillAdditionalBooks chooses two nested helper
' classes by origin and calls their Save methods. Each helper reads the file as text to detect
' CFDI version 3.2 or 3.3, loads the typed Comprobante, queries existing records and fills a
' CLS_BookDataset with the new rows. The Save overloads either persist that dataset, persist it
' inside a caller's transaction, or merge its rows into a batch dataset the caller holds, which
' drops duplicates by key before anything is written.
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.DefaultBooks
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.Funciones
Imports LORVAVEX.PROCNASA.GLOBAL

Namespace BusinessLayer
''' <summary>
''' Holds the connection string shared by the two import entry points and passes it to every helper
''' it creates. The nested helper classes do not read it directly; each receives its own
''' ConnectionString from the caller through a With initializer.
''' </summary>
Public Class CLS_AdditionalComponentsBAL
    ''' <summary>
    ''' Connection string handed to CLS_GeneralConfigBAL and to every helper built by the
    ''' FillAdditionalBooks overloads. The constructor fills it from CONFIG when a value is
    ''' available.
    ''' </summary>
    Public Property ConnectionString As String
    Public Property Transaction As CLS_SqlCommandWithTransaction

    ''' <summary>
    ''' Copies the system-wide connection string only when it is non-empty. Otherwise
    ''' ConnectionString stays Nothing and must be assigned before either FillAdditionalBooks
    ''' overload runs, because every helper is given this value.
    ''' </summary>
    Public Sub New()
        If (Not [String].IsNullOrEmpty(CONFIG.SystemConnectionString)) Then
            ConnectionString = CONFIG.SystemConnectionString
        End If
    End Sub

    ''' <summary>
    ''' Walks every master record returned by CLS_gMaestraBAL and re-runs the book import for each
    ''' one that carries an XML reference, so the books are filled from files already stored.
    ''' Records whose XML is empty are skipped, and a Nothing or empty list ends the method without
    ''' doing any work.
    ''' </summary>
    Public Sub FillMissingInformation()
        Try
            Dim GMaestraBAL As New CLS_gMaestraBAL
            Dim GMaestras As List(Of CLS_gMaestraInfo) = GMaestraBAL.GetEntityObjects()

            If GMaestras IsNot Nothing AndAlso GMaestras.Count > 0 Then
                For Each GMaestraInfo As CLS_gMaestraInfo In GMaestras
                    If Not [String].IsNullOrEmpty(GMaestraInfo.XML) Then
                        ' DownloadXml turns the stored reference into a local file path. The
                        ' helpers read this file more than once, as text and then as a typed
                        ' object, so it has to stay on disk until FillAdditionalBooks returns.
                        Dim xmlPath = GMaestraBAL.DownloadXml(GMaestraInfo.XML)
                        Try
                            ' Calls the overload without AutoImport, so both books that belong to
                            ' this record's origin are written.
                            FillAdditionalBooks(GMaestraInfo.Origen, xmlPath)
                        Finally
                            Try
                                ' The temporary file is removed whether the import succeeded or
                                ' threw. A failed delete is swallowed so that it cannot replace or
                                ' hide the exception raised by the import itself.
                                IO.File.Delete(xmlPath)
                            Catch ex As Exception

                            End Try
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
            ' A failure on any single record ends the whole loop, and later records are not
            ' processed. The rethrown Exception keeps only the message; the original exception
            ' type and stack trace are lost.
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the books for one origin label straight to the database. Origen must match one of the
    ''' three labels exactly, including case and accent; any other value does nothing. AutoImport,
    ''' when given, is read by position: 0 clients, 1 suppliers, 2 workers, 3 products, 4 supplier
    ''' products, 5 worker products. The list must be long enough for the indexes the chosen origin
    ''' reads. For example, "Recibos de Nómina" reads indexes 2 and 5, so a four-item list throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public Sub FillAdditionalBooks(ByVal Origen As String, ByVal xmlPath As String, Optional ByVal AutoImport As List(Of Boolean) = Nothing)

        Dim configBAL As New CLS_GeneralConfigBAL
        configBAL.ConnectionString = ConnectionString
        Dim configInfo As New CLS_GeneralConfigInfo
        configInfo = configBAL.GetGeneralConfig

        Select Case Origen
            Case "Clientes"
                ' Both helpers are created with this object's connection string, even when an
                ' AutoImport flag will skip one of them.
                Dim eClient As New eClient With {.ConnectionString = ConnectionString}
                Dim eProduct As New eProduct With {.ConnectionString = ConnectionString}
                ' Nothing means import everything for this origin. A list means each book is
                ' written only when its own flag is True.
                If AutoImport IsNot Nothing Then
                    If AutoImport(0) Then
                        ' The client comes from the invoice receiver and the products come from
                        ' the invoice's concept lines. Both calls read the same file.
                        eClient.SaveClient(xmlPath)
                    End If
                    If AutoImport(3) Then
                        eProduct.SaveProduct(xmlPath)
                    End If
                Else
                    eClient.SaveClient(xmlPath)
                    eProduct.SaveProduct(xmlPath)
                End If

            Case "Proveedores"
                ' Supplier data comes from the invoice issuer (Emisor), whereas the client branch
                ' reads the receiver.
                Dim eSupplier As New eSupplier With {.ConnectionString = ConnectionString}
                Dim eProductSupplier As New eProductSupplier With {.ConnectionString = ConnectionString}
                If AutoImport IsNot Nothing Then
                    If AutoImport(1) Then
                        eSupplier.SaveSupplier(xmlPath)
                    End If
                    If AutoImport(4) Then
                        eProductSupplier.SaveProductSupplier(xmlPath)
                    End If
                Else
                    eSupplier.SaveSupplier(xmlPath)
                    eProductSupplier.SaveProductSupplier(xmlPath)
                End If

            Case "Recibos de Nómina"
                ' Payroll receipts fill the worker book and the catalogue of payroll concepts. The
                ' worker save builds its row through GetEmployeeFromXML.
                Dim eTrabajador As New eTrabajador With {.ConnectionString = ConnectionString}
                Dim eProductTrabajador As New eProductTrabajador With {.ConnectionString = ConnectionString}
                If AutoImport IsNot Nothing Then
                    If AutoImport(2) Then
                        eTrabajador.SaveTrabajador(xmlPath)
                    End If
                    If AutoImport(5) Then
                        eProductTrabajador.SaveProductTrabajador(xmlPath)
                    End If
                Else
                    eTrabajador.SaveTrabajador(xmlPath)
                    eProductTrabajador.SaveProductTrabajador(xmlPath)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Batch variant that never writes to the database. It merges the rows that one XML would
    ''' create into the caller's datasets. They are passed ByRef so that a helper can replace a
    ''' dataset that is still empty with its own. Calling it once per XML with the same six
    ''' variables builds one de-duplicated batch per book. Only the two datasets for the given
    ''' origin are touched, and the caller decides when to persist them.
    ''' </summary>
    Public Sub FillAdditionalBooks(ByVal Origen As String, ByVal xmlPath As String, ByRef ClientsBookDataSet As CLS_BookDataset, ByRef SuppliersBookDataSet As CLS_BookDataset, ByRef TrabajadoresBookDataSet As CLS_BookDataset, ByRef ProductBookDataSet As CLS_BookDataset, ByRef SupplierProductBookDataSet As CLS_BookDataset, ByRef TrabajadorProductBookDataSet As CLS_BookDataset)
        Try
            ' Every helper gets this object's connection string, so all the existence checks they
            ' run query the same database.
            Dim eClient As New eClient With {.ConnectionString = ConnectionString}
            Dim eProduct As New eProduct With {.ConnectionString = ConnectionString}
            Dim eSupplier As New eSupplier With {.ConnectionString = ConnectionString}
            Dim eProductSupplier As New eProductSupplier With {.ConnectionString = ConnectionString}
            Dim eTrabajador As New eTrabajador With {.ConnectionString = ConnectionString}
            Dim eProductTrabajador As New eProductTrabajador With {.ConnectionString = ConnectionString}

            Select Case Origen
                Case "Clientes"
                    ' Both calls read the same file, and each one merges independently into its
                    ' own ByRef dataset.
                    eClient.SaveClient(xmlPath, ClientsBookDataSet)
                    eProduct.SaveProduct(xmlPath, ProductBookDataSet)

                Case "Proveedores"
                    eSupplier.SaveSupplier(xmlPath, SuppliersBookDataSet)
                    eProductSupplier.SaveProductSupplier(xmlPath, SupplierProductBookDataSet)

                Case "Recibos de Nómina"
                    eTrabajador.SaveTrabajador(xmlPath, TrabajadoresBookDataSet)
                    eProductTrabajador.SaveProductTrabajador(xmlPath, TrabajadorProductBookDataSet)

            End Select
        Catch ex As Exception
            ' As in FillMissingInformation, only the message survives the rethrow.
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Helper for the client book. It finds invoice receivers that are not yet clients and turns
    ''' them into eClient rows, and it builds the view and subset used to show that book.
    ''' </summary>
    Public Class eClient
        Inherits DefaultBooks.Client

        ''' <summary>
        ''' Used both as the saved view's Description and as the value passed to CLS_Template to
        ''' look for an earlier copy, so these two uses must stay equal.
        ''' </summary>
        Public Const eClient_Guardata As String = "eClient_Guardata_View"
        ''' <summary>
        ''' Code under which GetOrCreateDefaultSubset stores the subset and looks it up again.
        ''' </summary>
        Public Const SubsetCode As String = "eClient_Guardata_Subset"

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Builds a view over the eClient book's template that shows six fields in a single column
        ''' and hides all the others, then saves it and returns its Id. The book must exist: if
        ''' GetBook returns Nothing, reading TemplateId throws NullReferenceException.
        ''' </summary>
        Public Overloads Function GetOrCreateeClient_GuardataView() As Integer
            Dim eClientTemplate As New CLS_View With {.ConnectionString = ConnectionString}
            Dim ClientBook As CLS_BookInfo = (New CLS_Book With {.ConnectionString = ConnectionString}).GetBook("eClient")
            Dim ClientTemplate As New CLS_Template(ClientBook.TemplateId)
            ' Looks for a view saved earlier under the same description. When that view's Id is
            ' positive it is reused below, so repeated calls keep working on one view.
            Dim eClientNewTemplate As New CLS_Template(eClient_Guardata)

            eClientTemplate.Description = eClient_Guardata
            ' The view starts from the parent template's field objects, and the loop below changes
            ' only their layout properties. ParentTemplate links the view back to that template.
            eClientTemplate.Fields = ClientTemplate.Fields
            eClientTemplate.BookId = ClientBook.Id
            eClientTemplate.ParentTemplate = ClientTemplate.Id

            ' An Id of zero or less means no earlier view was found, so the view goes to Save with
            ' no Id set.
            If eClientNewTemplate IsNot Nothing AndAlso eClientNewTemplate.Id > 0 Then
                eClientTemplate.Id = eClientNewTemplate.Id
            End If

            ' Fields missing from this list are hidden by the Else branch. Fields in the list get
            ' a fixed position.
            Dim fields() As String = {"RFC", "RazonSocial", "CveCtaContable", "DescCtaContable", "Departamento", "DescDepartamento"}

            For Each eClientTemplateField As CLS_Template_Fields In eClientTemplate.Fields

                ' Coord_Y grows by 20 from 5 in tab order, so the sixth field, DescDepartamento,
                ' lands at 5 + 5 × 20 = 105. Every visible field shares Coord_X 5, which stacks
                ' them in one column. Only RazonSocial gets the wider size of 112.
                If fields.Contains(eClientTemplateField.FieldName) Then
                    Select Case eClientTemplateField.FieldName
                        Case "RFC"
                            eClientTemplateField.Coord_Y = 5
                            eClientTemplateField.TabIndex = 1
                            eClientTemplateField.Hide = False
                        Case "RazonSocial"
                            eClientTemplateField.Coord_Y = 25
                            eClientTemplateField.TabIndex = 2
                            eClientTemplateField.Hide = False
                            eClientTemplateField.Width = 112
                        Case "CveCtaContable"
                            eClientTemplateField.Coord_Y = 45
                            eClientTemplateField.TabIndex = 3
                            eClientTemplateField.Hide = False
                        Case "DescCtaContable"
                            eClientTemplateField.Coord_Y = 65
                            eClientTemplateField.TabIndex = 4
                            eClientTemplateField.Hide = False
                        Case "Departamento"
                            eClientTemplateField.Coord_Y = 85
                            eClientTemplateField.TabIndex = 5
                            eClientTemplateField.Hide = False
                        Case "DescDepartamento"
                            eClientTemplateField.Coord_Y = 105
                            eClientTemplateField.TabIndex = 6
                            eClientTemplateField.Hide = False
                    End Select
                    eClientTemplateField.Coord_X = 5
                    ' RFC and RazonSocial are shown but cannot be edited. The accounting and
                    ' department fields keep whatever Read_Only value came from the template.
                    If eClientTemplateField.FieldName = "RFC" OrElse eClientTemplateField.FieldName = "RazonSocial" Then
                        eClientTemplateField.Read_Only = True
                    End If
                Else
                    eClientTemplateField.Hide = True
                End If
            Next

            ' Save returns the Id the view is stored under. GetOrCreateDefaultSubset uses this Id
            ' as the subset's SourceId.
            eClientTemplate.Id = eClientTemplate.Save()
            Return eClientTemplate.Id

        End Function

        ''' <summary>
        ''' Returns the subset stored under SubsetCode and creates it on first use. Creating it
        ''' needs the eClient book: when GetId returns zero or less, nothing is created and Nothing
        ''' is returned. Creation also saves the view through GetOrCreateeClient_GuardataView, so
        ''' the view exists before the subset that points at it.
        ''' </summary>
        Public Function GetOrCreateDefaultSubset() As CLS_SubsetInfo

            Dim objSubset As New eBook.BusinessLayer.InternalBooks.CLS_SubSet With {.ConnectionString = ConnectionString}
            Dim objSubsetInfo As CLS_SubsetInfo = objSubset.GetSubSetConfiguration(SubsetCode)

            ' An existing subset is returned as it is stored. Its settings are not refreshed from
            ' the values used for creation below.
            If (objSubsetInfo IsNot Nothing) Then
                Return objSubsetInfo
            Else
                Dim objBook As New CLS_Book With {.ConnectionString = ConnectionString}
                Dim bookId = objBook.GetId("eClient")
                If (bookId > 0) Then
                    ' The subset reads from the view (SourceType Templates). It allows editing,
                    ' deleting and editing on the grid, and shows the e-mail, Excel and preview
                    ' buttons.
                    objSubsetInfo = New CLS_SubsetInfo With {.AllowEdit = True, .AllowDelete = True, .Code = SubsetCode, .DisplayEmailButton = True, .DisplayExcelButton = True, .DisplayPreviewButton = True, .SourceId = Me.GetOrCreateeClient_GuardataView(), .AllowEditOnGrid = True, .SourceType = CLS_SubsetInfo.eSubSetSourceType.Templates, .Title = "Clientes"}
                    ' The Id returned by Save is copied back so the caller receives a complete
                    ' object.
                    objSubsetInfo.Id = objSubset.Save(objSubsetInfo)
                    Return objSubsetInfo
                Else
                    Return Nothing
                End If
            End If
        End Function

        ''' <summary>
        ''' Builds a one-row eClient dataset for the invoice's receiver. It returns Nothing when the
        ''' receiver's RFC already belongs to a client, when the file is neither version 3.2 nor
        ''' 3.3, or when XmlPath is empty. Nothing is written here; SaveClient decides whether to
        ''' persist the row.
        ''' </summary>
        Public Overloads Function GetClientFromXML(ByVal XmlPath As String) As CLS_BookDataset
            Dim ComprobanteInfo As New CLS_ComprobanteInfo
            Dim IoXML As New CLS_IoXMLBAL
            ' The whole file is read as text only to detect the CFDI version. The typed load below
            ' reads the file again from the same path.
            ComprobanteInfo.CFDXML = IoXML.ReadTextFile(XmlPath, Nothing)
            Dim xmlContent As String = ComprobanteInfo.CFDXML
            ' InStr returns the 1-based position of a match, or 0 when there is none, and Or
            ' combines the two results bitwise. The test is therefore true when either spelling
            ' occurs, e.g. 0 Or 57 = 57, which is nonzero. CompareMethod.Binary is case-sensitive,
            ' hence the two spellings. The XML declaration's version="1.0" does not match. Version
            ' 3.2 is tested first, so a file containing both strings is treated as 3.2.
            If (InStr(1, xmlContent, "version=""3.2", CompareMethod.Binary) Or InStr(1, xmlContent, "Version=""3.2", CompareMethod.Binary)) Then
                Try
                    If (Not [String].IsNullOrEmpty(XmlPath)) Then
                        'Instanciar comprobante
                        Dim oComprobante As cfdv3_2.Comprobante = cfdv3_2.Comprobante.LoadFromFile(XmlPath)
                        Dim clientBAL As New DefaultBooks.Client With {.ConnectionString = ConnectionString}
                        ' The receiver's RFC is the lookup key. Even a single match means the
                        ' client already exists, and no row is built.
                        Dim clients = clientBAL.FindBy(New CLS_ClientInfo() With {.RFC = oComprobante.Receptor.rfc})
                        '1. Buscar el RFC en el maestro de clientes
                        If (clients IsNot Nothing AndAlso clients.Count >= 1) Then
                            Return Nothing
                        End If
                        '2. Si no existe crearlo con la información del XML
                        Dim ClientsBookDataset As New CLS_BookDataset("eClient", "1 > 2", Nothing, ConnectionString)
                        Dim ClientRow As DataRow = ClientsBookDataset.HeaderTable.NewRow()
                        ' A version 3.2 receiver carries a Domicilio node, so every address column
                        ' is copied from it. RazonSocial and NombreComercial both take the
                        ' receiver's name.
                        ClientRow("Referencia") = oComprobante.Receptor.Domicilio.referencia
                        ClientRow("RFC") = oComprobante.Receptor.rfc
                        ClientRow("RazonSocial") = oComprobante.Receptor.nombre
                        ClientRow("NombreComercial") = oComprobante.Receptor.nombre
                        ClientRow("Calle") = oComprobante.Receptor.Domicilio.calle
                        ClientRow("NoExterior") = oComprobante.Receptor.Domicilio.noExterior
                        ClientRow("NoInterior") = oComprobante.Receptor.Domicilio.noInterior
                        ClientRow("Colonia") = oComprobante.Receptor.Domicilio.colonia
                        ClientRow("Localidad") = oComprobante.Receptor.Domicilio.localidad
                        ClientRow("Municipio") = oComprobante.Receptor.Domicilio.municipio
                        ClientRow("Estado") = oComprobante.Receptor.Domicilio.estado
                        ClientRow("Pais") = oComprobante.Receptor.Domicilio.pais
                        ClientRow("CodigoPostal") = oComprobante.Receptor.Domicilio.codigoPostal
                        ClientsBookDataset.HeaderTable.Rows.Add(ClientRow)
                        Return ClientsBookDataset
                    End If
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try

            ElseIf (InStr(1, xmlContent, "version=""3.3", CompareMethod.Binary) Or InStr(1, xmlContent, "Version=""3.3", CompareMethod.Binary)) Then
                Try
                    If (Not [String].IsNullOrEmpty(XmlPath)) Then
                        'Instanciar comprobante
                        Dim oComprobante As cfdv3_3.Comprobante = cfdv3_3.Comprobante.LoadFromFile(XmlPath)
                        Dim clientBAL As New DefaultBooks.Client With {.ConnectionString = ConnectionString}
                        Dim clients = clientBAL.FindBy(New CLS_ClientInfo() With {.RFC = oComprobante.Receptor.Rfc})
                        '1. Buscar el RFC en el maestro de clientes
                        If (clients IsNot Nothing AndAlso clients.Count >= 1) Then
                            Return Nothing
                        End If
                        '2. Si no existe crearlo con la información del XML
                        Dim ClientsBookDataset As New CLS_BookDataset("eClient", "1 > 2", Nothing, ConnectionString)
                        Dim ClientRow As DataRow = ClientsBookDataset.HeaderTable.NewRow()
                        'la versión actual del Cfdi ya no traerá el nodo receptor.domicilio
                        ClientRow("RFC") = oComprobante.Receptor.Rfc
                        ClientRow("RazonSocial") = oComprobante.Receptor.Nombre
                        ClientRow("NombreComercial") = oComprobante.Receptor.Nombre
                        ' Empty strings are stored instead of leaving the columns unset, so these
                        ' address columns hold blank text.
                        ClientRow("Calle") = ""
                        ClientRow("NoExterior") = ""
                        ClientRow("NoInterior") = ""
                        ClientRow("Colonia") = ""
                        ClientRow("Localidad") = ""
                        ClientRow("Municipio") = ""
                        ClientRow("Estado") = ""
                        ClientRow("Pais") = ""
                        ClientRow("CodigoPostal") = ""
                        ClientsBookDataset.HeaderTable.Rows.Add(ClientRow)
                        Return ClientsBookDataset
                    End If

                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End If
            ' Reached when neither version string is found or when XmlPath was empty. The Save
            ' methods treat Nothing as "nothing to save".
            Return Nothing
        End Function

        ''' <summary>
        ''' Gives the same result as the overload without a transaction. The difference is that the
        ''' existing-client lookup receives the caller's transaction, and the helper and dataset are
        ''' created without a connection string.
        ''' </summary>
        Public Overloads Function GetClientFromXML(ByVal XmlPath As String, ByVal Transaction As CLS_SqlCommandWithTransaction) As CLS_BookDataset
            Dim ComprobanteInfo As New CLS_ComprobanteInfo
            Dim IoXML As New CLS_IoXMLBAL
            ' Only the database lookup below is tied to the transaction; reading the file is not.
            ComprobanteInfo.CFDXML = IoXML.ReadTextFile(XmlPath, Nothing)
            Dim xmlContent As String = ComprobanteInfo.CFDXML
            If (InStr(1, xmlContent, "version=""3.2", CompareMethod.Binary) Or InStr(1, xmlContent, "Version=""3.2", CompareMethod.Binary)) Then
                Try
                    If (Not [String].IsNullOrEmpty(XmlPath)) Then
                        'Instanciar comprobante
                        Dim oComprobante As cfdv3_2.Comprobante = cfdv3_2.Comprobante.LoadFromFile(XmlPath)
                        Dim clients = New DefaultBooks.Client().FindBy(New CLS_ClientInfo() With {.RFC = oComprobante.Receptor.rfc}, Transaction)
                        '1. Buscar el RFC en el maestro de clientes
                        If (clients IsNot Nothing AndAlso clients.Count >= 1) Then
                            Return Nothing
                        End If
                        '2. Si no existe crearlo con la información del XML
                        Dim ClientsBookDataset As New CLS_BookDataset("eClient", "1 > 2")
                        Dim ClientRow As DataRow = ClientsBookDataset.HeaderTable.NewRow()
                        ClientRow("Referencia") = oComprobante.Receptor.Domicilio.referencia
                        ClientRow("RFC") = oComprobante.Receptor.rfc
                        ClientRow("RazonSocial") = oComprobante.Receptor.nombre
                        ClientRow("NombreComercial") = oComprobante.Receptor.nombre
                        ClientRow("Calle") = oComprobante.Receptor.Domicilio.calle
                        ClientRow("NoExterior") = oComprobante.Receptor.Domicilio.noExterior
                        ClientRow("NoInterior") = oComprobante.Receptor.Domicilio.noInterior
                        ClientRow("Colonia") = oComprobante.Receptor.Domicilio.colonia
                        ClientRow("Localidad") = oComprobante.Receptor.Domicilio.localidad
                        ClientRow("Municipio") = oComprobante.Receptor.Domicilio.municipio
                        ClientRow("Estado") = oComprobante.Receptor.Domicilio.estado
                        ClientRow("Pais") = oComprobante.Receptor.Domicilio.pais
                        ClientRow("CodigoPostal") = oComprobante.Receptor.Domicilio.codigoPostal
                        ClientsBookDataset.HeaderTable.Rows.Add(ClientRow)
                        Return ClientsBookDataset
                    End If
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            ElseIf (InStr(1, xmlContent, "version=""3.3", CompareMethod.Binary) Or InStr(1, xmlContent, "Version=""3.3", CompareMethod.Binary)) Then
                Try
                    If (Not [String].IsNullOrEmpty(XmlPath)) Then
                        'Instanciar comprobante
                        Dim oComprobante As cfdv3_3.Comprobante = cfdv3_3.Comprobante.LoadFromFile(XmlPath)
                        Dim clients = New DefaultBooks.Client().FindBy(New CLS_ClientInfo() With {.RFC = oComprobante.Receptor.Rfc}, Transaction)
                        '1. Buscar el RFC en el maestro de clientes
                        If (clients IsNot Nothing AndAlso clients.Count >= 1) Then
                            Return Nothing
                        End If
                        '2. Si no existe crearlo con la información del XML
                        Dim ClientsBookDataset As New CLS_BookDataset("eClient", "1 > 2")
                        Dim ClientRow As DataRow = ClientsBookDataset.HeaderTable.NewRow()
                        ' Unlike the overload without a transaction, this one also sets Referencia
                        ' to an empty string, so every address column is blank.
                        ClientRow("Referencia") = ""
                        ClientRow("RFC") = oComprobante.Receptor.Rfc
                        ClientRow("RazonSocial") = oComprobante.Receptor.Nombre
                        ClientRow("NombreComercial") = oComprobante.Receptor.Nombre
                        ClientRow("Calle") = ""
                        ClientRow("NoExterior") = ""
                        ClientRow("NoInterior") = ""
                        ClientRow("Colonia") = ""
                        ClientRow("Localidad") = ""
                        ClientRow("Municipio") = ""
                        ClientRow("Estado") = ""
                        ClientRow("Pais") = ""
                        ClientRow("CodigoPostal") = ""
                        ClientsBookDataset.HeaderTable.Rows.Add(ClientRow)
                        Return ClientsBookDataset
                    End If
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Saves the receiver as a new client when GetClientFromXML produced a row. A Nothing
        ''' result, meaning the client is already known or the version is unrecognised, writes
        ''' nothing.
        ''' </summary>
        Public Overloads Function SaveClient(XmlPath As String) As Integer
            Dim ClientDataset As CLS_BookDataset = Me.GetClientFromXML(XmlPath)
            If ClientDataset IsNot Nothing AndAlso ClientDataset.HeaderTable IsNot Nothing AndAlso ClientDataset.HeaderTable.Rows.Count > 0 Then
                ClientDataset.Update()
            End If
        End Function

        ''' <summary>
        ''' Same as the direct save, but the lookup and the Update both use the caller's
        ''' transaction, so committing or rolling back stays with the caller.
        ''' </summary>
        Public Overloads Function SaveClient(XmlPath As String, Transaction As CLS_SqlCommandWithTransaction) As Integer
            Dim ClientDataset As CLS_BookDataset = Me.GetClientFromXML(XmlPath, Transaction)
            If ClientDataset IsNot Nothing AndAlso ClientDataset.HeaderTable IsNot Nothing AndAlso ClientDataset.HeaderTable.Rows.Count > 0 Then
                ClientDataset.Update(Transaction)
            End If
        End Function

        ''' <summary>
        ''' Merges the receiver from one XML into a batch held by the caller. The new row is copied
        ''' column by column into a row of the batch table and added unless the batch already holds
        ''' that RFC. Example: XML 1 for receiver R1 starts the batch with 1 row. XML 2 for R1 still
        ''' yields a row, because the batch is not saved yet, but the RFC filter finds R1 and skips
        ''' it. XML 3 for R2 is added, making 2 rows.
        ''' </summary>
        Public Overloads Function SaveClient(XmlPath As String, ByRef BookDataSet As CLS_BookDataset) As Boolean
            Dim ClientDataset As CLS_BookDataset = Me.GetClientFromXML(XmlPath)

            If BookDataSet IsNot Nothing AndAlso BookDataSet.HeaderTable IsNot Nothing AndAlso BookDataSet.HeaderTable.Rows.Count > 0 Then
                If ClientDataset IsNot Nothing AndAlso ClientDataset.HeaderTable IsNot Nothing AndAlso ClientDataset.HeaderTable.Rows.Count > 0 Then
                    'VERIFICAMOS SI YA EXISTE EN EL DATASET
                    Dim row As DataRow = BookDataSet.HeaderTable.NewRow()
                    ' Copying by column name requires every column of the source table to exist in
                    ' the batch table. A missing name throws.
                    For Each column As DataColumn In ClientDataset.HeaderTable.Columns()
                        row(column.ColumnName) = ClientDataset.HeaderTable.Rows(0)(column.ColumnName)
                    Next

                    ' This duplicate check looks only inside the batch. The database check has
                    ' already run in GetClientFromXML.
                    Dim ClientsRows() As DataRow = BookDataSet.HeaderTable.Select("RFC = '" + row("RFC") + "'")
                    If ClientsRows Is Nothing OrElse ClientsRows.Count < 1 Then
                        BookDataSet.HeaderTable.Rows.Add(row)
                    End If
                End If
            Else
                ' Because BookDataSet is ByRef, an empty or Nothing batch now becomes this XML's
                ' dataset, which may itself be Nothing. A later call with rows takes the merge
                ' branch instead.
                BookDataSet = ClientDataset
            End If

            ' True is returned whether or not a row was added.
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Helper for the supplier book. It has the same structure as eClient, but it is keyed on the
    ''' invoice issuer (Emisor) and built on CLS_SupplierBAL.
    ''' </summary>
    Public Class eSupplier
        Inherits CLS_SupplierBAL

        ''' <summary>
        ''' Description and lookup name of the supplier view. The constant below it is the code of
        ''' the matching subset.
        ''' </summary>
        Public Const eSupplier_Guardata As String = "eSupplier_Guardata_View"
        Public Const SubsetCode As String = "eSupplier_Guardata_Subset"

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Builds and saves the eSupplier view with the same six-field column as the client view:
        ''' RFC at Coord_Y 5 down to DescDepartamento at 105, with RFC and RazonSocial read-only and
        ''' all other template fields hidden. Returns the saved Id.
        ''' </summary>
        Public Overloads Function GetOrCreateeSupplier_GuardataView() As Integer
            Dim eSupplierTemplate As New CLS_View With {.ConnectionString = ConnectionString}
            Dim SupplierBook As CLS_BookInfo = (New CLS_Book With {.ConnectionString = ConnectionString}).GetBook("eSupplier")
            Dim SupplierTemplate As New CLS_Template(SupplierBook.TemplateId)
            ' Same name lookup as in the client helper. A positive Id from it is carried over
            ' below, so the earlier view is saved again instead of a new one.
            Dim eSupplierNewTemplate As New CLS_Template(eSupplier_Guardata)

            eSupplierTemplate.Description = eSupplier_Guardata
            eSupplierTemplate.Fields = SupplierTemplate.Fields
            eSupplierTemplate.BookId = SupplierBook.Id
            eSupplierTemplate.ParentTemplate = SupplierTemplate.Id

            If eSupplierNewTemplate IsNot Nothing AndAlso eSupplierNewTemplate.Id > 0 Then
                eSupplierTemplate.Id = eSupplierNewTemplate.Id
            End If

            Dim fields() As String = {"RFC", "RazonSocial", "CveCtaContable", "DescCtaContable", "Departamento", "DescDepartamento"}

            For Each eSupplierTemplateField As CLS_Template_Fields In eSupplierTemplate.Fields

                ' Whether a field is in the list decides visible or hidden. The Select Case only
                ' positions the visible fields.
                If fields.Contains(eSupplierTemplateField.FieldName) Then
                    Select Case eSupplierTemplateField.FieldName
                        Case "RFC"
                            eSupplierTemplateField.Coord_Y = 5
                            eSupplierTemplateField.TabIndex = 1
                            eSupplierTemplateField.Hide = False
                        Case "RazonSocial"
                            eSupplierTemplateField.Coord_Y = 25
                            eSupplierTemplateField.TabIndex = 2
                            eSupplierTemplateField.Hide = False
                            eSupplierTemplateField.Width = 112
                        Case "CveCtaContable"
                            eSupplierTemplateField.Coord_Y = 45
                            eSupplierTemplateField.TabIndex = 3
                            eSupplierTemplateField.Hide = False
                        Case "DescCtaContable"
                            eSupplierTemplateField.Coord_Y = 65
                            eSupplierTemplateField.TabIndex = 4
                            eSupplierTemplateField.Hide = False
                        Case "Departamento"
                            eSupplierTemplateField.Coord_Y = 85
                            eSupplierTemplateField.TabIndex = 5
                            eSupplierTemplateField.Hide = False
                        Case "DescDepartamento"
                            eSupplierTemplateField.Coord_Y = 105
                            eSupplierTemplateField.TabIndex = 6
                            eSupplierTemplateField.Hide = False
                    End Select
                    eSupplierTemplateField.Coord_X = 5
                    If eSupplierTemplateField.FieldName = "RFC" OrElse eSupplierTemplateField.FieldName = "RazonSocial" Then
                        eSupplierTemplateField.Read_Only = True
                    End If
                Else
                    eSupplierTemplateField.Hide = True
                End If
            Next

            eSupplierTemplate.Id = eSupplierTemplate.Save()
            Return eSupplierTemplate.Id

        End Function

        ''' <summary>
        ''' Returns or creates the supplier subset, titled "Proveedores". It returns Nothing when
        ''' the eSupplier book is missing, and it saves the supplier view as part of creating the
        ''' subset.
        ''' </summary>
        Public Function GetOrCreateDefaultSubset() As CLS_SubsetInfo

            Dim objSubset As New eBook.BusinessLayer.InternalBooks.CLS_SubSet With {.ConnectionString = ConnectionString}
            Dim objSubsetInfo As CLS_SubsetInfo = objSubset.GetSubSetConfiguration(SubsetCode)

            If (objSubsetInfo IsNot Nothing) Then
                Return objSubsetInfo
            Else
                Dim objBook As New CLS_Book With {.ConnectionString = ConnectionString}
                Dim bookId = objBook.GetId("eSupplier")
                If (bookId > 0) Then
                    objSubsetInfo = New CLS_SubsetInfo With {.AllowEdit = True, .AllowDelete = True, .Code = SubsetCode, .DisplayEmailButton = True, .DisplayExcelButton = True, .DisplayPreviewButton = True, .SourceId = Me.GetOrCreateeSupplier_GuardataView(), .AllowEditOnGrid = True, .SourceType = CLS_SubsetInfo.eSubSetSourceType.Templates, .Title = "Proveedores"}
                    objSubsetInfo.Id = objSubset.Save(objSubsetInfo)
                    Return objSubsetInfo
                Else
                    Return Nothing
                End If
            End If
        End Function

        ''' <summary>
        ''' Builds a one-row eSupplier dataset for the invoice issuer. It returns Nothing when a
        ''' supplier with the issuer's RFC already exists, when the version is neither 3.2 nor 3.3,
        ''' or when XmlPath is empty.
        ''' </summary>
        Public Overloads Function GetSupplierFromXML(ByVal XmlPath As String) As CLS_BookDataset
            Dim ComprobanteInfo As New CLS_ComprobanteInfo
            Dim IoXML As New CLS_IoXMLBAL
            ComprobanteInfo.CFDXML = IoXML.ReadTextFile(XmlPath, Nothing)
            Dim xmlContent As String = ComprobanteInfo.CFDXML
            If (InStr(1, xmlContent, "version=""3.2", CompareMethod.Binary) Or InStr(1, xmlContent, "Version=""3.2", CompareMethod.Binary)) Then
                Try
                    If (Not [String].IsNullOrEmpty(XmlPath)) Then

                        'Instanciar comprobante
                        Dim oComprobante As cfdv3_2.Comprobante = cfdv3_2.Comprobante.LoadFromFile(XmlPath)

                        Dim SupplierBAL As New CLS_SupplierBAL With {.ConnectionString = ConnectionString}
                        ' A supplier already on file with this RFC ends the method with Nothing.
                        Dim suppliers As List(Of CLS_SupplierInfo) = SupplierBAL.FindBy(New CLS_SupplierInfo With {.RFC = oComprobante.Emisor.rfc})

                        '1. Buscar el RFC en el maestro de Proveedores
                        If (suppliers IsNot Nothing AndAlso suppliers.Count >= 1) Then
                            Return Nothing
                        End If

                        '2. Si no existe crearlo con la información del XML
                        Dim SuppliersBookDataset As New CLS_BookDataset("eSupplier", "1 > 2", Nothing, ConnectionString)
                        Dim SupplierRow As DataRow = SuppliersBookDataset.HeaderTable.NewRow()
                        ' In the 3.2 branch every text value passes through Funciones.sqlEscape
                        ' before it is stored, and the address comes from the issuer's
                        ' DomicilioFiscal node.
                        SupplierRow("Referencia") = Funciones.sqlEscape(oComprobante.Emisor.DomicilioFiscal.referencia)
                        SupplierRow("RFC") = Funciones.sqlEscape(oComprobante.Emisor.rfc)
                        SupplierRow("RazonSocial") = Funciones.sqlEscape(oComprobante.Emisor.nombre)
                        SupplierRow("NombreComercial") = Funciones.sqlEscape(oComprobante.Emisor.nombre)
                        SupplierRow("Calle") = Funciones.sqlEscape(oComprobante.Emisor.DomicilioFiscal.calle)
                        SupplierRow("NoExterior") = Funciones.sqlEscape(oComprobante.Emisor.DomicilioFiscal.noExterior)
                        SupplierRow("NoInterior") = Funciones.sqlEscape(oComprobante.Emisor.DomicilioFiscal.noInterior)
                        SupplierRow("Colonia") = Funciones.sqlEscape(oComprobante.Emisor.DomicilioFiscal.colonia)
                        SupplierRow("Localidad") = Funciones.sqlEscape(oComprobante.Emisor.DomicilioFiscal.localidad)
                        SupplierRow("Municipio") = Funciones.sqlEscape(oComprobante.Emisor.DomicilioFiscal.municipio)
                        SupplierRow("Estado") = Funciones.sqlEscape(oComprobante.Emisor.DomicilioFiscal.estado)
                        SupplierRow("Pais") = Funciones.sqlEscape(oComprobante.Emisor.DomicilioFiscal.pais)
                        SupplierRow("CodigoPostal") = Funciones.sqlEscape(oComprobante.Emisor.DomicilioFiscal.codigoPostal)
                        SuppliersBookDataset.HeaderTable.Rows.Add(SupplierRow)

                        Return SuppliersBookDataset
                    End If
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            ElseIf (InStr(1, xmlContent, "version=""3.3", CompareMethod.Binary) Or InStr(1, xmlContent, "Version=""3.3", CompareMethod.Binary)) Then
                Try
                    If (Not [String].IsNullOrEmpty(XmlPath)) Then
                        'Instanciar comprobante
                        Dim oComprobante As cfdv3_3.Comprobante = cfdv3_3.Comprobante.LoadFromFile(XmlPath)
                        Dim SupplierBAL As New CLS_SupplierBAL With {.ConnectionString = ConnectionString}
                        Dim suppliers As List(Of CLS_SupplierInfo) = SupplierBAL.FindBy(New CLS_SupplierInfo With {.RFC = oComprobante.Emisor.Rfc})
                        '1. Buscar el RFC en el maestro de Proveedores
                        If (suppliers IsNot Nothing AndAlso suppliers.Count >= 1) Then
                            Return Nothing
                        End If
                        '2. Si no existe crearlo con la información del XML
                        Dim SuppliersBookDataset As New CLS_BookDataset("eSupplier", "1 > 2", Nothing, ConnectionString)
                        Dim SupplierRow As DataRow = SuppliersBookDataset.HeaderTable.NewRow()
                        SupplierRow("Referencia") = ""
                        SupplierRow("RFC") = oComprobante.Emisor.Rfc
                        SupplierRow("RazonSocial") = oComprobante.Emisor.Nombre
                        SupplierRow("NombreComercial") = oComprobante.Emisor.Nombre
                        SupplierRow("Calle") = ""
                        SupplierRow("NoExterior") = ""
                        SupplierRow("NoInterior") = ""
                        SupplierRow("Colonia") = ""
                        SupplierRow("Localidad") = ""
                        SupplierRow("Municipio") = ""
                        SupplierRow("Estado") = ""
                        SupplierRow("Pais") = ""
                        SupplierRow("CodigoPostal") = ""
                        SuppliersBookDataset.HeaderTable.Rows.Add(SupplierRow)

                        Return SuppliersBookDataset
                    End If

                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Transaction form: both the supplier lookup and the dataset receive the caller's
        ''' transaction. The row values follow the same 3.2 and 3.3 rules as the overload without a
        ''' transaction.
        ''' </summary>
        Public Overloads Function GetSupplierFromXML(ByVal XmlPath As String, ByVal Transaction As CLS_SqlCommandWithTransaction) As CLS_BookDataset
            Dim ComprobanteInfo As New CLS_ComprobanteInfo
            Dim IoXML As New CLS_IoXMLBAL
            ComprobanteInfo.CFDXML = IoXML.ReadTextFile(XmlPath, Nothing)
            Dim xmlContent As String = ComprobanteInfo.CFDXML
            If (InStr(1, xmlContent, "version=""3.2", CompareMethod.Binary) Or InStr(1, xmlContent, "Version=""3.2", CompareMethod.Binary)) Then
                Try
                    If (Not [String].IsNullOrEmpty(XmlPath)) Then

                        'Instanciar comprobante
                        Dim oComprobante As cfdv3_2.Comprobante = cfdv3_2.Comprobante.LoadFromFile(XmlPath)

                        Dim suppliers As List(Of CLS_SupplierInfo) = New CLS_SupplierBAL().FindBy(New CLS_SupplierInfo With {.RFC = oComprobante.Emisor.rfc}, Transaction)

                        '1. Buscar el RFC en el maestro de Proveedores
                        If (suppliers IsNot Nothing AndAlso suppliers.Count >= 1) Then
                            Return Nothing
                        End If

                        '2. Si no existe crearlo con la información del XML
                        Dim SuppliersBookDataset As New CLS_BookDataset("eSupplier", "1 > 2", Transaction)
                        Dim SupplierRow As DataRow = SuppliersBookDataset.HeaderTable.NewRow()
                        SupplierRow("Referencia") = Funciones.sqlEscape(oComprobante.Emisor.DomicilioFiscal.referencia)
                        SupplierRow("RFC") = Funciones.sqlEscape(oComprobante.Emisor.rfc)
                        SupplierRow("RazonSocial") = Funciones.sqlEscape(oComprobante.Emisor.nombre)
                        SupplierRow("NombreComercial") = Funciones.sqlEscape(oComprobante.Emisor.nombre)
                        SupplierRow("Calle") = Funciones.sqlEscape(oComprobante.Emisor.DomicilioFiscal.calle)
                        SupplierRow("NoExterior") = Funciones.sqlEscape(oComprobante.Emisor.DomicilioFiscal.noExterior)
                        SupplierRow("NoInterior") = Funciones.sqlEscape(oComprobante.Emisor.DomicilioFiscal.noInterior)
                        SupplierRow("Colonia") = Funciones.sqlEscape(oComprobante.Emisor.DomicilioFiscal.colonia)
                        SupplierRow("Localidad") = Funciones.sqlEscape(oComprobante.Emisor.DomicilioFiscal.localidad)
                        SupplierRow("Municipio") = Funciones.sqlEscape(oComprobante.Emisor.DomicilioFiscal.municipio)
                        SupplierRow("Estado") = Funciones.sqlEscape(oComprobante.Emisor.DomicilioFiscal.estado)
                        SupplierRow("Pais") = Funciones.sqlEscape(oComprobante.Emisor.DomicilioFiscal.pais)
                        SupplierRow("CodigoPostal") = Funciones.sqlEscape(oComprobante.Emisor.DomicilioFiscal.codigoPostal)
                        SuppliersBookDataset.HeaderTable.Rows.Add(SupplierRow)

                        Return SuppliersBookDataset
                    End If
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            ElseIf (InStr(1, xmlContent, "version=""3.3", CompareMethod.Binary) Or InStr(1, xmlContent, "Version=""3.3", CompareMethod.Binary)) Then
                Try
                    If (Not [String].IsNullOrEmpty(XmlPath)) Then
                        'Instanciar comprobante
                        Dim oComprobante As cfdv3_3.Comprobante = cfdv3_3.Comprobante.LoadFromFile(XmlPath)
                        Dim suppliers As List(Of CLS_SupplierInfo) = New CLS_SupplierBAL().FindBy(New CLS_SupplierInfo With {.RFC = oComprobante.Emisor.Rfc}, Transaction)
                        '1. Buscar el RFC en el maestro de Proveedores
                        If (suppliers IsNot Nothing AndAlso suppliers.Count >= 1) Then
                            Return Nothing
                        End If
                        '2. Si no existe crearlo con la información del XML
                        Dim SuppliersBookDataset As New CLS_BookDataset("eSupplier", "1 > 2", Transaction)
                        Dim SupplierRow As DataRow = SuppliersBookDataset.HeaderTable.NewRow()
                        SupplierRow("Referencia") = ""
                        SupplierRow("RFC") = oComprobante.Emisor.Rfc
                        SupplierRow("RazonSocial") = oComprobante.Emisor.Nombre
                        SupplierRow("NombreComercial") = oComprobante.Emisor.Nombre
                        SupplierRow("Calle") = ""
                        SupplierRow("NoExterior") = ""
                        SupplierRow("NoInterior") = ""
                        SupplierRow("Colonia") = ""
                        SupplierRow("Localidad") = ""
                        SupplierRow("Municipio") = ""
                        SupplierRow("Estado") = ""
                        SupplierRow("Pais") = ""
                        SupplierRow("CodigoPostal") = ""
                        SuppliersBookDataset.HeaderTable.Rows.Add(SupplierRow)
                        Return SuppliersBookDataset
                    End If

                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Writes the new supplier only when a row was produced; otherwise it does nothing.
        ''' </summary>
        Public Overloads Function SaveSupplier(XmlPath As String) As Integer
            Dim SupplierDataset As CLS_BookDataset = Me.GetSupplierFromXML(XmlPath)
            If SupplierDataset IsNot Nothing AndAlso SupplierDataset.HeaderTable IsNot Nothing AndAlso SupplierDataset.HeaderTable.Rows.Count > 0 Then
                SupplierDataset.Update()
            End If
        End Function

        ''' <summary>
        ''' Transaction-bound version: the lookup and the Update share the caller's transaction.
        ''' </summary>
        Public Overloads Function SaveSupplier(XmlPath As String, Transaction As CLS_SqlCommandWithTransaction) As Integer
            Dim SupplierDataset As CLS_BookDataset = Me.GetSupplierFromXML(XmlPath, Transaction)
            If SupplierDataset IsNot Nothing AndAlso SupplierDataset.HeaderTable IsNot Nothing AndAlso SupplierDataset.HeaderTable.Rows.Count > 0 Then
                SupplierDataset.Update(Transaction)
            End If
        End Function

        ''' <summary>
        ''' Batch merge for suppliers, keyed on RFC. It follows the same rule as SaveClient of
        ''' replacing an empty batch, and it returns -1 whether or not a row was added.
        ''' </summary>
        Public Overloads Function SaveSupplier(XmlPath As String, ByRef BookDataSet As CLS_BookDataset) As Integer
            Dim SupplierDataset As CLS_BookDataset = Me.GetSupplierFromXML(XmlPath)

            If BookDataSet IsNot Nothing AndAlso BookDataSet.HeaderTable IsNot Nothing AndAlso BookDataSet.HeaderTable.Rows.Count > 0 Then
                If SupplierDataset IsNot Nothing AndAlso SupplierDataset.HeaderTable IsNot Nothing AndAlso SupplierDataset.HeaderTable.Rows.Count > 0 Then
                    'VERIFICAMOS SI YA EXISTE EN EL DATASET
                    Dim row As DataRow = BookDataSet.HeaderTable.NewRow()
                    For Each column As DataColumn In SupplierDataset.HeaderTable.Columns()
                        row(column.ColumnName) = SupplierDataset.HeaderTable.Rows(0)(column.ColumnName)
                    Next

                    ' Example: the batch holds issuer E1. A second invoice from E1 finds one row
                    ' here and is skipped, while an invoice from E2 finds none and is appended.
                    Dim SupplierRows() As DataRow = BookDataSet.HeaderTable.Select("RFC = '" + row("RFC") + "'")
                    If SupplierRows Is Nothing OrElse SupplierRows.Count < 1 Then
                        BookDataSet.HeaderTable.Rows.Add(row)
                    End If
                End If
            Else
                BookDataSet = SupplierDataset
            End If

            Return -1
        End Function
    End Class

    ''' <summary>
    ''' Helper for workers on payroll receipts. Its Save paths build eEmployee rows from the payroll
    ''' complement through GetEmployeeFromXML. GetTrabajadorFromXML builds eTrabajador rows from the
    ''' receiver alone.
    ''' </summary>
    Public Class eTrabajador
        Inherits Client

        ''' <summary>
        ''' Description and lookup name of the worker view. The next constant is the code of its
        ''' subset.
        ''' </summary>
        Public Const eTrabajador_Guardata As String = "eTrabajador_Guardata_View"
        Public Const SubsetCode As String = "eTrabajador_Guardata_Subset"

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Saves the eTrabajador view with the shared six-field layout (Coord_Y 5 to 105, RFC and
        ''' RazonSocial read-only) and returns its Id. The read-only test uses Or rather than
        ''' OrElse; with two plain string comparisons the result is the same.
        ''' </summary>
        Public Overloads Function GetOrCreateeTrabajador_GuardataView() As Integer
            Dim eTrabajadorTemplate As New CLS_View With {.ConnectionString = ConnectionString}
            Dim TrabajadorBook As CLS_BookInfo = (New CLS_Book With {.ConnectionString = ConnectionString}).GetBook("eTrabajador")
            Dim TrabajadorTemplate As New CLS_Template(TrabajadorBook.TemplateId)
            Dim eTrabajadorNewTemplate As New CLS_Template(eTrabajador_Guardata)

            eTrabajadorTemplate.Description = eTrabajador_Guardata
            eTrabajadorTemplate.Fields = TrabajadorTemplate.Fields
            eTrabajadorTemplate.BookId = TrabajadorBook.Id
            eTrabajadorTemplate.ParentTemplate = TrabajadorTemplate.Id

            If eTrabajadorNewTemplate IsNot Nothing AndAlso eTrabajadorNewTemplate.Id > 0 Then
                eTrabajadorTemplate.Id = eTrabajadorNewTemplate.Id
            End If

            Dim fields() As String = {"RFC", "RazonSocial", "CveCtaContable", "DescCtaContable", "Departamento", "DescDepartamento"}

            For Each eTrabajadorTemplateField As CLS_Template_Fields In eTrabajadorTemplate.Fields

                If fields.Contains(eTrabajadorTemplateField.FieldName) Then
                    Select Case eTrabajadorTemplateField.FieldName
                        Case "RFC"
                            eTrabajadorTemplateField.Coord_Y = 5
                            eTrabajadorTemplateField.TabIndex = 1
                            eTrabajadorTemplateField.Hide = False
                        Case "RazonSocial"
                            eTrabajadorTemplateField.Coord_Y = 25
                            eTrabajadorTemplateField.TabIndex = 2
                            eTrabajadorTemplateField.Hide = False
                            eTrabajadorTemplateField.Width = 112
                        Case "CveCtaContable"
                            eTrabajadorTemplateField.Coord_Y = 45
                            eTrabajadorTemplateField.TabIndex = 3
                            eTrabajadorTemplateField.Hide = False
                        Case "DescCtaContable"
                            eTrabajadorTemplateField.Coord_Y = 65
                            eTrabajadorTemplateField.TabIndex = 4
                            eTrabajadorTemplateField.Hide = False
                        Case "Departamento"
                            eTrabajadorTemplateField.Coord_Y = 85
                            eTrabajadorTemplateField.TabIndex = 5
                            eTrabajadorTemplateField.Hide = False
                        Case "DescDepartamento"
                            eTrabajadorTemplateField.Coord_Y = 105
                            eTrabajadorTemplateField.TabIndex = 6
                            eTrabajadorTemplateField.Hide = False
                    End Select
                    eTrabajadorTemplateField.Coord_X = 5
                    If eTrabajadorTemplateField.FieldName = "RFC" Or eTrabajadorTemplateField.FieldName = "RazonSocial" Then
                        eTrabajadorTemplateField.Read_Only = True
                    End If
                Else
                    eTrabajadorTemplateField.Hide = True
                End If
            Next

            eTrabajadorTemplate.Id = eTrabajadorTemplate.Save()
            Return eTrabajadorTemplate.Id

        End Function

        ''' <summary>
        ''' Gets or creates the worker subset, titled "Trabajador". Returns Nothing when the
        ''' eTrabajador book is missing.
        ''' </summary>
        Public Function GetOrCreateDefaultSubset() As CLS_SubsetInfo

            Dim objSubset As New eBook.BusinessLayer.InternalBooks.CLS_SubSet With {.ConnectionString = ConnectionString}
            Dim objSubsetInfo As CLS_SubsetInfo = objSubset.GetSubSetConfiguration(SubsetCode)

            If (objSubsetInfo IsNot Nothing) Then
                Return objSubsetInfo
            Else
                Dim objBook As New CLS_Book With {.ConnectionString = ConnectionString}
                Dim bookId = objBook.GetId("eTrabajador")
                If (bookId > 0) Then
                    objSubsetInfo = New CLS_SubsetInfo With {.AllowEdit = True, .AllowDelete = True, .Code = SubsetCode, .DisplayEmailButton = True, .DisplayExcelButton = True, .DisplayPreviewButton = True, .SourceId = Me.GetOrCreateeTrabajador_GuardataView(), .AllowEditOnGrid = True, .SourceType = CLS_SubsetInfo.eSubSetSourceType.Templates, .Title = "Trabajador"}
                    objSubsetInfo.Id = objSubset.Save(objSubsetInfo)
                    Return objSubsetInfo
                Else
                    Return Nothing
                End If
            End If
        End Function

        ''' <summary>
        ''' Builds a one-row eTrabajador dataset from the receiver of a CFDI unless a Trabajador
        ''' record with that RFC exists. The existence query passes a CLS_ClientInfo with only RFC
        ''' set.
        ''' </summary>
        Public Overloads Function GetTrabajadorFromXML(ByVal XmlPath As String) As CLS_BookDataset
            Dim ComprobanteInfo As New CLS_ComprobanteInfo
            Dim IoXML As New CLS_IoXMLBAL
            ComprobanteInfo.CFDXML = IoXML.ReadTextFile(XmlPath, Nothing)
            Dim xmlContent As String = ComprobanteInfo.CFDXML
            If (InStr(1, xmlContent, "version=""3.2", CompareMethod.Binary) Or InStr(1, xmlContent, "Version=""3.2", CompareMethod.Binary)) Then
                Try
                    If (Not [String].IsNullOrEmpty(XmlPath)) Then
                        'Instanciar comprobante
                        Dim oComprobante As cfdv3_2.Comprobante = cfdv3_2.Comprobante.LoadFromFile(XmlPath)
                        Dim TrabajadorBAL As New Trabajador With {.ConnectionString = ConnectionString}
                        ' Any matching worker ends the method with Nothing.
                        Dim trabajadores = TrabajadorBAL.FindBy(New CLS_ClientInfo() With {.RFC = oComprobante.Receptor.rfc})
                        '1. Buscar el RFC en el maestro de clientes
                        If (trabajadores IsNot Nothing AndAlso trabajadores.Count >= 1) Then
                            Return Nothing
                        End If
                        '2. Si no existe crearlo con la información del XML
                        Dim TrabajadoresBookDataset As New CLS_BookDataset("eTrabajador", "1 > 2", Nothing, ConnectionString)
                        Dim TrabajadorRow As DataRow = TrabajadoresBookDataset.HeaderTable.NewRow()
                        TrabajadorRow("Referencia") = oComprobante.Receptor.Domicilio.referencia
                        TrabajadorRow("RFC") = oComprobante.Receptor.rfc
                        TrabajadorRow("RazonSocial") = oComprobante.Receptor.nombre
                        TrabajadorRow("NombreComercial") = oComprobante.Receptor.nombre
                        TrabajadorRow("Calle") = oComprobante.Receptor.Domicilio.calle
                        TrabajadorRow("NoExterior") = oComprobante.Receptor.Domicilio.noExterior
                        TrabajadorRow("NoInterior") = oComprobante.Receptor.Domicilio.noInterior
                        TrabajadorRow("Colonia") = oComprobante.Receptor.Domicilio.colonia
                        TrabajadorRow("Localidad") = oComprobante.Receptor.Domicilio.localidad
                        TrabajadorRow("Municipio") = oComprobante.Receptor.Domicilio.municipio
                        TrabajadorRow("Estado") = oComprobante.Receptor.Domicilio.estado
                        TrabajadorRow("Pais") = oComprobante.Receptor.Domicilio.pais
                        TrabajadorRow("CodigoPostal") = oComprobante.Receptor.Domicilio.codigoPostal
                        TrabajadoresBookDataset.HeaderTable.Rows.Add(TrabajadorRow)
                        Return TrabajadoresBookDataset
                    End If
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            ElseIf (InStr(1, xmlContent, "version=""3.3", CompareMethod.Binary) Or InStr(1, xmlContent, "Version=""3.3", CompareMethod.Binary)) Then
                Try
                    If (Not [String].IsNullOrEmpty(XmlPath)) Then
                        'Instanciar comprobante
                        Dim oComprobante As cfdv3_3.Comprobante = cfdv3_3.Comprobante.LoadFromFile(XmlPath)
                        Dim TrabajadorBAL As New Trabajador With {.ConnectionString = ConnectionString}
                        Dim trabajadores = TrabajadorBAL.FindBy(New CLS_ClientInfo() With {.RFC = oComprobante.Receptor.Rfc})
                        '1. Buscar el RFC en el maestro de clientes
                        If (trabajadores IsNot Nothing AndAlso trabajadores.Count >= 1) Then
                            Return Nothing
                        End If
                        '2. Si no existe crearlo con la información del XML
                        Dim TrabajadoresBookDataset As New CLS_BookDataset("eTrabajador", "1 > 2", Nothing, ConnectionString)
                        Dim TrabajadorRow As DataRow = TrabajadoresBookDataset.HeaderTable.NewRow()
                        'la versión actual del Cfdi ya no traerá el nodo receptor.domicilio
                        TrabajadorRow("Referencia") = ""
                        TrabajadorRow("RFC") = oComprobante.Receptor.Rfc
                        TrabajadorRow("RazonSocial") = oComprobante.Receptor.Nombre
                        TrabajadorRow("NombreComercial") = oComprobante.Receptor.Nombre
                        TrabajadorRow("Calle") = ""
                        TrabajadorRow("NoExterior") = ""
                        TrabajadorRow("NoInterior") = ""
                        TrabajadorRow("Colonia") = ""
                        TrabajadorRow("Localidad") = ""
                        TrabajadorRow("Municipio") = ""
                        TrabajadorRow("Estado") = ""
                        ' Pais takes the receiver's ResidenciaFiscal. It is the only value in the
                        ' 3.3 row, apart from RFC and name, that comes from the XML.
                        TrabajadorRow("Pais") = oComprobante.Receptor.ResidenciaFiscal
                        TrabajadorRow("CodigoPostal") = ""
                        TrabajadoresBookDataset.HeaderTable.Rows.Add(TrabajadorRow)
                        Return TrabajadoresBookDataset
                    End If

                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Builds a one-row eEmployee dataset from a payroll CFDI. It combines the invoice's
        ''' receiver and issuer with the Receptor data of the payroll complement. Returns Nothing
        ''' when neither version string is found or when an employee with the same NumEmpleado
        ''' already exists. Any failure is rethrown with only its message.
        ''' </summary>
        Public Function GetEmployeeFromXML(ByVal XmlPath As String) As CLS_BookDataset
            Dim ComprobanteInfo As New CLS_ComprobanteInfo
            Dim IoXML As New CLS_IoXMLBAL
            ComprobanteInfo.CFDXML = IoXML.ReadTextFile(XmlPath, Nothing)
            Dim xmlContent As String = ComprobanteInfo.CFDXML
            Try
                Dim RFC As String = String.Empty
                Dim Nombre As String = String.Empty
                Dim EmisorRFC As String = String.Empty
                Dim EmisorNombre As String = String.Empty
                Dim metodoPago As String = String.Empty
                ' Declared without a type, so the members used below are resolved at run time.
                ' This lets one variable hold either the 3.2 or the 3.3 Comprobante class.
                Dim ComprobanteObject
                ' Version 3.2 uses lower-case property names (rfc, nombre, metodoDePago) and 3.3
                ' uses capitalised ones (Rfc, Nombre, MetodoPago). Each value is copied only when
                ' non-empty; otherwise it stays String.Empty.
                If (InStr(1, xmlContent, "version=""3.2", CompareMethod.Binary) Or InStr(1, xmlContent, "Version=""3.2", CompareMethod.Binary)) Then
                    ComprobanteObject = cfdv3_2.Comprobante.LoadFromFile(XmlPath)
                    If Not [String].IsNullOrEmpty(ComprobanteObject.Receptor.rfc) Then
                        RFC = ComprobanteObject.Receptor.rfc
                    End If
                    If Not [String].IsNullOrEmpty(ComprobanteObject.Receptor.nombre) Then
                        Nombre = ComprobanteObject.Receptor.nombre
                    End If
                    If Not [String].IsNullOrEmpty(ComprobanteObject.Emisor.rfc) Then
                        EmisorRFC = ComprobanteObject.Emisor.rfc
                    End If
                    If Not [String].IsNullOrEmpty(ComprobanteObject.Emisor.nombre) Then
                        EmisorNombre = ComprobanteObject.Emisor.nombre
                    End If
                    If Not [String].IsNullOrEmpty(ComprobanteObject.metodoDePago) Then
                        metodoPago = ComprobanteObject.metodoDePago
                    End If
                End If

                ' This is a separate If, not an ElseIf. When a file contains both version strings,
                ' the 3.3 load replaces the 3.2 object and overwrites the values already read.
                If (InStr(1, xmlContent, "version=""3.3", CompareMethod.Binary) Or InStr(1, xmlContent, "Version=""3.3", CompareMethod.Binary)) Then
                    ComprobanteObject = cfdv3_3.Comprobante.LoadFromFile(XmlPath)
                    If Not [String].IsNullOrEmpty(ComprobanteObject.Receptor.Rfc) Then
                        RFC = ComprobanteObject.Receptor.Rfc
                    End If
                    If Not [String].IsNullOrEmpty(ComprobanteObject.Receptor.Nombre) Then
                        Nombre = ComprobanteObject.Receptor.Nombre
                    End If
                    If Not [String].IsNullOrEmpty(ComprobanteObject.Emisor.Rfc) Then
                        EmisorRFC = ComprobanteObject.Emisor.Rfc
                    End If
                    If Not [String].IsNullOrEmpty(ComprobanteObject.Emisor.Nombre) Then
                        EmisorNombre = ComprobanteObject.Emisor.Nombre
                    End If
                    If Not [String].IsNullOrEmpty(ComprobanteObject.MetodoPago) Then
                        metodoPago = ComprobanteObject.MetodoPago
                    End If
                End If

                ' If neither block ran, the object is still Nothing and there is no employee to
                ' build.
                If ComprobanteObject Is Nothing Then
                    Return Nothing
                End If
                Dim employeeBAL As New DefaultBooks.CLS_EmployeeBAL With {
                    .ConnectionString = ConnectionString
                    }
                ' The condition "1 > 2" can never be true, so the eEmployee dataset starts with
                ' its columns and no rows.
                Dim employeeBookDataset As New CLS_BookDataset("eEmployee", "1 > 2", Nothing, ConnectionString)
                Dim employeeRow As DataRow = employeeBookDataset.HeaderTable.NewRow()
                ' CreateReceptorNominaObject reads the payroll complement from Complemento.Any.
                ' All worker-specific columns below come from its Receptor.
                Dim nominaInfo As CFDLib.Entities.Complementos.Nomina12.NominaEntity = New CLS_ReciboBAL().CreateReceptorNominaObject(ComprobanteObject.Complemento.Any)
                ' Each column is set only when its value is non-empty. Otherwise the column keeps
                ' the new row's default instead of receiving an empty string.
                If Not [String].IsNullOrEmpty(RFC) Then
                    employeeRow("RFC") = RFC
                End If
                If Not [String].IsNullOrEmpty(Nombre) Then
                    employeeRow("Nombre") = Nombre
                End If
                If Not [String].IsNullOrEmpty(nominaInfo.Receptor.Curp) Then
                    employeeRow("Curp") = nominaInfo.Receptor.Curp
                End If
                If Not [String].IsNullOrEmpty(nominaInfo.Receptor.NumEmpleado) Then
                    employeeRow("NumEmpleado") = nominaInfo.Receptor.NumEmpleado
                End If
                If Not [String].IsNullOrEmpty(nominaInfo.Receptor.Departamento) Then
                    employeeRow("Departamento") = nominaInfo.Receptor.Departamento
                End If
                If Not [String].IsNullOrEmpty(nominaInfo.Receptor.Puesto) Then
                    employeeRow("Puesto") = nominaInfo.Receptor.Puesto
                End If
                If Not [String].IsNullOrEmpty(nominaInfo.Receptor.Antigüedad) Then
                    ' The column is named Antiguedad without the diaeresis, while the source
                    ' property is Antigüedad.
                    employeeRow("Antiguedad") = nominaInfo.Receptor.Antigüedad
                End If
                If Not [String].IsNullOrEmpty(nominaInfo.Receptor.NumSeguridadSocial) Then
                    employeeRow("NumSeguridadSocial") = nominaInfo.Receptor.NumSeguridadSocial
                End If
                If Not [String].IsNullOrEmpty(nominaInfo.Receptor.RiesgoPuesto) Then
                    employeeRow("RiesgoPuesto") = nominaInfo.Receptor.RiesgoPuesto
                End If
                If Not [String].IsNullOrEmpty(nominaInfo.Receptor.TipoRegimen) Then
                    employeeRow("TipoRegimen") = nominaInfo.Receptor.TipoRegimen
                End If
                If Not [String].IsNullOrEmpty(nominaInfo.Receptor.TipoJornada) Then
                    employeeRow("TipoJornada") = nominaInfo.Receptor.TipoJornada
                End If
                If Not [String].IsNullOrEmpty(nominaInfo.Receptor.TipoContrato) Then
                    employeeRow("TipoContrato") = nominaInfo.Receptor.TipoContrato
                End If
                If Not [String].IsNullOrEmpty(nominaInfo.Receptor.Sindicalizado) Then
                    employeeRow("Sindicalizado") = nominaInfo.Receptor.Sindicalizado
                End If
                If Not [String].IsNullOrEmpty(nominaInfo.Receptor.FechaInicioRelLaboral) Then
                    ' FechaInicioRelLaboral holds a date, and year 1 is what an unset DateTime
                    ' contains. Such a value is treated as "no start date" and is not stored.
                    If nominaInfo.Receptor.FechaInicioRelLaboral.Year <> 1 Then
                        employeeRow("FechaInicioRelLaboral") = nominaInfo.Receptor.FechaInicioRelLaboral
                    End If
                End If
                If Not [String].IsNullOrEmpty(nominaInfo.Receptor.PeriodicidadPago) Then
                    employeeRow("PeriodicidadPago") = nominaInfo.Receptor.PeriodicidadPago
                End If
                If Not [String].IsNullOrEmpty(nominaInfo.Receptor.SalarioBaseCotApor) Then
                    employeeRow("SalarioBaseCotApor") = nominaInfo.Receptor.SalarioBaseCotApor
                End If
                If Not [String].IsNullOrEmpty(nominaInfo.Receptor.SalarioDiarioIntegrado) Then
                    employeeRow("SalarioDiarioIntegrado") = nominaInfo.Receptor.SalarioDiarioIntegrado
                End If
                If Not [String].IsNullOrEmpty(nominaInfo.Receptor.CuentaBancaria) Then
                    employeeRow("CuentaBancaria") = nominaInfo.Receptor.CuentaBancaria
                End If
                If Not [String].IsNullOrEmpty(nominaInfo.Receptor.Banco) Then
                    employeeRow("Banco") = nominaInfo.Receptor.Banco
                End If
                If Not [String].IsNullOrEmpty(nominaInfo.Receptor.ClaveEntFed) Then
                    employeeRow("ClaveEntFed") = nominaInfo.Receptor.ClaveEntFed
                End If
                If Not [String].IsNullOrEmpty(EmisorRFC) Then
                    ' RFCEmpresa and RazonSocial describe the employer, taken from the invoice
                    ' issuer. RFC and Nombre above are the employee's own values from the
                    ' receiver.
                    employeeRow("RFCEmpresa") = EmisorRFC
                End If
                If Not [String].IsNullOrEmpty(EmisorNombre) Then
                    employeeRow("RazonSocial") = EmisorNombre
                End If
                If Not [String].IsNullOrEmpty(metodoPago) Then
                    employeeRow("MetodoDePago") = metodoPago
                End If
                employeeRow("EstatusMigracionEspirit") = 0
                ' The complement's Emisor is checked for Nothing as well as for an empty value
                ' before RegistroPatronal is copied.
                If Not nominaInfo.Emisor Is Nothing AndAlso Not [String].IsNullOrEmpty(nominaInfo.Emisor.RegistroPatronal) Then
                    employeeRow("RegistroPatronal") = nominaInfo.Emisor.RegistroPatronal
                End If
                ' The duplicate test runs only after the row is filled, and it uses NumEmpleado
                ' rather than RFC. An existing employee whose Id is above zero causes the row to
                ' be discarded and Nothing to be returned.
                Dim employee As CLS_EmployeeInfo = employeeBAL.GetEmployeeByNumEmpleado(nominaInfo.Receptor.NumEmpleado)
                If Not employee Is Nothing AndAlso employee.Id > 0 Then
                    Return Nothing
                End If
                ' The row is added only at this point, so a discarded duplicate leaves the dataset
                ' empty.
                employeeBookDataset.HeaderTable.Rows.Add(employeeRow)
                Return employeeBookDataset
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Saves the row from GetEmployeeFromXML, so this writes to the eEmployee book. Nothing
        ''' happens when that employee number already exists.
        ''' </summary>
        Public Overloads Function SaveTrabajador(XmlPath As String) As Integer
            Dim TrabajadorDataset As CLS_BookDataset = Me.GetEmployeeFromXML(XmlPath)
            If TrabajadorDataset IsNot Nothing AndAlso TrabajadorDataset.HeaderTable IsNot Nothing AndAlso TrabajadorDataset.HeaderTable.Rows.Count > 0 Then
                TrabajadorDataset.Update()
            End If
        End Function

        ''' <summary>
        ''' Batch merge for employees, with duplicates detected by NumEmpleado instead of RFC.
        ''' Example: two receipts for employee number 15 in one batch add a single row, and a
        ''' receipt for number 16 is appended. An empty or Nothing batch is replaced by this XML's
        ''' dataset.
        ''' </summary>
        Public Overloads Function SaveTrabajador(XmlPath As String, ByRef BookDataSet As CLS_BookDataset) As Boolean
            Dim TrabajadorDataset As CLS_BookDataset = Me.GetEmployeeFromXML(XmlPath)

            If BookDataSet IsNot Nothing AndAlso BookDataSet.HeaderTable IsNot Nothing AndAlso BookDataSet.HeaderTable.Rows.Count > 0 Then
                If TrabajadorDataset IsNot Nothing AndAlso TrabajadorDataset.HeaderTable IsNot Nothing AndAlso TrabajadorDataset.HeaderTable.Rows.Count > 0 Then
                    'VERIFICAMOS SI YA EXISTE EN EL DATASET
                    Dim row As DataRow = BookDataSet.HeaderTable.NewRow()
                    For Each column As DataColumn In TrabajadorDataset.HeaderTable.Columns()
                        row(column.ColumnName) = TrabajadorDataset.HeaderTable.Rows(0)(column.ColumnName)
                    Next

                    Dim TrabajadorRows() As DataRow = BookDataSet.HeaderTable.Select("NumEmpleado = '" + row("NumEmpleado") + "'")
                    If TrabajadorRows Is Nothing OrElse TrabajadorRows.Count < 1 Then
                        BookDataSet.HeaderTable.Rows.Add(row)
                    End If
                End If
            Else
                BookDataSet = TrabajadorDataset
            End If

            Return True
        End Function
    End Class

    ''' <summary>
    ''' Helper for the product book. It turns an invoice's concept lines into new eProduct rows, one
    ''' for each product code the catalogue does not yet hold.
    ''' </summary>
    Public Class eProduct
        Inherits CLS_ProductBAL

        ''' <summary>
        ''' Description and lookup name of the product view. The next constant is the code of its
        ''' subset.
        ''' </summary>
        Public Const eProduct_Guardata As String = "eProduct_Guardata_View"
        Public Const SubsetCode As String = "eProduct_Guardata_Subset"

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Saves the eProduct view with seven visible fields stacked from Coord_Y 5 to 125 in steps
        ''' of 20: Clave, RFCProveedor, Descripcion, then the accounting and department pairs. Clave
        ''' and Descripcion are read-only and Descripcion is 112 wide. Returns the view's Id.
        ''' </summary>
        Public Overloads Function GetOrCreateeProduct_GuardataView() As Integer
            Dim eProductTemplate As New CLS_View With {.ConnectionString = ConnectionString}
            Dim ProductBook As CLS_BookInfo = (New CLS_Book With {.ConnectionString = ConnectionString}).GetBook("eProduct")
            Dim ProductTemplate As New CLS_Template(ProductBook.TemplateId)
            Dim eProductNewTemplate As New CLS_Template(eProduct_Guardata)

            eProductTemplate.Description = eProduct_Guardata
            eProductTemplate.Fields = ProductTemplate.Fields
            eProductTemplate.BookId = ProductBook.Id
            eProductTemplate.ParentTemplate = ProductTemplate.Id

            If eProductNewTemplate IsNot Nothing AndAlso eProductNewTemplate.Id > 0 Then
                eProductTemplate.Id = eProductNewTemplate.Id
            End If

            Dim fields() As String = {"Clave", "RFCProveedor", "Descripcion", "CveCtaContable", "DescCtaContable", "Departamento", "DescDepartamento"}

            For Each eProductTemplateField As CLS_Template_Fields In eProductTemplate.Fields

                If fields.Contains(eProductTemplateField.FieldName) Then
                    Select Case eProductTemplateField.FieldName
                        Case "Clave"
                            eProductTemplateField.Coord_Y = 5
                            eProductTemplateField.TabIndex = 1
                            eProductTemplateField.Hide = False
                        Case "RFCProveedor"
                            eProductTemplateField.Coord_Y = 25
                            eProductTemplateField.TabIndex = 2
                            eProductTemplateField.Hide = False
                        Case "Descripcion"
                            eProductTemplateField.Coord_Y = 45
                            eProductTemplateField.TabIndex = 3
                            eProductTemplateField.Hide = False
                            eProductTemplateField.Width = 112
                        Case "CveCtaContable"
                            eProductTemplateField.Coord_Y = 65
                            eProductTemplateField.TabIndex = 4
                            eProductTemplateField.Hide = False
                        Case "DescCtaContable"
                            eProductTemplateField.Coord_Y = 85
                            eProductTemplateField.TabIndex = 5
                            eProductTemplateField.Hide = False
                        Case "Departamento"
                            eProductTemplateField.Coord_Y = 105
                            eProductTemplateField.TabIndex = 6
                            eProductTemplateField.Hide = False
                        Case "DescDepartamento"
                            eProductTemplateField.Coord_Y = 125
                            eProductTemplateField.TabIndex = 7
                            eProductTemplateField.Hide = False
                    End Select
                    eProductTemplateField.Coord_X = 5
                    If eProductTemplateField.FieldName = "Clave" OrElse eProductTemplateField.FieldName = "Descripcion" Then
                        eProductTemplateField.Read_Only = True
                    End If
                Else
                    eProductTemplateField.Hide = True
                End If
            Next

            eProductTemplate.Id = eProductTemplate.Save()
            Return eProductTemplate.Id

        End Function

        ''' <summary>
        ''' Gets or creates the product subset, titled "Productos". Returns Nothing when the
        ''' eProduct book is missing.
        ''' </summary>
        Public Function GetOrCreateDefaultSubset() As CLS_SubsetInfo
            Dim objSubset As New eBook.BusinessLayer.InternalBooks.CLS_SubSet With {.ConnectionString = ConnectionString}
            Dim objSubsetInfo As CLS_SubsetInfo = objSubset.GetSubSetConfiguration(SubsetCode)

            If (objSubsetInfo IsNot Nothing) Then
                Return objSubsetInfo
            Else
                Dim objBook As New CLS_Book With {.ConnectionString = ConnectionString}
                Dim bookId = objBook.GetId("eProduct")
                If (bookId > 0) Then
                    objSubsetInfo = New CLS_SubsetInfo With {.AllowEdit = True, .AllowDelete = True, .Code = SubsetCode, .DisplayEmailButton = True, .DisplayExcelButton = True, .DisplayPreviewButton = True, .SourceId = Me.GetOrCreateeProduct_GuardataView(), .AllowEditOnGrid = True, .SourceType = CLS_SubsetInfo.eSubSetSourceType.Templates, .Title = "Productos"}
                    objSubsetInfo.Id = objSubset.Save(objSubsetInfo)
                    Return objSubsetInfo
                Else
                    Return Nothing
                End If
            End If
        End Function

        ''' <summary>
        ''' Collects an invoice's concept lines into new eProduct rows. It skips codes the catalogue
        ''' already has and codes repeated within the same invoice. This overload checks the
        ''' catalogue with a single FindByCodes query covering all codes, instead of one query per
        ''' concept.
        ''' </summary>
        Public Overloads Function GetProductFromXML(ByVal XmlPath As String) As CLS_BookDataset
            Dim ComprobanteInfo As New CLS_ComprobanteInfo
            Dim IoXML As New CLS_IoXMLBAL
            ComprobanteInfo.CFDXML = IoXML.ReadTextFile(XmlPath, Nothing)
            Dim xmlContent As String = ComprobanteInfo.CFDXML
            If (InStr(1, xmlContent, "version=""3.2", CompareMethod.Binary) Or InStr(1, xmlContent, "Version=""3.2", CompareMethod.Binary)) Then
                Try
                    If (Not [String].IsNullOrEmpty(XmlPath)) Then

                        'Instanciar comprobante
                        Dim oComprobante As cfdv3_2.Comprobante = cfdv3_2.Comprobante.LoadFromFile(XmlPath)
                        Dim ProductsBookDataset As New CLS_BookDataset("eProduct", "1 > 2", Nothing, ConnectionString)
                        ' Codes holds each distinct code once. Contains is case-sensitive, so "A1"
                        ' and "a1" are both sent to FindByCodes.
                        Dim Codes As New List(Of String)
                        For Each concept As cfdv3_2.ComprobanteConcepto In oComprobante.Conceptos
                            ' The escaped code is written back into the concept, so the second
                            ' loop reads the same value that went into the query.
                            concept.noIdentificacion = Funciones.sqlEscape(concept.noIdentificacion)
                            ' An empty noIdentificacion falls back to "Sin clasificar", so all
                            ' concepts without a code share one product.
                            Dim tmp As String = If([String].IsNullOrEmpty(concept.noIdentificacion), "Sin clasificar", concept.noIdentificacion)
                            If (Not Codes.Contains(tmp)) Then
                                Codes.Add(tmp)
                            End If
                        Next

                        ' The result is used through Exists below, so FindByCodes has to return a
                        ' list, possibly empty, and not Nothing.
                        Dim CodesProducts As List(Of CLS_ProductInfo) = New CLS_ProductBAL With {.ConnectionString = ConnectionString}.FindByCodes(Codes)

                        For Each concept As cfdv3_2.ComprobanteConcepto In oComprobante.Conceptos
                            Dim tmp As String = If([String].IsNullOrEmpty(concept.noIdentificacion), "Sin clasificar", concept.noIdentificacion)
                            ' The catalogue match ignores case through ToUpper. Example: concepts
                            ' "A1", "" and "a1" with "A1" in the catalogue give Codes = [A1, Sin
                            ' clasificar, a1]. Both A1 and a1 are skipped, and one "Sin
                            ' clasificar" row is added if that code is not stored.
                            If (Not CodesProducts.Exists(Function(x) x.Code.ToUpper() = tmp.ToUpper())) Then
                                ' Repeats within the invoice are dropped by an exact Clave match
                                ' against the rows added so far. The first concept's unit,
                                ' description and unit price are the ones kept.
                                Dim rows() As DataRow = ProductsBookDataset.HeaderTable.Select("Clave = '" + tmp + "'")
                                If (rows Is Nothing OrElse rows.Count <= 0) Then
                                    Dim ProductRow As DataRow = ProductsBookDataset.HeaderTable.NewRow()
                                    ProductRow("Clave") = tmp
                                    ProductRow("Medida") = concept.unidad
                                    ProductRow("Descripcion") = concept.descripcion
                                    ProductRow("ValorUnitario") = concept.valorUnitario
                                    ProductsBookDataset.HeaderTable.Rows.Add(ProductRow)
                                End If
                            End If
                        Next

                        Return ProductsBookDataset
                    End If
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            ElseIf (InStr(1, xmlContent, "version=""3.3", CompareMethod.Binary) Or InStr(1, xmlContent, "Version=""3.3", CompareMethod.Binary)) Then
                Try
                    If (Not [String].IsNullOrEmpty(XmlPath)) Then
                        'Instanciar comprobante
                        Dim oComprobante As cfdv3_3.Comprobante = cfdv3_3.Comprobante.LoadFromFile(XmlPath)
                        ' The 3.3 branch mirrors the 3.2 one, using the capitalised 3.3 property
                        ' names.
                        Dim ProductsBookDataset As New CLS_BookDataset("eProduct", "1 > 2", Nothing, ConnectionString)
                        Dim Codes As New List(Of String)
                        For Each concept As cfdv3_3.ComprobanteConcepto In oComprobante.Conceptos
                            concept.NoIdentificacion = Funciones.sqlEscape(concept.NoIdentificacion)
                            Dim tmp As String = If([String].IsNullOrEmpty(concept.NoIdentificacion), "Sin clasificar", concept.NoIdentificacion)
                            If (Not Codes.Contains(tmp)) Then
                                Codes.Add(tmp)
                            End If
                        Next

                        Dim CodesProducts As List(Of CLS_ProductInfo) = New CLS_ProductBAL With {.ConnectionString = ConnectionString}.FindByCodes(Codes)

                        For Each concept As cfdv3_3.ComprobanteConcepto In oComprobante.Conceptos
                            Dim tmp As String = If([String].IsNullOrEmpty(concept.NoIdentificacion), "Sin clasificar", concept.NoIdentificacion)
                            If (Not CodesProducts.Exists(Function(x) x.Code.ToUpper() = tmp.ToUpper())) Then
                                Dim rows() As DataRow = ProductsBookDataset.HeaderTable.Select("Clave = '" + tmp + "'")
                                If (rows Is Nothing OrElse rows.Count <= 0) Then
                                    ' In 3.3, concepts whose ClaveProdServ is "01010101" are not
                                    ' added as products, even when their code is new. This filter
                                    ' exists only in this overload.
                                    If (concept.ClaveProdServ <> "01010101") Then
                                        Dim ProductRow As DataRow = ProductsBookDataset.HeaderTable.NewRow()
                                        ProductRow("Clave") = tmp
                                        ProductRow("Medida") = concept.Unidad
                                        ProductRow("Descripcion") = concept.Descripcion
                                        ProductRow("ValorUnitario") = concept.ValorUnitario
                                        ProductsBookDataset.HeaderTable.Rows.Add(ProductRow)
                                    End If
                                End If
                            End If
                        Next

                        Return ProductsBookDataset
                    End If

                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Transaction form: each concept gets its own FindBy through the transaction and must
        ''' match Code exactly, with no case folding. Its 3.3 branch has no ClaveProdServ filter.
        ''' </summary>
        Public Overloads Function GetProductFromXML(ByVal XmlPath As String, ByVal Transaction As CLS_SqlCommandWithTransaction) As CLS_BookDataset
            Dim ComprobanteInfo As New CLS_ComprobanteInfo
            Dim IoXML As New CLS_IoXMLBAL
            ComprobanteInfo.CFDXML = IoXML.ReadTextFile(XmlPath, Nothing)
            Dim xmlContent As String = ComprobanteInfo.CFDXML
            If (InStr(1, xmlContent, "version=""3.2", CompareMethod.Binary) Or InStr(1, xmlContent, "Version=""3.2", CompareMethod.Binary)) Then
                Try
                    If (Not [String].IsNullOrEmpty(XmlPath)) Then

                        'Instanciar comprobante
                        Dim oComprobante As cfdv3_2.Comprobante = cfdv3_2.Comprobante.LoadFromFile(XmlPath)
                        Dim ProductsBookDataset As New CLS_BookDataset("eProduct", "1 > 2")
                        Dim Code As String = String.Empty
                        For Each concept As cfdv3_2.ComprobanteConcepto In oComprobante.Conceptos
                            concept.noIdentificacion = Funciones.sqlEscape(concept.noIdentificacion)
                            Code = concept.noIdentificacion
                            If ([String].IsNullOrEmpty(concept.noIdentificacion)) Then
                                Code = "Sin clasificar"
                            End If
                            Dim ProductBAL As New CLS_ProductBAL
                            Dim products As List(Of CLS_ProductInfo) = ProductBAL.FindBy(New CLS_ProductInfo With {.Code = Code}, Transaction)
                            If (products Is Nothing OrElse products.Count <= 0) Then
                                ' Repeats within the invoice are dropped by exact Clave, as in the
                                ' other overload.
                                Dim rows() As DataRow = ProductsBookDataset.HeaderTable.Select("Clave = '" + Code + "'")
                                If (rows Is Nothing OrElse rows.Count <= 0) Then
                                    Dim ProductRow As DataRow = ProductsBookDataset.HeaderTable.NewRow()
                                    ProductRow("Clave") = Code
                                    ProductRow("Medida") = concept.unidad
                                    ProductRow("Descripcion") = concept.descripcion
                                    ProductRow("ValorUnitario") = concept.valorUnitario
                                    ProductsBookDataset.HeaderTable.Rows.Add(ProductRow)
                                End If
                            End If
                        Next

                        Return ProductsBookDataset
                    End If
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            ElseIf (InStr(1, xmlContent, "version=""3.3", CompareMethod.Binary) Or InStr(1, xmlContent, "Version=""3.3", CompareMethod.Binary)) Then
                Try
                    If (Not [String].IsNullOrEmpty(XmlPath)) Then

                        'Instanciar comprobante
                        Dim oComprobante As cfdv3_3.Comprobante = cfdv3_3.Comprobante.LoadFromFile(XmlPath)
                        Dim ProductsBookDataset As New CLS_BookDataset("eProduct", "1 > 2")
                        Dim Code As String = String.Empty
                        For Each concept As cfdv3_3.ComprobanteConcepto In oComprobante.Conceptos
                            concept.NoIdentificacion = Funciones.sqlEscape(concept.NoIdentificacion)
                            Code = concept.NoIdentificacion
                            If ([String].IsNullOrEmpty(concept.NoIdentificacion)) Then
                                Code = "Sin clasificar"
                            End If
                            Dim ProductBAL As New CLS_ProductBAL
                            ' Here the match is exact, so "a1" and "A1" are treated as different
                            ' codes.
                            Dim products As List(Of CLS_ProductInfo) = ProductBAL.FindBy(New CLS_ProductInfo With {.Code = Code}, Transaction)
                            If (products Is Nothing OrElse products.Count <= 0) Then
                                Dim rows() As DataRow = ProductsBookDataset.HeaderTable.Select("Clave = '" + Code + "'")
                                If (rows Is Nothing OrElse rows.Count <= 0) Then
                                    Dim ProductRow As DataRow = ProductsBookDataset.HeaderTable.NewRow()
                                    ProductRow("Clave") = Code
                                    ProductRow("Medida") = concept.Unidad
                                    ProductRow("Descripcion") = concept.Descripcion
                                    ProductRow("ValorUnitario") = concept.ValorUnitario
                                    ProductsBookDataset.HeaderTable.Rows.Add(ProductRow)
                                End If
                            End If
                        Next

                        Return ProductsBookDataset
                    End If
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Writes the new products for one invoice directly. Nothing is written when every code is
        ''' already known.
        ''' </summary>
        Public Overloads Function SaveProduct(XmlPath As String) As Integer
            Dim ProductDataset As CLS_BookDataset = Me.GetProductFromXML(XmlPath)
            If ProductDataset IsNot Nothing AndAlso ProductDataset.HeaderTable IsNot Nothing AndAlso ProductDataset.HeaderTable.Rows.Count > 0 Then
                ProductDataset.Update()
            End If
        End Function

        ''' <summary>
        ''' Transaction-bound save: both the lookups and the Update use the caller's transaction.
        ''' </summary>
        Public Overloads Function SaveProduct(XmlPath As String, Transaction As CLS_SqlCommandWithTransaction) As Integer
            Dim ProductDataset As CLS_BookDataset = Me.GetProductFromXML(XmlPath, Transaction)
            If ProductDataset IsNot Nothing AndAlso ProductDataset.HeaderTable IsNot Nothing AndAlso ProductDataset.HeaderTable.Rows.Count > 0 Then
                ProductDataset.Update(Transaction)
            End If
        End Function

        ''' <summary>
        ''' Batch merge for products. Unlike the client and supplier merges, it copies every row of
        ''' this XML's dataset and adds each one unless its Clave is already in the batch. Example:
        ''' batch [A1, B2] plus new rows [B2, C3] gives [A1, B2, C3]. An empty or Nothing batch is
        ''' replaced outright.
        ''' </summary>
        Public Overloads Function SaveProduct(XmlPath As String, ByRef BookDataSet As CLS_BookDataset) As Boolean
            Dim ProductDataset As CLS_BookDataset = Me.GetProductFromXML(XmlPath)

            If BookDataSet IsNot Nothing AndAlso BookDataSet.HeaderTable IsNot Nothing AndAlso BookDataSet.HeaderTable.Rows.Count > 0 Then
                If ProductDataset IsNot Nothing AndAlso ProductDataset.HeaderTable IsNot Nothing AndAlso ProductDataset.HeaderTable.Rows.Count > 0 Then
                    'VERIFICAMOS SI YA EXISTE EN EL DATASET
                    For Each sourceRow As DataRow In ProductDataset.HeaderTable.Rows
                        Dim row As DataRow = BookDataSet.HeaderTable.NewRow()
                        For Each column As DataColumn In ProductDataset.HeaderTable.Columns()
                            row(column.ColumnName) = sourceRow(column.ColumnName)
                        Next

                        ' Clave alone is the batch key for products.
                        Dim ProductsRows() As DataRow = BookDataSet.HeaderTable.Select("Clave = '" + row("Clave") + "'")
                        If ProductsRows Is Nothing OrElse ProductsRows.Count < 1 Then
                            BookDataSet.HeaderTable.Rows.Add(row)
                        End If
                    Next
                End If
            Else
                BookDataSet = ProductDataset
            End If

            Return True
        End Function

    End Class

    ''' <summary>
    ''' Helper for the supplier-product book. It works like eProduct, but each row records the
    ''' issuer's RFC and name, and the catalogue check is done per code and per supplier.
    ''' </summary>
    Public Class eProductSupplier
        Inherits CLS_ProductSupplier

        Public Const eProductSupplier_Guardata As String = "eProductSupplier_Guardata_View"
        Public Const SubsetCode As String = "eProductSupplier_Guardata_Subset"

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Saves the eProductSupplier view with eight visible fields from Coord_Y 5 to 145. It
        ''' relabels the supplier RFC and name fields and makes Clave, Descripcion and both supplier
        ''' fields read-only. Returns the view's Id.
        ''' </summary>
        Public Overloads Function GetOrCreateeProductSupplier_GuardataView() As Integer
            Dim eProductSupplierTemplate As New CLS_View With {.ConnectionString = ConnectionString}
            Dim ProductSupplierBook As CLS_BookInfo = (New CLS_Book With {.ConnectionString = ConnectionString}).GetBook("eProductSupplier")
            Dim ProductSupplierTemplate As New CLS_Template(ProductSupplierBook.TemplateId)
            Dim eProductSupplierNewTemplate As New CLS_Template(eProductSupplier_Guardata)

            eProductSupplierTemplate.Description = eProductSupplier_Guardata
            eProductSupplierTemplate.Fields = ProductSupplierTemplate.Fields
            eProductSupplierTemplate.BookId = ProductSupplierBook.Id
            eProductSupplierTemplate.ParentTemplate = ProductSupplierTemplate.Id

            If eProductSupplierNewTemplate IsNot Nothing AndAlso eProductSupplierNewTemplate.Id > 0 Then
                eProductSupplierTemplate.Id = eProductSupplierNewTemplate.Id
            End If

            Dim fields() As String = {"Clave", "RFCProveedor", "RazonSocialProveedor", "Descripcion", "CveCtaContable", "DescCtaContable", "Departamento", "DescDepartamento"}

            For Each eProductSupplierTemplateField As CLS_Template_Fields In eProductSupplierTemplate.Fields

                If fields.Contains(eProductSupplierTemplateField.FieldName) Then
                    Select Case eProductSupplierTemplateField.FieldName
                        Case "Clave"
                            eProductSupplierTemplateField.Coord_Y = 5
                            eProductSupplierTemplateField.TabIndex = 1
                            eProductSupplierTemplateField.Hide = False
                        Case "RFCProveedor"
                            eProductSupplierTemplateField.Coord_Y = 25
                            eProductSupplierTemplateField.TabIndex = 2
                            ' Description replaces the template's text for this field. Only the
                            ' two supplier fields get new text.
                            eProductSupplierTemplateField.Description = "RFC Proveedor"
                            eProductSupplierTemplateField.Hide = False
                        Case "RazonSocialProveedor"
                            eProductSupplierTemplateField.Coord_Y = 45
                            eProductSupplierTemplateField.TabIndex = 3
                            eProductSupplierTemplateField.Description = "Razon Social Proveedor"
                            eProductSupplierTemplateField.Hide = False
                        Case "Descripcion"
                            eProductSupplierTemplateField.Coord_Y = 65
                            eProductSupplierTemplateField.TabIndex = 4
                            eProductSupplierTemplateField.Hide = False
                        Case "CveCtaContable"
                            eProductSupplierTemplateField.Coord_Y = 85
                            eProductSupplierTemplateField.TabIndex = 5
                            eProductSupplierTemplateField.Hide = False
                        Case "DescCtaContable"
                            eProductSupplierTemplateField.Coord_Y = 105
                            eProductSupplierTemplateField.TabIndex = 6
                            eProductSupplierTemplateField.Hide = False
                        Case "Departamento"
                            eProductSupplierTemplateField.Coord_Y = 125
                            eProductSupplierTemplateField.TabIndex = 7
                            eProductSupplierTemplateField.Hide = False
                        Case "DescDepartamento"
                            eProductSupplierTemplateField.Coord_Y = 145
                            eProductSupplierTemplateField.TabIndex = 8
                            eProductSupplierTemplateField.Hide = False
                    End Select
                    eProductSupplierTemplateField.Coord_X = 5
                    If eProductSupplierTemplateField.FieldName = "Clave" Or eProductSupplierTemplateField.FieldName = "Descripcion" Or eProductSupplierTemplateField.FieldName = "RFCProveedor" Or eProductSupplierTemplateField.FieldName = "RazonSocialProveedor" Then
                        eProductSupplierTemplateField.Read_Only = True
                    End If
                Else
                    eProductSupplierTemplateField.Hide = True
                End If
            Next

            eProductSupplierTemplate.Id = eProductSupplierTemplate.Save()
            Return eProductSupplierTemplate.Id

        End Function

        ''' <summary>
        ''' Gets or creates the supplier-product subset, titled "Productos proveedores". Returns
        ''' Nothing when the book is missing.
        ''' </summary>
        Public Function GetOrCreateDefaultSubset() As CLS_SubsetInfo

            Dim objSubset As New eBook.BusinessLayer.InternalBooks.CLS_SubSet With {.ConnectionString = ConnectionString}
            Dim objSubsetInfo As CLS_SubsetInfo = objSubset.GetSubSetConfiguration(SubsetCode)

            If (objSubsetInfo IsNot Nothing) Then
                Return objSubsetInfo
            Else
                Dim objBook As New CLS_Book With {.ConnectionString = ConnectionString}
                Dim bookId = objBook.GetId("eProductSupplier")
                If (bookId > 0) Then
                    objSubsetInfo = New CLS_SubsetInfo With {.AllowEdit = True, .AllowDelete = True, .Code = SubsetCode, .DisplayEmailButton = True, .DisplayExcelButton = True, .DisplayPreviewButton = True, .SourceId = Me.GetOrCreateeProductSupplier_GuardataView(), .AllowEditOnGrid = True, .SourceType = CLS_SubsetInfo.eSubSetSourceType.Templates, .Title = "Productos proveedores"}
                    objSubsetInfo.Id = objSubset.Save(objSubsetInfo)
                    Return objSubsetInfo
                Else
                    Return Nothing
                End If
            End If
        End Function

        ''' <summary>
        ''' Builds eProductSupplier rows for concepts whose code has no record for this issuer. The
        ''' catalogue lookup combines Code and RFCProveedor, so a code stored for a different
        ''' supplier still counts as new.
        ''' </summary>
        Public Overloads Function GetProductSupplierFromXML(ByVal XmlPath As String) As CLS_BookDataset
            Dim ComprobanteInfo As New CLS_ComprobanteInfo
            Dim IoXML As New CLS_IoXMLBAL
            ComprobanteInfo.CFDXML = IoXML.ReadTextFile(XmlPath, Nothing)
            Dim xmlContent As String = ComprobanteInfo.CFDXML
            If (InStr(1, xmlContent, "version=""3.2", CompareMethod.Binary) Or InStr(1, xmlContent, "Version=""3.2", CompareMethod.Binary)) Then
                Try
                    If (Not [String].IsNullOrEmpty(XmlPath)) Then

                        'Instanciar comprobante
                        Dim oComprobante As cfdv3_2.Comprobante = cfdv3_2.Comprobante.LoadFromFile(XmlPath)
                        Dim ProductSupplierBookDataset As New CLS_BookDataset("eProductSupplier", "1 > 2", Nothing, ConnectionString)
                        Dim Code As String = String.Empty
                        For Each concept As cfdv3_2.ComprobanteConcepto In oComprobante.Conceptos
                            concept.noIdentificacion = Funciones.sqlEscape(concept.noIdentificacion)
                            ' An empty code is replaced with "Sin clasificar" in the concept
                            ' itself before it is used.
                            If (String.IsNullOrEmpty(concept.noIdentificacion)) Then
                                concept.noIdentificacion = "Sin clasificar"
                            End If
                            Code = concept.noIdentificacion
                            Dim ProductSupplierBAL As New CLS_ProductSupplier With {.ConnectionString = ConnectionString}
                            ' One query runs per concept, and every concept in the file shares the
                            ' same issuer RFC.
                            Dim products As List(Of CLS_ProductInfo) = ProductSupplierBAL.FindBy(New CLS_ProductInfo With {.Code = Code, .RFCProveedor = oComprobante.Emisor.rfc})
                            If (products Is Nothing OrElse products.Count <= 0) Then
                                ' The in-file check compares Clave only. All rows from one file
                                ' share one issuer, so Clave alone identifies a duplicate within
                                ' this dataset.
                                Dim rows() As DataRow = ProductSupplierBookDataset.HeaderTable.Select("Clave = '" + Funciones.sqlEscape(concept.noIdentificacion) + "' ")
                                If (rows Is Nothing OrElse rows.Count <= 0) Then
                                    Dim ProductSupplierRow As DataRow = ProductSupplierBookDataset.HeaderTable.NewRow()
                                    ProductSupplierRow("Clave") = Funciones.sqlEscape(Code)
                                    ProductSupplierRow("Medida") = Funciones.sqlEscape(concept.unidad)
                                    ProductSupplierRow("Descripcion") = Funciones.sqlEscape(concept.descripcion)
                                    ProductSupplierRow("ValorUnitario") = concept.valorUnitario
                                    ProductSupplierRow("RFCProveedor") = Funciones.sqlEscape(oComprobante.Emisor.rfc)
                                    ProductSupplierRow("RazonSocialProveedor") = Funciones.sqlEscape(oComprobante.Emisor.nombre)
                                    ProductSupplierBookDataset.HeaderTable.Rows.Add(ProductSupplierRow)
                                End If
                            End If
                        Next

                        Return ProductSupplierBookDataset
                    End If
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            ElseIf (InStr(1, xmlContent, "version=""3.3", CompareMethod.Binary) Or InStr(1, xmlContent, "Version=""3.3", CompareMethod.Binary)) Then
                Try
                    If (Not [String].IsNullOrEmpty(XmlPath)) Then
                        'Instanciar comprobante
                        Dim oComprobante As cfdv3_3.Comprobante = cfdv3_3.Comprobante.LoadFromFile(XmlPath)
                        Dim ProductSupplierBookDataset As New CLS_BookDataset("eProductSupplier", "1 > 2", Nothing, ConnectionString)
                        Dim Code As String = String.Empty
                        For Each concept As cfdv3_3.ComprobanteConcepto In oComprobante.Conceptos
                            concept.NoIdentificacion = Funciones.sqlEscape(concept.NoIdentificacion)
                            If (String.IsNullOrEmpty(concept.NoIdentificacion)) Then
                                concept.NoIdentificacion = "Sin clasificar"
                            End If
                            Code = concept.NoIdentificacion
                            Dim ProductSupplierBAL As New CLS_ProductSupplier With {.ConnectionString = ConnectionString}
                            ' 3.3 branch: the same checks, but the stored values do not pass
                            ' through sqlEscape.
                            Dim products As List(Of CLS_ProductInfo) = ProductSupplierBAL.FindBy(New CLS_ProductInfo With {.Code = Code, .RFCProveedor = oComprobante.Emisor.Rfc})
                            If (products Is Nothing OrElse products.Count <= 0) Then
                                Dim rows() As DataRow = ProductSupplierBookDataset.HeaderTable.Select("Clave = '" + concept.NoIdentificacion + "' ")
                                If (rows Is Nothing OrElse rows.Count <= 0) Then
                                    Dim ProductSupplierRow As DataRow = ProductSupplierBookDataset.HeaderTable.NewRow()
                                    ProductSupplierRow("Clave") = Code
                                    ProductSupplierRow("Medida") = concept.Unidad
                                    ProductSupplierRow("Descripcion") = concept.Descripcion
                                    ProductSupplierRow("ValorUnitario") = concept.ValorUnitario
                                    ProductSupplierRow("RFCProveedor") = oComprobante.Emisor.Rfc
                                    ProductSupplierRow("RazonSocialProveedor") = oComprobante.Emisor.Nombre
                                    ProductSupplierBookDataset.HeaderTable.Rows.Add(ProductSupplierRow)
                                End If
                            End If
                        Next

                        Return ProductSupplierBookDataset
                    End If

                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Transaction form: the lookups and the dataset use the caller's transaction. In its 3.2
        ''' branch the concept code is not escaped before the lookup; it is escaped only in the
        ''' in-file filter and in the stored row.
        ''' </summary>
        Public Overloads Function GetProductSupplierFromXML(ByVal XmlPath As String, ByVal Transaction As CLS_SqlCommandWithTransaction) As CLS_BookDataset
            Dim ComprobanteInfo As New CLS_ComprobanteInfo
            Dim IoXML As New CLS_IoXMLBAL
            ComprobanteInfo.CFDXML = IoXML.ReadTextFile(XmlPath, Nothing)
            Dim xmlContent As String = ComprobanteInfo.CFDXML
            If (InStr(1, xmlContent, "version=""3.2", CompareMethod.Binary) Or InStr(1, xmlContent, "Version=""3.2", CompareMethod.Binary)) Then
                Try
                    If (Not [String].IsNullOrEmpty(XmlPath)) Then

                        'Instanciar comprobante
                        Dim oComprobante As cfdv3_2.Comprobante = cfdv3_2.Comprobante.LoadFromFile(XmlPath)
                        Dim ProductSupplierBookDataset As New CLS_BookDataset("eProductSupplier", "1 > 2", Transaction)
                        Dim Code As String = String.Empty
                        For Each concept As cfdv3_2.ComprobanteConcepto In oComprobante.Conceptos
                            If (String.IsNullOrEmpty(concept.noIdentificacion)) Then
                                concept.noIdentificacion = "Sin clasificar"
                            End If
                            Code = concept.noIdentificacion
                            Dim ProductSupplierBAL As New CLS_ProductSupplier
                            Dim products As List(Of CLS_ProductInfo) = ProductSupplierBAL.FindBy(New CLS_ProductInfo With {.Code = Code, .RFCProveedor = oComprobante.Emisor.rfc}, Transaction)
                            If (products Is Nothing OrElse products.Count <= 0) Then
                                Dim rows() As DataRow = ProductSupplierBookDataset.HeaderTable.Select("Clave = '" + Funciones.sqlEscape(concept.noIdentificacion) + "' ")
                                If (rows Is Nothing OrElse rows.Count <= 0) Then
                                    Dim ProductSupplierRow As DataRow = ProductSupplierBookDataset.HeaderTable.NewRow()
                                    ProductSupplierRow("Clave") = Funciones.sqlEscape(Code)
                                    ProductSupplierRow("Medida") = Funciones.sqlEscape(concept.unidad)
                                    ProductSupplierRow("Descripcion") = Funciones.sqlEscape(concept.descripcion)
                                    ProductSupplierRow("ValorUnitario") = concept.valorUnitario
                                    ProductSupplierRow("RFCProveedor") = Funciones.sqlEscape(oComprobante.Emisor.rfc)
                                    ProductSupplierRow("RazonSocialProveedor") = Funciones.sqlEscape(oComprobante.Emisor.nombre)
                                    ProductSupplierBookDataset.HeaderTable.Rows.Add(ProductSupplierRow)
                                End If
                            End If
                        Next

                        Return ProductSupplierBookDataset
                    End If
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            ElseIf (InStr(1, xmlContent, "version=""3.3", CompareMethod.Binary) Or InStr(1, xmlContent, "Version=""3.3", CompareMethod.Binary)) Then
                Try
                    If (Not [String].IsNullOrEmpty(XmlPath)) Then
                        'Instanciar comprobante
                        Dim oComprobante As cfdv3_3.Comprobante = cfdv3_3.Comprobante.LoadFromFile(XmlPath)
                        Dim ProductSupplierBookDataset As New CLS_BookDataset("eProductSupplier", "1 > 2", Transaction)
                        Dim Code As String = String.Empty
                        For Each concept As cfdv3_3.ComprobanteConcepto In oComprobante.Conceptos
                            If (String.IsNullOrEmpty(concept.NoIdentificacion)) Then
                                concept.NoIdentificacion = "Sin clasificar"
                            End If
                            Code = concept.NoIdentificacion
                            Dim ProductSupplierBAL As New CLS_ProductSupplier
                            Dim products As List(Of CLS_ProductInfo) = ProductSupplierBAL.FindBy(New CLS_ProductInfo With {.Code = Code, .RFCProveedor = oComprobante.Emisor.Rfc}, Transaction)
                            If (products Is Nothing OrElse products.Count <= 0) Then
                                Dim rows() As DataRow = ProductSupplierBookDataset.HeaderTable.Select("Clave = '" + concept.NoIdentificacion + "' ")
                                If (rows Is Nothing OrElse rows.Count <= 0) Then
                                    Dim ProductSupplierRow As DataRow = ProductSupplierBookDataset.HeaderTable.NewRow()
                                    ProductSupplierRow("Clave") = Code
                                    ProductSupplierRow("Medida") = concept.Unidad
                                    ProductSupplierRow("Descripcion") = concept.Descripcion
                                    ProductSupplierRow("ValorUnitario") = concept.ValorUnitario
                                    ProductSupplierRow("RFCProveedor") = oComprobante.Emisor.Rfc
                                    ProductSupplierRow("RazonSocialProveedor") = oComprobante.Emisor.Nombre
                                    ProductSupplierBookDataset.HeaderTable.Rows.Add(ProductSupplierRow)
                                End If
                            End If
                        Next

                        Return ProductSupplierBookDataset
                    End If

                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Direct save of the supplier-product rows for one invoice. Nothing is written when no new
        ''' rows were built.
        ''' </summary>
        Public Overloads Function SaveProductSupplier(XmlPath As String) As Integer
            Dim ProductSupplierDataset As CLS_BookDataset = Me.GetProductSupplierFromXML(XmlPath)
            If ProductSupplierDataset IsNot Nothing AndAlso ProductSupplierDataset.HeaderTable IsNot Nothing AndAlso ProductSupplierDataset.HeaderTable.Rows.Count > 0 Then
                ProductSupplierDataset.Update()
            End If
        End Function

        ''' <summary>
        ''' Same as the direct save, but the lookup and the Update run through the caller's
        ''' transaction, so the import can be committed or rolled back together with other work.
        ''' </summary>
        Public Overloads Function SaveProductSupplier(XmlPath As String, Transaction As CLS_SqlCommandWithTransaction) As Integer
            Dim ProductSupplierDataset As CLS_BookDataset = Me.GetProductSupplierFromXML(XmlPath, Transaction)
            If ProductSupplierDataset IsNot Nothing AndAlso ProductSupplierDataset.HeaderTable IsNot Nothing AndAlso ProductSupplierDataset.HeaderTable.Rows.Count > 0 Then
                ProductSupplierDataset.Update(Transaction)
            End If
        End Function

        ''' <summary>
        ''' Batch merge for supplier products that copies every new row. The batch filter checks
        ''' Clave only, so another supplier's product with a code already in the batch is not added.
        ''' Example: batch [A1 from E1] plus [A1 from E2] stays one row, while [B2 from E2] is
        ''' appended.
        ''' </summary>
        Public Overloads Function SaveProductSupplier(XmlPath As String, ByRef BookDataSet As CLS_BookDataset) As Boolean
            Dim ProductSupplierDataset As CLS_BookDataset = Me.GetProductSupplierFromXML(XmlPath)

            If BookDataSet IsNot Nothing AndAlso BookDataSet.HeaderTable IsNot Nothing AndAlso BookDataSet.HeaderTable.Rows.Count > 0 Then
                If ProductSupplierDataset IsNot Nothing AndAlso ProductSupplierDataset.HeaderTable IsNot Nothing AndAlso ProductSupplierDataset.HeaderTable.Rows.Count > 0 Then
                    'VERIFICAMOS SI YA EXISTE EN EL DATASET
                    For Each sourceRow As DataRow In ProductSupplierDataset.HeaderTable.Rows
                        Dim row As DataRow = BookDataSet.HeaderTable.NewRow()
                        For Each column As DataColumn In ProductSupplierDataset.HeaderTable.Columns()
                            row(column.ColumnName) = sourceRow(column.ColumnName)
                        Next

                        Dim ProductSuppliersRows() As DataRow = BookDataSet.HeaderTable.Select("Clave = '" + row("Clave") + "'")
                        If ProductSuppliersRows Is Nothing OrElse ProductSuppliersRows.Count < 1 Then
                            BookDataSet.HeaderTable.Rows.Add(row)
                        End If
                    Next
                End If
            Else
                BookDataSet = ProductSupplierDataset
            End If

            Return True
        End Function

    End Class

    Public Class eProductTrabajador
        Inherits CLS_ProductTrabajadorBAL

        Public Const eProductTrabajador_Guardata As String = "eProductTrabajador_Guardata_View"
        Public Const SubsetCode As String = "eProductTrabajador_Guardata_Subset"

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Saves the eProductTrabajador view. DescripcionLarga is in the field list, but its branch
        ''' sets Hide = True, so it is positioned and relabelled "Trabajador" yet stays hidden. The
        ''' other listed fields are visible, and Clave, Descripcion and CodigoProducto are
        ''' read-only.
        ''' </summary>
        Public Overloads Function GetOrCreateeProductTrabajador_GuardataView() As Integer
            Dim eProductTrabajadorTemplate As New CLS_View With {.ConnectionString = ConnectionString}
            Dim ProductTrabajadorBook As CLS_BookInfo = (New CLS_Book With {.ConnectionString = ConnectionString}).GetBook("eProductTrabajador")
            Dim ProductTrabajadorTemplate As New CLS_Template(ProductTrabajadorBook.TemplateId)
            Dim eProductTrabajadorNewTemplate As New CLS_Template(eProductTrabajador_Guardata)

            eProductTrabajadorTemplate.Description = eProductTrabajador_Guardata
            eProductTrabajadorTemplate.Fields = ProductTrabajadorTemplate.Fields
            eProductTrabajadorTemplate.BookId = ProductTrabajadorBook.Id
            eProductTrabajadorTemplate.ParentTemplate = ProductTrabajadorTemplate.Id

            If eProductTrabajadorNewTemplate IsNot Nothing AndAlso eProductTrabajadorNewTemplate.Id > 0 Then
                eProductTrabajadorTemplate.Id = eProductTrabajadorNewTemplate.Id
            End If

            Dim fields() As String = {"Clave", "Descripcion", "DescripcionLarga", "CodigoProducto", "CveCtaContable", "DescCtaContable", "Departamento", "DescDepartamento"}

            For Each eProductTrabajadorTemplateField As CLS_Template_Fields In eProductTrabajadorTemplate.Fields

                If fields.Contains(eProductTrabajadorTemplateField.FieldName) Then
                    Select Case eProductTrabajadorTemplateField.FieldName
                        Case "Clave"
                            eProductTrabajadorTemplateField.Coord_Y = 5
                            eProductTrabajadorTemplateField.TabIndex = 1
                            eProductTrabajadorTemplateField.Hide = False
                        Case "Descripcion"
                            eProductTrabajadorTemplateField.Coord_Y = 25
                            eProductTrabajadorTemplateField.TabIndex = 2
                            eProductTrabajadorTemplateField.Hide = False
                            eProductTrabajadorTemplateField.Width = 112
                        Case "RFCProveedor"
                            eProductTrabajadorTemplateField.Coord_Y = 45
                            eProductTrabajadorTemplateField.TabIndex = 3
                            eProductTrabajadorTemplateField.Description = "RFC Trabajador"
                            eProductTrabajadorTemplateField.Hide = False
                        Case "DescripcionLarga"
                            eProductTrabajadorTemplateField.Coord_Y = 65
                            eProductTrabajadorTemplateField.TabIndex = 4
                            eProductTrabajadorTemplateField.Hide = True
                            eProductTrabajadorTemplateField.Width = 112
                            eProductTrabajadorTemplateField.Description = "Trabajador"
                        Case "CodigoProducto"
                            eProductTrabajadorTemplateField.Coord_Y = 85
                            eProductTrabajadorTemplateField.TabIndex = 5
                            eProductTrabajadorTemplateField.Hide = False
                            eProductTrabajadorTemplateField.Width = 112
                        Case "CveCtaContable"
                            eProductTrabajadorTemplateField.Coord_Y = 105
                            eProductTrabajadorTemplateField.TabIndex = 6
                            eProductTrabajadorTemplateField.Hide = False
                        Case "DescCtaContable"
                            eProductTrabajadorTemplateField.Coord_Y = 125
                            eProductTrabajadorTemplateField.TabIndex = 7
                            eProductTrabajadorTemplateField.Hide = False
                        Case "Departamento"
                            eProductTrabajadorTemplateField.Coord_Y = 145
                            eProductTrabajadorTemplateField.TabIndex = 8
                            eProductTrabajadorTemplateField.Hide = False
                        Case "DescDepartamento"
                            eProductTrabajadorTemplateField.Coord_Y = 165
                            eProductTrabajadorTemplateField.TabIndex = 9
                            eProductTrabajadorTemplateField.Hide = False
                    End Select
                    eProductTrabajadorTemplateField.Coord_X = 5
                    If eProductTrabajadorTemplateField.FieldName = "Clave" Or eProductTrabajadorTemplateField.FieldName = "Descripcion" Or eProductTrabajadorTemplateField.FieldName = "CodigoProducto" Or eProductTrabajadorTemplateField.FieldName = "DescripcionLarga" Or eProductTrabajadorTemplateField.FieldName = "RFCProveedor" Then
                        eProductTrabajadorTemplateField.Read_Only = True
                    End If
                Else
                    eProductTrabajadorTemplateField.Hide = True
                End If
            Next

            eProductTrabajadorTemplate.Id = eProductTrabajadorTemplate.Save()
            Return eProductTrabajadorTemplate.Id

        End Function

        ''' <summary>
        ''' Gets or creates the subset titled "Percepciones Deducciones Trabajadores". Returns
        ''' Nothing when the eProductTrabajador book is missing.
        ''' </summary>
        Public Function GetOrCreateDefaultSubset() As CLS_SubsetInfo

            Dim objSubset As New eBook.BusinessLayer.InternalBooks.CLS_SubSet With {.ConnectionString = ConnectionString}
            Dim objSubsetInfo As CLS_SubsetInfo = objSubset.GetSubSetConfiguration(SubsetCode)

            If (objSubsetInfo IsNot Nothing) Then
                Return objSubsetInfo
            Else
                Dim objBook As New CLS_Book With {.ConnectionString = ConnectionString}
                Dim bookId = objBook.GetId("eProductTrabajador")
                If (bookId > 0) Then
                    objSubsetInfo = New CLS_SubsetInfo With {.AllowEdit = True, .AllowDelete = True, .Code = SubsetCode, .DisplayEmailButton = True, .DisplayExcelButton = True, .DisplayPreviewButton = True, .SourceId = Me.GetOrCreateeProductTrabajador_GuardataView(), .AllowEditOnGrid = True, .SourceType = CLS_SubsetInfo.eSubSetSourceType.Templates, .Title = "Percepciones Deducciones Trabajadores"}
                    objSubsetInfo.Id = objSubset.Save(objSubsetInfo)
                    Return objSubsetInfo
                Else
                    Return Nothing
                End If
            End If
        End Function

        ''' <summary>
        ''' Builds catalogue rows for the payroll concepts on a receipt that the catalogue lacks.
        ''' GetNominaObject supplies the perceptions, deductions, overtime and disabilities. Each
        ''' item is looked up by its code together with its category letter in BarCode. A missing
        ''' item becomes a row with Medida "Servicio", ValorUnitario 0 and the same letter in
        ''' CodigoProducto.
        ''' </summary>
        Public Overloads Function GetProductTrabajadorFromXML(ByVal XmlPath As String) As CLS_BookDataset
            Dim ComprobanteInfo As New CLS_ComprobanteInfo
            Dim IoXML As New CLS_IoXMLBAL
            ComprobanteInfo.CFDXML = IoXML.ReadTextFile(XmlPath, Nothing)
            Dim xmlContent As String = ComprobanteInfo.CFDXML
            If (InStr(1, xmlContent, "version=""3.2", CompareMethod.Binary) Or InStr(1, xmlContent, "Version=""3.2", CompareMethod.Binary)) Then
                Try
                    If (Not [String].IsNullOrEmpty(XmlPath)) Then
                        Dim reciboBAL = New CLS_ReciboBAL()
                        reciboBAL.ConnectionString = ConnectionString
                        'Instanciar comprobante
                        Dim oComprobante As cfdv3_2.Comprobante = cfdv3_2.Comprobante.LoadFromFile(XmlPath)
                        ' GetNominaObject reads the payroll data straight from the file path.
                        Dim nominaObject As CFDLib.Entities.NominaEntity = reciboBAL.GetNominaObject(XmlPath)
                        Dim ProductsBookDataset As New CLS_BookDataset("eProductTrabajador", "1 > 2", Nothing, ConnectionString)

                        '1. PERCEPCIONES
                        If nominaObject.PercepcionesEntity IsNot Nothing AndAlso nominaObject.PercepcionesEntity.PersepcionEntity IsNot Nothing AndAlso nominaObject.PercepcionesEntity.PersepcionEntity.Count > 0 Then
                            Dim Code As String = String.Empty
                            ' For perceptions, Clave is the code and Concepto is the description.
                            For Each detPercepcion As CFDLib.Entities.PercepcionEntity In nominaObject.PercepcionesEntity.PersepcionEntity
                                Code = detPercepcion.Clave
                                'AGREGAMOS A LA LISTA DE PERCEPCIONES A QUIENES NO SON DEFAULT.
                                Dim ProductBAL As New CLS_ProductTrabajadorBAL() With {
                                        .ConnectionString = ConnectionString
                                    }
                                ' BarCode carries the category letter into the lookup, so a code
                                ' stored only as a deduction does not count as an existing
                                ' perception.
                                Dim products As List(Of CLS_ProductInfo) = ProductBAL.FindBy(New CLS_ProductInfo With {.Code = Code, .BarCode = "P"})
                                If (products Is Nothing OrElse products.Count <= 0) Then
                                    ' The in-receipt check for perceptions compares Clave only.
                                    Dim rows() As DataRow = ProductsBookDataset.HeaderTable.Select("Clave = '" + Code + "' ")
                                    If (rows Is Nothing OrElse rows.Count <= 0) Then
                                        Dim ProductRow As DataRow = ProductsBookDataset.HeaderTable.NewRow()
                                        ProductRow("Clave") = Code
                                        ProductRow("Medida") = "Servicio"
                                        ProductRow("Descripcion") = detPercepcion.Concepto
                                        ' Val(0) yields the Double 0, so catalogue entries carry
                                        ' no price.
                                        ProductRow("ValorUnitario") = Val(0)
                                        ProductRow("CodigoProducto") = "P"
                                        ProductsBookDataset.HeaderTable.Rows.Add(ProductRow)
                                    End If
                                End If
                            Next
                        End If

                        '2. DEDUCCIONES
                        If nominaObject.DeduccionesEntity IsNot Nothing AndAlso nominaObject.DeduccionesEntity.DeduccionEntity.Count > 0 Then
                            Dim Code As String = String.Empty
                            For Each detDeduccion As CFDLib.Entities.DeduccionEntity In nominaObject.DeduccionesEntity.DeduccionEntity
                                Code = detDeduccion.Clave
                                'AGREGAMOS A LA LISTA DE DEDUCCIONES QUE NO SON DEFAULT
                                Dim ProductBAL As New CLS_ProductTrabajadorBAL() With {
                                        .ConnectionString = ConnectionString
                                    }
                                Dim products As List(Of CLS_ProductInfo) = ProductBAL.FindBy(New CLS_ProductInfo With {.Code = Code, .BarCode = "D"})
                                If (products Is Nothing OrElse products.Count <= 0) Then
                                    ' In 3.2 the deduction check also requires CodigoProducto "D".
                                    ' A deduction that shares a code with a perception already
                                    ' added therefore still gets its own row. Example: perception
                                    ' 001 followed by deduction 001 gives rows (001,P) and
                                    ' (001,D).
                                    Dim rows() As DataRow = ProductsBookDataset.HeaderTable.Select("Clave = '" + Code + "' AND CodigoProducto = 'D'")
                                    If (rows Is Nothing OrElse rows.Count <= 0) Then
                                        Dim ProductRow As DataRow = ProductsBookDataset.HeaderTable.NewRow()
                                        ProductRow("Clave") = Code
                                        ProductRow("Medida") = "Servicio"
                                        ProductRow("Descripcion") = detDeduccion.Concepto
                                        ProductRow("ValorUnitario") = Val(0)
                                        ProductRow("CodigoProducto") = "D"
                                        ProductsBookDataset.HeaderTable.Rows.Add(ProductRow)
                                    End If
                                End If
                            Next
                        End If

                        '3. HORASEXTRAS
                        If nominaObject.HorasExtraEntity IsNot Nothing AndAlso nominaObject.HorasExtraEntity.Count > 0 Then
                            Dim Code As String = String.Empty
                            For Each detHorasExtras As CFDLib.Entities.HoraExtraEntity In nominaObject.HorasExtraEntity
                                ' For overtime, the type code TipoHoras serves as both Clave and
                                ' Descripcion.
                                Code = detHorasExtras.TipoHoras
                                'AGREGAMOS A LA LISTA DE HORAS EXTRAS QUE NO SON DEFAULT
                                Dim ProductBAL As New CLS_ProductTrabajadorBAL() With {
                                        .ConnectionString = ConnectionString
                                    }
                                Dim products As List(Of CLS_ProductInfo) = ProductBAL.FindBy(New CLS_ProductInfo With {.Code = Code, .BarCode = "H"})
                                If (products Is Nothing OrElse products.Count <= 0) Then
                                    ' The overtime and disability checks compare Clave only, so a
                                    ' code already added under another letter is skipped.
                                    Dim rows() As DataRow = ProductsBookDataset.HeaderTable.Select("Clave = '" + Code + "' ")
                                    If (rows Is Nothing OrElse rows.Count <= 0) Then
                                        Dim ProductRow As DataRow = ProductsBookDataset.HeaderTable.NewRow()
                                        ProductRow("Clave") = Code
                                        ProductRow("Medida") = "Servicio"
                                        ProductRow("Descripcion") = detHorasExtras.TipoHoras
                                        ProductRow("ValorUnitario") = Val(0)
                                        ProductRow("CodigoProducto") = "H"
                                        ProductsBookDataset.HeaderTable.Rows.Add(ProductRow)
                                    End If
                                End If
                            Next
                        End If

                        '4. INCAPACIDADES
                        If nominaObject.IncapacidadEntity IsNot Nothing AndAlso nominaObject.IncapacidadEntity.Count > 0 Then
                            Dim Code As String = String.Empty
                            For Each detIncapacidades As CFDLib.Entities.IncapacidadEntity In nominaObject.IncapacidadEntity
                                Code = detIncapacidades.TipoIncapacidad
                                'AGREGAMOS A LA LISTA DE INCAPACIDADES QUE NO SON DEFAULT
                                Dim ProductBAL As New CLS_ProductTrabajadorBAL() With {
                                        .ConnectionString = ConnectionString
                                    }
                                Dim products As List(Of CLS_ProductInfo) = ProductBAL.FindBy(New CLS_ProductInfo With {.Code = Code, .BarCode = "I"})
                                If (products Is Nothing OrElse products.Count <= 0) Then
                                    Dim rows() As DataRow = ProductsBookDataset.HeaderTable.Select("Clave = '" + Code + "' ")
                                    If (rows Is Nothing OrElse rows.Count <= 0) Then
                                        Dim ProductRow As DataRow = ProductsBookDataset.HeaderTable.NewRow()
                                        ProductRow("Clave") = Code
                                        ProductRow("Medida") = "Servicio"
                                        ' Only types 1, 2 and 3 get a description. Any other value
                                        ' leaves Descripcion unset.
                                        Select Case detIncapacidades.TipoIncapacidad
                                            Case 1
                                                ProductRow("Descripcion") = "Riesgo de trabajo"
                                            Case 2
                                                ProductRow("Descripcion") = "Enfermedad en general"
                                            Case 3
                                                ProductRow("Descripcion") = "Maternidad"
                                        End Select
                                        ProductRow("ValorUnitario") = Val(0)
                                        ProductRow("CodigoProducto") = "I"
                                        ProductsBookDataset.HeaderTable.Rows.Add(ProductRow)
                                    End If
                                End If
                            Next
                        End If
                        ' The dataset is returned even when no rows were added; the Save methods
                        ' check the row count.
                        Return ProductsBookDataset
                    End If
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            ElseIf (InStr(1, xmlContent, "version=""3.3", CompareMethod.Binary) Or InStr(1, xmlContent, "Version=""3.3", CompareMethod.Binary)) Then
                Try
                    If (Not [String].IsNullOrEmpty(XmlPath)) Then
                        Dim reciboBAL = New CLS_ReciboBAL()
                        reciboBAL.ConnectionString = ConnectionString
                        'Instanciar comprobante
                        Dim oComprobante As cfdv3_3.Comprobante = cfdv3_3.Comprobante.LoadFromFile(XmlPath)
                        Dim nominaObject As CFDLib.Entities.NominaEntity = reciboBAL.GetNominaObject(XmlPath)
                        'llenar el dataset
                        Dim ProductsBookDataset As New CLS_BookDataset("eProductTrabajador", "1 > 2", Nothing, ConnectionString)

                        '1. PERCEPCIONES

                        If nominaObject.PercepcionesEntity IsNot Nothing AndAlso nominaObject.PercepcionesEntity.PersepcionEntity IsNot Nothing AndAlso nominaObject.PercepcionesEntity.PersepcionEntity.Count > 0 Then
                            Dim Code As String = String.Empty
                            For Each detPercepcion As CFDLib.Entities.PercepcionEntity In nominaObject.PercepcionesEntity.PersepcionEntity
                                Code = detPercepcion.Clave
                                'AGREGAMOS A LA LISTA DE PERCEPCIONES A QUIENES NO SON DEFAULT.
                                Dim ProductBAL As New CLS_ProductTrabajadorBAL() With {
                                        .ConnectionString = ConnectionString
                                    }
                                Dim products As List(Of CLS_ProductInfo) = ProductBAL.FindBy(New CLS_ProductInfo With {.Code = Code, .BarCode = "P"})
                                If (products Is Nothing OrElse products.Count <= 0) Then
                                    Dim rows() As DataRow = ProductsBookDataset.HeaderTable.Select("Clave = '" + Code + "' ")
                                    If (rows Is Nothing OrElse rows.Count <= 0) Then
                                        Dim ProductRow As DataRow = ProductsBookDataset.HeaderTable.NewRow()
                                        ProductRow("Clave") = Code
                                        ProductRow("Medida") = "Servicio"
                                        ProductRow("Descripcion") = detPercepcion.Concepto
                                        ProductRow("ValorUnitario") = Val(0)
                                        ProductRow("CodigoProducto") = "P"
                                        ProductsBookDataset.HeaderTable.Rows.Add(ProductRow)
                                    End If
                                End If
                            Next
                        End If

                        '2. DEDUCCIONES

                        If nominaObject.DeduccionesEntity IsNot Nothing AndAlso nominaObject.DeduccionesEntity.DeduccionEntity.Count > 0 Then
                            Dim Code As String = String.Empty
                            For Each detDeduccion As CFDLib.Entities.DeduccionEntity In nominaObject.DeduccionesEntity.DeduccionEntity
                                Code = detDeduccion.Clave
                                'AGREGAMOS A LA LISTA DE DEDUCCIONES QUE NO SON DEFAULT
                                Dim ProductBAL As New CLS_ProductTrabajadorBAL() With {
                                        .ConnectionString = ConnectionString
                                    }
                                Dim products As List(Of CLS_ProductInfo) = ProductBAL.FindBy(New CLS_ProductInfo With {.Code = Code, .BarCode = "D"})
                                If (products Is Nothing OrElse products.Count <= 0) Then
                                    Dim rows() As DataRow = ProductsBookDataset.HeaderTable.Select("Clave = '" + Code + "' ")
                                    If (rows Is Nothing OrElse rows.Count <= 0) Then
                                        Dim ProductRow As DataRow = ProductsBookDataset.HeaderTable.NewRow()
                                        ProductRow("Clave") = Code
                                        ProductRow("Medida") = "Servicio"
                                        ProductRow("Descripcion") = detDeduccion.Concepto
                                        ProductRow("ValorUnitario") = Val(0)
                                        ProductRow("CodigoProducto") = "D"
                                        ProductsBookDataset.HeaderTable.Rows.Add(ProductRow)
                                    End If
                                End If
                            Next
                        End If

                        '3. HORASEXTRAS

                        If nominaObject.HorasExtraEntity IsNot Nothing AndAlso nominaObject.HorasExtraEntity.Count > 0 Then
                            Dim Code As String = String.Empty
                            For Each detHorasExtras As CFDLib.Entities.HoraExtraEntity In nominaObject.HorasExtraEntity
                                Code = detHorasExtras.TipoHoras
                                'AGREGAMOS A LA LISTA DE HORAS EXTRAS QUE NO SON DEFAULT
                                Dim ProductBAL As New CLS_ProductTrabajadorBAL() With {
                                        .ConnectionString = ConnectionString
                                    }
                                Dim products As List(Of CLS_ProductInfo) = ProductBAL.FindBy(New CLS_ProductInfo With {.Code = Code, .BarCode = "H"})
                                If (products Is Nothing OrElse products.Count <= 0) Then
                                    Dim rows() As DataRow = ProductsBookDataset.HeaderTable.Select("Clave = '" + Code + "' ")
                                    If (rows Is Nothing OrElse rows.Count <= 0) Then
                                        Dim ProductRow As DataRow = ProductsBookDataset.HeaderTable.NewRow()
                                        ProductRow("Clave") = Code
                                        ProductRow("Medida") = "Servicio"
                                        ProductRow("Descripcion") = detHorasExtras.TipoHoras
                                        ProductRow("ValorUnitario") = Val(0)
                                        ProductRow("CodigoProducto") = "H"
                                        ProductsBookDataset.HeaderTable.Rows.Add(ProductRow)
                                    End If
                                End If
                            Next
                        End If

                        '4. INCAPACIDADES

                        If nominaObject.IncapacidadEntity IsNot Nothing AndAlso nominaObject.IncapacidadEntity.Count > 0 Then
                            Dim Code As String = String.Empty
                            For Each detIncapacidades As CFDLib.Entities.IncapacidadEntity In nominaObject.IncapacidadEntity
                                Code = detIncapacidades.TipoIncapacidad
                                'AGREGAMOS A LA LISTA DE INCAPACIDADES QUE NO SON DEFAULT
                                Dim ProductBAL As New CLS_ProductTrabajadorBAL() With {
                                        .ConnectionString = ConnectionString
                                    }
                                Dim products As List(Of CLS_ProductInfo) = ProductBAL.FindBy(New CLS_ProductInfo With {.Code = Code, .BarCode = "I"})
                                If (products Is Nothing OrElse products.Count <= 0) Then
                                    Dim rows() As DataRow = ProductsBookDataset.HeaderTable.Select("Clave = '" + Code + "' ")
                                    If (rows Is Nothing OrElse rows.Count <= 0) Then
                                        Dim ProductRow As DataRow = ProductsBookDataset.HeaderTable.NewRow()
                                        ProductRow("Clave") = Code
                                        ProductRow("Medida") = "Servicio"
                                        Select Case detIncapacidades.TipoIncapacidad
                                            Case 1
                                                ProductRow("Descripcion") = "Riesgo de trabajo"
                                            Case 2
                                                ProductRow("Descripcion") = "Enfermedad en general"
                                            Case 3
                                                ProductRow("Descripcion") = "Maternidad"
                                        End Select
                                        ProductRow("ValorUnitario") = Val(0)
                                        ProductRow("CodigoProducto") = "I"
                                        ProductsBookDataset.HeaderTable.Rows.Add(ProductRow)
                                    End If
                                End If
                            Next
                        End If
                        ' As in 3.2, an empty dataset is returned when every concept is already
                        ' known.
                        Return ProductsBookDataset
                    End If
                Catch ex As Exception
                    Throw New Exception(ex.Message)
                End Try
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Direct save of the new payroll concepts for one receipt. Nothing is written when the
        ''' receipt adds none.
        ''' </summary>
        Public Overloads Function SaveProductTrabajador(XmlPath As String) As Integer
            Dim ProductTrabajadorDataset As CLS_BookDataset = Me.GetProductTrabajadorFromXML(XmlPath)
            If ProductTrabajadorDataset IsNot Nothing AndAlso ProductTrabajadorDataset.HeaderTable IsNot Nothing AndAlso ProductTrabajadorDataset.HeaderTable.Rows.Count > 0 Then
                ProductTrabajadorDataset.Update()
            End If
        End Function


        ''' <summary>
        ''' Batch merge for payroll concepts that copies every row of this receipt's dataset. An
        ''' empty or Nothing batch is replaced outright.
        ''' </summary>
        Public Overloads Function SaveProductTrabajador(XmlPath As String, ByRef BookDataSet As CLS_BookDataset) As Boolean
            Dim ProductTrabajadorDataset As CLS_BookDataset = Me.GetProductTrabajadorFromXML(XmlPath)

            If BookDataSet IsNot Nothing AndAlso BookDataSet.HeaderTable IsNot Nothing AndAlso BookDataSet.HeaderTable.Rows.Count > 0 Then
                If ProductTrabajadorDataset IsNot Nothing AndAlso ProductTrabajadorDataset.HeaderTable IsNot Nothing AndAlso ProductTrabajadorDataset.HeaderTable.Rows.Count > 0 Then
                    'VERIFICAMOS SI YA EXISTE EN EL DATASET
                    For Each sourceRow As DataRow In ProductTrabajadorDataset.HeaderTable.Rows
                        Dim row As DataRow = BookDataSet.HeaderTable.NewRow()
                        For Each column As DataColumn In ProductTrabajadorDataset.HeaderTable.Columns()
                            row(column.ColumnName) = sourceRow(column.ColumnName)
                        Next

                        ' The batch check compares Clave and the type letter in CodigoProducto.
                        Dim ProductTrabajadorsRows() As DataRow = BookDataSet.HeaderTable.Select("Clave = '" + row("Clave") + "' AND CodigoProducto = '" + row("CodigoProducto") + "'")
                        ' Example: the batch holds (001,P). An incoming (001,D) finds no match and
                        ' is added; an incoming (001,P) finds one and is skipped.
                        If ProductTrabajadorsRows Is Nothing OrElse ProductTrabajadorsRows.Count < 1 Then
                            BookDataSet.HeaderTable.Rows.Add(row)
                        End If
                    Next
                End If
            Else
                BookDataSet = ProductTrabajadorDataset
            End If

            Return True
        End Function

    End Class


End Class
End Namespace
