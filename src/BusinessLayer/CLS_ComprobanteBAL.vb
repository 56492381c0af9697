' Serves invoice (comprobante) records to the rest of the program, mostly by forwarding to the
' CLS_ComprobanteDAO held in m_ComprobanteDAO. The Save overloads first call ExisteComprobante,
' which finds the invoice by UUID or by series and folio, writes the match's Id (or 0) into the
' caller's info, and then lets Save insert or update. Several methods replace m_ComprobanteDAO,
' some copying ConnectionString across and some not. Because ConnectionString is stored on the
' DAO, what it returns afterwards is the new object's value. Beyond data access the class writes a
' pipe-separated monthly report and XML files, reshapes invoice datasets between CFDI 3.2 and 3.3
' layouts and copies an invoice's operation into a new document. It also validates XML against an
' XSD using the Reader field and the _IsValid and _ResultMessage pair shared with its event
' handler, queries the CFDI status web service, and describes the gComprobanteENC and
' gOperacionENC book templates.
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook
Imports LORVAVEX.MINETRA.CoreFoundation.MAESTRAS.BusinessLayer.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.MAESTRAS.BusinessLayer.DefaultBooks
Imports System.Xml
Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms
Imports LORVAVEX.EVRERA.DataAccess
Imports Text = System.Text
Namespace BusinessLayer

    ''' <summary>
    ''' Each instance carries its own DAO, gComprobante DAL, validation flags and Reader. Methods
    ''' that swap m_ComprobanteDAO or reset the validation fields change the state seen by every
    ''' later call on the same instance, so one instance should not serve two threads at once.
    ''' </summary>
    Public Class CLS_ComprobanteBAL


        ''' <summary>
        ''' Created in the constructor and replaced by the book-name Save overloads, SaveValInterna,
        ''' SaveListanegra, PagaComprobante and several getters. The ConnectionString property reads
        ''' and writes whichever object is here at the time, so a replacement that does not copy the
        ''' string drops the value the caller set.
        ''' </summary>
        Protected m_ComprobanteDAO As CLS_ComprobanteDAO

        ''' <summary>
        ''' Result flag of the current IsCFDXmlValid call. It is set True when the call starts, and
        ''' only ReaderSettings_ValidationEventHandler turns it False.
        ''' </summary>
        Private _IsValid As Boolean = True
        ''' <summary>
        ''' Messages from the validation handler are appended here one after another with no
        ''' separator, then copied to the caller's ResultMessage.
        ''' </summary>
        Private _ResultMessage As String = String.Empty
        ''' <summary>
        ''' IsCFDXmlValid sets this to the reader over the XML text. The validation handler reads
        ''' LineNumber and LinePosition from it, so replacing it while a validation runs changes the
        ''' positions reported.
        ''' </summary>
        Public Reader As XmlTextReader
        Public Const m_BookDescription As String = ""
        ''' <summary>
        ''' Version text given to both book templates, the one built by GetBookStructure and the one
        ''' built by GetBookStructureOperacion.
        ''' </summary>
        Public Const m_Version As String = "4.2.9.0"
        ''' <summary>
        ''' Book name of the template built by GetBookStructure; m_BookNameOperacionENC plays the
        ''' same part for GetBookStructureOperacion.
        ''' </summary>
        Public Const m_BookName As String = "gComprobanteENC"
        ''' <summary>
        ''' Separate data-access object for the gComprobante book, created with the instance and
        ''' used only by SaveLayoutPreFacturas and GetEntityObject. The ConnectionString property
        ''' does not touch it.
        ''' </summary>
        Public m_gComprobanteDAL As New CLS_gComprobanteDAL
        Public Const m_BookNameOperacionENC As String = "gOperacionENC"

        ''' <summary>
        ''' Held per instance, so each invoice object keeps its own value.
        ''' </summary>
        Private m_CanceloDocumento As Boolean

        Private _EsSolicitudCancelacion As Boolean
        Private m_IFileName As String

        ''' <summary>
        ''' Exposes the Boolean field as text. Reading gives "True" or "False". Writing converts the
        ''' text back to Boolean with VB rules, so "true" or "1" are accepted, while text such as
        ''' "yes" throws InvalidCastException.
        ''' </summary>
        Public Property CanceloDocumento() As String
            Get
                Return m_CanceloDocumento
            End Get
            Set(ByVal Value As String)
                m_CanceloDocumento = Value
            End Set
        End Property

        Public Property EsSolicitudCancelacion() As Boolean
            Get
                Return _EsSolicitudCancelacion
            End Get
            Set(ByVal Value As Boolean)
                _EsSolicitudCancelacion = Value
            End Set
        End Property

        Public Property IFileName() As String
            Get
                Return m_IFileName
            End Get
            Set(ByVal Value As String)
                m_IFileName = Value
            End Set
        End Property

        ''' <summary>
        ''' The value lives on the DAO, not on this object. Methods that build a new DAO with
        ''' {.ConnectionString = ConnectionString} read it from the old DAO first. Methods that
        ''' build one without it leave this property returning the new DAO's initial value.
        ''' </summary>
        Public Property ConnectionString() As String
            Get
                Return m_ComprobanteDAO.ConnectionString
            End Get
            Set(ByVal Value As String)
                m_ComprobanteDAO.ConnectionString = Value
            End Set
        End Property

        Private _Transaction As CLS_SqlCommandWithTransaction
        Private IntegralTest As Boolean = False

        ''' <summary>
        ''' Kept for callers only: none of the Save overloads read it, and inside the two-argument
        ''' Save a local of the same name hides it.
        ''' </summary>
        Public Property Transaction() As CLS_SqlCommandWithTransaction
            Get
                Return _Transaction
            End Get
            Set(ByVal Value As CLS_SqlCommandWithTransaction)
                _Transaction = Value
            End Set
        End Property

        ''' <summary>
        ''' Only the DAO exists after construction, so set ConnectionString before making calls that
        ''' reach the database through it.
        ''' </summary>
        Public Sub New()
            m_ComprobanteDAO = New CLS_ComprobanteDAO
        End Sub

        ''' <summary>
        ''' Exceptions are passed on to the caller.
        ''' </summary>
        Public Function UpdateEmail(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As Integer
            Try
                Return m_ComprobanteDAO.UpdateEmail(ComprobanteInfo)
            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Runs the transactional Save inside a transaction opened on the current ConnectionString
        ''' and commits only after that Save returns. When Save throws, the commit is skipped and
        ''' the Using block disposes the transaction. Fechafacturacion left out arrives as the
        ''' default date and is passed on unchanged.
        ''' </summary>
        Public Function Save(ByVal ComprobanteInfo As CLS_ComprobanteInfo, Optional Fechafacturacion As DateTime = Nothing) As Integer
            Using Transaction As New CLS_SqlCommandWithTransaction(ConnectionString)
                Dim id As Integer = Save(ComprobanteInfo, Transaction, Fechafacturacion)
                Transaction.CommitTransaction()
                Return id
            End Using
        End Function


        ''' <summary>
        ''' Decides between insert and update. ExisteComprobante has already written the match's Id,
        ''' or 0, into ComprobanteInfo.Id. No match: insert. A match whose FolioSeries contains
        ''' "TMP": insert a new row with Id 0 only when both FolioRepetidoMensual and UniqueUUIDBMes
        ''' return True, otherwise update the match. Any other match: update. The lookups run
        ''' without Transaction; only the insert or update receives it.
        ''' </summary>
        Public Function Save(ByVal ComprobanteInfo As CLS_ComprobanteInfo,
                             ByVal Transaction As CLS_SqlCommandWithTransaction,
                             Optional ByVal Fechafacturacion As DateTime = Nothing) As Integer

            Try
                ' Not(...) with Case True and Case False works as an if/else, and Case True is the
                ' path taken when no stored invoice matched.
                Select Case Not (ExisteComprobante(ComprobanteInfo, Fechafacturacion))

                    Case True
                        Return m_ComprobanteDAO.Insert(ComprobanteInfo, Transaction)

                    Case False
                        ' FolioSeries must not be Nothing here. Contains is case-sensitive, so a
                        ' series "tmp01" takes the plain update below, while "TMP01" or "AXTMP"
                        ' enter the monthly checks.
                        If ComprobanteInfo.FolioSeries.Contains("TMP") Then
                            ' When this check is False the matched row is updated.
                            If FolioRepetidoMensual(ComprobanteInfo.FolioNumber, ComprobanteInfo.InvoiceDate) Then

                                ' Both checks use FolioNumber or UUID together with InvoiceDate,
                                ' not Fechafacturacion. Example: in a "TMP" series, when the folio
                                ' repeats within the month and UniqueUUIDBMes returns True, a
                                ' second row is inserted. When UniqueUUIDBMes returns False, the
                                ' matched row is overwritten.
                                If UniqueUUIDBMes(ComprobanteInfo.UUID, ComprobanteInfo.InvoiceDate) Then
                                    ' Clears the Id copied in by ExisteComprobante, so the info
                                    ' handed to Insert no longer points at the matched row.
                                    ComprobanteInfo.Id = 0
                                    Return m_ComprobanteDAO.Insert(ComprobanteInfo, Transaction)

                                Else
                                    Return m_ComprobanteDAO.Update(ComprobanteInfo, Transaction, Fechafacturacion)

                                End If
                            Else
                                Return m_ComprobanteDAO.Update(ComprobanteInfo, Transaction, Fechafacturacion)
                            End If
                        Else
                            Return m_ComprobanteDAO.Update(ComprobanteInfo, Transaction, Fechafacturacion)

                        End If
                End Select

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Book-specific Save without a transaction. It rebuilds the DAO, checks for the invoice in
        ''' Book_Name, and inserts or updates there. The rebuilt DAO stays on the instance for later
        ''' calls.
        ''' </summary>
        Public Function Save(ByVal ComprobanteInfo As CLS_ComprobanteInfo, ByVal Book_Name As String) As Integer
            Try
                ' The ConnectionString on the right is read from the old DAO before the
                ' assignment, which is how the string carries over to the new one.
                m_ComprobanteDAO = New CLS_ComprobanteDAO With {.ConnectionString = ConnectionString}
                ' Book_Name is a String, so this call picks the ExisteComprobante overload that
                ' takes a book name rather than the one that takes a date.
                Select Case Not (ExisteComprobante(ComprobanteInfo, Book_Name))
                    Case True
                        Return m_ComprobanteDAO.Insert(ComprobanteInfo, Book_Name)

                    Case False
                        Return m_ComprobanteDAO.Update(ComprobanteInfo, Book_Name)

                End Select
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Writes Valor into the row Id of Book_Name through the DAO's three-argument Update, after
        ''' the same DAO rebuild the book Save does.
        ''' </summary>
        Public Function SaveValInterna(Valor As String, Id As Long, Book_Name As String) As Integer
            Try
                m_ComprobanteDAO = New CLS_ComprobanteDAO With {.ConnectionString = ConnectionString}
                Return m_ComprobanteDAO.Update(Valor, Id, Book_Name)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Same pattern as SaveValInterna, but the value goes through the DAO's UpdateLista.
        ''' </summary>
        Public Function SaveListanegra(Valor As String, Id As Long, Book_Name As String) As Integer
            Try
                m_ComprobanteDAO = New CLS_ComprobanteDAO With {.ConnectionString = ConnectionString}
                Return m_ComprobanteDAO.UpdateLista(Valor, Id, Book_Name)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Rebuilds the DAO with the current ConnectionString and hands the caller's transaction to
        ''' the insert or the update. This DAO stays on the instance for later calls.
        ''' </summary>
        Public Function Save(ByVal ComprobanteInfo As CLS_ComprobanteInfo, ByVal Book_Name As String, ByVal Transaction As CLS_SqlCommandWithTransaction) As Integer
            m_ComprobanteDAO = New CLS_ComprobanteDAO With {.ConnectionString = ConnectionString}
            If Not (ExisteComprobante(ComprobanteInfo, Book_Name)) Then
                Return m_ComprobanteDAO.Insert(ComprobanteInfo, Book_Name, Transaction)
            Else
                Return m_ComprobanteDAO.Update(ComprobanteInfo, Book_Name, Transaction)
            End If
        End Function


        ''' <summary>
        ''' Uses a new DAO local to this call instead of m_ComprobanteDAO. The ConnectionString set
        ''' on this object is not copied to it, and the shared DAO is left in place.
        ''' </summary>
        Public Function FindBy(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As System.Collections.Generic.List(Of CLS_ComprobanteInfo)
            Dim comprobanteDAO As New CLS_ComprobanteDAO
            Return comprobanteDAO.FindBy(ComprobanteInfo)
        End Function

        Public Function SetStatusEnvio(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As Integer
            Return m_ComprobanteDAO.UpdateStatusEnvio(ComprobanteInfo)
        End Function

        Public Function SetStatusCancelled(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As Integer
            Return m_ComprobanteDAO.UpdateStatusCancelado(ComprobanteInfo)
        End Function

        ''' <summary>
        ''' Nothing input returns 0 without touching the database, so the result does not tell that
        ''' case apart from a zero returned by the DAO. Exceptions are passed on to the caller.
        ''' </summary>
        Public Function SetEstatusComprobante(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As Integer
            Try
                If Not ComprobanteInfo Is Nothing Then
                    Return m_ComprobanteDAO.UpdateStatusComprobante(ComprobanteInfo)
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Resolves the operation book's name with a CLS_Book on this object's ConnectionString and
        ''' compares it exactly, case included, with "eFact_SRecibidas09". Any error comes back as a
        ''' new Exception carrying only the prefixed message, for example "IsInvoiceReceived:
        ''' &lt;original message&gt;" with two spaces after the colon.
        ''' </summary>
        Public Function IsInvoiceReceived(ByVal OperationBookId As Integer) As Boolean
            Try
                Dim BookName As String = New CLS_Book() With {.ConnectionString = ConnectionString}.GetBookName(OperationBookId)
                Return (BookName = "eFact_SRecibidas09")
            Catch ex As Exception
                Throw New Exception(String.Format("IsInvoiceReceived:  {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Uses the caller's DAO and series rather than this object's. A blank UUID (Nothing, empty
        ''' or only spaces) switches the search to FolioNumber; any other UUID is searched as given.
        ''' A found operation returns its Id. When none is found the function ends without Return,
        ''' so VB gives 0. Errors are rethrown with a "GetOperationIdByPoliza:" prefix.
        ''' </summary>
        Public Function GetOperationIdByPoliza(
            ByVal FolioNumber As String,
            ByVal UUID As String,
            ByVal m_serieInfo As CLS_SerieInfo,
            ByVal m_operacionDAO As CLS_OperacionDAO) As Integer
            Try
                Dim operacion As CLS_OperacionInfo

                If String.IsNullOrWhiteSpace(UUID) Then
                    operacion = m_operacionDAO.GetOperacionPolizaCXCByFolioNumber(m_serieInfo, FolioNumber)
                Else
                    operacion = m_operacionDAO.GetOperacionPolizaCXCByUUID(m_serieInfo, UUID)
                End If

                If Not operacion Is Nothing Then
                    Return operacion.Id
                End If
            Catch ex As Exception
                Throw New Exception(String.Format("GetOperationIdByPoliza: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Marks an invoice paid and then copies its paid state onto the linked operation, which is
        ''' located through the series named by FolioSeries and the invoice's OperationBookId and
        ''' OperationId. The steps run without a transaction, so an exception part way leaves the
        ''' earlier updates stored.
        ''' </summary>
        Public Function PagaComprobante(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As Integer
            Try

                ' The new DAO gets no ConnectionString, and it replaces m_ComprobanteDAO for every
                ' later call on this instance.
                m_ComprobanteDAO = New CLS_ComprobanteDAO

                ' Comparing with Nothing tests for the default date, so an unset PaidOn becomes
                ' the local current time, which is then written to both the invoice and the
                ' operation.
                If ComprobanteInfo.PaidOn = Nothing Then ComprobanteInfo.PaidOn = Now()
                Dim Id As Integer = m_ComprobanteDAO.UpdateStatusPagado(ComprobanteInfo)
                ' Both status updates run, but the first result is overwritten, so only
                ' UpdateStatusPagado2's value becomes ComprobanteInfo.Id and the return value.
                Id = m_ComprobanteDAO.UpdateStatusPagado2(ComprobanteInfo)

                ComprobanteInfo.Id = Id

                Dim OperacionInfo As New CLS_OperacionInfo
                Dim OperacionDAO As New CLS_OperacionDAO
                Dim m_operacionDAO As New CLS_OperacionDAO
                Dim SerieInfo As New CLS_SerieInfo
                Dim m_serieBA As New CLS_SerieBAL
                ' The series lookup goes through a CLS_SerieBAL created here without this object's
                ' ConnectionString.
                SerieInfo = m_serieBA.GetSeriesBySerie(ComprobanteInfo.FolioSeries)

                ' The operation must exist: its fields are set below without a Nothing check, so a
                ' missing operation throws after the invoice updates above have already run.
                OperacionInfo = m_operacionDAO.GetOperacionByComprobante(SerieInfo, ComprobanteInfo.OperationBookId, ComprobanteInfo.OperationId)

                OperacionInfo.IsProgramado = ComprobanteInfo.IsProgramado
                OperacionInfo.IsPaid = ComprobanteInfo.IsPaid
                OperacionInfo.PaidOn = ComprobanteInfo.PaidOn
                OperacionInfo.EstadoPagado = ComprobanteInfo.EstadoPagado

                ' The operation receives the same two-step status update as the invoice, with the
                ' four paid-state fields copied just above.
                m_operacionDAO.UpdateStatusPagado(OperacionInfo)
                m_operacionDAO.UpdateStatusPagado2(OperacionInfo)

                Return Id

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' From here, the Update methods and most getters forward to the current m_ComprobanteDAO
        ''' with their arguments unchanged. They use whatever connection that object holds after any
        ''' earlier replacement.
        ''' </summary>
        Public Function GetComprobantesTable2(ByVal Book_Name As String, ByVal fini As String, ByVal ffin As String, ByVal usr As String) As DataTable
            Return m_ComprobanteDAO.GetComprobantesTable2(Book_Name, fini, ffin, usr)
        End Function

        Public Function UpdateValInterna(ByVal Book_Name As String, ByVal Id As Integer) As Boolean
            Return m_ComprobanteDAO.UpdateValInterna(Book_Name, Id)
        End Function

        Public Function UpdateSAP(ByVal Book_Name As String, ByVal UUID As String, ByVal DocSAP As String, ByVal MonSAP As String, ByVal ImporteSAP As String) As Boolean
            Return m_ComprobanteDAO.UpdateSAP(Book_Name, UUID, DocSAP, MonSAP, ImporteSAP)
        End Function
        Public Function UpdateComentario(ByVal Book_Name As String, ByVal Id As Integer, Comment As String) As Boolean
            Return m_ComprobanteDAO.UpdateComentario(Book_Name, Id, Comment)
        End Function

        Public Function UpdateReferencia(ByVal Book_Name As String, ByVal Id As Integer, Comment As String) As Boolean
            Return m_ComprobanteDAO.UpdateReferencia(Book_Name, Id, Comment)
        End Function


        Public Function GetComprobantesTableEx(ByVal Book_Name As String, Anio As Integer, Mes As Integer) As DataTable
            ' A fresh DAO is used for this call only, as in FindBy, so neither this object's
            ' ConnectionString nor the shared DAO is involved.
            Dim comprobanteDAO As New CLS_ComprobanteDAO
            Return comprobanteDAO.GetComprobantesTableEx(Book_Name, Anio, Mes)
        End Function

        ''' <summary>
        ''' FolioNumber is a String and ComprobanteId an Integer, so the argument type picks the
        ''' overload: GetComprobanteRecibido(15) searches by id, and GetComprobanteRecibido("15")
        ''' searches by folio.
        ''' </summary>
        Public Function GetComprobanteRecibido(ByVal FolioNumber As String) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobanteRecibido(FolioNumber)
        End Function
        Public Function GetComprobanteRecibido(ByVal ComprobanteId As Integer) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobanteRecibido(ComprobanteId)
        End Function

        ''' <summary>
        ''' The emitted-invoice getters select by client RFC, by client key (optionally limited to a
        ''' year and month), through the separate RFC query, or by date. The filtering itself is
        ''' done by the DAO.
        ''' </summary>
        Public Function GetComprobantesEmitidosTable(ByVal ClientRFC As String) As DataTable
            Return m_ComprobanteDAO.GetComprobantesEmitidosTable(ClientRFC)
        End Function

        Public Function GetComprobantesEmitidosTable_ByClaveCliente(ByVal ClaveCliente As String) As DataTable
            Return m_ComprobanteDAO.GetComprobantesEmitidosTable_ByClaveCliente(ClaveCliente)
        End Function


        Public Function GetComprobantesEmitidosTable_ByClaveCliente(ByVal ClaveCliente As String, Anio As Integer, Mes As Integer) As DataTable
            Return m_ComprobanteDAO.GetComprobantesEmitidosTable_ByClaveCliente(ClaveCliente, Anio, Mes)
        End Function


        Public Function GetComprobantesEmitidosTable_ByRFCCliente(ByVal RFCCliente As String) As DataTable
            Return m_ComprobanteDAO.GetComprobantesEmitidosTable_ByRFCCliente(RFCCliente)
        End Function

        Public Function GetComprobantesEmitidosByFecha(ByVal Fecha As Date) As DataTable
            Return m_ComprobanteDAO.GetComprobantesEmitidosByFecha(Fecha)
        End Function

        Public Function GetCFDIsCanceladosPdtesSATTable() As DataTable
            Try
                ' Replaces m_ComprobanteDAO with a new DAO that gets no ConnectionString before
                ' querying. GetComprobantesTables and GetComprobantesbyInitialDate do the same.
                m_ComprobanteDAO = New CLS_ComprobanteDAO
                Return m_ComprobanteDAO.GetCFDIsCanceladosPdtesSATTable()
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Function GetComprobantesTables() As DataTable
            Try
                m_ComprobanteDAO = New CLS_ComprobanteDAO
                Return m_ComprobanteDAO.GetComprobantesTables()
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        Public Function GetAllComprobantesTable() As DataTable
            Try
                ' Unlike the getters around it, this one keeps the current DAO and so uses the
                ' ConnectionString set on this object.
                Return m_ComprobanteDAO.GetAllComprobantesTable()
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Function GetComprobantesbyInitialDate(ByVal initialDate As Date) As DataTable
            Try
                m_ComprobanteDAO = New CLS_ComprobanteDAO
                ' initialDate is passed to GetComprobantesbyFecha; the range of dates it selects
                ' is decided there.
                Return m_ComprobanteDAO.GetComprobantesbyFecha(initialDate)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' The GetComprobante overloads differ only in their arguments: an info object, a series
        ''' with an operation id, a series with an operation id and a number of months, a UUID, or a
        ''' UUID with a book name. Each one forwards directly to the DAO.
        ''' </summary>
        Public Function GetComprobante(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobante(ComprobanteInfo)
        End Function

        Public Function GetComprobante(ByVal SerieName As String, ByVal OperationId As Integer) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobante(SerieName, OperationId)
        End Function

        ''' <summary>
        ''' Note the argument order: Num_Doc comes first, then BookId, which is a String here.
        ''' </summary>
        Public Function GetComprobanteByBookIdNum_Doc(ByVal Num_Doc As String, ByVal BookId As String) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobanteByBookIdNum_Doc(Num_Doc, BookId)
        End Function

        Public Function GetComprobante(ByVal SerieName As String, ByVal OperationId As Integer, ByVal MesesConsulta As Integer) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobante(SerieName, OperationId, MesesConsulta)
        End Function

        Public Function GetComprobanteBySerieFolio(ByVal SerieName As String, ByVal FolioNumber As String) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobanteBySerieFolio(SerieName, FolioNumber)
        End Function

        Public Function GetComprobanteByUUID(ByVal UUID As String) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobanteByUUID(UUID)
        End Function

        Public Function GetComprobanteByNoControl(ByVal SerieName As String, ByVal NoControl As String) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobanteByNoControl(SerieName, NoControl)
        End Function

        Public Function GetComprobanteBySerieFolioFecha(ByVal SerieName As String, ByVal FolioNumber As String, ByVal Fecha As DateTime) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobanteBySerieFolioFecha(SerieName, FolioNumber, Fecha)
        End Function

        Public Function GetComprobanteByUuidFecha(ByVal UUID As String, ByVal Fecha As DateTime) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobanteByUuidFecha(UUID, Fecha)
        End Function

        Public Function GetComprobante(ByVal UUID As String) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobante(UUID)
        End Function

        Public Function GetComprobanteByOpId(ByVal OpId As String) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobantebyOPID(OpId)
        End Function

        Public Function GetNotaVenta(ByVal filtro As String) As DataTable
            Return m_ComprobanteDAO.GetNotaVenta(filtro)
        End Function


        Public Function GetComprobante(ByVal UUID As String, ByVal BookName As String) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobante(UUID, BookName)
        End Function

        ''' <summary>
        ''' Replaces each placeholder written as [Table.Column] in StringVariable with that column's
        ''' value from the table's first row, for every table and column in the dataset. Example: a
        ''' table Book_Header whose first row has Folio 125 turns "Folio: [Book_Header.Folio]" into
        ''' "Folio: 125". Tables without rows are passed over, leaving their placeholders in the
        ''' text, and matching is exact, case included. A Nothing or table-less dataset returns the
        ''' text unchanged.
        ''' </summary>
        Public Function ReplaceVariables(ByVal dsInvoiceData As DataSet, ByVal StringVariable As String) As String
            Try
                If Not (dsInvoiceData Is Nothing) AndAlso dsInvoiceData.Tables.Count > 0 Then
                    ' Tables are handled in dataset order, and each Replace works on the text
                    ' produced so far, so a value that itself contains a placeholder for a later
                    ' table is replaced as well.
                    For Each dt As DataTable In dsInvoiceData.Tables
                        For Each col As DataColumn In dt.Columns
                            If Not (dt Is Nothing) AndAlso dt.Rows.Count > 0 Then
                                Dim FullVariableName As String = String.Format("[{0}.{1}]", dt.TableName.ToString, col.ColumnName.ToString)
                                Dim VariableValue As String
                                ' Only the first row is read, and a DBNull value becomes an empty
                                ' string through ToString.
                                VariableValue = dt.Rows(0)(col.ColumnName).ToString
                                StringVariable = StringVariable.Replace(FullVariableName.ToString.Trim, VariableValue.ToString)

                            End If
                        Next
                    Next
                End If
                Return StringVariable
            Catch ex As Exception
                ' Errors are written to the console and rethrown as a new Exception holding only
                ' this prefixed message.
                Dim ResultMessage As String = String.Format("CLS_ComprobanteBAL.ReplaceVariables: {0}", ex.Message)
                Console.WriteLine(ResultMessage)
                Throw New Exception(ResultMessage)
            End Try
        End Function

        ''' <summary>
        ''' Removes the characters : . , # % &amp; * | \ &lt; &gt; ? / tab and double quote, one
        ''' Replace each, and keeps everything else, spaces included. Example: "Fact: A-1/2.pdf"
        ''' becomes "Fact A-12pdf", so an extension dot is lost too and any extension must be added
        ''' after this call. A Nothing name throws, and the error is logged and rethrown.
        ''' </summary>
        Public Function DeleteCharactersFromFile(ByVal FileName As String) As String
            Try
                FileName = FileName.Replace(":", "")
                FileName = FileName.Replace(".", "")
                FileName = FileName.Replace(",", "")
                FileName = FileName.Replace("#", "")
                FileName = FileName.Replace("%", "")
                FileName = FileName.Replace("&", "")
                FileName = FileName.Replace("*", "")
                FileName = FileName.Replace("|", "")
                FileName = FileName.Replace("\", "")
                FileName = FileName.Replace("<", "")
                FileName = FileName.Replace(">", "")
                FileName = FileName.Replace("?", "")
                FileName = FileName.Replace("/", "")
                FileName = FileName.Replace(ChrW(9), "")
                FileName = FileName.Replace(ChrW(34), "")
                Return FileName
            Catch ex As Exception
                ' Logs and rethrows with the prefix "CLS_ComprobanteBAL.ReplaceVariables:", the
                ' same text ReplaceVariables uses, so console lines from the two methods read
                ' alike.
                Dim ResultMessage As String = String.Format("CLS_ComprobanteBAL.ReplaceVariables: {0}", ex.Message)
                Console.WriteLine(ResultMessage)
                Throw New Exception(ResultMessage)
            End Try
        End Function

        ''' <summary>
        ''' Writes one pipe-separated line per row of Data to FileName, in FolioSeries then
        ''' FolioNumber order. Each line holds the RFC, series, folio, approval year and number,
        ''' date and time, total and IVA, and a status digit. Rows dated 2010 or later also get the
        ''' document type letter, pedimento, pedimento date and customs office. Data needs every
        ''' column named below.
        ''' </summary>
        Public Function CreateMonthlySatReport(ByVal Data As DataTable,
                                               ByVal FileName As String,
                                               ByVal anio As Integer,
                                               ByVal mes As Integer) As StreamWriter
            Try

                ' StreamWriter(FileName) creates or overwrites the file and writes UTF-8 text, one
                ' line per sorted row.
                Using FileWriter As New StreamWriter(FileName)

                ' Setting DefaultView.Sort changes the caller's table view, and it stays set after
                ' the call. The order follows the column types: with a string FolioNumber, "10"
                ' sorts before "9".
                Data.DefaultView.Sort = "FolioSeries,FolioNumber"
                For Each Row As DataRowView In Data.DefaultView

                    Dim ReportLine As String
                    Dim Cuerpo As New Text.StringBuilder
                    Dim PedimentoData As New Text.StringBuilder
                    Dim TotalesData As New Text.StringBuilder
                    Dim FechaHoraData As New Text.StringBuilder
                    Dim CuerpoPedimentoFactura As New Text.StringBuilder
                    ' ParseRfcString is applied to the trimmed ReceptorRfc, and its result is what
                    ' enters the line.
                    Dim Rfc As String = ParseRfcString(Row("ReceptorRfc").ToString.Trim)
                    ' InvoiceDate must hold a date: a DBNull value throws here, before the Nothing
                    ' check further down is reached.
                    Dim cFecha As Date = Row("InvoiceDate")

                    Cuerpo.Append("|")
                    Cuerpo.Append(Rfc)
                    Cuerpo.Append("|")
                    Cuerpo.Append(Row("FolioSeries").ToString)
                    Cuerpo.Append("|")
                    Cuerpo.Append(Row("FolioNumber").ToString)
                    Cuerpo.Append("|")
                    Cuerpo.Append(Row("FolioApprovalYear").ToString)
                    ' Approval year and approval number are written side by side with no
                    ' separator, so 2009 and 12345 give 200912345.
                    Cuerpo.Append(Row("FolioApprovalNumber").ToString)

                    Cuerpo.Append("|")

                    ' Builds dd/MM/yyyy HH:mm:ss from the date parts, padding each with zeros,
                    ' with the hour in the 0–23 range. Example: 5 March 2011 at 14:07:09 gives
                    ' 05/03/2011 14:07:09, which follows the closing pipe of the body directly.
                    FechaHoraData.Append(Row!InvoiceDate.Day.ToString.PadLeft(2, "0"))
                    FechaHoraData.Append("/")
                    FechaHoraData.Append(Row!InvoiceDate.Month.ToString.PadLeft(2, "0"))
                    FechaHoraData.Append("/")
                    FechaHoraData.Append(Row!InvoiceDate.Year.ToString.PadLeft(4, "0"))

                    FechaHoraData.Append(" ")

                    FechaHoraData.Append(Row!InvoiceDate.Hour.ToString.PadLeft(2, "0"))
                    FechaHoraData.Append(":")
                    FechaHoraData.Append(Row!InvoiceDate.Minute.ToString.PadLeft(2, "0"))
                    FechaHoraData.Append(":")
                    FechaHoraData.Append(Row!InvoiceDate.Second.ToString.PadLeft(2, "0"))

                    ' Total and Iva are formatted with two decimals and no thousands grouping,
                    ' using the current culture's decimal separator, so 1160 gives 1160.00 where
                    ' that separator is a dot.
                    TotalesData.Append("|")
                    TotalesData.Append(Format(Row!Total, "#######0.00"))
                    TotalesData.Append("|")
                    TotalesData.Append(Format(Row!Iva, "#######0.00"))
                    TotalesData.Append("|")

                    PedimentoData.Append("|")

                    ' Rows dated before 2010 get only the opening pipe, so their lines end with a
                    ' single "|" after the status digit. Later rows carry the type, pedimento,
                    ' pedimento date and customs office, each closed by a pipe.
                    If Not (cFecha = Nothing OrElse cFecha.Year < 2010) Then

                        ' Pipes inside these values become commas, so the values cannot add fields
                        ' to the line.
                        Dim Pedimento As String = Replace(Row!Pedimento.ToString, "|", ",")
                        Dim FhaPedimento As String = Replace(Row!FhaPedimento.ToString, "|", ",")
                        Dim Aduana As String = Replace(Row!Aduana.ToString, "|", ",")
                        ' OperationType must convert to Integer; GetTipoComprobante chooses the
                        ' letter written here.
                        PedimentoData.Append(GetTipoComprobante(Row!OperationType.ToString))
                        PedimentoData.Append("|")
                        PedimentoData.Append(Pedimento)
                        PedimentoData.Append("|")
                        PedimentoData.Append(FhaPedimento)
                        PedimentoData.Append("|")
                        PedimentoData.Append(Aduana)
                        PedimentoData.Append("|")
                    End If

                    ' The status digit is "0" when IsCancelled is True, and "1" when it is False
                    ' or DBNull. Full example with empty pedimento fields:
                    ' |<rfc>|A|15|200912345|05/03/2011 14:07:09|1160.00|160.00|1|I||||
                    If Not IsDBNull(Row("IsCancelled")) AndAlso CBool(Row!IsCancelled) Then
                        ReportLine = Cuerpo.ToString & FechaHoraData.ToString & TotalesData.ToString & "0" & PedimentoData.ToString
                    Else
                        ReportLine = Cuerpo.ToString & FechaHoraData.ToString & TotalesData.ToString & "1" & PedimentoData.ToString
                    End If

                    FileWriter.WriteLine(ReportLine)

                Next
                ' The writer is closed here and disposed again by Using, so the caller receives it
                ' already closed; the report is the file on disk.
                FileWriter.Close()
                Return FileWriter
                End Using
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Loads the stored CFDI text into an XmlDocument and saves it as a file. Invalid XML
        ''' throws from LoadXml, and the exception goes to the caller.
        ''' </summary>
        Public Shared Function SaveToFile(ByVal ComprobanteInfo As CLS_ComprobanteInfo,
                                               ByVal XmlFileName As String) As Integer
            Try
                Dim xmlDoc As New XmlDocument
                Dim IndexOK As Integer = ComprobanteInfo.CFDXML.IndexOf("<")
                ' IndexOf returns -1 when there is no "<" and 0 when the text already starts with
                ' one; both leave the text alone. Example: "xx<cfdi…" gives IndexOK 2, so the
                ' first two characters are cut. The trimmed text is written back into
                ' ComprobanteInfo.CFDXML.
                If IndexOK > 0 Then ComprobanteInfo.CFDXML = ComprobanteInfo.CFDXML.Substring(IndexOK, ComprobanteInfo.CFDXML.Length - IndexOK)
                xmlDoc.LoadXml(ComprobanteInfo.CFDXML)
                ' Saves to XmlFileName plus ".xml", overwriting any existing file. No value is
                ' assigned to the function, so it returns 0.
                xmlDoc.Save(XmlFileName + ".xml")
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Same steps as SaveToFile, applied to AcuseCancelado, which is trimmed in place before
        ''' LoadXml and saved to XmlAcuseName plus ".xml".
        ''' </summary>
        Public Shared Function SaveAcuseCancelacionToFile(ByVal ComprobanteInfo As CLS_ComprobanteInfo,
                                              ByVal XmlAcuseName As String) As Integer
            Try
                Dim xmlDoc As New XmlDocument
                Dim IndexOK As Integer = ComprobanteInfo.AcuseCancelado.IndexOf("<")
                If IndexOK > 0 Then ComprobanteInfo.AcuseCancelado = ComprobanteInfo.AcuseCancelado.Substring(IndexOK, ComprobanteInfo.AcuseCancelado.Length - IndexOK)
                xmlDoc.LoadXml(ComprobanteInfo.AcuseCancelado)
                xmlDoc.Save(XmlAcuseName + ".xml")
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Turns an operation type into a letter. The type is looked up with CInt(Tipo), and its
        ''' TipoCfd maps "1" to "I", "2" to "E", "3" to "T", and anything else to "I". Tipo must
        ''' convert to an Integer, such as "3"; empty text throws InvalidCastException. A Nothing
        ''' lookup result throws when TipoCfd is read. A new CLS_TipoComprobanteBAL is created per
        ''' call, so the monthly report does one lookup per row dated 2010 or later.
        ''' </summary>
        Private Function GetTipoComprobante(ByVal Tipo As String) As String
            Dim tipoComprobanteBAL = New CLS_TipoComprobanteBAL
            Dim tipoComprobanteInfo As New CLS_TipoComprobanteInfo
            tipoComprobanteInfo = tipoComprobanteBAL.GetTipoComprobante(CInt(Tipo))
            Select Case tipoComprobanteInfo.TipoCfd
                Case "1"
                    Return "I"
                Case "2"
                    Return "E"
                Case "3"
                    Return "T"
                Case Else
                    Return "I"
            End Select
        End Function

        Public Function GetCFDTypeByOperType(OperType As Integer) As Integer
            Return m_ComprobanteDAO.GetCFDTypeByOperType(OperType)
        End Function
        Private Function CreatePdfFile(ByVal ComprobanteInfo As CLS_ComprobanteInfo, ByVal FileName As String) As String
            Try
                FileName = FileName & ".pdf"
                Return FileName
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Decides whether the invoice is already stored and writes the match's Id, or 0, into
        ''' ComprobanteInfo.Id for the Save overloads. Versions "3.0" and "3.2" are looked up by
        ''' UUID only. Every other Version text, including "3.3" and Nothing, is first looked up by
        ''' series and folio with Fechafacturacion. Version is compared as exact text, so "3.20" is
        ''' not treated as "3.2".
        ''' </summary>
        Public Function ExisteComprobante(ByVal ComprobanteInfo As CLS_ComprobanteInfo,
                                          Optional ByVal Fechafacturacion As DateTime = Nothing) As Boolean
            Try
                Dim Comprobante As CLS_ComprobanteInfo
                If ComprobanteInfo.Version = "3.0" OrElse ComprobanteInfo.Version = "3.2" Then

                    Comprobante = m_ComprobanteDAO.GetComprobanteByUUID(ComprobanteInfo)
                Else

                    Comprobante = m_ComprobanteDAO.GetComprobanteBySerieFolio(ComprobanteInfo, Fechafacturacion)
                    ' A series-and-folio match that has another UUID is checked again by UUID.
                    ' Example: the stored row has UUID X and the invoice has Y. If Y is stored
                    ' too, that row is the match; otherwise the result is Nothing and the method
                    ' returns False, so a reused folio alone does not count.
                    If Not Comprobante Is Nothing AndAlso Comprobante.UUID <> ComprobanteInfo.UUID Then
                        Comprobante = m_ComprobanteDAO.GetComprobanteByUUID(ComprobanteInfo)
                    End If

                End If

                ' The Id is written back in both outcomes, so the caller's info leaves this method
                ' holding either the match's Id or 0.
                If Not Comprobante Is Nothing Then
                    ComprobanteInfo.Id = Comprobante.Id
                    Return True
                Else
                    ComprobanteInfo.Id = 0
                    Return False
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Book-specific lookup used by the Save overloads that take a book name. Versions "3.0",
        ''' "3.2" and "3.3" go by UUID in Book_Name, and any other version goes by series and folio
        ''' there, with no UUID recheck. The Id write-back works as in the other overload.
        ''' </summary>
        Public Function ExisteComprobante(ByVal ComprobanteInfo As CLS_ComprobanteInfo, ByVal Book_Name As String) As Boolean
            Try
                Dim Comprobante As CLS_ComprobanteInfo
                If ComprobanteInfo.Version = "3.0" OrElse ComprobanteInfo.Version = "3.2" OrElse ComprobanteInfo.Version = "3.3" Then
                    Comprobante = m_ComprobanteDAO.GetComprobanteByUUID(ComprobanteInfo, Book_Name)
                Else
                    Comprobante = m_ComprobanteDAO.GetComprobanteBySerieFolio(ComprobanteInfo, Book_Name)
                End If
                If Not Comprobante Is Nothing Then
                    ComprobanteInfo.Id = Comprobante.Id
                    Return True
                Else
                    ComprobanteInfo.Id = 0
                    Return False
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Function


        ''' <summary>
        ''' Builds a copy of the detail table in which each row with several comma-separated
        ''' pedimentos appears once per pedimento. Rows with one pedimento or none are copied as
        ''' they are. Errors are logged to the console and rethrown with a prefixed message.
        ''' </summary>
        Public Function GetBookDetailInfoAduanera(ByVal dtBookDetail As DataTable) As DataTable
            Try
                Dim dtBookDetailAduanera As New DataTable("dtBookDetailAduanera")
                ' ImportRow copies values by column name, so leaving idDet out of the new table
                ' leaves it out of every copied row.
                For Each col As DataColumn In dtBookDetail.Columns
                    If col.ColumnName <> "idDet" Then dtBookDetailAduanera.Columns.Add(col.ColumnName, col.DataType)
                Next
                Dim cont_det As Integer = 0
                For Each dr As DataRow In dtBookDetail.Rows
                    cont_det = cont_det + 1
                    ' cont_det numbers the source rows from 1 and is written into the caller's
                    ' table, which must have that column. Expanded rows share the number of their
                    ' source row.
                    dr.Item("cont_det") = cont_det
                    If Not String.IsNullOrEmpty(dr("Pedimento").ToString.Trim) Then
                        Dim ArrayPedimentos As Array = Split(dr("Pedimento").ToString.Trim, ",")
                        Dim ArrayFechaPedimentos As Array = Split(dr("FhaPedimento").ToString.Trim, ",")
                        Dim ArrayAduana As Array = Split(dr("Aduana").ToString.Trim, ",")
                        ' The three comma lists must have the same length; if they differ, the row
                        ' is not imported at all.
                        If ArrayPedimentos.Length = ArrayFechaPedimentos.Length And ArrayPedimentos.Length = ArrayAduana.Length And ArrayFechaPedimentos.Length = ArrayAduana.Length Then
                            ' Example: Pedimento "A,B", FhaPedimento "d1,d2" and Aduana "x,y" give
                            ' two rows carrying (A, d1, x) and (B, d2, y). A single value imports
                            ' the row as it stands.
                            If ArrayPedimentos.Length > 1 Then

                                Dim i As Integer = 0
                                Dim n As Integer = ArrayPedimentos.Length - 1
                                'multiples pedimentos
                                For i = 0 To n Step 1
                                    ' The source row is overwritten with each triple before
                                    ' ImportRow copies it, so afterwards the caller's row keeps
                                    ' the last pedimento, date and customs office.
                                    dr.Item("Pedimento") = ArrayPedimentos(i).ToString.Trim
                                    dr.Item("FhaPedimento") = ArrayFechaPedimentos(i).ToString.Trim
                                    dr.Item("Aduana") = ArrayAduana(i).ToString.Trim
                                    dtBookDetailAduanera.ImportRow(dr)
                                Next
                            Else
                                dtBookDetailAduanera.ImportRow(dr)
                            End If
                        End If
                    Else
                        dtBookDetailAduanera.ImportRow(dr)
                    End If
                Next
                Return dtBookDetailAduanera
            Catch ex As Exception
                Dim ErrorDescription As String = String.Format("CLS_ComprobanteBAL.GetBookDetailInfoAduanera: {0}", ex.Message)
                Console.WriteLine(ErrorDescription)
                Throw New Exception(ErrorDescription)
            End Try
        End Function

        ''' <summary>
        ''' Loads the operation header by document number. Because of num_doc&gt;0, an OperationId
        ''' of 0 or less finds nothing. The table is renamed Book_Header, which is the name
        ''' ChangeMetodoPago and MakeCompatible32And33 read and the name [Book_Header.Column]
        ''' placeholders use. Not found returns Nothing; errors are passed on to the caller.
        ''' </summary>
        Public Function GetOperationDataTable(ByVal BookId As Integer, ByVal OperationId As Integer) As DataTable
            Try
                ' Example: OperationId 57 gives the filter "num_doc>0 and num_doc=57".
                Dim dsOperation As New CLS_BookDataset(BookId, String.Format("num_doc>0 and num_doc={0}", OperationId))
                If Not dsOperation Is Nothing AndAlso Not dsOperation.HeaderTable Is Nothing AndAlso dsOperation.HeaderTable.Rows.Count > 0 Then
                    dsOperation.HeaderTable.TableName = "Book_Header"
                    Return dsOperation.HeaderTable
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Throw
            End Try
        End Function


        ''' <summary>
        ''' Replaces the MetodoDePago keys in Book_Header's first row with their descriptions from
        ''' the catalog table whose name CLS_MAESTRA returns for "eMetodoDePago". Example: "01,03"
        ''' looks up clave in ('01','03'), and descriptions D1 and D2 become "D1, D2". A Nothing
        ''' catalog name, a missing table or row, or no matching description leaves the dataset as
        ''' it was.
        ''' </summary>
        Private Function ChangeMetodoPago(ByVal DS As DataSet) As DataSet
            Try
                Dim catName As String = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName("eMetodoDePago")
                If Not IsNothing(catName) Then
                    If Not DS.Tables("Book_Header") Is Nothing Then
                        If DS.Tables("Book_Header").Rows.Count > 0 Then
                            ' Keys are split on commas without trimming, so "01, 03" looks up '01'
                            ' and ' 03' with its leading space. Single quotes inside a key are
                            ' doubled before the key is quoted.
                            Dim metodo() As String = DS.Tables("Book_Header")(0).Item("MetodoDePago").ToString.Split(",")
                            Dim strListMetodos As String = ""
                            For Each m As String In metodo
                                strListMetodos = String.Format("{0}{1}'{2}'", strListMetodos, If(strListMetodos = "", "", ","), m.Replace("'", "''"))
                            Next
                            ' The query runs through SqlHelper on this object's ConnectionString,
                            ' not through the DAO. Descriptions are joined in the order the rows
                            ' come back, which need not match the order of the keys.
                            Dim dt As DataTable = SqlHelper.ExecuteDatatable(String.Format("select Descripcion from {0} where (num_doc>0) and (clave in ({1}))", catName, strListMetodos), ConnectionString)
                            If Not IsDBNull(dt) Then
                                Dim strDescMetodos As String = ""
                                For Each dr As DataRow In dt.Rows()
                                    strDescMetodos = String.Format("{0}{1}{2}", strDescMetodos, If(strDescMetodos = "", "", ", "), dr.Item("Descripcion"))
                                Next
                                If strDescMetodos <> "" Then
                                    DS.Tables("Book_Header")(0).Item("MetodoDePago") = strDescMetodos
                                End If
                            End If
                        End If
                    End If
                End If
                Return DS
            Catch ex As Exception
                ' Any exception, from the catalog lookup or the query, is swallowed, and the
                ' dataset is returned as it stood at that point.
                Return DS
            End Try
        End Function

        ''' <summary>
        ''' Adds to an invoice dataset the tables and columns of the other CFDI version (3.2 or 3.3)
        ''' and multiplies amounts by TipoCambio. It requires a Comprobante table with at least one
        ''' row. The amount part also requires Book_Header, Book_Detail, Traslado and Concepto. Any
        ''' exception is passed on to the caller, and the dataset may by then be partly changed.
        ''' Running it twice puts ClaveProdServ in front of the detail descriptions a second time.
        ''' </summary>
        Private Function MakeCompatible32And33(ByVal DS As DataSet) As DataSet
            Try
                Dim RegimenFiscal As String = ""
                Dim UsoCFDI As String = ""
                If DS.Tables("CFD") IsNot Nothing AndAlso DS.Tables("CFD").Rows.Count > 0 Then
                    ' Turns the CFD table's RegimenFiscal key into "key description", so key K
                    ' with description D becomes "K D". The same text is kept for the 3.2 Emisor
                    ' table below, and it stays empty when there is no CFD row.
                    RegimenFiscal = DS.Tables("CFD")(0).Item("RegimenFiscal") & " " & m_ComprobanteDAO.ReplaceByDescripcion("CFDIRegimenFiscal", "Clave", "Descripcion", DS.Tables("CFD")(0).Item("RegimenFiscal").ToString)
                    DS.Tables("CFD")(0).Item("RegimenFiscal") = RegimenFiscal
                End If
                If DS.Tables("Book_Header") IsNot Nothing AndAlso DS.Tables("Book_Header").Rows.Count > 0 Then
                    ' Requires a Comprobante table with a row even when only Book_Header is
                    ' present, and the Version value is compared as text.
                    If DS.Tables("Comprobante")(0).Item("Version") = "3.3" Then
                        ' For 3.3, each catalog key in Book_Header gets its description appended
                        ' after a space through ReplaceByDescripcion, and UsoCFDI keeps that text
                        ' for the Receptor table.
                        DS.Tables("Book_Header")(0).Item("FormaDePago") = DS.Tables("Book_Header")(0).Item("FormaDePago") & " " & m_ComprobanteDAO.ReplaceByDescripcion("CFDIFormaPago", "Clave", "Descripcion", DS.Tables("Book_Header")(0).Item("FormaDePago").ToString)
                        DS.Tables("Book_Header")(0).Item("MetodoDePago") = DS.Tables("Book_Header")(0).Item("MetodoDePago") & " " & m_ComprobanteDAO.ReplaceByDescripcion("CFDIMetodoPago", "Clave", "Descripcion", DS.Tables("Book_Header")(0).Item("MetodoDePago").ToString)
                        UsoCFDI = DS.Tables("Book_Header")(0).Item("UsoCFDI") & " " & m_ComprobanteDAO.ReplaceByDescripcion("CFDIUsoCfdi", "Clave", "Descripcion", DS.Tables("Book_Header")(0).Item("UsoCFDI").ToString)
                        DS.Tables("Book_Header")(0).Item("UsoCFDI") = UsoCFDI
                        If DS.Tables("Book_Detail") IsNot Nothing AndAlso DS.Tables("Book_Detail").Rows.Count > 0 Then
                            Dim n As Integer = DS.Tables("Book_Detail").Rows.Count - 1
                            For i As Integer = 0 To n
                                ' Each detail description is prefixed with its ClaveProdServ and a
                                ' space, so "P1" and "Bolts" give "P1 Bolts".
                                DS.Tables("Book_Detail")(i).Item("Descripcion") = DS.Tables("Book_Detail")(i).Item("ClaveProdServ") & " " & DS.Tables("Book_Detail")(i).Item("Descripcion")
                            Next
                        End If
                    End If
                End If
                If DS.Tables("Comprobante") IsNot Nothing AndAlso DS.Tables("Comprobante").Rows.Count > 0 Then
                    'tomo referencia de la Facturas Generadas
                    If DS.Tables("Comprobante")(0).Item("Version") = "3.3" Then

                        ' Adds the 3.2 attribute columns that a 3.3 Comprobante lacks, then copies
                        ' Descuento from Book_Header, which must therefore have a row for a 3.3
                        ' invoice.
                        If Not (DS.Tables("Comprobante").Columns.Contains("formaDePago")) Then DS.Tables("Comprobante").Columns.Add("formaDePago", System.Type.GetType("System.String"))
                        If Not (DS.Tables("Comprobante").Columns.Contains("condicionesDePago")) Then DS.Tables("Comprobante").Columns.Add("condicionesDePago", System.Type.GetType("System.String"))
                        If Not (DS.Tables("Comprobante").Columns.Contains("descuento")) Then DS.Tables("Comprobante").Columns.Add("descuento", System.Type.GetType("System.Decimal"))
                        If Not (DS.Tables("Comprobante").Columns.Contains("metodoDePago")) Then DS.Tables("Comprobante").Columns.Add("metodoDePago", System.Type.GetType("System.String"))
                        If Not (DS.Tables("Comprobante").Columns.Contains("NumCtaPago")) Then DS.Tables("Comprobante").Columns.Add("NumCtaPago", System.Type.GetType("System.String"))
                        DS.Tables("Comprobante")(0).Item("descuento") = DS.Tables("Book_Header")(0).Item("Descuento")
                    End If
                End If

                If DS.Tables("Emisor") IsNot Nothing AndAlso DS.Tables("Emisor").Rows.Count > 0 Then
                    'tomo referencia de la Facturas Generadas
                    If DS.Tables("Comprobante")(0).Item("Version") = "3.3" Then
                        ' For 3.3, Emisor gets an Emisor_Id column. For 3.2 it gets RegimenFiscal,
                        ' filled with the text built from the CFD table at the start.
                        If Not (DS.Tables("Emisor").Columns.Contains("Emisor_Id")) Then DS.Tables("Emisor").Columns.Add("Emisor_Id", System.Type.GetType("System.String"))
                    End If
                    If DS.Tables("Comprobante")(0).Item("Version") = "3.2" Then
                        If Not (DS.Tables("Emisor").Columns.Contains("RegimenFiscal")) Then DS.Tables("Emisor").Columns.Add("RegimenFiscal", System.Type.GetType("System.String"))
                        DS.Tables("Emisor")(0).Item("RegimenFiscal") = RegimenFiscal
                    End If
                End If

                If DS.Tables("Receptor") IsNot Nothing AndAlso DS.Tables("Receptor").Rows.Count > 0 Then
                    'tomo referencia de la Facturas Generadas
                    If DS.Tables("Comprobante")(0).Item("Version") = "3.3" Then

                        ' For 3.3, Receptor gets Receptor_Id and UsoCFDI holding the described
                        ' value built above. For 3.2, UsoCFDI is still empty at this point because
                        ' only the 3.3 branch fills it, so the new column receives an empty
                        ' string.
                        If Not (DS.Tables("Receptor").Columns.Contains("Receptor_Id")) Then DS.Tables("Receptor").Columns.Add("Receptor_Id", System.Type.GetType("System.String"))
                        If Not (DS.Tables("Receptor").Columns.Contains("UsoCFDI")) Then DS.Tables("Receptor").Columns.Add("UsoCFDI", System.Type.GetType("System.String"))
                        DS.Tables("Receptor")(0).Item("UsoCFDI") = UsoCFDI

                    End If
                    If DS.Tables("Comprobante")(0).Item("Version") = "3.2" Then
                        If Not (DS.Tables("Receptor").Columns.Contains("UsoCFDI")) Then DS.Tables("Receptor").Columns.Add("UsoCFDI", System.Type.GetType("System.String"))
                        DS.Tables("Receptor")(0).Item("UsoCFDI") = UsoCFDI
                    End If

                End If

                If DS.Tables("Concepto") IsNot Nothing AndAlso DS.Tables("Concepto").Rows.Count > 0 Then
                    'tomo referencia de la Facturas Generadas
                    If DS.Tables("Comprobante")(0).Item("Version") = "3.2" Then
                        ' 3.2 concepts get empty ClaveProdServ and ClaveUnidad columns, so the 3.3
                        ' field names exist for both versions.
                        If Not (DS.Tables("Concepto").Columns.Contains("ClaveProdServ")) Then DS.Tables("Concepto").Columns.Add("ClaveProdServ", System.Type.GetType("System.String"))
                        If Not (DS.Tables("Concepto").Columns.Contains("ClaveUnidad")) Then DS.Tables("Concepto").Columns.Add("ClaveUnidad", System.Type.GetType("System.String"))

                    End If

                End If


                If DS.Tables("Impuestos") IsNot Nothing AndAlso DS.Tables("Impuestos").Rows.Count > 0 Then
                    If DS.Tables("Comprobante")(0).Item("Version") = "3.2" Then
                        ' 3.2 tax rows get a Concepto_Id column, which is left empty.
                        If Not (DS.Tables("Impuestos").Columns.Contains("Concepto_Id")) Then DS.Tables("Impuestos").Columns.Add("Concepto_Id", System.Type.GetType("System.String"))
                    End If
                ElseIf Not DS.Tables.Contains("Impuestos") Then
                    ' Adds an Impuestos table when none exists. One that exists with no rows is
                    ' kept as it is.
                    DS.Tables.Add("Impuestos")
                End If

                If DS.Tables("Traslado") IsNot Nothing AndAlso DS.Tables("Traslado").Rows.Count > 0 Then
                    'tomo referencia de la Facturas Generadas
                    If DS.Tables("Comprobante")(0).Item("Version") = "3.3" Then
                        ' For 3.3 a tasa column is added; for 3.2 the fields Base, TipoFactor and
                        ' TasaOCuota are added empty. When Traslado is absent, an empty table of
                        ' that name is added, since the amount loops below read it.
                        If Not (DS.Tables("Traslado").Columns.Contains("tasa")) Then DS.Tables("Traslado").Columns.Add("tasa", System.Type.GetType("System.Decimal"))
                    End If
                    If DS.Tables("Comprobante")(0).Item("Version") = "3.2" Then
                        If Not (DS.Tables("Traslado").Columns.Contains("Base")) Then DS.Tables("Traslado").Columns.Add("Base", System.Type.GetType("System.Decimal"))
                        If Not (DS.Tables("Traslado").Columns.Contains("TipoFactor")) Then DS.Tables("Traslado").Columns.Add("TipoFactor", System.Type.GetType("System.String"))
                        If Not (DS.Tables("Traslado").Columns.Contains("TasaOCuota")) Then DS.Tables("Traslado").Columns.Add("TasaOCuota", System.Type.GetType("System.Decimal"))
                    End If
                Else
                    DS.Tables.Add("Traslado")
                End If

                ' Retencion gets the same columns as Traslado, but a missing Retencion table is
                ' not created.
                If DS.Tables("Retencion") IsNot Nothing AndAlso DS.Tables("Retencion").Rows.Count > 0 Then
                    'tomo referencia de la Facturas Generadas
                    If DS.Tables("Comprobante")(0).Item("Version") = "3.3" Then
                        If Not (DS.Tables("Retencion").Columns.Contains("tasa")) Then DS.Tables("Retencion").Columns.Add("tasa", System.Type.GetType("System.Decimal"))
                    End If
                    If DS.Tables("Comprobante")(0).Item("Version") = "3.2" Then
                        If Not (DS.Tables("Retencion").Columns.Contains("Base")) Then DS.Tables("Retencion").Columns.Add("Base", System.Type.GetType("System.Decimal"))
                        If Not (DS.Tables("Retencion").Columns.Contains("TipoFactor")) Then DS.Tables("Retencion").Columns.Add("TipoFactor", System.Type.GetType("System.String"))
                        If Not (DS.Tables("Retencion").Columns.Contains("TasaOCuota")) Then DS.Tables("Retencion").Columns.Add("TasaOCuota", System.Type.GetType("System.Decimal"))
                    End If
                End If

                If DS.Tables("TimbreFiscalDigital") IsNot Nothing AndAlso DS.Tables("TimbreFiscalDigital").Rows.Count > 0 Then
                    If DS.Tables("Comprobante")(0).Item("Version") = "3.2" Then
                        ' 3.2 stamps get an RfcProvCertif column, left empty.
                        If Not (DS.Tables("TimbreFiscalDigital").Columns.Contains("RfcProvCertif")) Then DS.Tables("TimbreFiscalDigital").Columns.Add("RfcProvCertif", System.Type.GetType("System.String"))

                    End If

                End If

                ' From here to the end of this block only 3.3 invoices are affected. Address
                ' tables are created when missing, given their columns when missing, and filled:
                ' an empty table gets a new row, otherwise its first row is overwritten.
                If DS.Tables("Comprobante")(0).Item("Version") = "3.3" Then
                    'ESTO ES NUEVO SE DEBERIA TOMAR DE INFORMACION DE 
                    'DOMICILIO FISCAL DE LA EMPRESA
                    If Not (DS.Tables.Contains("DomicilioFiscal")) Then DS.Tables.Add("DomicilioFiscal")
                    If Not (DS.Tables("DomicilioFiscal").Columns.Contains("calle")) Then DS.Tables("DomicilioFiscal").Columns.Add("calle", System.Type.GetType("System.String"))
                    If Not (DS.Tables("DomicilioFiscal").Columns.Contains("noExterior")) Then DS.Tables("DomicilioFiscal").Columns.Add("noExterior", System.Type.GetType("System.String"))
                    If Not (DS.Tables("DomicilioFiscal").Columns.Contains("noInterior")) Then DS.Tables("DomicilioFiscal").Columns.Add("noInterior", System.Type.GetType("System.String"))
                    If Not (DS.Tables("DomicilioFiscal").Columns.Contains("colonia")) Then DS.Tables("DomicilioFiscal").Columns.Add("colonia", System.Type.GetType("System.String"))
                    If Not (DS.Tables("DomicilioFiscal").Columns.Contains("localidad")) Then DS.Tables("DomicilioFiscal").Columns.Add("localidad", System.Type.GetType("System.String"))
                    If Not (DS.Tables("DomicilioFiscal").Columns.Contains("referencia")) Then DS.Tables("DomicilioFiscal").Columns.Add("referencia", System.Type.GetType("System.String"))
                    If Not (DS.Tables("DomicilioFiscal").Columns.Contains("municipio")) Then DS.Tables("DomicilioFiscal").Columns.Add("municipio", System.Type.GetType("System.String"))
                    If Not (DS.Tables("DomicilioFiscal").Columns.Contains("estado")) Then DS.Tables("DomicilioFiscal").Columns.Add("estado", System.Type.GetType("System.String"))
                    If Not (DS.Tables("DomicilioFiscal").Columns.Contains("pais")) Then DS.Tables("DomicilioFiscal").Columns.Add("pais", System.Type.GetType("System.String"))
                    If Not (DS.Tables("DomicilioFiscal").Columns.Contains("codigoPostal")) Then DS.Tables("DomicilioFiscal").Columns.Add("codigoPostal", System.Type.GetType("System.String"))
                    If Not (DS.Tables("DomicilioFiscal").Columns.Contains("Emisor_Id")) Then DS.Tables("DomicilioFiscal").Columns.Add("Emisor_Id", System.Type.GetType("System.String"))
                    Dim drNew As DataRow
                    ' The issuer address comes from the company record read on this object's
                    ' ConnectionString. If no company info comes back, DomicilioFiscal keeps its
                    ' columns and any values it already had.
                    Dim CompaniaBAL As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.DefaultBooks.CLS_CompaniaBAL With {.ConnectionString = ConnectionString}
                    Dim CompaniaInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.DefaultBooks.CLS_CompaniaInfo = CompaniaBAL.GetCompaniaInfo()
                    If Not CompaniaInfo Is Nothing Then
                        If DS.Tables("DomicilioFiscal").Rows.Count = 0 Then
                            drNew = DS.Tables("DomicilioFiscal").NewRow()
                            drNew("calle") = CompaniaInfo.DomicilioFical.Calle
                            drNew("noExterior") = CompaniaInfo.DomicilioFical.noExterior
                            drNew("noInterior") = CompaniaInfo.DomicilioFical.noInterior
                            drNew("colonia") = CompaniaInfo.DomicilioFical.Colonia
                            drNew("localidad") = CompaniaInfo.DomicilioFical.Localidad
                            drNew("referencia") = CompaniaInfo.DomicilioFical.Referencia
                            drNew("municipio") = CompaniaInfo.DomicilioFical.Municipio
                            drNew("estado") = CompaniaInfo.DomicilioFical.Estado
                            drNew("pais") = CompaniaInfo.DomicilioFical.Pais
                            drNew("codigoPostal") = CompaniaInfo.DomicilioFical.CodigoPostal
                            DS.Tables("DomicilioFiscal").Rows.Add(drNew)
                        Else
                            DS.Tables("DomicilioFiscal").Rows(0).Item("calle") = CompaniaInfo.DomicilioFical.Calle
                            DS.Tables("DomicilioFiscal").Rows(0).Item("calle") = CompaniaInfo.DomicilioFical.Calle
                            DS.Tables("DomicilioFiscal").Rows(0).Item("noExterior") = CompaniaInfo.DomicilioFical.noExterior
                            DS.Tables("DomicilioFiscal").Rows(0).Item("noInterior") = CompaniaInfo.DomicilioFical.noInterior
                            DS.Tables("DomicilioFiscal").Rows(0).Item("colonia") = CompaniaInfo.DomicilioFical.Colonia
                            DS.Tables("DomicilioFiscal").Rows(0).Item("localidad") = CompaniaInfo.DomicilioFical.Localidad
                            DS.Tables("DomicilioFiscal").Rows(0).Item("referencia") = CompaniaInfo.DomicilioFical.Referencia
                            DS.Tables("DomicilioFiscal").Rows(0).Item("municipio") = CompaniaInfo.DomicilioFical.Municipio
                            DS.Tables("DomicilioFiscal").Rows(0).Item("estado") = CompaniaInfo.DomicilioFical.Estado
                            DS.Tables("DomicilioFiscal").Rows(0).Item("pais") = CompaniaInfo.DomicilioFical.Pais
                            DS.Tables("DomicilioFiscal").Rows(0).Item("codigoPostal") = CompaniaInfo.DomicilioFical.CodigoPostal
                        End If

                    End If

                    'ESTO ES NUEVO SE DEBERIA TOMAR DE INFORMACION DE 
                    'LUGAR DE EXPEDICION DE LA FACTURA
                    If Not (DS.Tables.Contains("ExpedidoEn")) Then DS.Tables.Add("ExpedidoEn")
                    If Not (DS.Tables("ExpedidoEn").Columns.Contains("calle")) Then DS.Tables("ExpedidoEn").Columns.Add("calle", System.Type.GetType("System.String"))
                    If Not (DS.Tables("ExpedidoEn").Columns.Contains("noExterior")) Then DS.Tables("ExpedidoEn").Columns.Add("noExterior", System.Type.GetType("System.String"))
                    If Not (DS.Tables("ExpedidoEn").Columns.Contains("noInterior")) Then DS.Tables("ExpedidoEn").Columns.Add("noInterior", System.Type.GetType("System.String"))
                    If Not (DS.Tables("ExpedidoEn").Columns.Contains("colonia")) Then DS.Tables("ExpedidoEn").Columns.Add("colonia", System.Type.GetType("System.String"))
                    If Not (DS.Tables("ExpedidoEn").Columns.Contains("localidad")) Then DS.Tables("ExpedidoEn").Columns.Add("localidad", System.Type.GetType("System.String"))
                    If Not (DS.Tables("ExpedidoEn").Columns.Contains("referencia")) Then DS.Tables("ExpedidoEn").Columns.Add("referencia", System.Type.GetType("System.String"))
                    If Not (DS.Tables("ExpedidoEn").Columns.Contains("municipio")) Then DS.Tables("ExpedidoEn").Columns.Add("municipio", System.Type.GetType("System.String"))
                    If Not (DS.Tables("ExpedidoEn").Columns.Contains("estado")) Then DS.Tables("ExpedidoEn").Columns.Add("estado", System.Type.GetType("System.String"))
                    If Not (DS.Tables("ExpedidoEn").Columns.Contains("pais")) Then DS.Tables("ExpedidoEn").Columns.Add("pais", System.Type.GetType("System.String"))
                    If Not (DS.Tables("ExpedidoEn").Columns.Contains("codigoPostal")) Then DS.Tables("ExpedidoEn").Columns.Add("codigoPostal", System.Type.GetType("System.String"))
                    If Not (DS.Tables("ExpedidoEn").Columns.Contains("Emisor_Id")) Then DS.Tables("ExpedidoEn").Columns.Add("Emisor_Id", System.Type.GetType("System.String"))

                    If DS.Tables("ExpedidoEn").Rows.Count = 0 Then
                        drNew = DS.Tables("ExpedidoEn").NewRow()
                        ' Issuing-place fields come from Book_Header's Exp columns, which must
                        ' exist. A DBNull source leaves the target field as it was, which is
                        ' DBNull in a new row.
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("ExpCalle")) Then drNew("calle") = DS.Tables("Book_Header")(0).Item("ExpCalle")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("ExpNoExterior")) Then drNew("noExterior") = DS.Tables("Book_Header")(0).Item("ExpNoExterior")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("ExpNoInterior")) Then drNew("noInterior") = DS.Tables("Book_Header")(0).Item("ExpNoInterior")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("ExpColonia")) Then drNew("colonia") = DS.Tables("Book_Header")(0).Item("ExpColonia")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("ExpLocalidad")) Then drNew("localidad") = DS.Tables("Book_Header")(0).Item("ExpLocalidad")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("ExpReferencia")) Then drNew("referencia") = DS.Tables("Book_Header")(0).Item("ExpReferencia")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("ExpMunicipio")) Then drNew("municipio") = DS.Tables("Book_Header")(0).Item("ExpMunicipio")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("ExpEstado")) Then drNew("estado") = DS.Tables("Book_Header")(0).Item("ExpEstado")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("ExpPais")) Then drNew("pais") = DS.Tables("Book_Header")(0).Item("ExpPais")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("ExpCodigoPostal")) Then drNew("codigoPostal") = DS.Tables("Book_Header")(0).Item("ExpCodigoPostal")
                        DS.Tables("ExpedidoEn").Rows.Add(drNew)
                    Else
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("ExpCalle")) Then DS.Tables("ExpedidoEn").Rows(0).Item("calle") = DS.Tables("Book_Header")(0).Item("ExpCalle")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("ExpNoExterior")) Then DS.Tables("ExpedidoEn").Rows(0).Item("noExterior") = DS.Tables("Book_Header")(0).Item("ExpNoExterior")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("ExpNoInterior")) Then DS.Tables("ExpedidoEn").Rows(0).Item("noInterior") = DS.Tables("Book_Header")(0).Item("ExpNoInterior")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("ExpColonia")) Then DS.Tables("ExpedidoEn").Rows(0).Item("colonia") = DS.Tables("Book_Header")(0).Item("ExpColonia")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("ExpLocalidad")) Then DS.Tables("ExpedidoEn").Rows(0).Item("localidad") = DS.Tables("Book_Header")(0).Item("ExpLocalidad")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("ExpReferencia")) Then DS.Tables("ExpedidoEn").Rows(0).Item("referencia") = DS.Tables("Book_Header")(0).Item("ExpReferencia")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("ExpMunicipio")) Then DS.Tables("ExpedidoEn").Rows(0).Item("municipio") = DS.Tables("Book_Header")(0).Item("ExpMunicipio")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("ExpEstado")) Then DS.Tables("ExpedidoEn").Rows(0).Item("estado") = DS.Tables("Book_Header")(0).Item("ExpEstado")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("ExpPais")) Then DS.Tables("ExpedidoEn").Rows(0).Item("pais") = DS.Tables("Book_Header")(0).Item("ExpPais")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("ExpCodigoPostal")) Then DS.Tables("ExpedidoEn").Rows(0).Item("codigoPostal") = DS.Tables("Book_Header")(0).Item("ExpCodigoPostal")

                    End If


                    ' RegimenFiscal gets only its columns here, no row.
                    If Not (DS.Tables.Contains("RegimenFiscal")) Then DS.Tables.Add("RegimenFiscal")
                    If Not (DS.Tables("RegimenFiscal").Columns.Contains("Regimen")) Then DS.Tables("RegimenFiscal").Columns.Add("Regimen", System.Type.GetType("System.String"))
                    If Not (DS.Tables("RegimenFiscal").Columns.Contains("Emisor_Id")) Then DS.Tables("RegimenFiscal").Columns.Add("Emisor_Id", System.Type.GetType("System.String"))
                    'ESTO ES NUEVO SE DEBERIA TOMAR DE INFORMACION DE 
                    'Domicilio DE LA FACTURA
                    If Not (DS.Tables.Contains("Domicilio")) Then DS.Tables.Add("Domicilio")
                    If Not (DS.Tables("Domicilio").Columns.Contains("calle")) Then DS.Tables("Domicilio").Columns.Add("calle", System.Type.GetType("System.String"))
                    If Not (DS.Tables("Domicilio").Columns.Contains("noExterior")) Then DS.Tables("Domicilio").Columns.Add("noExterior", System.Type.GetType("System.String"))
                    If Not (DS.Tables("Domicilio").Columns.Contains("noInterior")) Then DS.Tables("Domicilio").Columns.Add("noInterior", System.Type.GetType("System.String"))
                    If Not (DS.Tables("Domicilio").Columns.Contains("colonia")) Then DS.Tables("Domicilio").Columns.Add("colonia", System.Type.GetType("System.String"))
                    If Not (DS.Tables("Domicilio").Columns.Contains("localidad")) Then DS.Tables("Domicilio").Columns.Add("localidad", System.Type.GetType("System.String"))
                    If Not (DS.Tables("Domicilio").Columns.Contains("referencia")) Then DS.Tables("Domicilio").Columns.Add("referencia", System.Type.GetType("System.String"))
                    If Not (DS.Tables("Domicilio").Columns.Contains("municipio")) Then DS.Tables("Domicilio").Columns.Add("municipio", System.Type.GetType("System.String"))
                    If Not (DS.Tables("Domicilio").Columns.Contains("estado")) Then DS.Tables("Domicilio").Columns.Add("estado", System.Type.GetType("System.String"))
                    If Not (DS.Tables("Domicilio").Columns.Contains("pais")) Then DS.Tables("Domicilio").Columns.Add("pais", System.Type.GetType("System.String"))
                    If Not (DS.Tables("Domicilio").Columns.Contains("codigoPostal")) Then DS.Tables("Domicilio").Columns.Add("codigoPostal", System.Type.GetType("System.String"))
                    If Not (DS.Tables("Domicilio").Columns.Contains("Receptor_Id")) Then DS.Tables("Domicilio").Columns.Add("Receptor_Id", System.Type.GetType("System.String"))

                    If DS.Tables("Domicilio").Rows.Count = 0 Then
                        drNew = DS.Tables("Domicilio").NewRow()
                        ' The receiver address comes from Book_Header's plain address columns,
                        ' with the same DBNull rule as the issuing place.
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("Calle")) Then drNew("calle") = DS.Tables("Book_Header")(0).Item("Calle")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("NoExterior")) Then drNew("noExterior") = DS.Tables("Book_Header")(0).Item("NoExterior")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("NoInterior")) Then drNew("noInterior") = DS.Tables("Book_Header")(0).Item("NoInterior")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("Colonia")) Then drNew("colonia") = DS.Tables("Book_Header")(0).Item("Colonia")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("Localidad")) Then drNew("localidad") = DS.Tables("Book_Header")(0).Item("Localidad")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("Referencia")) Then drNew("referencia") = DS.Tables("Book_Header")(0).Item("Referencia")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("Municipio")) Then drNew("municipio") = DS.Tables("Book_Header")(0).Item("Municipio")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("Estado")) Then drNew("estado") = DS.Tables("Book_Header")(0).Item("Estado")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("Pais")) Then drNew("pais") = DS.Tables("Book_Header")(0).Item("Pais")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("CodigoPostal")) Then drNew("codigoPostal") = DS.Tables("Book_Header")(0).Item("CodigoPostal")
                        DS.Tables("Domicilio").Rows.Add(drNew)
                    Else
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("Calle")) Then DS.Tables("Domicilio").Rows(0).Item("calle") = DS.Tables("Book_Header")(0).Item("Calle")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("NoExterior")) Then DS.Tables("Domicilio").Rows(0).Item("noExterior") = DS.Tables("Book_Header")(0).Item("NoExterior")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("NoInterior")) Then DS.Tables("Domicilio").Rows(0).Item("noInterior") = DS.Tables("Book_Header")(0).Item("NoInterior")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("Colonia")) Then DS.Tables("Domicilio").Rows(0).Item("colonia") = DS.Tables("Book_Header")(0).Item("Colonia")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("Localidad")) Then DS.Tables("Domicilio").Rows(0).Item("localidad") = DS.Tables("Book_Header")(0).Item("Localidad")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("Referencia")) Then DS.Tables("Domicilio").Rows(0).Item("referencia") = DS.Tables("Book_Header")(0).Item("Referencia")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("Municipio")) Then DS.Tables("Domicilio").Rows(0).Item("municipio") = DS.Tables("Book_Header")(0).Item("Municipio")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("Estado")) Then DS.Tables("Domicilio").Rows(0).Item("estado") = DS.Tables("Book_Header")(0).Item("Estado")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("Pais")) Then DS.Tables("Domicilio").Rows(0).Item("pais") = DS.Tables("Book_Header")(0).Item("Pais")
                        If Not IsDBNull(DS.Tables("Book_Header")(0).Item("CodigoPostal")) Then DS.Tables("Domicilio").Rows(0).Item("codigoPostal") = DS.Tables("Book_Header")(0).Item("CodigoPostal")
                    End If
                End If

                ' For 3.2, Traslados and Retenciones tables that have rows get their _Id link
                ' columns.
                If DS.Tables("Comprobante")(0).Item("Version") = "3.2" Then
                    If DS.Tables("Traslados") IsNot Nothing AndAlso DS.Tables("Traslados").Rows.Count > 0 Then
                        'tomo referencia de la Facturas Generadas
                        If Not (DS.Tables.Contains("Traslados")) Then DS.Tables.Add("Traslados")
                        If Not (DS.Tables("Traslados").Columns.Contains("Traslados_Id")) Then DS.Tables("Traslados").Columns.Add("Traslados_Id", System.Type.GetType("System.String"))
                        If Not (DS.Tables("Traslados").Columns.Contains("Impuestos_Id")) Then DS.Tables("Traslados").Columns.Add("Impuestos_Id", System.Type.GetType("System.String"))
                    End If
                    If DS.Tables("Retenciones") IsNot Nothing AndAlso DS.Tables("Retenciones").Rows.Count > 0 Then
                        'tomo referencia de la Facturas Generadas
                        If Not (DS.Tables.Contains("Retenciones")) Then DS.Tables.Add("Retenciones")
                        If Not (DS.Tables("Retenciones").Columns.Contains("Retenciones_Id")) Then DS.Tables("Retenciones").Columns.Add("Retenciones_Id", System.Type.GetType("System.String"))
                        If Not (DS.Tables("Retenciones").Columns.Contains("Impuestos_Id")) Then DS.Tables("Retenciones").Columns.Add("Impuestos_Id", System.Type.GetType("System.String"))
                    End If
                End If

                ' Amount pass: Paridad from Book_Header is the divisor used to compare detail IVA
                ' with Traslado amounts. Book_Detail, Traslado and Concepto rows are paired by
                ' position, so Traslado needs at least as many rows as Book_Detail, and Concepto
                ' does too for rows that qualify.
                Dim IVACalculado As Double = 0
                Dim Paridad As Double = Convert.ToDouble(DS.Tables("Book_Header").Rows(0).Item("Paridad"))
                For i As Integer = 0 To DS.Tables("Book_Detail").Rows.Count - 1
                    ' A detail row qualifies when its IvaImporteDET divided by Paridad and the
                    ' matching Traslado Importe, both rounded to whole units, differ by at most 1.
                    ' Example: 3200 / 20 = 160, and 160.4 rounds to 160, so the difference is 0
                    ' and the row qualifies. Math.Round with no mode rounds halves to even, so
                    ' 160.5 gives 160. A Paridad of 0 gives infinity or NaN, and no row qualifies.
                    If Math.Abs(Math.Round(Convert.ToDouble(Convert.ToDecimal(DS.Tables("Book_Detail").Rows(i).Item("IvaImporteDET"))) / Paridad, 0) _
                               - Convert.ToDouble(Math.Round(Convert.ToDecimal(DS.Tables("Traslado").Rows(i).Item("Importe")), 0))) <= 1 Then
                        If DS.Tables("Comprobante")(0).Item("Version") = "3.3" OrElse DS.Tables("Comprobante")(0).Item("Version") = "3.2" Then
                            ' Rows with an ExcluirDelCFD value other than 0 keep their amounts.
                            If DS.Tables("Book_Detail").Rows(i).Item("ExcluirDelCFD") = 0 Then
                                ' Importe and ValorUnitario become the Concepto values times
                                ' TipoCambio, so 1000 at TipoCambio 20 gives 20000.
                                DS.Tables("Book_Detail")(i).Item("Importe") = (DS.Tables("Concepto")(i).Item("Importe")) * DS.Tables("Comprobante")(0).Item("TipoCambio")
                                DS.Tables("Book_Detail")(i).Item("ValorUnitario") = (DS.Tables("Concepto")(i).Item("ValorUnitario")) * DS.Tables("Comprobante")(0).Item("TipoCambio")
                                If DS.Tables("Comprobante")(0).Item("Version") = "3.2" Then
                                    ' For 3.2, the qualifying row's Traslado Importe times
                                    ' TipoCambio is added to IVACalculado here.
                                    IVACalculado += (DS.Tables("Traslado")(i).Item("Importe")) * DS.Tables("Comprobante")(0).Item("TipoCambio")
                                End If
                            End If
                        End If
                    End If
                Next

                For i As Integer = 0 To DS.Tables("Traslado").Rows.Count - 1
                    ' Adds every Traslado row that has a Base value and Impuesto "002", whether or
                    ' not its detail row qualified above. When Base was added empty by the 3.2
                    ' step above it holds DBNull and these rows are skipped, so for such 3.2 data
                    ' the first loop alone builds the sum.
                    If Not IsDBNull(DS.Tables("Traslado").Rows(i).Item("Base")) And DS.Tables("Traslado").Rows(i).Item("Impuesto") = "002" Then
                        IVACalculado += (DS.Tables("Traslado").Rows(i).Item("Importe")) * DS.Tables("Comprobante")(0).Item("TipoCambio")
                    End If
                Next

                If Not IsDBNull(DS.Tables("Book_Header")(0).Item("TotalAPagar")) Then
                    If DS.Tables("Comprobante")(0).Item("Version") = "3.3" OrElse DS.Tables("Comprobante")(0).Item("Version") = "3.2" Then
                        ' TotalAPagar becomes Total times TipoCambio, so 116 at 20 gives 2320; a
                        ' DBNull TotalAPagar is left alone.
                        DS.Tables("Book_Header").Rows(0).Item("TotalAPagar") = (DS.Tables("Comprobante")(0).Item("Total")) * DS.Tables("Comprobante")(0).Item("TipoCambio")
                    End If
                End If

                If Not IsDBNull(DS.Tables("Book_Header")(0).Item("TOT_Importe")) Then
                    If DS.Tables("Comprobante")(0).Item("Version") = "3.3" OrElse DS.Tables("Comprobante")(0).Item("Version") = "3.2" Then
                        ' TOT_Importe becomes SubTotal times TipoCambio, under the same DBNull
                        ' rule.
                        DS.Tables("Book_Header").Rows(0).Item("TOT_Importe") = (DS.Tables("Comprobante")(0).Item("SubTotal")) * DS.Tables("Comprobante")(0).Item("TipoCambio")
                    End If
                End If

                If Not IsDBNull(DS.Tables("Book_Header")(0).Item("ISHImporte")) Then
                    If DS.Tables("Comprobante")(0).Item("Version") = "3.3" OrElse DS.Tables("Comprobante")(0).Item("Version") = "3.2" Then
                        ' Rounds ISHImporte to two decimals with halves going to even, so a
                        ' decimal 10.125 gives 10.12 and 10.135 gives 10.14.
                        DS.Tables("Book_Header").Rows(0).Item("ISHImporte") = Math.Round(DS.Tables("Book_Header").Rows(0).Item("ISHImporte"), 2, MidpointRounding.ToEven)
                    End If
                End If

                If Not IsDBNull(DS.Tables("Book_Header")(0).Item("IvaCalculado")) Then
                    If DS.Tables("Comprobante")(0).Item("Version") = "3.3" OrElse DS.Tables("Comprobante")(0).Item("Version") = "3.2" Then
                        ' IvaCalculado is replaced by the sum built in the two loops, even when
                        ' that sum is 0.
                        DS.Tables("Book_Header").Rows(0).Item("IvaCalculado") = IVACalculado
                    End If
                End If
                Return DS

            Catch ex As Exception
                Throw
            End Try
        End Function
        ''' <summary>
        ''' Copies the operation behind an invoice into a new document. The invoice is read by Id,
        ''' ComprobanteBookId and series, and the series gives the book. The operation named by the
        ''' invoice's OperationId is imported, its header is cleared of every link to the original
        ''' invoice, and BookBD.Save stores it. Returns True on every path that does not throw.
        ''' </summary>
        Public Function CopyAndCreateOperationFromComprobante(ByVal ComprobanteId As Integer,
                                                          ByVal ComprobanteBookId As Integer,
                                                          ByVal SerieName As String) As Boolean
            Try
                ' The invoice is read through a new CLS_ComprobanteBAL that does not receive this
                ' object's ConnectionString; the same holds for the CLS_SerieBAL and CLS_Book
                ' created below.
                Dim m_comprobanteBAL As New CLS_ComprobanteBAL
                Dim ComprobanteInfo As New CLS_ComprobanteInfo

                ComprobanteInfo.Id = ComprobanteId
                ComprobanteInfo.ComprobanteBookId = ComprobanteBookId
                ComprobanteInfo.FolioSeries = SerieName
                ' GetComprobante must find the invoice, because its OperationId selects the
                ' operation to import.
                ComprobanteInfo = m_comprobanteBAL.GetComprobante(ComprobanteInfo)

                Dim SerieInfo As CLS_SerieInfo = New CLS_SerieBAL().GetSeriesBySerie(SerieName)


                Dim BookBD As CLS_Book_Document = New CLS_Book_Document(New CLS_Book().GetBook(SerieInfo.BookId))

                BookBD.ImportDocument(SerieInfo.BookId, ComprobanteInfo.OperationId)

                ' When the import yields no header row nothing is saved, yet the method still
                ' returns True.
                If Not BookBD.dtEnc Is Nothing AndAlso BookBD.dtEnc.Rows.Count > 0 Then
                    ' Resets the status flags and cancellation data, so the copy starts as an
                    ' uncancelled, ungenerated document.
                    BookBD.dtEnc.Rows(0).Item("ISGENERATED") = False
                    BookBD.dtEnc.Rows(0).Item("IsCancelled") = False
                    BookBD.dtEnc.Rows(0).Item("CancelledOn") = DBNull.Value
                    BookBD.dtEnc.Rows(0).Item("IsCancelledonSAT") = 0
                    BookBD.dtEnc.Rows(0).Item("CancelledOnSAT") = DBNull.Value

                    ' Clears the references to an original fiscal folio, including its series,
                    ' date and amount.
                    BookBD.dtEnc.Rows(0).Item("FolioFiscalOrig") = DBNull.Value
                    BookBD.dtEnc.Rows(0).Item("SerieFolioFiscalOrig") = DBNull.Value
                    BookBD.dtEnc.Rows(0).Item("FechaFolioFiscalOrig") = DBNull.Value
                    BookBD.dtEnc.Rows(0).Item("MontoFolioFiscalOrig") = DBNull.Value

                    ' Zeroed invoice ids and a cleared UUID, stamping date, folio and invoice date
                    ' unlink the copy from the original invoice, and the cxc policy folios are
                    ' cleared as well. dtEnc must contain every column named here, or the
                    ' assignment throws and nothing is saved.
                    BookBD.dtEnc.Rows(0).Item("ComprobanteBookId") = 0
                    BookBD.dtEnc.Rows(0).Item("ComprobanteId") = 0
                    BookBD.dtEnc.Rows(0).Item("UUID") = DBNull.Value
                    BookBD.dtEnc.Rows(0).Item("FechaTimbrado") = DBNull.Value
                    BookBD.dtEnc.Rows(0).Item("FolioSerie") = DBNull.Value
                    BookBD.dtEnc.Rows(0).Item("FolioNumber") = DBNull.Value
                    BookBD.dtEnc.Rows(0).Item("InvoiceDate") = DBNull.Value
                    BookBD.dtEnc.Rows(0).Item("cxcFolioPoliza") = DBNull.Value
                    BookBD.dtEnc.Rows(0).Item("cxcFolioPolizaCanc") = DBNull.Value

                    BookBD.Save()

                End If

                Return True
            Catch ex As Exception
                ' Errors are logged to the console and rethrown with only the prefixed message.
                Dim ErrorDescription As String = String.Format("CLS_ComprobanteBAL.CopyAndCreateOperationFromComprobante: {0}", ex.Message)
                Console.WriteLine(ErrorDescription)
                Throw New Exception(ErrorDescription)
            End Try
        End Function
        ''' <summary>
        ''' Makes the same copy as CopyAndCreateOperationFromComprobante, then records the relation
        ''' to the original invoice. Returns the value of BookBD.Save(), or 0 when no header row was
        ''' imported.
        ''' </summary>
        Public Function CopyAndCreateOperationFromComprobanteRefacturacion(ByVal ComprobanteId As Integer,
                                                          ByVal ComprobanteBookId As Integer,
                                                          ByVal SerieName As String,
                                                          ByVal TipoRelacion As String,
                                                          ByVal UUIDRelacion As String,
                                                          ByVal FHAFacturaOriginalRefact As Date) As Integer
            Dim Item As Integer = 0
            Try
                Dim m_comprobanteBAL As New CLS_ComprobanteBAL
                Dim ComprobanteInfo As New CLS_ComprobanteInfo

                ComprobanteInfo.Id = ComprobanteId
                ComprobanteInfo.ComprobanteBookId = ComprobanteBookId
                ComprobanteInfo.FolioSeries = SerieName
                ComprobanteInfo = m_comprobanteBAL.GetComprobante(ComprobanteInfo)

                Dim SerieInfo As CLS_SerieInfo = New CLS_SerieBAL().GetSeriesBySerie(SerieName)

                Dim BookBD As CLS_Book_Document = New CLS_Book_Document(New CLS_Book().GetBook(SerieInfo.BookId))

                BookBD.ImportDocument(SerieInfo.BookId, ComprobanteInfo.OperationId)

                If Not BookBD.dtEnc Is Nothing AndAlso BookBD.dtEnc.Rows.Count > 0 Then
                    BookBD.dtEnc.Rows(0).Item("ISGENERATED") = False
                    BookBD.dtEnc.Rows(0).Item("IsCancelled") = False
                    BookBD.dtEnc.Rows(0).Item("CancelledOn") = DBNull.Value
                    BookBD.dtEnc.Rows(0).Item("IsCancelledonSAT") = 0
                    BookBD.dtEnc.Rows(0).Item("CancelledOnSAT") = DBNull.Value

                    BookBD.dtEnc.Rows(0).Item("FolioFiscalOrig") = DBNull.Value
                    BookBD.dtEnc.Rows(0).Item("SerieFolioFiscalOrig") = DBNull.Value
                    BookBD.dtEnc.Rows(0).Item("FechaFolioFiscalOrig") = DBNull.Value
                    BookBD.dtEnc.Rows(0).Item("MontoFolioFiscalOrig") = DBNull.Value

                    BookBD.dtEnc.Rows(0).Item("ComprobanteBookId") = 0
                    BookBD.dtEnc.Rows(0).Item("ComprobanteId") = 0
                    BookBD.dtEnc.Rows(0).Item("UUID") = DBNull.Value
                    BookBD.dtEnc.Rows(0).Item("FechaTimbrado") = DBNull.Value
                    BookBD.dtEnc.Rows(0).Item("FolioSerie") = DBNull.Value
                    BookBD.dtEnc.Rows(0).Item("FolioNumber") = DBNull.Value
                    BookBD.dtEnc.Rows(0).Item("InvoiceDate") = DBNull.Value
                    BookBD.dtEnc.Rows(0).Item("cxcFolioPoliza") = DBNull.Value
                    BookBD.dtEnc.Rows(0).Item("cxcFolioPolizaCanc") = DBNull.Value

                    ' The relation type, the related UUID and the original invoice's date go into
                    ' the copy's header, in columns that dtEnc must provide.
                    BookBD.dtEnc.Rows(0).Item("TipoRelacionCFDIRelacionado") = TipoRelacion
                    BookBD.dtEnc.Rows(0).Item("UUIDCFDIRelacionado") = UUIDRelacion
                    BookBD.dtEnc.Rows(0).Item("FHAFacturaOriginalRefact") = FHAFacturaOriginalRefact

                    Item = BookBD.Save()

                End If

                Return Item
            Catch ex As Exception
                ' The error prefix names CopyAndCreateOperationFromComprobante, so log lines from
                ' both copy methods carry the same text.
                Dim ErrorDescription As String = String.Format("CLS_ComprobanteBAL.CopyAndCreateOperationFromComprobante: {0}", ex.Message)
                Console.WriteLine(ErrorDescription)
                Throw New Exception(ErrorDescription)
            End Try
        End Function


        ''' <summary>
        ''' Validates XMLString against the XSD in XSDString. The validation fields are reset, the
        ''' same handler receives both schema-reading and validation events, and reading the
        ''' document to its end fires the handler for each problem. Returns _IsValid and hands the
        ''' collected text out through ResultMessage. Because Reader and the flags are fields, calls
        ''' on one instance must not overlap.
        ''' </summary>
        Public Function IsCFDXmlValid(ByVal XSDString As String, ByVal XMLString As String, ByRef ResultMessage As String) As Boolean
            Try
                ' Cargar Archivo XSD con validaciones del Comprobante
                _IsValid = True
                ' Clearing the message here, after the flag is reset on the line above, means each
                ' call reports only its own problems.
                _ResultMessage = ""
                ' The text is turned into UTF-8 bytes and read through a MemoryStream. The reader
                ' is kept in the Reader field so the handler can report positions.
                Reader = New XmlTextReader(New MemoryStream(System.Text.Encoding.UTF8.GetBytes(XMLString)))
                Dim MemoryStreamXSD As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(XSDString))
                Dim xsdSchema As New Xml.Schema.XmlSchema
                xsdSchema = Xml.Schema.XmlSchema.Read(MemoryStreamXSD, AddressOf ReaderSettings_ValidationEventHandler)

                Dim ReaderSettings As New XmlReaderSettings
                ReaderSettings.ValidationType = ValidationType.Schema
                ReaderSettings.Schemas.Add(xsdSchema)

                'Para capturar los errores al validar
                AddHandler ReaderSettings.ValidationEventHandler, AddressOf ReaderSettings_ValidationEventHandler

                'Se crea el lector el xml con las validaciones
                Dim Validator As XmlReader = Xml.XmlReader.Create(Me.Reader, ReaderSettings)

                'Se recorre el xml
                While Validator.Read()
                    'reading...
                End While

                'Se cierra el lector
                Validator.Close()
                ' Reaching this line means the document was read to its end. Malformed XML instead
                ' throws an XmlException from Read, which goes to the caller rather than into
                ' ResultMessage.
                ResultMessage = _ResultMessage
                Return _IsValid
            Catch ex As UnauthorizedAccessException
                Throw ex
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        'Manejando eventos al validar
        Private Sub ReaderSettings_ValidationEventHandler(ByVal Sender As Object, ByVal args As Xml.Schema.ValidationEventArgs)
            ' InStr gives a 1-based position or 0, so > 0 means the text occurs in the message.
            ' Messages about undeclared elements, in the English or the Spanish wording, are
            ' dropped and leave _IsValid alone, so elements outside the schema do not fail
            ' validation. Any other message is appended as, for example, "Line: 3 - Position: 14 -
            ' <message>" and marks the result invalid.
            If InStr(args.Message, "element is not declared") > 0 OrElse InStr(args.Message, "No se ha declarado el elemento ") > 0 Then
                'Está Vacio
            Else
                Dim ResultString As String = String.Format("Line: {0} - Position: {1} - {2}", Reader.LineNumber, Reader.LinePosition, args.Message)
                _ResultMessage &= ResultString
                _IsValid = False
            End If
        End Sub

        Public Function GetComprobantesEmitidos_ByFolioNumber(ByVal FolioNumber As Integer) As DataTable
            ' Replaces m_ComprobanteDAO with a new DAO that gets no ConnectionString, and that DAO
            ' stays for later calls.
            m_ComprobanteDAO = New CLS_ComprobanteDAO
            Return m_ComprobanteDAO.GetComprobantesEmitidosTable_ByFolioNumber(FolioNumber)
        End Function

        ''' <summary>
        ''' Asks the CFDI status service about one invoice and returns its Estado, trimmed and
        ''' upper-cased. Returns an empty string when no acuse comes back or when any error occurs.
        ''' </summary>
        Public Function EstatusAnteSAT(ByVal RFCEmisor As String, ByVal RFCReceptor As String, ByVal Total As Double, ByVal UUID As String) As String
            EstatusAnteSAT = ""
            Try
                ' Assigning SecurityProtocol replaces the process-wide setting, so every later
                ' connection through ServicePointManager in this process uses TLS 1.2 only.
                System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
                Using Witservice As New ConsultaCFDI.ConsultaCFDIServiceClient

                    ' The query text is ?re=issuer&rr=receiver&tt=total&id=uuid. An "&" inside an
                    ' RFC is written as "&amp;". The total has six decimals, e.g. 1160 gives
                    ' 1160.000000, with the decimal separator of the current culture.
                    Dim Context As String = String.Format("?re=" _
                                                   & "{0}&rr={1}&tt={2}&id={3}",
                                                   RFCEmisor.Replace("&", "&amp;"),
                                                   RFCReceptor.Replace("&", "&amp;"),
                                                   Convert.ToDecimal(Total).ToString("F6"), UUID)
                    ' The client is built with its parameterless constructor, so its endpoint
                    ' comes from the application's configuration, and Using disposes it when the
                    ' call ends.
                    Dim Acuse As ConsultaCFDI.Acuse = Witservice.Consulta(Context)
                    If Not Acuse Is Nothing Then
                        ' The value is trimmed and upper-cased, so " Vigente " comes back as
                        ' "VIGENTE".
                        EstatusAnteSAT = (Acuse.Estado.Trim.ToUpper) 'Vigente / Cancelado
                    End If
                End Using
            Catch ex As Exception
                ' Errors are shown in a modal message box and not rethrown. The caller then
                ' receives the empty string, the same as when no acuse comes back.
                MessageBox.Show(ex.Message, "Informacion", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Try
            Return EstatusAnteSAT
        End Function

        Public Function ExtraerQRDeImagenesDePDF(fileName As String) As String

            Dim listImage As New List(Of Image)

            Return ""
        End Function

        Public Function GetComprobantesHastaLaFecha(ByVal FechaCorte As DateTime) As DataTable
            Return m_ComprobanteDAO.GetComprobantesHastaLaFecha(FechaCorte)
        End Function

        Public Function GetDBTable(ByVal BookName As String, ByVal Fields As String, Optional ByVal Filters As String = "") As DataTable
            ' Filters defaults to an empty string, and the DAO decides how an empty filter is
            ' applied.
            Return m_ComprobanteDAO.GetDBTable(BookName, Fields, Filters)
        End Function

        ''' <summary>
        ''' Declared without a return type, so it returns an Object holding the DAO's result. The
        ''' DAO is rebuilt without a ConnectionString first.
        ''' </summary>
        Public Function ReconstruirPrefactura(ByVal BookID As Integer, ByVal ValorUnitario As Decimal, NoIdentificacion As String, NUMDOC As Integer)
            Try

                m_ComprobanteDAO = New CLS_ComprobanteDAO
                Return m_ComprobanteDAO.ReconstruirPrefactura(BookID, ValorUnitario, NoIdentificacion, NUMDOC)

            Catch ex As Exception
                Throw
            End Try

        End Function

        ''' <summary>
        ''' Rebuilds the DAO without a ConnectionString and wraps errors in a new Exception with a
        ''' "GetCresfact06:" prefix.
        ''' </summary>
        Public Function GetCresfact06(ByVal NumControl As String, ByVal BookId As Integer, ByVal SeriesFolios As String) As String
            Try
                m_ComprobanteDAO = New CLS_ComprobanteDAO
                Return m_ComprobanteDAO.GetCresfact06(NumControl, BookId, SeriesFolios)
            Catch ex As Exception
                Throw New Exception(String.Format("GetCresfact06: {0}", ex.Message))
            End Try
        End Function

        Public Function GetEmployeedAll() As DataTable
            Return m_ComprobanteDAO.GetEmployeedAll()
        End Function

        Public Function GetCountEmployees() As DataTable
            Return m_ComprobanteDAO.GetCountEmployees()
        End Function

        Public Function GetCatalogos() As DataTable
            Return m_ComprobanteDAO.GetCatalogos()
        End Function
        Public Function GetTopEmployeesAll(Registros As Integer) As DataTable
            Return m_ComprobanteDAO.GetTopEmployeesAll(Registros)
        End Function

        ''' <summary>
        ''' Any value from the DAO call is discarded: 0 is returned once the call completes, and
        ''' exceptions pass to the caller.
        ''' </summary>
        Public Function MarcaEmployeeEspirit(CveTrabajador As String) As Integer
            m_ComprobanteDAO.MarcaEmployeeEspirit(CveTrabajador)
            Return 0
        End Function

        ''' <summary>
        ''' Returns the index of the first table whose name equals TableName exactly and that has a
        ''' column FieldName. With no match the loop ends without Return, so the result is 0. An
        ''' exception, for example from a Nothing DataSet, also gives 0, so a 0 result cannot be
        ''' told apart from a match at index 0.
        ''' </summary>
        Public Function GetIndexFromDataSet(ByVal DataSet As DataSet, ByVal TableName As String, ByVal FieldName As String) As Integer
            Try
                Dim i As Integer
                For i = 0 To DataSet.Tables.Count - 1
                    If DataSet.Tables(i).TableName = TableName AndAlso DataSet.Tables(i).Columns.Contains(FieldName) Then
                        Return i
                    End If
                Next
            Catch ex As Exception
                Return 0
            End Try
        End Function

        Public Function ValidarOC(ByVal OrdenCompra As Integer) As Integer
            Return m_ComprobanteDAO.ValidarOC(OrdenCompra)
        End Function

        ''' <summary>
        ''' The three GetXml overloads select by info object, by UUID with a book id, or by UUID
        ''' alone. Each rethrows any error as a new Exception with a "GetXml:" prefix, and the
        ''' GetXmlAcuseCancelado overloads below follow the same pattern.
        ''' </summary>
        Public Function GetXml(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As String
            Try
                Return m_ComprobanteDAO.GetXml(ComprobanteInfo)
            Catch ex As Exception
                Throw New Exception(String.Format("GetXml: {0}", ex.Message))
            End Try
        End Function
        Public Function GetXml(ByVal UUID As String, ByVal BookId As Integer) As String
            Try
                Return m_ComprobanteDAO.GetXml(UUID, BookId)
            Catch ex As Exception
                Throw New Exception(String.Format("GetXml: {0}", ex.Message))
            End Try
        End Function

        Public Function GetXml(ByVal UUID As String) As String
            Try
                Return m_ComprobanteDAO.GetXml(UUID)
            Catch ex As Exception
                Throw New Exception(String.Format("GetXml: {0}", ex.Message))
            End Try
        End Function

        Public Function GetXmlAcuseCancelado(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As String
            Try
                Return m_ComprobanteDAO.GetXmlAcuseCancelado(ComprobanteInfo)
            Catch ex As Exception
                Throw New Exception(String.Format("GetXmlAcuseCancelado: {0}", ex.Message))
            End Try
        End Function
        Public Function GetXmlAcuseCancelado(ByVal UUID As String, ByVal BookId As Integer) As String
            Try
                Return m_ComprobanteDAO.GetXmlAcuseCancelado(UUID, BookId)
            Catch ex As Exception
                Throw New Exception(String.Format("GetXmlAcuseCancelado: {0}", ex.Message))
            End Try
        End Function

        Public Function GetXmlAcuseCancelado(ByVal UUID As String) As String
            Try
                Return m_ComprobanteDAO.GetXmlAcuseCancelado(UUID)
            Catch ex As Exception
                Throw New Exception(String.Format("GetXmlAcuseCancelado: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Exceptions are passed on to the caller.
        ''' </summary>
        Public Function GetAyudaPagosCancelados(ByVal RFCCliente As String) As DataTable
            Try
                Return m_ComprobanteDAO.GetAyudaPagosCancelados(RFCCliente)
            Catch ex As Exception
                Throw

            End Try
        End Function

        Public Function RemoverSeriePago(ByVal dt As DataTable, ByVal dtPagos As DataTable) As DataTable
            Return m_ComprobanteDAO.RemoverSeriePago(dt, dtPagos)
        End Function
        Public Function GetComprobante2(ByVal UUID As String, ByVal BookId As Integer) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobante2(UUID, BookId)
        End Function

        Public Function GetComprobanteByNum_DocFecha(ByVal Num_Doc As String, ByVal FechaAlta As Date) As CLS_ComprobanteInfo
            Return m_ComprobanteDAO.GetComprobanteByNum_DocFecha(Num_Doc, FechaAlta)
        End Function

        ''' <summary>
        ''' The function name is set to False first and then replaced by the DAO's answer; on error
        ''' a new Exception with a "FolioRepetidoMensual:" prefix is thrown instead. Save uses this
        ''' check for TMP series.
        ''' </summary>
        Public Function FolioRepetidoMensual(ByVal FolioNumber As String, ByVal Fecha As Date) As Boolean
            FolioRepetidoMensual = False
            Try
                FolioRepetidoMensual = m_ComprobanteDAO.FolioRepetidoBMensual(FolioNumber, Fecha)
            Catch ex As Exception
                Throw New Exception(String.Format("FolioRepetidoMensual: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Same wrapping as FolioRepetidoMensual. Save inserts a new TMP row only when this also
        ''' returns True.
        ''' </summary>
        Public Function UniqueUUIDBMes(ByVal UUID As String, ByVal Fecha As Date) As Boolean
            UniqueUUIDBMes = False
            Try
                UniqueUUIDBMes = m_ComprobanteDAO.UniqueUUIDBMes(UUID, Fecha)
            Catch ex As Exception
                Throw New Exception(String.Format("UniqueUUIDBMes: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Returns the DAO's table or throws a prefixed Exception; Nothing comes back only if the
        ''' DAO itself returns Nothing.
        ''' </summary>
        Public Function ValidFolioSerie(ByVal FolioSerie As String) As DataTable
            ValidFolioSerie = Nothing
            Try
                ValidFolioSerie = m_ComprobanteDAO.ValidFolioSerie(FolioSerie)
            Catch ex As Exception
                Throw New Exception(String.Format("ValidFolioSerie: {0}", ex.Message))
            End Try
        End Function


        Public Function ValidarOC(ByVal OrdenCompra As String, BookName As String) As Integer
            Return m_ComprobanteDAO.ValidarOC(OrdenCompra, BookName)
        End Function


        ''' <summary>
        ''' Same wrapping as UniqueUUIDBMes, but the UUID is checked against the table named in
        ''' TabEnc.
        ''' </summary>
        Public Function UniqueUUIDSerie(ByVal UUID As String, ByVal TabEnc As String) As Boolean
            UniqueUUIDSerie = False
            Try
                UniqueUUIDSerie = m_ComprobanteDAO.UniqueUUIDSerie(UUID, TabEnc)
            Catch ex As Exception
                Throw New Exception(String.Format("UniqueUUIDSerie: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Saves a pre-invoice layout row. Id &gt; 0 updates it and returns the same Id; otherwise
        ''' the DAL inserts it and its result is returned. Nothing input returns 0. Errors are shown
        ''' in a modal message box instead of being thrown, and 0 is returned then too.
        ''' </summary>
        Public Function SaveLayoutPreFacturas(ByVal gComprobanteInfo As CLS_gComprobanteInfo) As Integer
            Try
                If Not gComprobanteInfo Is Nothing Then
                    If gComprobanteInfo.Id > 0 Then
                        m_gComprobanteDAL.UpdatePreFacturas(gComprobanteInfo)
                        Return gComprobanteInfo.Id
                    Else
                        Return m_gComprobanteDAL.InsertLayoutPreFacturas(gComprobanteInfo)
                    End If
                End If
            Catch ex As Exception
                MessageBox.Show(String.Format("SaveLayout: {0}", ex.Message), "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Try
            Return 0
        End Function
        Public Overridable Function GetEntityObject(ByVal IdgMaestra As Integer) As CLS_gComprobanteInfo
            Return m_gComprobanteDAL.GetEntityObject(IdgMaestra)
        End Function

        ''' <summary>
        ''' Builds the field list shared by both book templates. All fields are visible, editable
        ''' and 112 wide with an empty Letter; FieldType, Length, position and tab index vary. Each
        ''' field is a new CLS_Template_Fields assigned to the same variable before Add, so the
        ''' collection holds a separate object per field. Reusing one object without New would add
        ''' the same instance again.
        ''' </summary>
        Public Overridable Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            Try
                Dim TemplateFieldCollection As New CLS_Template_Field_Collection
                Dim TemplateFieldsInfo As New CLS_Template_Fields

                TemplateFieldsInfo = New CLS_Template_Fields
                ' Header fields (SectionType "E") come first. The left column sits at X 5 and the
                ' right column at X 300, each moving down by 20 in Y from 5, except that Y 45 is
                ' skipped in the left column.
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 5
                ' Tab order does not follow creation order. This column runs 1, 2, 4, then 8–16
                ' for the issuer fields, with Confirmacion, TipoRelacion and CfdiRelacionadoUUID
                ' taking 5–7; index 3 is not used.
                TemplateFieldsInfo.Description = "CantidadConLetra"
                TemplateFieldsInfo.FieldName = "CantidadConLetra"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 1
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 25
                TemplateFieldsInfo.Description = "CondicionesDePago"
                TemplateFieldsInfo.FieldName = "CondicionesDePago"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 1000
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 2
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 65
                TemplateFieldsInfo.Description = "Descuento"
                TemplateFieldsInfo.FieldName = "Descuento"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 4
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 85
                TemplateFieldsInfo.Description = "EmisorCalle"
                TemplateFieldsInfo.FieldName = "EmisorCalle"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 500
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 8
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 105
                TemplateFieldsInfo.Description = "EmisorCodigoPostal"
                TemplateFieldsInfo.FieldName = "EmisorCodigoPostal"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 300
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 9
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 125
                TemplateFieldsInfo.Description = "EmisorColonia"
                TemplateFieldsInfo.FieldName = "EmisorColonia"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 500
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 10
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 145
                TemplateFieldsInfo.Description = "EmisorEstado"
                TemplateFieldsInfo.FieldName = "EmisorEstado"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 500
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 11
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 165
                TemplateFieldsInfo.Description = "EmisorMunicipio"
                TemplateFieldsInfo.FieldName = "EmisorMunicipio"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 500
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 12
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 185
                TemplateFieldsInfo.Description = "EmisorNoExterior"
                TemplateFieldsInfo.FieldName = "EmisorNoExterior"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 500
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 13
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 205
                TemplateFieldsInfo.Description = "EmisorPais"
                TemplateFieldsInfo.FieldName = "EmisorPais"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 500
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 14
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 225
                TemplateFieldsInfo.Description = "EmisorRazonSocial"
                TemplateFieldsInfo.FieldName = "EmisorRazonSocial"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 500
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 15
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 245
                TemplateFieldsInfo.Description = "EmisorRFC"
                TemplateFieldsInfo.FieldName = "EmisorRFC"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 500
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 16
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 265
                TemplateFieldsInfo.Description = "Confirmacion"
                TemplateFieldsInfo.FieldName = "Confirmacion"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 5
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 285
                TemplateFieldsInfo.Description = "TipoRelacion"
                TemplateFieldsInfo.FieldName = "TipoRelacion"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 6
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 305
                TemplateFieldsInfo.Description = "CfdiRelacionadoUUID"
                TemplateFieldsInfo.FieldName = "CfdiRelacionadoUUID"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                ' CfdiRelacionadoUUID allows 8000 characters, the longest length in the list;
                ' SelloCFD, SelloSAT, UUID and Descripcion allow 4000.
                TemplateFieldsInfo.Length = 8000
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 7
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)


                TemplateFieldsInfo = New CLS_Template_Fields
                ' The right column continues the tab order from 17 to 40 in creation order.
                TemplateFieldsInfo.Coord_X = 300
                TemplateFieldsInfo.Coord_Y = 5
                TemplateFieldsInfo.Description = "FechaTimbrado"
                TemplateFieldsInfo.FieldName = "FechaTimbrado"
                ' FechaTimbrado is the only "FECHA" field; every other field is "TEXTO" or
                ' "NUMERO".
                TemplateFieldsInfo.FieldType = "FECHA"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 17
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 300
                TemplateFieldsInfo.Coord_Y = 25
                TemplateFieldsInfo.Description = "Folio"
                TemplateFieldsInfo.FieldName = "Folio"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 18
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 300
                TemplateFieldsInfo.Coord_Y = 45
                TemplateFieldsInfo.Description = "FormaDePago"
                TemplateFieldsInfo.FieldName = "FormaDePago"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 500
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 19
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 300
                TemplateFieldsInfo.Coord_Y = 65
                TemplateFieldsInfo.Description = "IdgMaestra"
                TemplateFieldsInfo.FieldName = "IdgMaestra"
                TemplateFieldsInfo.FieldType = "NUMERO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 20
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 300
                TemplateFieldsInfo.Coord_Y = 85
                TemplateFieldsInfo.Description = "Iva"
                TemplateFieldsInfo.FieldName = "Iva"
                TemplateFieldsInfo.FieldType = "NUMERO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 21
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 300
                TemplateFieldsInfo.Coord_Y = 105
                TemplateFieldsInfo.Description = "NoCertificadoSAT"
                TemplateFieldsInfo.FieldName = "NoCertificadoSAT"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 500
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 22
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 300
                TemplateFieldsInfo.Coord_Y = 125
                TemplateFieldsInfo.Description = "ReceptorCalle"
                TemplateFieldsInfo.FieldName = "ReceptorCalle"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 500
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 23
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 300
                TemplateFieldsInfo.Coord_Y = 145
                TemplateFieldsInfo.Description = "ReceptorCodigoPostal"
                TemplateFieldsInfo.FieldName = "ReceptorCodigoPostal"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 500
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 24
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 300
                TemplateFieldsInfo.Coord_Y = 165
                TemplateFieldsInfo.Description = "ReceptorColonia"
                TemplateFieldsInfo.FieldName = "ReceptorColonia"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 500
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 25
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 300
                TemplateFieldsInfo.Coord_Y = 185
                TemplateFieldsInfo.Description = "ReceptorEstado"
                TemplateFieldsInfo.FieldName = "ReceptorEstado"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 500
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 26
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 300
                TemplateFieldsInfo.Coord_Y = 205
                TemplateFieldsInfo.Description = "ReceptorMunicipio"
                TemplateFieldsInfo.FieldName = "ReceptorMunicipio"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 500
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 27
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 300
                TemplateFieldsInfo.Coord_Y = 225
                TemplateFieldsInfo.Description = "ReceptorNoExterior"
                TemplateFieldsInfo.FieldName = "ReceptorNoExterior"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 500
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 28
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 300
                TemplateFieldsInfo.Coord_Y = 245
                TemplateFieldsInfo.Description = "ReceptorPais"
                TemplateFieldsInfo.FieldName = "ReceptorPais"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 500
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 29
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 300
                TemplateFieldsInfo.Coord_Y = 265
                TemplateFieldsInfo.Description = "ReceptorRazonSocial"
                TemplateFieldsInfo.FieldName = "ReceptorRazonSocial"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 500
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 30
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 300
                TemplateFieldsInfo.Coord_Y = 285
                TemplateFieldsInfo.Description = "ReceptorRFC"
                TemplateFieldsInfo.FieldName = "ReceptorRFC"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 500
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 31
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 300
                TemplateFieldsInfo.Coord_Y = 305
                TemplateFieldsInfo.Description = "ReceptorResidenciafiscal"
                TemplateFieldsInfo.FieldName = "ReceptorResidenciafiscal"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 500
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 32
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 300
                TemplateFieldsInfo.Coord_Y = 325
                TemplateFieldsInfo.Description = "ReceptorNumRegIdTrib"
                TemplateFieldsInfo.FieldName = "ReceptorNumRegIdTrib"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 500
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 33
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 300
                TemplateFieldsInfo.Coord_Y = 345
                TemplateFieldsInfo.Description = "ReceptorUsoCFDI"
                TemplateFieldsInfo.FieldName = "ReceptorUsoCFDI"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 500
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 34
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 300
                TemplateFieldsInfo.Coord_Y = 365
                TemplateFieldsInfo.Description = "SelloCFD"
                TemplateFieldsInfo.FieldName = "SelloCFD"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 4000
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 35
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 300
                TemplateFieldsInfo.Coord_Y = 385
                TemplateFieldsInfo.Description = "SelloSAT"
                TemplateFieldsInfo.FieldName = "SelloSAT"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 4000
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 36
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 300
                TemplateFieldsInfo.Coord_Y = 405
                TemplateFieldsInfo.Description = "Serie"
                TemplateFieldsInfo.FieldName = "Serie"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 37
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 300
                TemplateFieldsInfo.Coord_Y = 425
                TemplateFieldsInfo.Description = "Subtotal"
                TemplateFieldsInfo.FieldName = "Subtotal"
                TemplateFieldsInfo.FieldType = "NUMERO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 38
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 300
                TemplateFieldsInfo.Coord_Y = 445
                TemplateFieldsInfo.Description = "Total"
                TemplateFieldsInfo.FieldName = "Total"
                TemplateFieldsInfo.FieldType = "NUMERO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 39
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 300
                TemplateFieldsInfo.Coord_Y = 465
                TemplateFieldsInfo.Description = "UUID"
                TemplateFieldsInfo.FieldName = "UUID"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 4000
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "E"
                TemplateFieldsInfo.TabIndex = 40
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                'detalle

                TemplateFieldsInfo = New CLS_Template_Fields
                ' Detail fields (SectionType "D") restart at X 5, Y 5 and step down by 20. Their
                ' tab indexes run 1–9, and every field from DescuentoConcepto on shares index 9.
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 5
                TemplateFieldsInfo.Description = "Cantidad"
                TemplateFieldsInfo.FieldName = "Cantidad"
                TemplateFieldsInfo.FieldType = "NUMERO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "D"
                TemplateFieldsInfo.TabIndex = 1
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 25
                TemplateFieldsInfo.Description = "Descripcion"
                TemplateFieldsInfo.FieldName = "Descripcion"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 4000
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "D"
                TemplateFieldsInfo.TabIndex = 2
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 45
                TemplateFieldsInfo.Description = "Importe"
                TemplateFieldsInfo.FieldName = "Importe"
                TemplateFieldsInfo.FieldType = "NUMERO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "D"
                TemplateFieldsInfo.TabIndex = 3
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 65
                TemplateFieldsInfo.Description = "noIdentificacion"
                TemplateFieldsInfo.FieldName = "noIdentificacion"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 500
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "D"
                TemplateFieldsInfo.TabIndex = 4
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 85
                TemplateFieldsInfo.Description = "unidad"
                TemplateFieldsInfo.FieldName = "unidad"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 500
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "D"
                TemplateFieldsInfo.TabIndex = 5
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 105
                TemplateFieldsInfo.Description = "valorUnitario"
                TemplateFieldsInfo.FieldName = "valorUnitario"
                TemplateFieldsInfo.FieldType = "NUMERO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "D"
                TemplateFieldsInfo.TabIndex = 6
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 125
                TemplateFieldsInfo.Description = "ClaveProdServ"
                TemplateFieldsInfo.FieldName = "ClaveProdServ"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "D"
                TemplateFieldsInfo.TabIndex = 7
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 145
                TemplateFieldsInfo.Description = "ClaveUnidad"
                TemplateFieldsInfo.FieldName = "ClaveUnidad"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "D"
                TemplateFieldsInfo.TabIndex = 8
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 165
                TemplateFieldsInfo.Description = "DescuentoConcepto"
                TemplateFieldsInfo.FieldName = "DescuentoConcepto"
                TemplateFieldsInfo.FieldType = "NUMERO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "D"
                TemplateFieldsInfo.TabIndex = 9
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 185
                TemplateFieldsInfo.Description = "TrasladoBase"
                TemplateFieldsInfo.FieldName = "TrasladoBase"
                TemplateFieldsInfo.FieldType = "NUMERO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "D"
                TemplateFieldsInfo.TabIndex = 9
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 205
                TemplateFieldsInfo.Description = "TrasladoImpuesto"
                TemplateFieldsInfo.FieldName = "TrasladoImpuesto"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "D"
                TemplateFieldsInfo.TabIndex = 9
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 225
                TemplateFieldsInfo.Description = "TrasladoTipoFactor"
                TemplateFieldsInfo.FieldName = "TrasladoTipoFactor"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "D"
                TemplateFieldsInfo.TabIndex = 9
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 245
                TemplateFieldsInfo.Description = "TrasladoTasaoCuota"
                TemplateFieldsInfo.FieldName = "TrasladoTasaoCuota"
                TemplateFieldsInfo.FieldType = "NUMERO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "D"
                TemplateFieldsInfo.TabIndex = 9
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 265
                TemplateFieldsInfo.Description = "TrasladoImporte"
                TemplateFieldsInfo.FieldName = "TrasladoImporte"
                TemplateFieldsInfo.FieldType = "NUMERO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                ' Only TrasladoImporte, IvaTraslado and IEPSTraslado set a DefaultValue, which is
                ' "0"; the other fields leave it unset.
                TemplateFieldsInfo.DefaultValue = "0"
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "D"
                TemplateFieldsInfo.TabIndex = 9
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 285
                TemplateFieldsInfo.Description = "IvaTraslado"
                TemplateFieldsInfo.FieldName = "IvaTraslado"
                TemplateFieldsInfo.FieldType = "NUMERO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.DefaultValue = "0"
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "D"
                TemplateFieldsInfo.TabIndex = 9
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 305
                TemplateFieldsInfo.Description = "IEPSTraslado"
                TemplateFieldsInfo.FieldName = "IEPSTraslado"
                TemplateFieldsInfo.FieldType = "NUMERO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.DefaultValue = "0"
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "D"
                TemplateFieldsInfo.TabIndex = 9
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 325
                TemplateFieldsInfo.Description = "RetencionBase"
                TemplateFieldsInfo.FieldName = "RetencionBase"
                TemplateFieldsInfo.FieldType = "NUMERO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "D"
                TemplateFieldsInfo.TabIndex = 9
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 345
                TemplateFieldsInfo.Description = "RetencionImpuesto"
                TemplateFieldsInfo.FieldName = "RetencionImpuesto"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "D"
                TemplateFieldsInfo.TabIndex = 9
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 365
                TemplateFieldsInfo.Description = "RetencionTipoFactor"
                TemplateFieldsInfo.FieldName = "RetencionTipoFactor"
                TemplateFieldsInfo.FieldType = "TEXTO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "D"
                TemplateFieldsInfo.TabIndex = 9
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 385
                TemplateFieldsInfo.Description = "RetencionTasaoCuota"
                TemplateFieldsInfo.FieldName = "RetencionTasaoCuota"
                TemplateFieldsInfo.FieldType = "NUMERO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "D"
                TemplateFieldsInfo.TabIndex = 9
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                TemplateFieldsInfo = New CLS_Template_Fields
                TemplateFieldsInfo.Coord_X = 5
                TemplateFieldsInfo.Coord_Y = 405
                TemplateFieldsInfo.Description = "RetencionImporte"
                TemplateFieldsInfo.FieldName = "RetencionImporte"
                TemplateFieldsInfo.FieldType = "NUMERO"
                TemplateFieldsInfo.Hide = False
                TemplateFieldsInfo.Length = 255
                TemplateFieldsInfo.Letter = ""
                TemplateFieldsInfo.Read_Only = False
                TemplateFieldsInfo.SectionType = "D"
                TemplateFieldsInfo.TabIndex = 9
                TemplateFieldsInfo.Width = 112
                TemplateFieldCollection.Add(TemplateFieldsInfo)

                Return TemplateFieldCollection

            Catch ex As Exception
                ' Any error is rethrown as a plain Exception carrying the same message.
                Throw New Exception(ex.Message)
            End Try
        End Function


        ''' <summary>
        ''' Packs the gComprobanteENC book description, a module flag and a template holding the
        ''' fields above and m_Version into a CLS_BookStructure for the given assembly name. Errors
        ''' come back wrapped, with a "GetBookStructure:" prefix and the original as the inner
        ''' exception.
        ''' </summary>
        Public Overridable Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Dim BookStructure As CLS_BookStructure = Nothing
            Try
                Dim BookInfo As New CLS_BookInfo
                BookInfo.Description = "Tabla de comprobantes"
                BookInfo.IsForModule = True
                BookInfo.Name = m_BookName
                Dim TemplateInfo As New CLS_Template
                TemplateInfo.Description = m_BookName
                TemplateInfo.Fields = GetTemplateFieldCollection()
                TemplateInfo.Version = m_Version
                BookStructure = New CLS_BookStructure(AssemblyName, BookInfo, "Tabla de comprobantes", TemplateInfo)
            Catch ex As Exception
                Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
            End Try
            Return BookStructure
        End Function


        ''' <summary>
        ''' Builds the same structure for gOperacionENC with the same field list. Its error prefix
        ''' also reads "GetBookStructure:".
        ''' </summary>
        Public Overridable Function GetBookStructureOperacion(ByVal AssemblyName As String) As CLS_BookStructure
            Dim BookStructure As CLS_BookStructure = Nothing
            Try
                Dim BookInfo As New CLS_BookInfo
                BookInfo.Description = "Tabla de comprobantes Operacion"
                BookInfo.IsForModule = True
                BookInfo.Name = m_BookNameOperacionENC
                Dim TemplateInfo As New CLS_Template
                TemplateInfo.Description = m_BookNameOperacionENC
                TemplateInfo.Fields = GetTemplateFieldCollection()
                TemplateInfo.Version = m_Version
                BookStructure = New CLS_BookStructure(AssemblyName, BookInfo, "Tabla de comprobantes", TemplateInfo)
            Catch ex As Exception
                Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
            End Try
            Return BookStructure
        End Function

    End Class

End Namespace
