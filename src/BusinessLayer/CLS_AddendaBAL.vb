' Business layer for customer addendas on electronic invoice XML. It passes storage calls to a
' data-access object and describes the book and template that hold addenda records. It also fills
' addenda XML templates from a DataSet of invoice data. Placeholders of the form
' [Table.Field(format)] in text and attribute values are resolved by PaserStringData, which reads
' row 0 of the named table. PaserXmlChilds walks a node tree and applies that resolver to each
' node. ParseXmlTable repeats a template node once per row of a detail table by cutting that table
' down to one row at a time. Other helpers find an addenda element among the root's children,
' report whether one exists, and strip it from a voucher's XML string.
Imports System.Xml
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

Namespace BusinessLayer
    ''' <summary>
    ''' Holds one data-access object created in the constructor. Every persistence method delegates
    ''' to it, so the connection string must be set before any of them is called.
    ''' </summary>
    Public Class CLS_AddendaBAL
        ''' <summary>
        ''' The connection string has no backing field here. Reading and writing it go straight to
        ''' the data-access object, so the value lives only there.
        ''' </summary>
        Public Property ConnectionString As String
            Get
                Return m_AddendaDAL.ConnectionString
            End Get
            Set(value As String)
                m_AddendaDAL.ConnectionString = value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to the process's current directory when the instance is built. Assign it
        ''' afterwards to change the location.
        ''' </summary>
        Public Property TempPath As String
            Get
                Return m_TempPath
            End Get
            Set(value As String)
                m_TempPath = value
            End Set
        End Property

        ''' <summary>
        ''' The same book name is used to look up the stored book in VerifyClientHelpInFieldAddenda
        ''' and to build the book definition in GetBookStructure. Both must keep matching.
        ''' </summary>
        Public Const BookName As String = "eFact_Addendas"

        'Versión de la estructura del registro
        Public Const TemplateVersion As String = "4.2.0.6"

        ''' <summary>
        ''' Created once per instance and never replaced, so ConnectionString set through the
        ''' property stays on this same object.
        ''' </summary>
        Private m_AddendaDAL As CLS_AddendaDAO
        Private m_TempPath As String

        ''' <summary>
        ''' The data-access object is created here, so the ConnectionString property can be used
        ''' right after construction without a null check.
        ''' </summary>
        Public Sub New()
            m_TempPath = Environment.CurrentDirectory
            m_AddendaDAL = New CLS_AddendaDAO
        End Sub

        ''' <summary>
        ''' The Id decides the operation: 0 means a new record, any other value updates the record
        ''' with that Id. A Nothing argument is rejected with an exception.
        ''' </summary>
        Public Function Save(ByVal AddendaInfo As CLS_AddendaInfo) As Integer
            Try
                If AddendaInfo IsNot Nothing Then

                    'Insertar Registro
                    If AddendaInfo.Id = 0 Then
                        ' Returns whatever the data-access insert returns. For updates, the
                        ' caller's own Id is returned instead.
                        Return m_AddendaDAL.Insert(AddendaInfo)
                    Else
                        'Actualizar Registro
                        m_AddendaDAL.Update(AddendaInfo)
                        Return AddendaInfo.Id
                    End If
                Else
                    Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función.")
                End If
            Catch ex As Exception
                ' Every failure, including the Nothing-argument case, surfaces as a new exception
                ' whose message is prefixed with the method name. It is also written to the
                ' console.
                Dim Msg As String = String.Format("CLS_AddendaBAL.Save: {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
        End Function

        ''' <summary>
        ''' This method and the following ones up to AlterTableFieldAddenda add no logic. They pass
        ''' their arguments to the matching data-access method and return its result unchanged.
        ''' </summary>
        Public Function GetAddenda(ByVal AddendaInfo As CLS_AddendaInfo) As CLS_AddendaInfo
            Return m_AddendaDAL.GetAddenda(AddendaInfo)
        End Function

        Public Function GetAddendasTable() As DataTable
            Return m_AddendaDAL.GetAddendasTable()
        End Function

        Public Function FindBy(ByVal AddendaInfo As CLS_AddendaInfo) As List(Of CLS_AddendaInfo)
            Return m_AddendaDAL.FindBy(AddendaInfo)
        End Function

        ''' <summary>
        ''' The three integer keys go to the data-access lookup in the same order they are received.
        ''' </summary>
        Public Function GetAddendaDocumentId(ByVal BookId As Integer, ByVal OperationId As Integer, ByVal OperationBookId As Integer) As Integer
            Return m_AddendaDAL.GetAddendaDocumentId(BookId, OperationId, OperationBookId)
        End Function

        Public Function GetAddendaDocumentIdTable(ByVal BookId As Integer, ByVal OperationId As Integer, ByVal OperationBookId As Integer) As DataTable
            Return m_AddendaDAL.GetAddendaDocumentIdTable(BookId, OperationId, OperationBookId)
        End Function

        Public Function GetAddendaTemplates() As List(Of CLS_AddendaInfo)
            Return m_AddendaDAL.GetAddendaTemplates()
        End Function

        Public Sub AlterTableFieldAddenda()
            m_AddendaDAL.AlterTableFieldAddenda()
        End Sub

        ''' <summary>
        ''' Links the RFC field of the addenda template to the client RFC help. It gets or creates
        ''' the help's Id, finds the book by BookName to learn its TemplateId, then searches that
        ''' template for the RFC field in section 'E'.
        ''' </summary>
        Public Sub VerifyClientHelpInFieldAddenda()
            Try
                'Crear o Recuperar la ayuda CLIENTES
                '----------------------------------------
                'Recuperar el TemplateId del Book
                '---------------------------------------
                Dim HelpId As Integer = DefaultBooks.Client.GetOrCreateRFCHelp()
                ' If no book with this name exists, reading BookInfo.TemplateId on the next line
                ' can fail, and the exception is rethrown.
                Dim BookInfo As CLS_BookInfo = New CLS_Book().GetBook(BookName)
                Dim Template_Fields As CLS_Template_Field_Collection = CLS_Template_Fields.FindBy(New CLS_Template_Fields With {.FieldName = "RFC", .SectionType = "E"c, _
                                                                                 .TemplateId = BookInfo.TemplateId})

                ' When no matching field is found, nothing is changed. When several match, only
                ' the first gets the help Id and is saved.
                If Template_Fields IsNot Nothing AndAlso Template_Fields.Count > 0 Then
                    Dim FieldAddenda As CLS_Template_Fields = Template_Fields(0)
                    FieldAddenda.HelpId = HelpId
                    FieldAddenda.Save()
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Recursive fill of placeholders. The node's own value is resolved first, then each
        ''' attribute value, then each child in document order. Elements have no Value, so element
        ''' text is resolved when the recursion reaches its text child node.
        ''' </summary>
        Public Sub PaserXmlChilds(ByVal Node As XmlNode, ByVal Data As DataSet)
            'Realizar el Reemplazo en el Nodo
            Dim nodeList As XmlNodeList
            If Node IsNot Nothing Then
                Dim Value As String = Node.Value
                ' Only values containing both "[" and "]" are sent to PaserStringData. Other text
                ' is left untouched, so plain literals pass through at no cost.
                If Value IsNot Nothing AndAlso Value.Trim.Contains("[") AndAlso Value.Trim.Contains("]") Then
                    'Si es un posible valor a reemplazar se valida
                    Dim newValue As String = PaserStringData(Value, Data)
                    Node.Value = newValue
                End If

                'Validar que existan atributos por procesar
                If Node.Attributes IsNot Nothing Then
                    ' Attribute values are replaced in place. The loop only changes values and
                    ' never adds or removes attributes, so enumerating the collection is
                    ' unaffected.
                    For Each Attri As XmlAttribute In Node.Attributes
                        Dim ValueAttri = Attri.Value
                        If ValueAttri IsNot Nothing AndAlso ValueAttri.Trim.Contains("[") AndAlso _
                           ValueAttri.Trim.Contains("]") Then
                            Dim newValue As String = PaserStringData(ValueAttri, Data)
                            Attri.Value = newValue
                        End If
                    Next
                End If

                'Recorrer Hijos
                nodeList = Node.ChildNodes
                If nodeList IsNot Nothing AndAlso nodeList.Count > 0 Then
                    For Each a_node As XmlNode In nodeList
                        ' Children named DETAILS, ORDERS, CAJA_TARIMAS, DETAILS_CODEGROUPED or
                        ' ADDENDADETAIL (compared upper-cased) are not descended into. Their
                        ' contents hold per-row placeholders that ParseXmlTable expands, and
                        ' filling them here would read only row 0.
                        If a_node.Name.ToUpper <> "DETAILS" AndAlso _
                           a_node.Name.ToUpper <> "ORDERS" AndAlso _
                           a_node.Name.ToUpper <> "CAJA_TARIMAS" AndAlso _
                           a_node.Name.ToUpper <> "DETAILS_CODEGROUPED" AndAlso _
                           a_node.Name.ToUpper <> "ADDENDADETAIL" Then

                            PaserXmlChilds(a_node, Data)
                        End If
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Expands a repeating section. The template tag is located, and for each data row one
        ''' filled copy of its first child is inserted before the tag. The tag is removed at the
        ''' end. Nothing happens when the table is missing or the tag is not found.
        ''' </summary>
        Public Sub ParseXmlTable(ByVal Node As XmlNode, ByVal Data As DataSet, ByVal NodeName As String, ByVal TableName As String)
            'Se hace copia profunda de la tabla tratado de Details, OrdersList CAJA_TARIMAS ó DETAILS_CODEGROUPED y se procesa y renderea el nodo solicitado     
            If Data.Tables.Contains(TableName) AndAlso Data.Tables.Item(TableName) IsNot Nothing Then

                ' The XPath starts with "//", so the search covers the whole owning document, not
                ' just the subtree under Node. The first match in document order is used.
                Dim XmlXslNodeTag As XmlNode = Node.SelectSingleNode(String.Format("//{0}", NodeName))
                If XmlXslNodeTag IsNot Nothing Then

                    'Copiar los hijos del Documento para agregarlos dentro del nodo padre  
                    Dim NodeCopy As XmlNode = XmlXslNodeTag.Clone
                    ' Filled copies are inserted into this parent just before the template tag.
                    ' Each new copy lands after the previous one, so the output keeps row order.
                    Dim parentNode As XmlNode = XmlXslNodeTag.ParentNode
                    Dim sourceTable As DataTable = Data.Tables(TableName)
                    Dim deatilsTable As DataTable
                    ' Only the "details" table is filtered. A row stays when ExcluirDelCFD is not
                    ' 1 or is null, so rows flagged 1 produce no output.
                    If TableName.ToLower.Trim = "details" Then
                        'Considerar solo elementos permitidos
                        Dim keptRows As DataRow() = sourceTable.Copy().Select(String.Format("(ExcluirDelCFD<>{0} or ExcluirDelCFD is {1})", "1", "null"))
                        ' CopyToDataTable throws on an empty row array. When every row is
                        ' excluded, an empty clone with the same columns is used instead, and the
                        ' loop below then adds nothing.
                        If keptRows.Length > 0 Then
                            deatilsTable = keptRows.CopyToDataTable()
                        Else
                            deatilsTable = sourceTable.Clone()
                        End If
                    Else
                        ' The rows are copied into a separate table because the live table is
                        ' cleared on each pass below. Iterating the live table itself would lose
                        ' its rows mid-loop.
                        deatilsTable = sourceTable.Copy()
                    End If

                    For Each row As DataRow In deatilsTable.Rows
                        ' The live table is cut down to just the current row, so PaserStringData's
                        ' Rows(0) lookups read this row's values while the copy is filled.
                        Data.Tables(TableName).Rows.Clear()
                        Data.Tables(TableName).ImportRow(row)
                        ' Only the template's first child is cloned per row. The tag is expected
                        ' to contain that child as the per-row template; any siblings after it are
                        ' not repeated.
                        Dim NodeCopyResult As XmlNode = NodeCopy.FirstChild.Clone
                        PaserXmlChilds(NodeCopyResult, Data)
                        parentNode.InsertBefore(NodeCopyResult, XmlXslNodeTag)
                    Next
                    ' Once all rows are emitted, the template tag is removed, leaving only the
                    ' expanded copies. With zero rows the section simply disappears.
                    parentNode.RemoveChild(XmlXslNodeTag)

                    ' The table is refilled from the working copy. For "details" this leaves only
                    ' the non-excluded rows in the DataSet afterwards.
                    Data.Tables(TableName).Rows.Clear()
                    For Each Row As DataRow In deatilsTable.Rows
                        Data.Tables(TableName).ImportRow(Row)
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Makes the truck-receipt addenda hold one of two forms. A positive numeric Cita keeps the
        ''' appointment form. Otherwise a non-empty FolioNotaEntrada keeps the merchandise form.
        ''' When neither condition holds, both sets of nodes stay.
        ''' </summary>
        Private Sub VerifyPieDeCamionAddenda(ByVal Node As XmlNode)
            Try
                If Node Is Nothing Then
                    Exit Sub
                End If

                Dim NodeCita As XmlNode = Nothing 'Citas de Entrada        

                'Addenda para completar el XML de CFD ó CFDI de Pie de Camion
                Dim NodeFolioNotaEntrada As XmlNode = Nothing 'Citas de Productos
                Dim NodeNotaSalida As XmlNode = Nothing 'Nota de Salida         

                'Pie de Camion con base a Citas [POR RECIBO XML DE SOLO TRANSPORTE].
                NodeCita = Node.SelectSingleNode("//Cita")
                NodeFolioNotaEntrada = Node.SelectSingleNode("//FolioNotaEntrada")
                ' IsNumeric is checked before CInt, so text such as "abc" just skips this branch.
                ' A numeric value too large for Integer makes CInt throw, and that error is
                ' rethrown by the Catch with the method prefix.
                If NodeCita IsNot Nothing AndAlso Not String.IsNullOrEmpty(NodeCita.InnerText) AndAlso IsNumeric(NodeCita.InnerText) AndAlso CInt(NodeCita.InnerText) > 0 Then
                    NodeFolioNotaEntrada = Node.SelectSingleNode("//FolioNotaEntrada")
                    NodeNotaSalida = Node.SelectSingleNode("//PedidoEmitidoProveedor")
                    If NodeFolioNotaEntrada IsNot Nothing Then
                        ' Clearing the variable after removal stops the second branch below from
                        ' also removing Cita, so a valid appointment always wins.
                        NodeFolioNotaEntrada.ParentNode.RemoveChild(NodeFolioNotaEntrada)
                        NodeFolioNotaEntrada = Nothing
                    End If

                    If NodeNotaSalida IsNot Nothing Then
                        NodeNotaSalida.ParentNode.RemoveChild(NodeNotaSalida)
                    End If
                End If

                'Pie de Camion con base de Mercancia de [POR RECIBO XML CON COMPLEMENTO DE CONCEPTO].
                If NodeFolioNotaEntrada IsNot Nothing AndAlso Not String.IsNullOrEmpty(NodeFolioNotaEntrada.InnerText) Then
                    ' Reached only when FolioNotaEntrada survived, meaning Cita was missing, not
                    ' numeric or not positive. That makes the merchandise form the one kept.
                    NodeCita = Node.SelectSingleNode("//Cita")
                    If NodeCita IsNot Nothing Then
                        NodeCita.ParentNode.RemoveChild(NodeCita)
                    End If
                End If
            Catch ex As Exception
                ' Any XPath or removal error is logged and rethrown with a fixed prefix, so
                ' callers see one exception type.
                Dim Msg As String = String.Format("CLS_operacionBAL_lorvavex.VerifyPieDeCamionAddenda: {0}", ex.Message)

                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
        End Sub

        ''' <summary>
        ''' Adds customer-specific namespace data to the root element, keyed on the trimmed RFC. The
        ''' RFC literals are all different, so at most one branch runs per call. Each branch may
        ''' append a "namespace location" pair to xsi:schemaLocation and insert an xmlns prefix
        ''' declaration.
        ''' </summary>
        Private Sub SchemaAtribute(ByVal Document As XmlDocument, ByVal AddendaInfo As CLS_AddendaInfo)
            'Obtener el primer xsi:schemaLocation que se encuentre en el Xml
            '-------------------------------------------------------------------
            Dim SchemaAttribute As XmlAttribute = New PROCNASA.BusinessLayer.CLS_Xml().GetDocumentAttribute(Document, "xsi:schemaLocation")
            ' Appended pairs are separated by a single space, which keeps schemaLocation a
            ' space-separated list of namespace and location tokens.
            If AddendaInfo.Rfc.Trim = "CSU090415RC2" Then
                SchemaAttribute.Value += " " & "http://www.tiendasneto.com/ap addenda_prov.xsd"

                ' The declaration is placed directly before schemaLocation in the root's attribute
                ' list, so the reference attribute must belong to the document element.
                Dim AtributeApXml As XmlNode = Document.CreateAttribute("xmlns:ap")
                AtributeApXml.Value = "http://www.tiendasneto.com/ap"
                Document.DocumentElement.Attributes.InsertBefore(AtributeApXml, SchemaAttribute)
            End If

            If AddendaInfo.Rfc.Trim = "IJD840224QD2" Or AddendaInfo.Rfc.Trim = "SAJ991215FTA" Or _
               AddendaInfo.Rfc.Trim = "JDC960417VA1" Or AddendaInfo.Rfc.Trim = "MJD960223MV9" Then
                SchemaAttribute.Value += " " & "http://www.buzone.com.mx/XSD/AddendaJohnDeere/A" & " " & "http://www.buzone.com.mx/XSD/AddendaJohnDeere/A/Addenda.xsd"

                Dim AtributeAdendaXml As XmlNode = Document.CreateAttribute("xmlns:ext")
                AtributeAdendaXml.Value = "http://www.buzone.com.mx/XSD/AddendaJohnDeere/A"

                Document.DocumentElement.Attributes.InsertBefore(AtributeAdendaXml, SchemaAttribute)
            End If

            If AddendaInfo.Rfc.Trim = "ATP991015NQ3" Then
                'Si es Aeropuerto
                '---------------------------------------------------------
                SchemaAttribute.Value += " " & "http://www.axosnet.com/ns/addenda/amrec http://www.axosnet.com/schema/xsd/Addenda_AMREC_v2.0.xsd"

                'Se agrega el atributo de la addenda
                Dim AtributeAdendaXml As XmlNode = Document.CreateAttribute("xmlns:amrec")
                AtributeAdendaXml.Value = "http://www.axosnet.com/ns/addenda/amrec"

                Document.DocumentElement.Attributes.InsertBefore(AtributeAdendaXml, SchemaAttribute)
            End If

            ' This branch and the next only add a prefix declaration. They leave schemaLocation
            ' unchanged.
            If AddendaInfo.Rfc.Trim = "EMI790601FN5" Then
                'Si es Pulpa
                '---------------------------------------------------------
                Dim AtributeAdendaXml As XmlNode = Document.CreateAttribute("xmlns:if")
                AtributeAdendaXml.Value = "https://www.interfactura.com/Schemas/Documentos"
                Document.DocumentElement.Attributes.InsertBefore(AtributeAdendaXml, SchemaAttribute)
            End If

            If AddendaInfo.Rfc.Trim = "COP920428Q20" Then
                Dim AtributeAdendaXml As XmlNode = Document.CreateAttribute("xmlns:ns3")
                AtributeAdendaXml.Value = "https://www.interfactura.com/Schemas/Documentos"
                Document.DocumentElement.Attributes.InsertBefore(AtributeAdendaXml, SchemaAttribute)
            End If

            If AddendaInfo.Rfc.Trim = "OFU910626UQ0" Then
                SchemaAttribute.Value += " " & "http://proveedores.alsuper.com/CFD http://proveedores.alsuper.com/addenda/1.xsd"

                'Se agrega el atributo de la addenda
                Dim AtributeAdendaXml As XmlNode = Document.CreateAttribute("xmlns:alsuper")
                AtributeAdendaXml.Value = "http://proveedores.alsuper.com/CFD"

                Document.DocumentElement.Attributes.InsertBefore(AtributeAdendaXml, SchemaAttribute)
            End If


            If AddendaInfo.Rfc.Trim = "ETN9102079WA" Then
                SchemaAttribute.Value += " " & "http://fe.redcitec.com.mx/cfd/Addendaxsd http://fe.redcitec.com.mx/cfd/Addendaxsd/AddendaIAMSA.xsd"

                'Se agrega el atributo de la addenda
                Dim AtributeAdendaXml As XmlNode = Document.CreateAttribute("xmlns:xs")
                AtributeAdendaXml.Value = "http://fe.redcitec.com.mx/cfd/Addendaxsd"

                Document.DocumentElement.Attributes.InsertBefore(AtributeAdendaXml, SchemaAttribute)
            End If

            If AddendaInfo.Rfc.Trim = "SME000125CK8" Then
                SchemaAttribute.Value += " " & "https://webapps2.sanmina-sci.com/partners-access https://webapps2.sanmina-sci.com/partners-access/addenda-sanmina.xsd"

                'Se agrega el atributo de la addenda
                Dim AtributeAdendaXml As XmlNode = Document.CreateAttribute("xmlns:SANMINA")
                AtributeAdendaXml.Value = "https://webapps2.sanmina-sci.com/partners-access"

                Document.DocumentElement.Attributes.InsertBefore(AtributeAdendaXml, SchemaAttribute)
            End If

        End Sub

        ''' <summary>
        ''' Devuelve un string con los datos del tipo Book, Tabla y Campo Reemplazados por el Valor Real.
        ''' </summary>
        ''' <param name="ValueString">String con el dato Leido de la Plantilla de Inspector de La Addenda</param>
        ''' <param name="Data">Data del comprobante</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ''' Descripciones del parámetro ValueString realizando dado el siguiente ejemplo de integración en el inspector:
        ''' Ej. de Valor en el inspector: ([Cliente.RFC()]-[Cliente.RFC(Left, 10)]-[Cliente.RFC(*)]-[Cliente.RFC($)])
        ''' Componentes:   Book.Field (Formato)
        '''                 Componentes Book.Field: Book: Tipo Book, Field: Tipo Campo
        '''                 Componentes Formato: Left: Función Regresa los caracteres de la izquierda hasta llegar a 10
        '''                                      *|Caracter Opcional
        '''                                      Signo de Pesos: Moneda
        ''' 
        ''' Alto Nivel:
        ''' Paser Multiple: Tomar el String, obtenerlo desde el siguiente [ a la derecha al siguiente ]. Se toman 2 piezas:
        '''                 1.- Componente que Contiene el Book.NombreCampo y el formato desde el primer ( hasta la última )
        '''                 2.- Obtener el resto del Valor que Corresponde a un Valor Literal sin () y sin []
        '''                     Concatenar la Novedad del Literal con el nuevo valor que obtuvimos en la instrucción 1
        ''' Buscar el Siguiente Campo [], y Realizar lo mismo mientras existan [].
        ''' 
        ''' Paser por Elemento de Cada [ hasta el Siguiente ]
        ''' Paser Values: Tomar el String, obtenerlo desde el siguiente [ a la derecha al siguiente ]. Se toman 2 piezas:
        '''               1.- Componente que Contiene el Book.NombreCampo y el formato desde el primer ( hasta la última )
        '''               2.- Obtener el resto del Valor que Corresponde a un Valor Literal sin () y sin []
        '''                   Concatenar la Novedad del Literal con el nuevo valor que obtuvimos en la instrucción 1
        Public Function PaserStringData(ByVal ValueString As String, ByVal Data As DataSet) As String
            ' Returned as-is only in one case: the outer Catch never reaches it and returns its
            ' own marker instead. On success the fully replaced input string is returned, and
            ' strValue serves only as the table name of the current placeholder.
            Dim strValue As String = ""
            Try
                ' Resolved placeholders are gathered first and replaced in the original string
                ' only after parsing ends. sText is just a shrinking cursor over the input.
                Dim Fields As List(Of FieldValue) = New List(Of FieldValue)
                Dim Field As FieldValue
                Dim sText As String = ValueString
                Dim FieldName As String
                Dim Expr1 As Integer
                Dim Expr2 As Integer
                Dim FieldFormat As String
                Dim Expr3 As Integer
                Dim Expr4 As Integer
                Dim ValueTemp As String
                Dim FirstOcurrence As Integer = 0
                'Paser Multiple
                While sText.Length > 0
                    'Limpilar objetos
                    Field = Nothing
                    'Paser por elemento de cada [ hasta el seigente ]
                    Expr1 = sText.IndexOf("[")
                    Expr2 = sText.IndexOf("]")

                    'Sumario Saldo Total Moneda
                    FirstOcurrence = InStr(Left(sText, Expr2 + 1), "(*)")
                    ' InStr is 1-based and returns 0 when not found. The search covers the text
                    ' from the cursor up to and including the first "]", so a "(*)" or "($)" in
                    ' that placeholder or in the literal just before it turns on currency
                    ' division.
                    If FirstOcurrence <= 0 Then
                        FirstOcurrence = InStr(Left(sText, Expr2 + 1), "($)")
                    End If

                    ' Example: "Total [Header.Total($)]" gives Expr1 = 6 and Expr2 = 22, so
                    ' ValueTemp = "Header.Total($)". With no "[" or no "]" left, the else branch
                    ' ends the loop.
                    If Expr1 >= 0 AndAlso Expr2 > 0 Then
                        'Valor
                        ValueTemp = sText.Substring(Expr1 + 1, Expr2 - (Expr1 + 1))
                        'Formato
                        Expr3 = ValueTemp.IndexOf("(")
                        ' Both indexes are the first occurrences. A format containing its own ")"
                        ' is therefore cut at that point.
                        Expr4 = ValueTemp.IndexOf(")")

                        ' Reset for each placeholder so that a format from an earlier placeholder
                        ' is never reused.
                        FieldFormat = ""
                        'Book
                        Try
                            ' Everything before the first "." names the DataSet table, for example
                            ' "Header". A placeholder without a dot throws here and is turned into
                            ' a CampoInvalido marker by the Catch.
                            strValue = ValueTemp.Substring(0, ValueTemp.IndexOf(".")).Trim
                            If Expr3 < 0 AndAlso Expr4 < 0 Then
                                FieldName = ValueTemp.Substring(ValueTemp.IndexOf(".") + 1).Trim
                            Else
                                ' Continuing the example, with "." at 6 and "(" at 12: FieldName =
                                ' "Total" and FieldFormat = "$".
                                FieldName = ValueTemp.Substring(ValueTemp.IndexOf(".") + 1, Expr3 - (ValueTemp.IndexOf(".") + 1)).Trim
                                FieldFormat = ValueTemp.Substring(Expr3 + 1, Expr4 - (Expr3 + 1))
                            End If

                            ' The key includes the brackets and the exact inner text, so the final
                            ' Replace swaps the whole placeholder, format included.
                            Field.FieldName = String.Format("[{0}]", ValueTemp)
                            If FieldFormat = String.Empty Or FieldFormat = "$" Or FieldFormat = "*" Then
                                ' An empty format, "$" or "*" all yield the raw trimmed cell text
                                ' of row 0. The format is then cleared so any currency division
                                ' below uses the default two-decimal pattern.
                                Field.Value = Data.Tables(strValue).Rows(0)(FieldName).ToString.Trim
                                Field.FieldType = Data.Tables(strValue).Rows(0)(FieldName).GetType
                                FieldFormat = ""
                            ElseIf Mid(FieldFormat, 1, 1) = "@" Then
                                ' Formats starting with "@" are text functions rather than display
                                ' formats. They go to ParseFunction with the whole format text,
                                ' for example "@PADL,10,'0'".
                                Field.Value = Me.ParseFunction(Data.Tables(strValue).Rows(0)(FieldName).ToString.Trim, FieldFormat)
                                Field.FieldType = Data.Tables(strValue).Rows(0)(FieldName).GetType
                            Else
                                ' Any other format, such as a date or number pattern, is applied
                                ' through the VB Format function. The stored value comes from
                                ' formatting the typed cell object, so numeric and date patterns
                                ' act on the real type.
                                Field.Value = Format(Data.Tables(strValue).Rows(0)(FieldName).ToString.Trim, FieldFormat)
                                Field.Value = Format(Data.Tables(strValue).Rows(0)(FieldName), FieldFormat)
                                Field.FieldType = Data.Tables(strValue).Rows(0)(FieldName).GetType
                            End If
                        Catch ex As Exception
                            ' A missing table, missing column, empty table or bad syntax leaves a
                            ' visible "[Table.Field::CampoInvalido]" marker in the output instead
                            ' of failing the whole string.
                            Field.FieldName = String.Format("[{0}]", ValueTemp)
                            Field.Value = String.Format("[{0}::CampoInvalido]", ValueTemp)
                            Field.FieldType = Field.Value.GetType
                        Finally
                            ' Runs after every placeholder, even failed ones. The DataSet must
                            ' contain a Header table with a Paridad column and at least one row;
                            ' if not, this throws and the outer Catch returns "[ERROR FIELD]".
                            Dim _Paridad_ As Double = Val(Data.Tables("Header").Rows(0)("Paridad").ToString)
                            Dim Added As Boolean = False

                            'se divide la cantidad entre la paridad
                            If strValue <> "Cfd" Then
                                ' Values from the "Cfd" table are never divided. Only Int32,
                                ' Double and String cell types are considered, so Decimal or other
                                ' column types keep their original value.
                                If Field.FieldType.Name = "Int32" OrElse Field.FieldType.Name = "Double" OrElse Field.FieldType.Name = "String" Then
                                    If IsNumeric(Field.Value) Then
                                        ' Amounts are divided only when the rate is above 1 and
                                        ' "(*)" or "($)" appears in this placeholder (or in the
                                        ' literal text before it). Example: value "1950" with
                                        ' Paridad 19.5 and format "$" gives "100.00".
                                        If _Paridad_ > 1 AndAlso FirstOcurrence > 0 Then
                                            Field.Value = (Field.Value / _Paridad_).ToString(IIf(FieldFormat = String.Empty, "#######0.00", FieldFormat))
                                            Fields.Add(Field)
                                            Added = True
                                        End If
                                    End If
                                End If
                            End If
                            ' Each placeholder is added to the list exactly once, either already
                            ' divided above or unchanged here.
                            If Not Added Then
                                Fields.Add(Field)
                            End If
                        End Try
                        ' The cursor moves past the current "]", so the next pass finds the
                        ' following placeholder, and any text between them is treated as literal.
                        sText = sText.Substring(Expr2 + 1)
                    Else
                        'No encontró niguno más y termina la ejecución del While
                        sText = ""
                    End If
                End While

                'Limpiar y volver a armar el string original  
                For Each Field In Fields
                    ' Replace swaps every occurrence. When the same placeholder appears twice, the
                    ' first list entry replaces both and the later entry finds nothing left to
                    ' replace.
                    ValueString = ValueString.Replace(Field.FieldName, Field.Value)
                Next

                ' Surrounding whitespace is trimmed from the final result.
                Return ValueString.Trim
            Catch ex As Exception
                ' Any unexpected error, including a missing Header or Paridad, replaces the entire
                ' value with this marker, and no partial result is returned.
                Return "[ERROR FIELD]"
            End Try
        End Function

        ''' <summary>
        ''' The parameters are comma-separated. The first is the function name after "@", the rest
        ''' are its arguments. Unknown names return the value unchanged.
        ''' </summary>
        Private Function ParseFunction(ByVal value As String, ByVal parameters As String) As String
            Try
                ' The pieces are plain substrings. Late binding converts numeric arguments to
                ' Integer and the pad text to a Char when they are passed below.
                Dim params As Object() = parameters.Split(","c)
                Select Case Mid(params(0), 2).ToUpper 'Quitar el @
                    Case "MID"
                        ' MID is 1-based. For example, value "ABCDEF" with "@MID,2,3" gives "BCD".
                        Return Mid(value, params(1), params(2))
                    Case "PADR"
                        ' Single quotes around the pad character are removed first. For example,
                        ' "123" with "@PADR,6,'0'" gives "123000" and with "@PADL,6,'0'" gives
                        ' "000123". A value already at or over the width is returned unchanged.
                        Return value.PadRight(params(1), params(2).ToString().Replace("'", ""))
                    Case "PADL"
                        Return value.PadLeft(params(1), params(2).ToString().Replace("'", ""))
                End Select
                Return value
            Catch ex As Exception
                ' Missing or non-numeric arguments land here, and this marker takes the place of
                ' the field value.
                Return "[ERROR FUNTION]"
            End Try
        End Function

        ''' <summary>
        ''' Builds the fixed field list of the addenda template in display order. Coord_Y steps down
        ''' the screen and TabIndex sets keyboard order. All fields belong to header section 'E'.
        ''' </summary>
        Public Shared Function GetFieldCollectionStructure() As CLS_Template_Field_Collection
            Try
                Dim Fields As New CLS_Template_Field_Collection
                Dim Field As CLS_Template_Fields

                'Coord_X = Left of the Field (Position X)
                'Coord_Y = Top Position the Field (Position Y)
                'DefaultValue = Value by default for the field
                'Description = Description of the field     
                'Documentation = Help Description of the Field that appeare on the grid of the version 2.0 Screen
                'FieldName = Name of the Field
                'FieldType = Type of the Field
                'isMandatory = If the field is mandatory or not            
                'Length = Max length of the Value
                'Letter = Option letter to be choosed from the menu
                'Read_Only = If the value could be written or not
                'SectionType = E(Encabezado) P(Productos)
                'TabIndex = Index of the Tab
                'Width = Width in the screen (Only for Multilines)         

                'RFC
                '----------------------------------------------
                Field = New CLS_Template_Fields
                Field.Coord_X = 0
                Field.Coord_Y = 20
                Field.Description = "RFC :"
                Field.Documentation = "RFC del Cliente"
                Field.FieldName = "RFC"
                Field.FieldType = "TEXTO"
                Field.isMandatory = True
                Field.Length = 20
                Field.Letter = ""
                Field.Read_Only = False
                Field.SectionType = "E"c
                Field.TabIndex = 5
                Field.Width = 150
                ' Only the RFC and commercial-name fields set BaseField, numbered 1 and 2.
                Field.BaseField = 1
                Fields.Add(Field)

                'Nombre Comercial
                '----------------------------------------------
                Field = New CLS_Template_Fields
                Field.Coord_X = 0
                Field.Coord_Y = 40
                Field.Description = "Nombre: "
                Field.Documentation = "Nombre Comercial del Cliente"
                Field.FieldName = "NombreComercial"
                Field.FieldType = "TEXTO"
                Field.isMandatory = True
                Field.Length = 60
                Field.Letter = ""
                Field.Read_Only = False
                Field.SectionType = "E"c
                Field.TabIndex = 10
                Field.Width = 500
                Field.BaseField = 2
                Fields.Add(Field)

                'Tipo de Comprobante I ,E, P
                '----------------------------------------------
                Field = New CLS_Template_Fields
                Field.Coord_X = 0
                Field.Coord_Y = 60
                Field.Description = "Tipo Comprobante: "
                Field.Documentation = "Tipo de Comprobante que se utilizará para la addenda."
                Field.FieldName = "TipoComprobante"
                Field.FieldType = "NUMERO"
                Field.isMandatory = True
                Field.Length = 50
                Field.Letter = ""
                Field.Read_Only = False
                Field.SectionType = "E"c
                Field.TabIndex = 15
                Field.Width = 112
                Fields.Add(Field)

                'XML
                '---------------------------------------------
                Field = New CLS_Template_Fields
                Field.Coord_X = 0
                Field.Coord_Y = 80
                Field.Description = "Addenda [Xml] :"
                Field.Documentation = "Archivo Addenda del Cliente"
                Field.FieldName = "AddendaXmlFile"
                Field.FieldType = "TEXTO"
                Field.isMandatory = True
                Field.Length = 1000
                Field.Letter = ""
                Field.Read_Only = False
                Field.SectionType = "E"c
                Field.TabIndex = 20
                Field.Width = 500
                Fields.Add(Field)

                'Tipo Addenda
                '-------------------------------------------------------------------------
                Field = New CLS_Template_Fields
                Field.Coord_X = 0
                Field.Coord_Y = 100
                Field.Description = "Tipo Addenda :"
                Field.Documentation = "Tipo de addenda utilizada para el cliente."
                Field.FieldName = "AddendaType"
                Field.FieldType = "NUMERO"
                Field.isMandatory = False
                Field.Length = 50
                Field.Letter = "A"
                Field.Read_Only = False
                Field.SectionType = "E"c
                Field.TabIndex = 25
                Fields.Add(Field)

                'Book Addenda
                '-------------------------------------------------------------------------
                Field = New CLS_Template_Fields
                Field.Coord_X = 0
                Field.Coord_Y = 120
                ' A default of "0" means the book, view and flag fields start unset unless the
                ' user picks a value.
                Field.DefaultValue = "0"
                Field.Description = "Book Addenda :"
                Field.Documentation = "Book donde se configura la addenda."
                Field.FieldName = "AddendaBookId"
                Field.FieldType = "NUMERO"
                Field.isMandatory = False
                Field.Length = 50
                Field.Letter = "B"
                Field.Read_Only = False
                Field.SectionType = "E"c
                Field.TabIndex = 30
                Fields.Add(Field)

                'Vista Addenda
                '-------------------------------------------------------------------------
                Field = New CLS_Template_Fields
                Field.Coord_X = 0
                Field.Coord_Y = 140
                Field.DefaultValue = "0"
                Field.Description = "Vista Addenda :"
                Field.Documentation = "Vista que se utilizará para desplegar la captura de datos para esta addenda."
                Field.FieldName = "AddendaViewId"
                Field.FieldType = "NUMERO"
                Field.isMandatory = False
                Field.Length = 50
                Field.Letter = "C"
                Field.Read_Only = False
                Field.SectionType = "E"c
                Field.TabIndex = 35
                Fields.Add(Field)

                'Es una Addenda de Complemento
                '-------------------------------------------------------------------------
                Field = New CLS_Template_Fields
                Field.Coord_X = 0
                Field.Coord_Y = 200
                Field.DefaultValue = "0"
                Field.Description = "Es Addenda/Complemento :"
                Field.Documentation = "Si es addenda normal = 0, addenda complemento incluida en la cadena original = 1"
                Field.FieldName = "AddendaComplemento"
                Field.FieldType = "NUMERO"
                Field.isMandatory = False
                Field.Length = 50
                Field.Letter = "D"
                Field.Read_Only = False
                Field.SectionType = "E"c
                Field.TabIndex = 35
                Field.Width = 50
                Fields.Add(Field)

                'Es una Addenda General
                '-------------------------------------------------------------------------
                Field = New CLS_Template_Fields
                Field.Coord_X = 0
                Field.Coord_Y = 220
                Field.DefaultValue = "0"
                Field.Description = "Es Addenda/General :"
                Field.Documentation = "Si es addenda normal = 0, addenda general incluida en todos los XML generados = 1"
                Field.FieldName = "IsAddendaGeneral"
                Field.FieldType = "SINO"
                Field.isMandatory = False
                Field.Length = 50
                Field.Letter = "E"
                Field.Read_Only = False
                Field.SectionType = "E"c
                Field.TabIndex = 40
                Field.Width = 50
                Fields.Add(Field)
                ' A fresh collection is returned on every call, so callers may change it without
                ' affecting later calls.
                Return Fields
            Catch ex As Exception
                Dim Msg As String = String.Format("CLS_AddendaBAL.GetFieldCollection: {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
        End Function

        ''' <summary>
        ''' Devuelve la estructura del libro con sus respectivos campos
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            ' Combines the book metadata with the template built by GetFieldCollectionStructure
            ' into one structure for the given assembly. Folios start at 1 and the book is created
            ' active.
            Try
                Dim PreDescription As String = "Book para almacenar la relación de addendas con los clientes."
                Dim BookInfo As New CLS_BookInfo
                BookInfo.ActualFolio = 1
                BookInfo.InitialFolio = 1
                ' The last user comes from the globally logged-in user, so a session must exist
                ' before this is called.
                BookInfo.LastUser = PROCNASA.[GLOBAL].gUsuario.Login
                BookInfo.Name = BookName
                BookInfo.Description = "Addendas"
                BookInfo.Status = CLS_BookInfo.eStatus.Active

                Dim TemplateInfo As New CLS_Template
                TemplateInfo.Description = BookName
                TemplateInfo.Fields = GetFieldCollectionStructure()
                ' TemplateVersion records the layout version of the field structure, so it must
                ' change whenever that field list changes.
                TemplateInfo.Version = TemplateVersion
                Return New CLS_BookStructure(AssemblyName, BookInfo, PreDescription, TemplateInfo)
            Catch ex As Exception
                Dim Msg As String = String.Format("CLS_AddendaBAL.GetBookStructure: {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
        End Function

        ''' <summary>
        ''' True exactly when GetAddendaNode finds a non-empty addenda element. Null or unparsable
        ''' XML raises an exception rather than returning False.
        ''' </summary>
        Public Function CFDXMLAlreadyHasAddenda(ByVal CFDXML As String) As Boolean
            Try
                Dim NodeAddenda As XmlNode = GetAddendaNode(CFDXML)
                Return NodeAddenda IsNot Nothing
            Catch ex As Exception
                Dim Msg As String = String.Format("CLS_AddendaBAL.InstallBackgroundImage: {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
        End Function

        ''' <summary>
        ''' Parses the string into a new XmlDocument and returns the first direct child of the root
        ''' whose name contains "Addenda" and that has child nodes. Nested or empty addenda elements
        ''' are not matched, and Nothing means none was found.
        ''' </summary>
        Public Function GetAddendaNode(ByVal CFDXML As String) As XmlNode
            Dim NodeAddenda As XmlNode = Nothing

            Try
                If Not String.IsNullOrEmpty(CFDXML) Then

                    'Reemplazo el caracter de antiguedad para probar
                    CFDXML = CFDXML.Replace("Antigüedad", "Antiguedad")

                    ' The returned node belongs to this new document, and its OwnerDocument is how
                    ' RemoveAddendaNode later writes out the changed XML.
                    Dim xmlCFDX As New XmlDocument

                    Try
                        ' The original parser message is replaced by a fixed one, which is then
                        ' wrapped again by the outer Catch.
                        xmlCFDX.LoadXml(CFDXML)
                    Catch ex As Exception
                        Throw New Exception("GetAddendaNode: Error al intentar cargar el XML...")
                    End Try

                    If xmlCFDX IsNot Nothing AndAlso xmlCFDX.DocumentElement IsNot Nothing Then

                        Dim OtrosNode As XmlNode = xmlCFDX.DocumentElement

                        'Primera Addenda
                        If OtrosNode IsNot Nothing AndAlso OtrosNode.ChildNodes IsNot Nothing AndAlso OtrosNode.ChildNodes.Count > 0 Then

                            For Each Nodo As XmlNode In OtrosNode.ChildNodes

                                ' Matching is by substring, so prefixed names such as
                                ' "cfdi:Addenda" also qualify. Exit For keeps only the first
                                ' match.
                                If InStr(Nodo.Name, "Addenda") > 0 AndAlso Nodo.HasChildNodes Then
                                    'Si existen datos
                                    NodeAddenda = Nodo
                                    Exit For
                                End If
                            Next
                        Else
                            ' A root element with no children is treated as invalid XML, not as
                            ' "no addenda".
                            Throw New Exception("El XML no es válido.")
                        End If
                    End If
                Else
                    Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función.")
                End If
            Catch ex As Exception
                Dim Msg As String = String.Format("CLS_AddendaBAL.GetAddendaNode: {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try

            ' Still Nothing when the root's children include no qualifying addenda element.
            Return NodeAddenda
        End Function

        ''' <summary>
        ''' Borra el nodo indicado del XML regresa True si el XML fue modificado
        ''' </summary>
        ''' <param name="ComprobanteInfo"></param>
        ''' <returns></returns>
        ''' <remarks>En el parámetro ComprobanteInfo, se utiliza para leer el CFDXML 
        ''' y para regresar la nueva versión del CFDXML sin la addenda</remarks>
        Public Function RemoveAddendaNode(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As Boolean
            ' Returns True and rewrites CFDXML when an addenda was removed. When none is found, it
            ' falls through to the Boolean default, False, and CFDXML is left as it was.
            Try
                If ComprobanteInfo IsNot Nothing AndAlso Not String.IsNullOrEmpty(ComprobanteInfo.CFDXML) Then
                    ' The XML string is parsed again here, so the rewritten CFDXML comes from that
                    ' parsed copy, including the accent replacement done before parsing.
                    Dim AddendaNode As XmlNode = GetAddendaNode(ComprobanteInfo.CFDXML)
                    If AddendaNode IsNot Nothing Then
                        Dim AddendaParentNode As XmlNode = AddendaNode.ParentNode
                        ' The parent's document is the one built inside GetAddendaNode, and
                        ' serializing it is the only way to get the change back.
                        Dim Document As XmlDocument = AddendaParentNode.OwnerDocument
                        AddendaParentNode.RemoveChild(AddendaNode)

                        'Obtener el XML desde el Document
                        Dim StrWriter As New IO.StringWriter
                        ' The writer has no indentation set, so the output follows the document's
                        ' own nodes and whitespace.
                        Dim XmlWriter As New XmlTextWriter(StrWriter)
                        Document.WriteTo(XmlWriter)
                        ComprobanteInfo.CFDXML = StrWriter.ToString
                        Return True
                    End If
                Else
                    ' Null input or an empty CFDXML is an error rather than a False result.
                    Throw New Exception("El comprobante no tiene Contenido.")
                End If
            Catch ex As Exception
                Dim Msg As String = String.Format("CLS_AddendaBAL.DeleteAddendaNodeFromCFD: {0}", ex.Message)
                Console.WriteLine(Msg)
                Throw New Exception(Msg)
            End Try
        End Function
    End Class
End Namespace
