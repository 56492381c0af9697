' Reads and cleans comprobante XML and imports comprobantes into the gMaestra, gComprobante, tax
' and Bitacora stores. GetAddendaNode parses an XML string and finds the Addenda child of its
' root. RemoveAddendaNode and ValidarDocumento use it to strip that node before re-serializing the
' document or reading it into a DataSet. StartImportation handles a semicolon-separated UUID list
' with one transaction per UUID, and Save_Pago does the same for a single payment complement. Both
' write the stored XML to FacturaPDF.xml in the current directory because several helpers take a
' file path. Failures are caught per item, rolled back and logged in Bitacora rather than
' rethrown.
#If Not DEBUG Then
Imports System.Xml.Serialization
#End If
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_2.Catalogos
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess

Namespace BusinessLayer


    Partial Public Class CLS_IoXMLBAL


#Region " Métodos Públicos "

        ''' <summary>
        ''' Returns the whole file as one string after collapsing every run of spaces to a single
        ''' space and then re-spacing each NumeroPedimento attribute value into the 2-2-4-7
        ''' double-spaced layout. Any failure, including a missing file, is rethrown as a plain
        ''' Exception whose message carries only the original message behind a fixed prefix.
        ''' </summary>
        Public Function ReadTextFile(ByVal FileName As String, Optional Encoding As Text.Encoding = Nothing) As String

            Dim retTextFile As String
            Dim index As Integer

            Try

                ' The reader is built with code page 65001 whatever is passed in Encoding, so the
                ' optional argument has no effect on decoding.
                Using sr As System.IO.StreamReader = New System.IO.StreamReader(FileName, Text.Encoding.GetEncoding(65001))


                    retTextFile = sr.ReadToEnd()

                End Using
                '<Factura NumeroPedimento="11 11 7777 8001117"></Factura>
                '<Factura NumeroPedimento="15  40  3951  6004006"></Factura>
                Do While retTextFile.Contains("  ")
                    ' Repeats until no double space is left, so four spaces become one after two
                    ' passes; this runs over the whole text, not only the pedimento attributes,
                    ' and brings both commented forms above to the single-spaced one.
                    retTextFile = retTextFile.Replace("  ", " ")
                Loop

                index = 0

                ' Each pass starts searching at the index left by the previous pass, which lies
                ' past the match just handled, so every occurrence is processed once and the loop
                ' ends.
                Do While retTextFile.IndexOf("NumeroPedimento=" + Chr(34), index) <> -1

                    ' The pattern NumeroPedimento=" is 17 characters, so position + 18 is the
                    ' second character of the value. For the value 15 40 3951 6004006 that is the
                    ' 5 of 15.
                    index = retTextFile.IndexOf("NumeroPedimento=" + Chr(34), index) + 18

                    ' Inserting left to right at index+2, +6 and +12 turns 15 40 3951 6004006 into
                    ' 15  40  3951  6004006: the first insert doubles the space after 15, and the
                    ' later offsets already count the spaces added before them. The offsets are
                    ' fixed, so a value with a different layout still gets spaces at these
                    ' positions.
                    retTextFile = retTextFile.Insert(index + 2, " ")
                    retTextFile = retTextFile.Insert(index + 6, " ")
                    retTextFile = retTextFile.Insert(index + 12, " ")

                Loop

                ReadTextFile = retTextFile

            Catch ex As Exception
                Throw New Exception(String.Format("CLS_FileAccess.ReadTextFile: {0}", ex.Message))
            End Try

        End Function

#End Region

        ''' <summary>
        ''' Returns True only when an Addenda node was found and removed. It returns False, the
        ''' Boolean default, when the XML has no qualifying Addenda. A null comprobante or empty
        ''' CFDXML throws.
        ''' </summary>
        Public Function RemoveAddendaNode(ComprobanteInfo As CLS_ComprobanteInfo) As Boolean

            Try

                If ComprobanteInfo IsNot Nothing AndAlso Not String.IsNullOrEmpty(ComprobanteInfo.CFDXML) Then

                    ' GetAddendaNode parses its own XmlDocument from the string, so the removal
                    ' below changes that parsed copy, which is then written back over CFDXML.
                    Dim AddendaNode As Xml.XmlNode = Me.GetAddendaNode(ComprobanteInfo.CFDXML)

                    If AddendaNode IsNot Nothing Then

                        Dim ComprobanteNode As Xml.XmlNode = AddendaNode.ParentNode
                        ' The XML written back carries the Antigüedad to Antiguedad replacement
                        ' that GetAddendaNode made before parsing.
                        Dim CFDDocument As Xml.XmlDocument = ComprobanteNode.OwnerDocument

                        '//Remover la adenda del nodo de comprobante
                        ComprobanteNode.RemoveChild(AddendaNode)

                        '//Mapeo del comprobante completo
                        Dim stringWriter = New System.IO.StringWriter
                        Dim xmlTextWriter = New Xml.XmlTextWriter(stringWriter)
                        CFDDocument.WriteTo(xmlTextWriter)
                        ComprobanteInfo.CFDXML = stringWriter.ToString

                        RemoveAddendaNode = True

                    End If

                Else
                    Throw New Exception("El comprobante no tiene Contenido.")
                End If

            Catch ex As Exception
                ' Every error, including the empty-content one above, leaves as a new Exception
                ' with this prefix; the message is also written to the console first.
                Dim msg As String = String.Format("CLS_AddendaBAL.DeleteAddendaNodeFromCFD: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try

        End Function


        ''' <summary>
        ''' Returns the first child of the root element whose name contains Addenda, compared
        ''' case-sensitively, so a prefixed name such as cfdi:Addenda matches. An Addenda element
        ''' with no children is skipped, and Nothing is returned when no child qualifies. The node
        ''' belongs to a document parsed here, so callers edit that document, not any other copy.
        ''' </summary>
        Public Function GetAddendaNode(CFDXML As String) As Xml.XmlNode

            Try

                Dim AddendaNode As Xml.XmlNode = Nothing
                Dim ComprobanteNode As Xml.XmlNode

                If Not String.IsNullOrEmpty(CFDXML) Then

                    ' En el fromato XML existe caracteres acentuados, se remplaza para evitar errores.
                    CFDXML = CFDXML.Replace("Antigüedad", "Antiguedad")
                    '//Cargar nodo de comprobante
                    Dim CFDDocument As New Xml.XmlDocument
                    Try
                        ' A parse failure is replaced by a fixed message without the parser's
                        ' detail. The outer handler then wraps it again with its own prefix.
                        CFDDocument.LoadXml(CFDXML)
                    Catch ex As Exception
                        Throw New Exception("GetAddendaNode: Error al intentar cargar el XML...")
                    End Try


                    ' A root element with no child nodes is rejected as invalid rather than
                    ' returning Nothing.
                    If CFDDocument IsNot Nothing AndAlso CFDDocument.DocumentElement IsNot Nothing Then
                        ComprobanteNode = CFDDocument.DocumentElement
                        '//Obtener y remover el nodo de la adenda
                        If ComprobanteNode IsNot Nothing AndAlso
                            ComprobanteNode.ChildNodes IsNot Nothing AndAlso
                            ComprobanteNode.ChildNodes.Count > 0 Then

                            For Each node As Xml.XmlNode In ComprobanteNode.ChildNodes
                                ' Binary comparison means addenda or ADDENDA would not match.
                                If InStr(node.Name, "Addenda", CompareMethod.Binary) > 0 AndAlso
                                    node.HasChildNodes Then
                                    AddendaNode = node
                                    Exit For
                                End If
                            Next

                        Else
                            Throw New Exception("El XML no es válido.")
                        End If
                    End If

                Else
                    Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función.")
                End If

                GetAddendaNode = AddendaNode

            Catch ex As Exception
                Dim msg As String = String.Format("CLS_AddendaBAL.GetAddendaNode: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try

        End Function

        ''' <summary>
        ''' Builds an empty table with 29 columns named below. Each DataColumn is created with only
        ''' a name, so every column holds strings. A repeated name in the array would make
        ''' Columns.Add throw.
        ''' </summary>
        Private Function CreateSourceTable() As DataTable
            Dim SourceTable As New DataTable
            Dim ColumnNames() As String = New String() {"FechaFacturacion",
                             "FechaTimbrado", "IsValid", "Origen", "uuid", "Serie",
                             "RFCEmisor",
                             "RFCReceptor",
                             "RazonSocialEmisor",
                             "RazonSocialReceptor",
                             "Subtotal",
                             "FullFileName",
                             "Iva",
                             "Total",
                             "XML",
                             "Folio",
                             "TipoComprobante",
                             "ResultMessage",
                             "FileName",
                             "IdBitacora",
                             "Anio",
                             "Mes",
                             "Moneda",
                             "TipoCambio",
                             "Sucursal",
                             "Version",
                             "FormaDePago",
                             "MetodoDePago",
                             "IdgMaestra"}

            For Each Column As String In ColumnNames
                Dim colFacturaFecha As New DataColumn(Column)
                SourceTable.Columns.Add(colFacturaFecha)
            Next

            Return SourceTable
        End Function

        ''' <summary>
        ''' Same columns as CreateSourceTable, in the same order, plus Cancelado and RFCEmpresa at
        ''' the end, for 31 string columns.
        ''' </summary>
        Private Function CreateSourceTableAndStatus() As DataTable
            Dim SourceTable As New DataTable
            Dim ColumnNames() As String = New String() {"FechaFacturacion",
                             "FechaTimbrado", "IsValid", "Origen", "uuid", "Serie",
                             "RFCEmisor",
                             "RFCReceptor",
                             "RazonSocialEmisor",
                             "RazonSocialReceptor",
                             "Subtotal",
                             "FullFileName",
                             "Iva",
                             "Total",
                             "XML",
                             "Folio",
                             "TipoComprobante",
                             "ResultMessage",
                             "FileName",
                             "IdBitacora",
                             "Anio",
                             "Mes",
                             "Moneda",
                             "TipoCambio",
                             "Sucursal",
                             "Version",
                             "FormaDePago",
                             "MetodoDePago",
                             "IdgMaestra",
                             "Cancelado",
                             "RFCEmpresa"}

            For Each Column As String In ColumnNames
                Dim colFacturaFecha As New DataColumn(Column)
                SourceTable.Columns.Add(colFacturaFecha)
            Next

            Return SourceTable
        End Function

        ''' <summary>
        ''' Uses the comprobante-level Descuento when it is non-zero and ignores the concepts. Only
        ''' when it is zero does it add up the positive discounts of the concepts. Example: header
        ''' 0, concepts 10.50 and 0 give 10.50; header 5 with the same concepts gives 5. The sum is
        ''' kept as Double and converted to Decimal on return.
        ''' </summary>
        Private Function GetDescuento33(ByVal Comprobante As LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_3.Comprobante) As Decimal

            Dim retDescuento As Double = Comprobante.Descuento

            'Si el descuento no está en el comprobante 
            If retDescuento = 0 Then

                'buscar alguno que esté en los conceptos
                For i As Integer = 0 To Comprobante.Conceptos.Count - 1
                    ' Zero and negative concept discounts add nothing.
                    retDescuento += If(Comprobante.Conceptos(i).Descuento > 0, CDbl(Comprobante.Conceptos(i).Descuento), 0)
                Next

            End If

            Return retDescuento

        End Function


        ''' <summary>
        ''' Returns the comprobante's descuento as is, passing through a Double before the Decimal
        ''' conversion on return; concepts are not consulted.
        ''' </summary>
        Private Function GetDescuento32(ByVal Comprobante As LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_2.Comprobante) As Decimal

            Dim retDescuento As Double = Comprobante.descuento

            Return retDescuento

        End Function

        ''' <summary>
        ''' Requires a configured company (non-zero Id). It builds a gMaestra object from the row,
        ''' takes its ID from the num_doc column and reads the comprobante total. Then it maps a
        ''' status of VIGENTE or CANCELADO onto the object and updates its status-change date
        ''' through gMaestraBAL.
        ''' </summary>
        Private Sub ValidarDocumento(ByVal Row As DataRow)

            Dim CompaniaBAL As New CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL()
            Dim CompaniaInfo As CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_CompaniaInfo = CompaniaBAL.GetCompaniaInfo()

            If CompaniaInfo Is Nothing OrElse CompaniaInfo.Id = 0 Then
                Throw New Exception("No tiene una empresa configurada.")
            End If

            Dim MaestraBal As New BusinessLayer.CLS_gMaestraBAL
            Dim gMaestraInfo As CLS_gMaestraInfo = CreategMaestraObject(Row)
            ' Row must have a num_doc column; the value is converted implicitly to the ID type.
            gMaestraInfo.ID = Row("num_doc")

            If gMaestraInfo IsNot Nothing Then

                Dim IsVigente As Boolean = True
                Dim tieneAcuse As Boolean = False
                'Verificar la vigenvia del comprobante 
                Dim cont As Integer = 0
                Dim contAcuse As Integer = 0

                Dim MaestraDal As New CLS_gMaestraBAL

                Dim GuardataCFDXML As New Xml.XmlDocument
                Dim DS As New DataSet
                GuardataCFDXML.LoadXml(gMaestraInfo.XML)

                '//Limpiar adenda
                Dim AddendaNode As Xml.XmlNode = GetAddendaNode(GuardataCFDXML.InnerXml)
                Dim XMLReader As Xml.XmlNodeReader
                If AddendaNode IsNot Nothing Then
                    Dim ComprobanteNode As Xml.XmlNode = AddendaNode.ParentNode
                    Dim CFDDocument As Xml.XmlDocument = ComprobanteNode.OwnerDocument

                    '//Remover la adenda del nodo de comprobante
                    ComprobanteNode.RemoveChild(AddendaNode)

                    '//Mapeo del comprobante
                    Dim stringWriter = New System.IO.StringWriter
                    Dim xmlTextWriter = New Xml.XmlTextWriter(stringWriter)
                    CFDDocument.WriteTo(xmlTextWriter)
                    ' The reader starts at the comprobante node of the copy, so the DataSet sees
                    ' the document without its Addenda.
                    XMLReader = New Xml.XmlNodeReader(ComprobanteNode)
                Else
                    XMLReader = New Xml.XmlNodeReader(GuardataCFDXML)
                End If

                Dim tableConceptosLimpio As New DataTable

                ' ReadXml infers the schema from the XML, and the root element's attributes become
                ' columns of the first table, which is where the total value is read from.
                DS.ReadXml(XMLReader)
                Dim restar As Decimal = 0

                ' The total text is converted implicitly to Decimal; a missing or non-numeric
                ' value throws here.
                restar = DS.Tables(0).Rows(0)("total").ToString

                Dim ComprobanteBal As New BusinessLayer.CLS_gComprobanteBAL()
                Dim MBL As New CLS_gMaestraBAL()

                Dim Estatus As String = ""


                ' Only these two values count as a status. Any other value leaves tieneAcuse
                ' False, so the record is not updated and is only counted in contAcuse.
                If (Estatus = "VIGENTE" Or Estatus = "CANCELADO") Then
                    tieneAcuse = True
                    If (Estatus = "VIGENTE") Then
                        IsVigente = True
                    End If
                    If (Estatus = "CANCELADO") Then
                        IsVigente = False
                    End If
                End If

                If tieneAcuse Then
                    If Not IsVigente Then
                        cont += 1
                        ' A cancelled document is still marked IsValid; cancellation is recorded
                        ' through Cancelado and Informacion.
                        gMaestraInfo.Cancelado = True
                        gMaestraInfo.Informacion = "Cancelado"
                        gMaestraInfo.IsValid = True
                    Else
                        gMaestraInfo.Cancelado = False
                        gMaestraInfo.Informacion = "Documento Válido."
                        gMaestraInfo.IsValid = True
                    End If

                    'UPDATE gMaestra
                    Dim nulint As Integer = MBL.ActualizarFechaCambioEstatus(gMaestraInfo)
                    Dim rowpadre As Integer = nulint
                    If rowpadre > 0 Then
                    End If

                Else
                    contAcuse += 1
                End If
                ' Processes pending window messages so a form stays responsive while this runs.
                System.Windows.Forms.Application.DoEvents()

            End If


        End Sub

        Partial Public Class CLS_Interface2GuardataCore

            Private ExistBookDataSet As CoreFoundation.eBook.BusinessLayer.CLS_BookDataset

            ''' <summary>
            ''' Returns a Hashtable that maps each failed UUID to its error message; UUIDs that
            ''' imported or already existed get no entry. If anything outside the per-UUID handler
            ''' fails, such as ListUUID being Nothing, the function returns Nothing. Each UUID gets
            ''' its own transaction, and one Bitacora record is saved per UUID whether it succeeded
            ''' or not.
            ''' </summary>
            Public Function [StartImportation](ByVal ListUUID As String, ByVal ConnectionString As String, ByVal Origen As String) As Collections.Hashtable

                Try
                    Dim MessageTable As New Collections.Hashtable()


                    'Obtenemos (lista) de UUID
                    Dim ArrayUUID() As String = ListUUID.Split(";"c)

                    Dim GuardataBal As New BusinessLayer.CLS_gMaestraBAL

                    Dim GuardataRow As CLS_gMaestraInfo

                    Dim BookBAL As New BusinessLayer.CLS_BitacoraBAL
                    Dim BitacoraInfo As New CLS_BitacoraInfo

                    Dim gComprobanteBal As New BusinessLayer.CLS_gComprobanteBAL
                    Dim gComprobanteInfo As New CLS_gComprobanteInfo

                    Dim CFDComprobanteInfo As CLS_ComprobanteInfo


                    Dim gTrasladosBAL As New BusinessLayer.CLS_gTrasladosBAL
                    Dim gRetencionesBAL As New BusinessLayer.CLS_gRetencionesBAL

                    For Each UUID As String In ArrayUUID

                        CFDComprobanteInfo = New CLS_ComprobanteInfo
                        ' A fresh log object per UUID, so a failure that happens before
                        ' FillBitacoraObject logs only the error message on an otherwise empty
                        ' record.
                        BitacoraInfo = New CLS_BitacoraInfo

                        Dim CMDTransaction As CLS_SqlCommandWithTransaction
                        CMDTransaction = New CLS_SqlCommandWithTransaction(ConnectionString)

                        Try

                            CFDComprobanteInfo = Me.GetComprobanteInfo(Origen, UUID, CMDTransaction)


                            Dim vFORMADEPAGO As String = String.Empty
                            Dim vMETODODEPAGO As String = String.Empty
                            Dim LugarExpedicion As String = String.Empty
                            ' Payment form, payment method and place of issue are first taken from
                            ' the operation configured for the folio series. Any error here is
                            ' swallowed and leaves the values empty for the fallback below.
                            Try

                                Dim SerieBAL As New CLS_SerieBAL
                                Dim Serie = SerieBAL.GetSeriesBySerie(CFDComprobanteInfo.FolioSeries)

                                Dim OperacionInfo As CLS_OperacionInfo = New CLS_OperacionBAL().GetOperacion(Serie, CFDComprobanteInfo.OperationId)

                                If OperacionInfo IsNot Nothing Then
                                    vFORMADEPAGO = OperacionInfo.FormaPago
                                    vMETODODEPAGO = OperacionInfo.MetodoPago
                                    LugarExpedicion = CFDComprobanteInfo.LugarExpedicion
                                End If

                            Catch
                                ' omite cualquier problema
                            End Try

                            ' When any of the three values is still blank, only the blank ones are
                            ' filled from the comprobante XML itself. The XML is deserialized with
                            ' the class matching its version; versions other than 3.2 and 3.3 keep
                            ' the blanks.
                            If String.IsNullOrWhiteSpace(vFORMADEPAGO) OrElse String.IsNullOrWhiteSpace(vMETODODEPAGO) OrElse String.IsNullOrWhiteSpace(LugarExpedicion) Then

                                Select Case CFDComprobanteInfo.Version.ToString

                                    Case "3.2"
                                        Dim COMPROBANTE32 As New LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_2.Comprobante
                                        COMPROBANTE32 = LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_2.Comprobante.Deserialize(CFDComprobanteInfo.CFDXML)
                                        If String.IsNullOrWhiteSpace(vFORMADEPAGO) Then
                                            vFORMADEPAGO = COMPROBANTE32.formaDePago
                                        End If

                                        If String.IsNullOrWhiteSpace(vMETODODEPAGO) Then
                                            vMETODODEPAGO = COMPROBANTE32.metodoDePago
                                        End If

                                        If String.IsNullOrWhiteSpace(LugarExpedicion) Then
                                            LugarExpedicion = COMPROBANTE32.LugarExpedicion
                                        End If

                                    Case "3.3"
                                        Dim COMPROBANTE33 As New LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_3.Comprobante
                                        COMPROBANTE33 = LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_3.Comprobante.Deserialize(CFDComprobanteInfo.CFDXML)
                                        If String.IsNullOrWhiteSpace(vFORMADEPAGO) Then
                                            vFORMADEPAGO = COMPROBANTE33.FormaPago
                                        End If

                                        If String.IsNullOrWhiteSpace(vMETODODEPAGO) Then
                                            vMETODODEPAGO = COMPROBANTE33.MetodoPago
                                        End If

                                        If String.IsNullOrWhiteSpace(LugarExpedicion) Then
                                            LugarExpedicion = COMPROBANTE33.LugarExpedicion
                                        End If

                                End Select

                            End If


                            'verificamos que no exista la factura.
                            GuardataRow = GuardataBal.GetEntityObjectsByUUID(UUID, CMDTransaction)

                            ' An existing gMaestra row with a positive ID means the UUID was
                            ' already imported. Only the comprobante table is updated and the log
                            ' says it already exists.
                            If GuardataRow IsNot Nothing AndAlso GuardataRow.ID > 0 Then

                                BitacoraInfo = FillBitacoraObject(GuardataRow)
                                BitacoraInfo.Message = "Ya existe el comprobante"

                                UpdateComprobanteTable(CFDComprobanteInfo, Origen, CMDTransaction)
                                CMDTransaction.CommitTransaction()

                                System.Windows.Forms.Application.DoEvents()

                            Else
                                UpdateComprobanteTable(CFDComprobanteInfo, Origen, CMDTransaction)

                                GuardataRow = FillgMaestraObject(CFDComprobanteInfo, Origen, ConnectionString)

                                ' The payment fields gathered above replace the ones from
                                ' FillgMaestraObject only when its FormaDePago is missing or not
                                ' positive. LugarExpedicion is always overwritten, even with an
                                ' empty value.
                                If GuardataRow.FormaDePago Is Nothing OrElse GuardataRow.FormaDePago <= 0 Then
                                    GuardataRow.FormaDePago = vFORMADEPAGO
                                    GuardataRow.MetodoDePago = vMETODODEPAGO
                                End If

                                GuardataRow.LugarExpedicion = LugarExpedicion

                                GuardataRow.ID = GuardataBal.Save(GuardataRow, Nothing, Nothing, ConnectionString)

                                ' Comprobantes of type PAGO, compared in upper case, also get
                                ' their payment data saved, once the gMaestra save returned a
                                ' positive ID.
                                If GuardataRow.ID > 0 AndAlso GuardataRow.TipoComprobante.ToUpper = "PAGO" Then

                                    Save_Pago_Guardata(Origen, ConnectionString, GuardataRow.ID, CFDComprobanteInfo.UUID, GuardataRow.XML)

                                End If
                                BitacoraInfo = FillBitacoraObject(GuardataRow)

                                Dim xml As New Xml.XmlDocument
                                xml.LoadXml(GuardataRow.XML)

                                ' The stored XML is written to a fixed file name in the current
                                ' directory because CreategComprobanteObject, FillAdditionalBooks,
                                ' LoadFromFile and the tax helpers all read from a path. Each
                                ' import overwrites the same file.
                                xml.Save(IO.Path.Combine(Environment.CurrentDirectory, "FacturaPDF.xml"))

                                Dim tablefile As New DataTable
                                tablefile.Columns.Add("FullFileName")
                                Dim rowfile As DataRow = tablefile.NewRow
                                rowfile("FullFileName") = IO.Path.Combine(Environment.CurrentDirectory, "FacturaPDF.xml")
                                tablefile.Rows.Add(rowfile)

                                ' Any version other than 3.3 is handled as 3.2 from here on.
                                If CFDComprobanteInfo.Version = "3.3" Then
                                    gComprobanteInfo = CreategComprobanteObject(rowfile, GuardataRow.ID, "3.3", "")
                                Else
                                    gComprobanteInfo = CreategComprobanteObject(rowfile, GuardataRow.ID, "3.2", "")
                                End If

                                gComprobanteBal.Save(gComprobanteInfo, CMDTransaction)

                                BitacoraInfo = FillBitacoraObject(GuardataRow)

                                ' The transaction is committed before the additional books and
                                ' taxes are written. Those later saves get the connection string
                                ' rather than CMDTransaction.
                                CMDTransaction.CommitTransaction()

                                Dim AdditionalBAL As New BusinessLayer.CLS_AdditionalComponentsBAL()
                                AdditionalBAL.ConnectionString = ConnectionString
                                AdditionalBAL.FillAdditionalBooks(Origen, IO.Path.Combine(Environment.CurrentDirectory, "FacturaPDF.xml"), Nothing)

                                'gTrasladosInfo
                                Dim TrasladosList As List(Of CLS_gTrasladosInfo)
                                Dim RetencionesList As List(Of CLS_gRetencionesInfo)
                                If CFDComprobanteInfo.Version = "3.3" Then
                                    Dim Comprobante33 = LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_3.Comprobante.LoadFromFile(rowfile("FullFileName"))
                                    ' Transfer and withholding taxes are saved only when the
                                    ' parsed comprobante lists at least one of each kind; one save
                                    ' per item.
                                    If Comprobante33.Impuestos.Traslados.Count > 0 Then
                                        TrasladosList = ImpuestosTrasladosComprobante(rowfile, GuardataRow.ID, "3.3")
                                        For Each Traslado As CLS_gTrasladosInfo In TrasladosList
                                            gTrasladosBAL.Save(Traslado, ConnectionString)
                                        Next
                                    End If
                                    If Comprobante33.Impuestos.Retenciones.Count > 0 Then
                                        RetencionesList = ImpuestosRetencionesComprobante(rowfile, GuardataRow.ID, "3.3")
                                        For Each Retencion As CLS_gRetencionesInfo In RetencionesList
                                            gRetencionesBAL.Save(Retencion, ConnectionString)
                                        Next
                                    End If
                                Else
                                    Dim Comprobante32 = LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_2.Comprobante.LoadFromFile(rowfile("FullFileName"))
                                    If Comprobante32.Impuestos.Traslados.Count > 0 Then
                                        TrasladosList = ImpuestosTrasladosComprobante(rowfile, GuardataRow.ID, "3.2")
                                        For Each Traslado As CLS_gTrasladosInfo In TrasladosList
                                            gTrasladosBAL.Save(Traslado, ConnectionString)
                                        Next
                                    End If
                                    If Comprobante32.Impuestos.Retenciones.Count > 0 Then
                                        RetencionesList = ImpuestosRetencionesComprobante(rowfile, GuardataRow.ID, "3.2")
                                        For Each Retencion As CLS_gRetencionesInfo In RetencionesList
                                            gRetencionesBAL.Save(Retencion, ConnectionString)
                                        Next
                                    End If
                                End If

                                Try
                                    ' Deletion errors are ignored, so a locked file does not fail
                                    ' an import that has already been committed.
                                    IO.File.Delete(IO.Path.Combine(Environment.CurrentDirectory, "FacturaPDF.xml"))
                                Catch ex As Exception
                                End Try

                                System.Windows.Forms.Application.DoEvents()

                            End If

                        Catch ex As Exception
                            'Rolback y pasamos al siguiente 
                            CMDTransaction.RollBackTransaction()
                            ' When the same UUID fails twice in one list, the later message
                            ' replaces the earlier one.
                            MessageTable(UUID) = ex.Message
                            ' Written to whichever log object is current, so a failure after
                            ' FillBitacoraObject keeps the comprobante details next to the error.
                            BitacoraInfo.Message = ex.Message
                        Finally
                            CMDTransaction.Dispose()

                            ' Runs for success, duplicate and failure alike, after the transaction
                            ' is disposed.
                            BookBAL.Save(BitacoraInfo)
                        End Try

                    Next

                    StartImportation = MessageTable

                Catch
                    StartImportation = Nothing
                End Try

            End Function

            ''' <summary>
            ''' Imports one payment complement identified by Num_Doc and UUID and returns 1 only
            ''' when it was newly imported. It returns 0 when the UUID is empty, when the complement
            ''' already exists (only logged), or when an error occurs. Errors are logged in Bitacora
            ''' and not rethrown.
            ''' </summary>
            Public Function Save_Pago(ByVal Origen As String, ByVal GuardataonnectionString As String, ByVal Num_Doc As String, ByVal UUID As String) As Integer

                Dim retValue As Integer = 0
                Dim CFDComprobanteInfo As CLS_ComprobanteInfo = Nothing
                Dim CMDTransaction As New CLS_SqlCommandWithTransaction(GuardataonnectionString)
                Dim BitacoraBAL As New BusinessLayer.CLS_BitacoraBAL With {.ConnectionString = GuardataonnectionString}
                Dim BitacoraInfo As New CLS_BitacoraInfo

                Try

                    Dim gComprobanteBal As New BusinessLayer.CLS_gComprobanteBAL
                    Dim gComprobanteInfo As New CLS_gComprobanteInfo

                    Dim ReciboBal As New CLS_ReciboBAL

                    CFDComprobanteInfo = New CLS_ComprobanteInfo

                    Dim pagosBAL As New Complementos.CLS_RecepcionPagosBAL()

                    Dim DComplementosPagosBAL As New CLS_ComplementosPagosBAL()

                    Dim DoctoRelacionadoList As New List(Of EntityObjects.Complementos.CLS_DoctoRelacionado)

                    Dim XMLCFDBinarioDS As Object

                    Dim gMaestraBAL As New BusinessLayer.CLS_gMaestraBAL

                    BitacoraInfo = New CLS_BitacoraInfo

                    CMDTransaction.Dispose()
                    CMDTransaction = New CLS_SqlCommandWithTransaction(GuardataonnectionString)

                    If Not String.IsNullOrEmpty(UUID) Then

                        ' The result is treated as a DataRow whose CFDXML column holds the payment
                        ' XML later handed to Save3_3Pagos.
                        XMLCFDBinarioDS = pagosBAL.GetCFDXMLByPagos(Num_Doc, UUID)

                        Dim CFDXMLStr As String = CType(XMLCFDBinarioDS, DataRow)("CFDXML")

                        Dim GuardataRow As CLS_gMaestraInfo

                        ' A False result means no payment complement is stored yet for this UUID,
                        ' so the full import path runs. Otherwise the existing gMaestra row is
                        ' only logged as already present.
                        If DComplementosPagosBAL.GetCompPagoByOperationID(UUID, GuardataonnectionString) = False Then
                            CFDComprobanteInfo = GetComprobanteInfo(Origen, UUID)

                            UpdateComprobanteTable(CFDComprobanteInfo, Origen, CMDTransaction)

                            GuardataRow = FillgMaestraObject(CFDComprobanteInfo, Origen, GuardataonnectionString)
                            ' Unlike StartImportation, the gMaestra save here is passed
                            ' CMDTransaction.
                            GuardataRow.ID = gMaestraBAL.Save(GuardataRow, Nothing, CMDTransaction)

                            BitacoraInfo = FillBitacoraObject(GuardataRow)

                            Dim xml As New Xml.XmlDocument
                            xml.LoadXml(GuardataRow.XML)

                            xml.Save(IO.Path.Combine(Environment.CurrentDirectory, "FacturaPDF.xml"))

                            Dim tablefile As New DataTable
                            tablefile.Columns.Add("FullFileName")
                            Dim rowfile As DataRow = tablefile.NewRow
                            rowfile("FullFileName") = IO.Path.Combine(Environment.CurrentDirectory, "FacturaPDF.xml")
                            tablefile.Rows.Add(rowfile)

                            ' Payment complements are always handled as version 3.3, whatever
                            ' version the comprobante reports.
                            gComprobanteInfo = CreategComprobanteObject(rowfile, GuardataRow.ID, "3.3", "")

                            gComprobanteBal.Save(gComprobanteInfo, CMDTransaction)

                            BitacoraInfo = FillBitacoraObject(GuardataRow)

                            BitacoraInfo.Message = "Complemento pago"

                            ' Committed before the receipt payments and log are saved, so those
                            ' two writes are not part of this transaction.
                            CMDTransaction.CommitTransaction()

                            ReciboBal.Save3_3Pagos(CFDXMLStr, GuardataRow.ID, GuardataonnectionString, False)
                            BitacoraBAL.Save(BitacoraInfo)

                            retValue = 1
                        Else
                            GuardataRow = gMaestraBAL.GetEntityObjectsByUUID(UUID, CMDTransaction)
                            CFDComprobanteInfo = GetComprobanteInfo(Origen, UUID)

                            UpdateComprobanteTable(CFDComprobanteInfo, Origen, CMDTransaction)
                            BitacoraInfo = FillBitacoraObject(GuardataRow)
                            BitacoraInfo.Message = "Ya existe el complemento pago"
                            CMDTransaction.CommitTransaction()
                            BitacoraBAL.Save(BitacoraInfo)

                        End If

                    End If


                Catch ex As Exception
                    'Rolback y pasamos al siguiente 
                    CMDTransaction.RollBackTransaction()
                    ' When no event was set yet, the log gets default fields: the event name,
                    ' today's date for event and import, the folio series as file name when known,
                    ' IdgMaestra 0, the origin, the current user's login and XML "0".
                    If BitacoraInfo Is Nothing OrElse String.IsNullOrEmpty(BitacoraInfo.Evento) Then
                        BitacoraInfo.Evento = "Envío a Guardata"
                        BitacoraInfo.FechaDeEvento = Now.Date
                        BitacoraInfo.FechaImportacion = Now.Date
                        If CFDComprobanteInfo IsNot Nothing Then
                            BitacoraInfo.FileName = CFDComprobanteInfo.FolioSeries
                        End If
                        BitacoraInfo.IdgMaestra = 0
                        BitacoraInfo.Origen = Origen
                        BitacoraInfo.Usuario = PROCNASA.[GLOBAL].gUsuario.Login
                        BitacoraInfo.XML = "0"
                    End If
                    BitacoraInfo.Message = ex.Message
                    BitacoraBAL.Save(BitacoraInfo)

                Finally
                    ' Runs on every path; the instance disposed here is the one created after the
                    ' first was disposed at the start of the Try.
                    If CMDTransaction IsNot Nothing Then
                        CMDTransaction.Dispose()
                    End If
                End Try

                Return retValue

            End Function


        End Class

    End Class

End Namespace
