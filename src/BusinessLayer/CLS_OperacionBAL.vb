' Wraps a data-access object for operation records in business rules, and builds and adjusts book
' and template structures from the CoreFoundation eBook library. Save first calls a private
' ExisteOperacion overload, which looks up the stored row and copies its Id, BookId, IsGenerated
' and IsCancelled onto the caller's object; that decides between insert, update or no write. Every
' data method goes through the one m_OperacionDAO field, and ConnectionString reads and writes
' that object's own string. Several getters swap in a fresh DAO that carries the current string,
' so later calls use the replacement. The template methods read a book by id or name, edit fields
' of its template and return a book structure or save a field.
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Namespace BusinessLayer
    Public Class CLS_OperacionBAL
        ''' <summary>
        ''' Objeto de Capa de Acceso a Datos
        ''' </summary>
        ''' <remarks></remarks>

        Protected m_OperacionDAO As CLS_OperacionDAO

        ''' <summary>
        ''' Propiedad sobre la cadena de conexion
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ConnectionString() As String
            Get
                ' Has no backing field of its own, so the value lives in whichever DAO
                ' m_OperacionDAO holds at the moment.
                Return m_OperacionDAO.ConnectionString
            End Get
            Set(ByVal value As String)
                m_OperacionDAO.ConnectionString = value
            End Set
        End Property

        ''' <summary>
        ''' Ruta temporal
        ''' </summary>
        ''' <remarks></remarks>
        Private m_TempPath As String = Environment.CurrentDirectory
        ''' <summary>
        ''' Propiedad que devuelve la ruta temporal
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property TempPath() As String
            Get
                Return m_TempPath
            End Get
            Set(ByVal value As String)
                m_TempPath = value
            End Set
        End Property

        Public Sub New()
            ' The DAO is created without a connection string from this class; ConnectionString
            ' must be assigned afterwards to give it one.
            m_OperacionDAO = New CLS_OperacionDAO()
        End Sub

#Region "Private"
        ''' <summary>
        ''' Valida que una operación exista
        ''' </summary>
        ''' <param name="OperacionInfo"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function ExisteOperacion(ByVal SerieInfo As CLS_SerieInfo, ByVal OperacionInfo As CLS_OperacionInfo) As Boolean
            ' The Catch only rethrows, so any DAO error reaches Save unchanged.
            Try
                Dim mOperacion As CLS_OperacionInfo = m_OperacionDAO.GetOperacionByNumeroControl(SerieInfo, OperacionInfo)

                ' Only a stored row that is not cancelled counts as existing. For example, a row
                ' found with Id 42 and IsCancelled False gives the caller Id 42 and True, and Save
                ' then updates or skips it.
                If Not mOperacion Is Nothing AndAlso mOperacion.IsCancelled = False Then
                    OperacionInfo.Id = mOperacion.Id
                    OperacionInfo.BookId = mOperacion.BookId
                    OperacionInfo.IsGenerated = mOperacion.IsGenerated
                    OperacionInfo.IsCancelled = mOperacion.IsCancelled

                    Return True
                Else
                    ' A cancelled match is reported as missing. Id is reset to 0 and IsCancelled
                    ' is copied as True, so Save inserts a new row instead of reusing the
                    ' cancelled one.
                    OperacionInfo.Id = 0
                    If Not mOperacion Is Nothing Then
                        OperacionInfo.IsCancelled = mOperacion.IsCancelled
                    End If

                    Return False
                End If

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Valida que una operación exista
        ''' </summary>
        ''' <param name="OperacionInfo"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function ExisteOperacion(ByVal OperacionInfo As CLS_OperacionInfo) As Boolean
            Try
                ' Unlike the serie overload, this lookup is keyed by TipoComprobante and the
                ' operation, and a cancelled row still counts as existing here.
                Dim mOperacion As CLS_OperacionInfo = m_OperacionDAO.GetOperacion(OperacionInfo.TipoComprobante, OperacionInfo)

                ' On a match, the stored Id, BookId and flags overwrite the caller's values, and
                ' Save relies on them for its update.
                If Not mOperacion Is Nothing Then
                    OperacionInfo.Id = mOperacion.Id
                    OperacionInfo.BookId = mOperacion.BookId
                    OperacionInfo.IsGenerated = mOperacion.IsGenerated
                    OperacionInfo.IsCancelled = mOperacion.IsCancelled

                    Return True
                Else
                    OperacionInfo.Id = 0
                    If Not mOperacion Is Nothing Then
                        OperacionInfo.IsCancelled = mOperacion.IsCancelled
                    End If

                    Return False
                End If

            Catch ex As Exception
                Throw ex
            End Try
        End Function
#End Region

#Region "Public"

        ''' <summary>
        ''' Guarda la información de una operación
        ''' </summary>
        ''' <param name="OperacionInfo"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function Save(ByVal SerieInfo As CLS_SerieInfo, ByVal OperacionInfo As CLS_OperacionInfo) As Integer
            Try
                ' ExisteOperacion fills OperacionInfo.Id and IsGenerated as a side effect, and the
                ' branches below need those values.
                If Not ExisteOperacion(SerieInfo, OperacionInfo) Then
                    Return m_OperacionDAO.Insert(SerieInfo, OperacionInfo)
                Else
                    ' A generated operation is left untouched; its existing Id is returned without
                    ' any write. An ungenerated one is updated, and the result is whatever Update
                    ' returns.
                    If OperacionInfo.IsGenerated = False Then
                        Return m_OperacionDAO.Update(OperacionInfo)
                    Else
                        Return OperacionInfo.Id
                    End If

                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Overridable Function ActualizarUUID(ByVal SerieInfo As CLS_SerieInfo, ByVal OperacionInfo As CLS_OperacionInfo) As Integer
            Try
                ' BookId comes from the serie, not from the operation, so a caller's own BookId is
                ' overwritten before the UUID update.
                OperacionInfo.BookId = SerieInfo.BookId
                Return m_OperacionDAO.UpdateUUID(OperacionInfo)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Guarda la información de una operación
        ''' </summary>
        ''' <param name="OperacionInfo"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function Save(ByVal OperacionInfo As CLS_OperacionInfo) As Integer
            Try
                ' Unlike the serie overload, an existing operation is always updated, whatever its
                ' IsGenerated flag.
                If Not ExisteOperacion(OperacionInfo) Then
                    Return m_OperacionDAO.Insert(OperacionInfo)
                Else
                    Return m_OperacionDAO.Update(OperacionInfo)
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Overridable Function UpdateOperacionComprobante(ByVal OperacionInfo As CLS_OperacionInfo) As Integer
            Try
                Return m_OperacionDAO.UpdateOperacionComprobante(OperacionInfo)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Guarda la fecha y hora del PDF Generado
        ''' </summary>
        ''' <param name="OperacionInfo"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SavePDFFile(ByVal OperacionInfo As CLS_OperacionInfo) As Integer
            Try
                Return m_OperacionDAO.UpdatePDFFile(OperacionInfo)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Obtiene los datos de una operación
        ''' </summary>
        ''' <param name="OperacionId"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetOperacion(ByVal SerieInfo As CLS_SerieInfo, ByVal OperacionId As Integer) As CLS_OperacionInfo
            Try
                ' The right side reads ConnectionString from the current DAO before the field is
                ' reassigned, so the new DAO keeps the same string.
                m_OperacionDAO = New CLS_OperacionDAO() With {.ConnectionString = ConnectionString}
                Dim mOperacionInfo As New CLS_OperacionInfo
                ' Only Id is set; the DAO receives this otherwise empty object together with the
                ' serie.
                mOperacionInfo.Id = OperacionId

                Return m_OperacionDAO.GetOperacion(SerieInfo, mOperacionInfo)
            Catch ex As Exception

                Throw ex
            End Try
        End Function

        Public Function GetOperacionByComprobante(ByVal SerieInfo As CLS_SerieInfo, ByVal OperationBookId As Integer, ByVal OperationId As Integer) As CLS_OperacionInfo
            Try
                m_OperacionDAO = New CLS_OperacionDAO() With {.ConnectionString = ConnectionString}
                Dim OperationInfo As New CLS_OperacionInfo
                OperationInfo.Id = OperationId

                ' The id is routed through OperationInfo but passed on as a plain integer,
                ' together with the book id.
                Return m_OperacionDAO.GetOperacionByComprobante(SerieInfo, OperationBookId, OperationInfo.Id)
            Catch ex As Exception
                Throw ex
            End Try
        End Function


        Public Function GetOperacionByComprobantePago(ByVal Num_Doc As String, Optional ByVal ConnString As String = "") As CLS_OperacionInfo
            Try
                m_OperacionDAO = New CLS_OperacionDAO() With {.ConnectionString = ConnectionString}
                Dim mOperacionInfo As New CLS_OperacionInfo
                ' CInt throws if Num_Doc is not numeric, for example "A12", so such input fails
                ' before the DAO is called and is rethrown by the Catch.
                mOperacionInfo.Id = CInt(Num_Doc)

                ' ConnString goes straight to the DAO, separately from the ConnectionString copied
                ' onto the new DAO two lines above; it defaults to an empty string.
                Return m_OperacionDAO.GetOperacionByComprobantePago(Num_Doc, ConnString)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Function GetLastOperacion(ByVal serie As String) As Integer
            Try
                ' As in GetOperacionByComprobante, the new DAO's connection string is copied.
                m_OperacionDAO = New CLS_OperacionDAO() With {.ConnectionString = ConnectionString}
                Return m_OperacionDAO.GetLastOperacion(serie)
            Catch ex As Exception
                Throw ex
            End Try
        End Function


        Public Function UpdateStatusGenerado(ByVal OperacionInfo As CLS_OperacionInfo) As Boolean
            ' Any nonzero DAO result becomes True and zero becomes False; the second argument is
            ' always an empty string here.
            Return m_OperacionDAO.UpdateStatusGenerado(OperacionInfo, "") <> 0
        End Function


        Public Function UpdateFolioPolizaCXC(ByVal OperacionInfo As CLS_OperacionInfo, ByVal EsCancelacion As Boolean) As Boolean
            ' Same mapping as UpdateStatusGenerado: any nonzero DAO result means True.
            Return m_OperacionDAO.UpdateFolioPolizaCXC(OperacionInfo, EsCancelacion) <> 0
        End Function


        ''' <summary>
        ''' Obtiene el BOOK para el libro IVA en Detalle
        ''' </summary>
        ''' <param name="BookId"></param>
        ''' <remarks>Se hace una copia de una clase generada por la aplicación de TEMPLATE EDITOR</remarks>
        Public Function GetConfigurationIvaEnDetalle(ByVal BookId As Integer) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
            Dim RecordAddInformation As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure = Nothing

            Try
                ' Ids of zero or less throw at once. The Catch rewraps the message, so the caller
                ' sees "CLS_OperacionBAL.GetConfigurationIvaEnDetalle: No encontré el book
                ' especificado.".
                If BookId > 0 Then
                    '1.-  Obtener el BOOK que tiene el BOOKID Proporcionado
                    Dim Book As CoreFoundation.eBook.EntityObjects.CLS_BookInfo = (New CoreFoundation.eBOOK.BusinessLayer.CLS_Book).GetBook(BookId)
                    Dim Template As New CoreFoundation.eBook.BusinessLayer.CLS_Template(Book.TemplateId)
                    ' When the template has no Id, nothing is built and the method returns Nothing
                    ' instead of throwing.
                    If Template.Id > 0 Then
                        Dim TemplateFields As CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection = Template.Fields
                        ' GetField is called with section "D". If it returns Nothing, the next
                        ' assignment throws, and the error is rewrapped by the Catch.
                        Dim Field As CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields = TemplateFields.GetField("PorcDstoDet", "D"c)
                        ' The discount field is set visible, optional and editable at tab 56.
                        ' CantIVADet below is set visible, mandatory and read-only at tab 64, so
                        ' it sorts after the discount field.
                        Field.DefaultValue = CStr(0)
                        Field.Hide = False
                        Field.isMandatory = False
                        Field.Read_Only = False
                        Field.TabIndex = 56
                        Field = TemplateFields.GetField("CantIVADet", "D"c)
                        Field.DefaultValue = CStr(0)
                        Field.Hide = False
                        Field.isMandatory = True
                        Field.Read_Only = True
                        Field.TabIndex = 64
                        ' The edited template object is passed into the structure. No Save is
                        ' called, so the field changes travel only through this returned
                        ' structure.
                        RecordAddInformation = New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure("eFacturas", Book, "", Template)
                    End If
                Else
                    Throw New Exception("No encontré el book especificado.")
                End If
            Catch ex As Exception
                ' The message is written to the console and thrown as a new Exception that carries
                ' only the text; the original exception object is not attached.
                Dim message = $"CLS_OperacionBAL.GetConfigurationIvaEnDetalle: {ex.Message}"
                Console.WriteLine(message)

                Throw New Exception(message)
            End Try

            Return RecordAddInformation
        End Function


        Public Function GetConfigurationAddendaSoriana(ByVal BookId As Integer) As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure
            Dim RecordAddInformation As CoreFoundation.eBook.BusinessLayer.CLS_BookStructure = Nothing
            Try
                If BookId > 0 Then
                    Dim mBookInfo As CoreFoundation.eBook.EntityObjects.CLS_BookInfo = (New CoreFoundation.eBOOK.BusinessLayer.CLS_Book).GetBook(BookId)
                    Dim mTemplate As New CoreFoundation.eBook.BusinessLayer.CLS_Template(mBookInfo.TemplateId)
                    If mTemplate.Id > 0 Then
                        Dim TemplateFields As CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection = mTemplate.Fields
                        Dim mField As CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields = TemplateFields.GetField("PorcDstoDet", "D"c)


                        ' If the field is missing, a blank field object is used instead, so no
                        ' null error is raised here.
                        If mField Is Nothing Then
                            mField = New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
                        End If

                        ' A field with Id 0 is added to the collection. That covers the blank one
                        ' created above and also a field returned by GetField with Id 0.
                        If mField.Id = 0 Then
                            TemplateFields.Add(mField)
                        End If

                        ' Unlike GetConfigurationIvaEnDetalle, this method changes no field
                        ' properties; it only makes sure a PorcDstoDet entry is in the collection.
                        RecordAddInformation = New CoreFoundation.eBook.BusinessLayer.CLS_BookStructure("eFacturas", mBookInfo, "", mTemplate)
                    End If
                Else
                    Throw New Exception("No encontré el book especificado.")
                End If

            Catch ex As Exception
                Dim message = $"CLS_OperacionBAL.GetConfigurationAddendaSoriana: {ex.Message}"
                Console.WriteLine(message)

                Throw New Exception(message)
            End Try

            Return RecordAddInformation
        End Function


        ''' <summary>
        ''' Elimina el BOOK Relacionando Número de Documento así como el udocument de libro
        ''' </summary>
        ''' <param name="BookId"></param>
        ''' <param name="DocumentNumber"></param>
        ''' <returns></returns>
        Public Function Delete(ByVal BookId As Integer, ByVal DocumentNumber As Integer) As Boolean
            Try
                ' The document is bound to the book loaded by id, then narrowed to one document
                ' number before it is deleted.
                Dim Document As New CoreFoundation.eBook.BusinessLayer.CLS_Book_Document((New CoreFoundation.eBOOK.BusinessLayer.CLS_Book).GetBook(BookId))
                Document.SetNumDocto(DocumentNumber)
                Document.Delete()

                ' Success always returns True; any failure throws with a
                ' "CLS_OperacionDAO.Delete:" prefix and never returns False.
                Return True
            Catch ex As Exception
                Dim message = $"CLS_OperacionDAO.Delete: {ex.Message}"
                Console.WriteLine(message)

                Throw New Exception(message)
            End Try
        End Function


        Public Function GetOperacionByNumeroControl(ByVal SerieInfo As CLS_SerieInfo, ByVal OperacionInfo As CLS_OperacionInfo) As CLS_OperacionInfo

            ' Public pass-through to the same lookup that ExisteOperacion uses, without its
            ' cancelled-row rule or the copying of values.
            Return m_OperacionDAO.GetOperacionByNumeroControl(SerieInfo, OperacionInfo)
        End Function

        Public Function GetOperacionPolizaCXCByUUID(ByVal SerieInfo As CLS_SerieInfo, ByVal UUID As String) As CLS_OperacionInfo
            Return m_OperacionDAO.GetOperacionPolizaCXCByUUID(SerieInfo, UUID)
        End Function

        Public Function GetOperacionByFolioNumber(ByVal SerieInfo As CLS_SerieInfo, ByVal FolioNumber As String) As String
            ' Unlike the neighbouring lookups, this returns a String instead of an operation
            ' object.
            Return m_OperacionDAO.getOperacionByFolioNumber(SerieInfo, FolioNumber)
        End Function

        Public Function GetOperacionPolizaCXCByFolioNumber(ByVal SerieInfo As CLS_SerieInfo, ByVal FolioNumber As String) As CLS_OperacionInfo
            Return m_OperacionDAO.GetOperacionPolizaCXCByFolioNumber(SerieInfo, FolioNumber)

        End Function

        Public Function UpdatePrepagoTEMP(ByVal SerieInfo As CLS_SerieInfo, ByVal ComprobanteInfo As CLS_ComprobanteInfo) As Integer
            Return m_OperacionDAO.UpdatePrepagoTEMP(SerieInfo, ComprobanteInfo)
        End Function
        Public Function AlterObservacionesPagos() As Integer
            Return m_OperacionDAO.AlterObservacionesPagos()
        End Function
        ''' <summary>
        ''' Envia a guardar el pedido en el que se genera la prefactura en cxccampos si corresponde
        ''' </summary>
        ''' <param name="OperacionId"></param>
        ''' <param name="SerieName"></param>
        ''' <param name="Pedido"></param>
        Public Function UpdatePedidoPreFactura(OperacionId As Integer, SerieName As String, ByVal Pedido As Integer) As Integer
            ' The value is passed through from the DAO as it is returned.
            Dim result As Integer = m_OperacionDAO.UpdatePedidoPreFactura(OperacionId, SerieName, Pedido)
            Return result
        End Function
        Public Sub cxcCampo_StatusSemaforo(ByVal bookName As String)
            ' This book lookup is by name. If it gives Nothing, reading mbook.TemplateId later
            ' throws.
            Dim mbook As CoreFoundation.eBook.EntityObjects.CLS_BookInfo = (New CoreFoundation.eBOOK.BusinessLayer.CLS_Book).GetBook(bookName)
            Dim TemplateField As New CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields
            Dim helpid As Integer = 0
            Dim mret As New CoreFoundation.eBook.BusinessLayer.CLS_HELP
            Dim TemplateES As New CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo
            TemplateES.Description = "AYUDA-StatusCobranza"
            ' The help entry is found by its description, and only the first match's Id is used
            ' when several entries match.
            Dim result As List(Of CoreFoundation.eBook.EntityObjects.CLS_TabEstInfo) = mret.FindBy(TemplateES)
            If Not result Is Nothing AndAlso result.Count > 0 Then
                helpid = result.Item(0).Id
            End If
            Try
                ' Without a matching help entry, helpid stays 0 and the field is left unchanged.
                If helpid > 0 Then
                    TemplateField.FieldName = "StatusSemaforo"
                    TemplateField.SectionType = "E"c
                    TemplateField.TemplateId = mbook.TemplateId
                    ' Matches the StatusSemaforo field in section "E" of this book's template.
                    ' Only the first result is updated: it gets the help id, is hidden and is
                    ' saved.
                    Dim result3 As CoreFoundation.eBOOK.BusinessLayer.CLS_Template_Field_Collection = CoreFoundation.eBook.BusinessLayer.CLS_Template_Fields.FindBy(TemplateField)
                    If Not result3 Is Nothing AndAlso result3.Count > 0 Then
                        TemplateField = result3.Item(0)
                        TemplateField.HelpId = helpid
                        TemplateField.Hide = True
                        TemplateField.Save()
                    End If

                End If
            Catch ex As Exception
                ' Only this block is inside Try; errors from the book and help lookups above
                ' propagate directly, with the same result for the caller.
                Throw ex
            End Try


        End Sub
#End Region
    End Class
End Namespace
