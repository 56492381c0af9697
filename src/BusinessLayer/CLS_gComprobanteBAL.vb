' Business-layer facade for comprobante records: it forwards reads, saves, deletes and schema
' changes to one data-access object created in the constructor. It also builds the metadata the
' book framework consumes, namely a template of header and detail fields and a default print
' report with an embedded report file attached. Every data method reaches the DAL through the
' shared m_gComprobanteDAL field, so a connection string set through ConnectionString applies to
' each later call that relies on the DAL's own setting. Save and SaveLayout choose between update
' and insert from the entity's Id, and the transactional Save lets a caller run either inside a
' larger transaction. GetBookStructure pulls its fields from GetTemplateFieldCollection, so
' overriding that method changes the structure that is returned.
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer

Namespace BusinessLayer
''' <summary>
''' Holds no state of its own beyond the DAL reference. Its Overridable members are GetEntityObject,
''' GetOrCreateDefaultFormatPrint, AltergComprobante, GetEntityObject2, GetTemplateFieldCollection
''' and GetBookStructure, and these are the points a derived class can replace.
''' </summary>
Public Class CLS_gComprobanteBAL

#Region "Constants"
    Public Const m_BookDescription As String = ""
    ''' <summary>
    ''' Copied into CLS_Template.Version by GetBookStructure, where it is the only version marker
    ''' the built template receives from this class.
    ''' </summary>
    Public Const m_Version As String = "4.2.9.3"
    ''' <summary>
    ''' Used both as the book's Name and as the template's Description in GetBookStructure, so
    ''' renaming it changes how the book is identified in both places at once.
    ''' </summary>
    Public Const m_BookName As String = "gComprobanteENC"
#End Region

#Region "Attributes"
    ''' <summary>
    ''' Public and reassignable. Every method here, including the ConnectionString property, reads
    ''' this field at call time, so swapping in another DAL redirects all later calls. If it is set
    ''' to Nothing, each delegating call fails with a NullReferenceException, which the methods with
    ''' a Try then wrap or rethrow.
    ''' </summary>
    Public m_gComprobanteDAL As CLS_gComprobanteDAL
#End Region

#Region "Properties"

    ''' <summary>
    ''' Has no backing storage here: reads and writes go straight to the DAL's ConnectionString. A
    ''' value set before m_gComprobanteDAL is replaced stays with the old DAL instance.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return m_gComprobanteDAL.ConnectionString
        End Get
        Set(ByVal Value As String)
            m_gComprobanteDAL.ConnectionString = Value
        End Set
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' crear una instancia del objeto de acceso a datos (OAD)
    ''' </summary>
    ''' <remarks></remarks>
    Sub New()
        ' Each BAL instance gets a fresh DAL here, and the connection string lives on that DAL.
        ' Two BAL instances therefore need it set separately, unless they are given the same DAL
        ' through the public field.
        m_gComprobanteDAL = New CLS_gComprobanteDAL
    End Sub

#End Region

    Public Function GetEntityObjects(ByVal Row As DataRow) As CLS_gComprobanteInfo
        Try
            ' Overload keyed on an already obtained DataRow; the mapping of the row onto
            ' CLS_gComprobanteInfo is done entirely by the DAL.
            Return m_gComprobanteDAL.GetEntityObjects(Row)
        Catch ex As Exception
            ' Only the message survives: the new System.Exception has no InnerException, so
            ' callers lose the original exception type and stack. The Id, filter, list, detail and
            ' Delete wrappers below catch the same way.
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function GetEntityObjectsDetalle(ByVal Id As Integer, ByVal NombreTablaeFacts As String) As List(Of CLS_gComprobanteDetalleInfo)
        Try
            ' NombreTablaeFacts is passed through untouched together with Id to the DAL's
            ' GetDetalleComprobante. GetDetalle further down takes only the comprobante Id and
            ' calls a different DAL method.
            Return m_gComprobanteDAL.GetDetalleComprobante(Id, NombreTablaeFacts)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function GetEntityObjects(ByVal Id As Integer) As CLS_gComprobanteInfo
        Try
            ' Integer-key overload. GetEntityObject and GetEntityObject2 also take an integer key,
            ' but they call other DAL methods and let exceptions pass unwrapped.
            Return m_gComprobanteDAL.GetEntityObjects(Id)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function GetEntityObjects(ByVal Filtro As String, ByVal conn As String) As CLS_gComprobanteInfo
        Try
            ' conn is handed to the DAL next to the filter text; this overload does not consult
            ' the ConnectionString property at all.
            Return m_gComprobanteDAL.GetEntityObjects(Filtro, conn)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Overridable Function GetEntityObject(ByVal IdgMaestra As Integer) As CLS_gComprobanteInfo

        ' Has no Try block, so any exception from the DAL reaches the caller with its original
        ' type, unlike the GetEntityObjects overloads that rewrap it.
        Return m_gComprobanteDAL.GetEntityObject(IdgMaestra)

    End Function

    ''' <summary>
    ''' Regresa una colección de objetos del tipo CLS_gComprobanteInfo
    ''' </summary>
    ''' <returns>Colección de objetos del tipo CLS_gComprobanteInfo llenas</returns>
    ''' <remarks></remarks>
    Public Function GetEntityObjects() As List(Of CLS_gComprobanteInfo)
        Try
            Return m_gComprobanteDAL.GetEntityObjects()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Guarda un objeto del tipo CLS_gComprobanteInfo
    ''' </summary>
    ''' <param name="gComprobanteInfo">Objeto a guardar</param>
    ''' <remarks></remarks>
    Public Function Save(ByVal gComprobanteInfo As CLS_gComprobanteInfo) As Integer

        Try

            ' A Nothing entity skips both branches and falls through to Return 0. A result of 0
            ' therefore means nothing was saved, not that a record with key 0 exists.
            If Not gComprobanteInfo Is Nothing Then

                ' Id decides the operation. For example, Id = 15 updates record 15 and returns 15
                ' without reading anything back from Update, while Id = 0 or any negative Id
                ' inserts.
                If gComprobanteInfo.Id > 0 Then
                    m_gComprobanteDAL.Update(gComprobanteInfo)
                    Return gComprobanteInfo.Id
                Else
                    ' The insert's result is returned directly as this method's value. This method
                    ' does not copy it into gComprobanteInfo.Id, so callers needing the new key
                    ' should take it from the return value.
                    Return m_gComprobanteDAL.Insert(gComprobanteInfo)
                End If

            End If

        Catch ex As Exception
            ' Rethrows the same exception object, so its type is kept; under VB's Throw ex the
            ' stack trace restarts at this method.
            Throw ex
        End Try

        Return 0

    End Function
    ''' <summary>
    ''' Same update-or-insert rule as Save, differing only on the insert side: new records go
    ''' through the DAL's InsertLayout instead of Insert, while existing ones still use the ordinary
    ''' Update.
    ''' </summary>
    Public Function SaveLayout(ByVal gComprobanteInfo As CLS_gComprobanteInfo) As Integer

        Try

            If Not gComprobanteInfo Is Nothing Then

                If gComprobanteInfo.Id > 0 Then
                    m_gComprobanteDAL.Update(gComprobanteInfo)
                    Return gComprobanteInfo.Id
                Else
                    Return m_gComprobanteDAL.InsertLayout(gComprobanteInfo)
                End If

            End If

        Catch ex As Exception
            Throw ex
        End Try

        ' Reached only when gComprobanteInfo is Nothing.
        Return 0

    End Function

    ''' <summary>
    ''' Guarda un objeto del tipo CLS_gComprobanteInfo
    ''' </summary>
    ''' <param name="gComprobanteInfo">Objeto a guardar</param>
    ''' <param name="Transaction">Transacción usada para realizar el proceso sólo si es llamado desde un proceso más extenso.</param>
    ''' <remarks></remarks>
    Public Function Save(ByVal gComprobanteInfo As CLS_gComprobanteInfo,
                         ByRef Transaction As PROCNASA.DataAccess.CLS_SqlCommandWithTransaction) As Integer

        ' Has no Try, so DAL exceptions propagate unchanged. A Nothing entity leaves this If and
        ' reaches End Function, which yields Integer's default of 0, the same result as the
        ' single-argument Save.
        If Not gComprobanteInfo Is Nothing Then

            ' As in the Save overload above, only an Id above zero takes the update branch.
            If gComprobanteInfo.Id > 0 Then
                ' A Nothing Transaction falls back to the non-transactional DAL calls, so passing
                ' Nothing makes this overload behave like the single-argument Save.
                If Transaction Is Nothing Then
                    m_gComprobanteDAL.Update(gComprobanteInfo)
                Else
                    ' With a transaction, the update runs inside the caller's unit of work.
                    ' Nothing here commits or rolls back, so ending the transaction is left to
                    ' whoever created it.
                    m_gComprobanteDAL.Update(gComprobanteInfo, Transaction)
                End If
                Return gComprobanteInfo.Id
            Else
                If Transaction Is Nothing Then
                    Return m_gComprobanteDAL.Insert(gComprobanteInfo)
                Else
                    ' The transactional insert's result is returned as the key, just as on the
                    ' non-transactional path.
                    Return m_gComprobanteDAL.Insert(gComprobanteInfo, Transaction)
                End If
            End If

        End If

    End Function

    ''' <summary>
    ''' Elimina un objeto del tipo CLS_gComprobanteInfo de la base de datos
    ''' </summary>
    ''' <param name="Id">Identificador del objeto que se va a eliminar</param>
    ''' <returns>Regresa un valor positivo si se eliminó correctamente un objeto.</returns>
    ''' <remarks></remarks>
    Public Function Delete(ByVal Id As Integer) As Integer

        Try
            ' The DAL's result is returned untouched. Per the summary, a positive value means a
            ' record was deleted, so a non-positive value signals that nothing was removed rather
            ' than raising an error.
            Return m_gComprobanteDAL.Delete(Id)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    Public Overridable Function GetOrCreateDefaultFormatPrint() As Integer

        ' Holds the report Id that is returned, and it also keys the file attachment stored
        ' further down.
        Dim m_Id As Integer = 0
        ' Fetched first, so the SQLStatement written below comes from the DAL's script each time
        ' this method runs, even when the report already exists.
        Dim m_StoreProcedureScript As String = m_gComprobanteDAL.GetStoredProcedureScript()
        ' Report definitions are looked up and saved through this report BAL, while CLS_FileAttach
        ' below stores the binary file; both are created anew on each call.
        Dim m_Report As New LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.CLS_ReportBAL
        Dim m_ReportInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo
        Dim m_ReportQuestionInfo As LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo
        Dim m_ReportQuestionCOLL As List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo)
        ' Serves as the lookup key for GetReport and as the Name written back, so a report found
        ' under this name keeps it after saving.
        Dim SpName As String = "GetComprobantes"

        '    Se trae o crea el objeto de reporte default
        m_ReportInfo = m_Report.GetReport(SpName)
        ' A report with Id <= 0 is treated like no report at all: a fresh CLS_ReportInfo replaces
        ' it, so a placeholder returned with Id 0 is never updated in place.
        If m_ReportInfo Is Nothing OrElse m_ReportInfo.Id <= 0 Then
            m_ReportInfo = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportInfo
        End If

        '  Se actualizan las propiedades del reporte y se guarda un elemento pivote para el layout
        With m_ReportInfo
            ' These four properties are overwritten on every call, even for a report found by
            ' name. Any earlier edits to its name, description, type or SQL are replaced whenever
            ' it is saved below.
            .Name = SpName
            .Description = "Formato de impresion"
            ' ReportType Usuario is forced on every call, including on an existing report of
            ' another type.
            .ReportType = CLS_ReportInfo.eReportType.Usuario
            .SQLStatement = m_StoreProcedureScript
        End With

        ' The question list is built anew on each call and passed to Save together with the report
        ' definition.
        m_ReportQuestionCOLL = New List(Of LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo)
        m_ReportQuestionInfo = New LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.CLS_ReportQuestionInfo
        ' The filter name uses the @ prefix of a SQL parameter; this is the only question attached
        ' to the report.
        m_ReportQuestionInfo.FilterName = "@gMaestraIds"
        m_ReportQuestionInfo.FilterPrompt = "Comprobantes Id"
        m_ReportQuestionInfo.FieldType = "TEXTO"
        m_ReportQuestionInfo.CompareOperator = "="
        m_ReportQuestionCOLL.Add(m_ReportQuestionInfo)
        ' currentReportInfo is a second reference to the same object, not a copy, so reading its
        ' Id after Save sees any change Save made to that object.
        Dim currentReportInfo = m_ReportInfo

        ' ActualizarPorChk gates the save. When it is False nothing is written, and the Id falls
        ' back to the existing report's Id, or to 0 for a new report.
        If (currentReportInfo.ActualizarPorChk) Then
            m_Id = m_Report.Save(m_ReportInfo, m_ReportQuestionCOLL)
        End If
        ' Id resolution works as follows. A report found by name with, say, Id 12 returns 12
        ' whatever Save returned. A new report whose object still has Id 0 after saving returns
        ' Save's result instead. A new report that was never saved returns 0.
        If (currentReportInfo.Id > 0) Then
            m_Id = currentReportInfo.Id
        Else
            m_Id = m_Id
        End If
        ' Clears only the local alias; m_ReportInfo still holds the same object and is read again
        ' for the attachment step.
        currentReportInfo = Nothing

        '  Se agrega el formato de impresión default
        If (m_ReportInfo.ActualizarPorChk) Then
            ' The report file comes from the assembly's embedded resources, so each call within
            ' one build writes the same bytes. Changing the printed layout means replacing that
            ' resource.
            Dim m_Rpt As Byte() = My.Resources.GuardataRPTver14
            Dim m_FileAttach As New CLS_FileAttach
            Dim m_FAInfo As CLS_FileAttachInfo

            ' Attachments are keyed by the program section dbCONF_REPORTES plus the report Id
            ' resolved above, so m_Id must be settled before this lookup. With m_Id = 0, both the
            ' lookup and a new record use key 0.
            m_FAInfo = m_FileAttach.GetFileAttach("dbCONF_REPORTES", m_Id, False)
            ' An attachment that is found is reused and refilled. Only a missing attachment, or
            ' one with a non-positive Id, gets a new record, and only that new record has its
            ' ProgramSec and IdSec assigned here.
            If (m_FAInfo Is Nothing OrElse m_FAInfo.Id <= 0) Then
                m_FAInfo = New CLS_FileAttachInfo
                m_FAInfo.ProgramSec = "dbCONF_REPORTES"
                m_FAInfo.IdSec = m_Id
            End If
            ' Date, file name and bytes are reset on both a found and a new record, so after this
            ' branch the attachment holds the resource as it was at the time of the call.
            m_FAInfo.AttachDate = Now
            m_FAInfo.FileName = "GuardataRPTver14.rpt"
            m_FAInfo.FileData = m_Rpt
            ' Saved only after its keys and data are filled in; a found record keeps the keys it
            ' already had.
            m_FileAttach.Save(m_FAInfo)
        End If
        ' Returns the report Id resolved above, which is 0 when a new report was not saved.
        Return m_Id
    End Function

    Public Function CreateIdgMaestraIndex() As Boolean
        ' Returns the DAL's Boolean as is and, having no Try, lets exceptions pass unwrapped;
        ' CreateIndexComprobanteCFDIRelacionado below works the same way.
        Return m_gComprobanteDAL.CreateIdgMaestraIndex()
    End Function

    Public Function CreateIndexComprobanteCFDIRelacionado() As Boolean
        Return m_gComprobanteDAL.CreateIndexComprobanteCFDIRelacionado()
    End Function

    Public Overridable Sub AltergComprobante()

        Try
            ' The schema change is done entirely by the DAL. The Try only rethrows the same
            ' exception object, so callers see the DAL's own exception type.
            m_gComprobanteDAL.AltergComprobante()
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Regresa un comprobante segun su Id
    ''' </summary>
    ''' <param name="IdgMaestra">Id del comprobante</param>
    ''' <returns>Objeto CLS_gComprobanteInfo lleno</returns>
    Public Overridable Function GetEntityObject2(ByVal IdgMaestra As Integer) As CLS_gComprobanteInfo

        ' Calls the DAL's GetEntityObject2 rather than GetEntityObject. Both take an IdgMaestra
        ' value, and neither this method nor GetEntityObject catches exceptions.
        Return m_gComprobanteDAL.GetEntityObject2(IdgMaestra)

    End Function

    ''' <summary>
    ''' Devuelve el detalle de un comprobante
    ''' </summary>
    ''' <param name="gComprobanteId">Id del comprobante</param>
    ''' <returns>Coleccion de gComprobanteDetalleInfo</returns>
    ''' <remarks></remarks>
    Public Function GetDetalle(gComprobanteId As Integer) As List(Of CLS_gComprobanteDetalleInfo)
        Try
            Return m_gComprobanteDAL.GetDetalle(gComprobanteId)
        Catch ex As Exception
            ' The message gets a GetDetalle: prefix, so an inner message of Timeout expired
            ' becomes GetDetalle: Timeout expired. The original exception is not attached.
            Throw New Exception($"GetDetalle: {ex.Message}")
        End Try
    End Function

    Public Sub VerifyDetailFields()
        Try
            With m_gComprobanteDAL
                ' Runs a single DAL check, VerifyDetailDescription; no other detail check is
                ' invoked from here.
                .VerifyDetailDescription()
            End With
        Catch ex As Exception
            ' A bare Throw rethrows with the original stack trace intact, unlike the Throw ex used
            ' by Save, SaveLayout and AltergComprobante.
            Throw
        End Try

    End Sub

    Public Sub AlterFieldsComprobanteENC()
        Try
            With m_gComprobanteDAL
                ' The header-field schema change is delegated to the DAL method of the same name.
                .AlterFieldsComprobanteENC()
            End With

        Catch ex As Exception
            ' The message prefix is VerifyFieldsComprobanteENC, not this method's name, so logged
            ' failures from here appear under that text.
            Throw New Exception($"VerifyFieldsComprobanteENC: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the template's field descriptors in a fixed order: header fields with SectionType E
    ''' first, then detail fields with SectionType D. Positions form columns at Coord_X 5 and 300,
    ''' stepped 20 units down Coord_Y. Each field is Width 112, with Hide and Read_Only set to
    ''' False, and Length varies per field. A new collection is built on each call, so a caller can
    ''' change the returned one without affecting later calls.
    ''' </summary>
    Public Overridable Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
        Try
            Dim m_Coll As New CLS_Template_Field_Collection
            Dim m_TMPField As CLS_Template_Fields = New CLS_Template_Fields

            m_TMPField = New CLS_Template_Fields
            ' The first header field sits at (5,5). Following left-column fields step Coord_Y by
            ' 20, except that Y 45 is skipped and Descuento sits at 65.
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 5
            m_TMPField.Description = "CantidadConLetra"
            m_TMPField.FieldName = "CantidadConLetra"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            ' SectionType E marks the header group; every field added before Cantidad uses it.
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 1
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 25
            m_TMPField.Description = "CondicionesDePago"
            m_TMPField.FieldName = "CondicionesDePago"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            ' CondicionesDePago allows Length 1000, wider than the 255 given to CantidadConLetra
            ' above.
            m_TMPField.Length = 1000
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 2
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 65
            m_TMPField.Description = "Descuento"
            m_TMPField.FieldName = "Descuento"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 4
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 85
            m_TMPField.Description = "EmisorCalle"
            m_TMPField.FieldName = "EmisorCalle"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 500
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 8
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 105
            m_TMPField.Description = "EmisorCodigoPostal"
            m_TMPField.FieldName = "EmisorCodigoPostal"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 300
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 9
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 125
            m_TMPField.Description = "EmisorColonia"
            m_TMPField.FieldName = "EmisorColonia"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 500
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 10
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 145
            m_TMPField.Description = "EmisorEstado"
            m_TMPField.FieldName = "EmisorEstado"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 500
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 11
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 165
            m_TMPField.Description = "EmisorMunicipio"
            m_TMPField.FieldName = "EmisorMunicipio"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 500
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 12
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 185
            m_TMPField.Description = "EmisorNoExterior"
            m_TMPField.FieldName = "EmisorNoExterior"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 500
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 13
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 205
            m_TMPField.Description = "EmisorPais"
            m_TMPField.FieldName = "EmisorPais"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 500
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 14
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 225
            m_TMPField.Description = "EmisorRazonSocial"
            m_TMPField.FieldName = "EmisorRazonSocial"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 500
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 15
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 245
            m_TMPField.Description = "EmisorRFC"
            m_TMPField.FieldName = "EmisorRFC"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 500
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 16
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 265
            m_TMPField.Description = "Confirmacion"
            m_TMPField.FieldName = "Confirmacion"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            ' Confirmacion, TipoRelacion and CfdiRelacionadoUUID take TabIndex 5, 6 and 7 although
            ' they are placed below EmisorRFC (16), so tab order here differs from vertical order.
            ' TabIndex 3 is not used by any header field.
            m_TMPField.TabIndex = 5
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 285
            m_TMPField.Description = "TipoRelacion"
            m_TMPField.FieldName = "TipoRelacion"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 6
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 305
            m_TMPField.Description = "CfdiRelacionadoUUID"
            m_TMPField.FieldName = "CfdiRelacionadoUUID"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            ' 8000 is the largest Length in the collection; the seal fields and UUID use 4000.
            m_TMPField.Length = 8000
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 7
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            ' The second column starts here at Coord_X 300, again from Y 5. For example, UUID is
            ' the 24th field in this column and lands at 5 + 23 × 20 = 465.
            m_TMPField.Coord_X = 300
            m_TMPField.Coord_Y = 5
            m_TMPField.Description = "FechaTimbrado"
            m_TMPField.FieldName = "FechaTimbrado"
            ' FechaTimbrado is the only FECHA field; every other field is TEXTO or NUMERO.
            m_TMPField.FieldType = "FECHA"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 17
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 300
            m_TMPField.Coord_Y = 25
            m_TMPField.Description = "Folio"
            m_TMPField.FieldName = "Folio"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 18
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 300
            m_TMPField.Coord_Y = 45
            m_TMPField.Description = "FormaDePago"
            m_TMPField.FieldName = "FormaDePago"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 500
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 19
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 300
            m_TMPField.Coord_Y = 65
            m_TMPField.Description = "IdgMaestra"
            m_TMPField.FieldName = "IdgMaestra"
            ' IdgMaestra is typed NUMERO here, in line with the integer IdgMaestra parameters
            ' taken by GetEntityObject and GetEntityObject2.
            m_TMPField.FieldType = "NUMERO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 20
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 300
            m_TMPField.Coord_Y = 85
            m_TMPField.Description = "Iva"
            m_TMPField.FieldName = "Iva"
            m_TMPField.FieldType = "NUMERO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 21
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 300
            m_TMPField.Coord_Y = 105
            m_TMPField.Description = "NoCertificadoSAT"
            m_TMPField.FieldName = "NoCertificadoSAT"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 500
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 22
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 300
            m_TMPField.Coord_Y = 125
            m_TMPField.Description = "ReceptorCalle"
            m_TMPField.FieldName = "ReceptorCalle"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 500
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 23
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 300
            m_TMPField.Coord_Y = 145
            m_TMPField.Description = "ReceptorCodigoPostal"
            m_TMPField.FieldName = "ReceptorCodigoPostal"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 500
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 24
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 300
            m_TMPField.Coord_Y = 165
            m_TMPField.Description = "ReceptorColonia"
            m_TMPField.FieldName = "ReceptorColonia"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 500
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 25
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 300
            m_TMPField.Coord_Y = 185
            m_TMPField.Description = "ReceptorEstado"
            m_TMPField.FieldName = "ReceptorEstado"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 500
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 26
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 300
            m_TMPField.Coord_Y = 205
            m_TMPField.Description = "ReceptorMunicipio"
            m_TMPField.FieldName = "ReceptorMunicipio"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 500
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 27
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 300
            m_TMPField.Coord_Y = 225
            m_TMPField.Description = "ReceptorNoExterior"
            m_TMPField.FieldName = "ReceptorNoExterior"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 500
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 28
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 300
            m_TMPField.Coord_Y = 245
            m_TMPField.Description = "ReceptorPais"
            m_TMPField.FieldName = "ReceptorPais"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 500
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 29
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 300
            m_TMPField.Coord_Y = 265
            m_TMPField.Description = "ReceptorRazonSocial"
            m_TMPField.FieldName = "ReceptorRazonSocial"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 500
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 30
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 300
            m_TMPField.Coord_Y = 285
            m_TMPField.Description = "ReceptorRFC"
            m_TMPField.FieldName = "ReceptorRFC"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 500
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 31
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 300
            m_TMPField.Coord_Y = 305
            m_TMPField.Description = "ReceptorResidenciafiscal"
            m_TMPField.FieldName = "ReceptorResidenciafiscal"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 500
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 32
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 300
            m_TMPField.Coord_Y = 325
            m_TMPField.Description = "ReceptorNumRegIdTrib"
            m_TMPField.FieldName = "ReceptorNumRegIdTrib"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 500
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 33
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 300
            m_TMPField.Coord_Y = 345
            m_TMPField.Description = "ReceptorUsoCFDI"
            m_TMPField.FieldName = "ReceptorUsoCFDI"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 500
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 34
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 300
            m_TMPField.Coord_Y = 365
            m_TMPField.Description = "SelloCFD"
            m_TMPField.FieldName = "SelloCFD"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 4000
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 35
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 300
            m_TMPField.Coord_Y = 385
            m_TMPField.Description = "SelloSAT"
            m_TMPField.FieldName = "SelloSAT"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 4000
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 36
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 300
            m_TMPField.Coord_Y = 405
            m_TMPField.Description = "Serie"
            m_TMPField.FieldName = "Serie"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 37
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 300
            m_TMPField.Coord_Y = 425
            m_TMPField.Description = "Subtotal"
            m_TMPField.FieldName = "Subtotal"
            m_TMPField.FieldType = "NUMERO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 38
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 300
            m_TMPField.Coord_Y = 445
            m_TMPField.Description = "Total"
            m_TMPField.FieldName = "Total"
            m_TMPField.FieldType = "NUMERO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 39
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 300
            m_TMPField.Coord_Y = 465
            m_TMPField.Description = "UUID"
            m_TMPField.FieldName = "UUID"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 4000
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 40
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            ' Back in the left column, resuming at Y 485, so Y 325 to 465 stay empty on the left.
            ' This block reuses TabIndex 10 to 14, already held by EmisorColonia through
            ' EmisorPais, and 14 appears three more times below, so TabIndex is not unique within
            ' the E section.
            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 485
            m_TMPField.Description = "PeriodicidadSAT"
            m_TMPField.FieldName = "PeriodicidadSAT"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 10
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 505
            m_TMPField.Description = "Meses"
            m_TMPField.FieldName = "Meses"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 50
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 11
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 525
            m_TMPField.Description = "Anio"
            m_TMPField.FieldName = "Anio"
            m_TMPField.FieldType = "NUMERO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 12
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 545
            m_TMPField.Description = "Exportacion"
            m_TMPField.FieldName = "Exportacion"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 13
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 565
            m_TMPField.Description = "EmisorFacAtrAdquerente"
            m_TMPField.FieldName = "EmisorFacAtrAdquerente"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 14
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 585
            m_TMPField.Description = "DomicilioFiscalReceptor"
            m_TMPField.FieldName = "DomicilioFiscalReceptor"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 14
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 605
            m_TMPField.Description = "RegimenFiscalReceptor"
            m_TMPField.FieldName = "RegimenFiscalReceptor"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "E"
            m_TMPField.TabIndex = 14
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            ' The detail section begins here with SectionType D, and coordinates restart at (5,5).
            ' The same (X,Y) pair therefore appears in both sections: Cantidad here and
            ' CantidadConLetra in the header.
            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 5
            m_TMPField.Description = "Cantidad"
            m_TMPField.FieldName = "Cantidad"
            m_TMPField.FieldType = "NUMERO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "D"
            m_TMPField.TabIndex = 1
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 25
            m_TMPField.Description = "Descripcion"
            m_TMPField.FieldName = "Descripcion"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 4000
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "D"
            m_TMPField.TabIndex = 2
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 45
            m_TMPField.Description = "Importe"
            m_TMPField.FieldName = "Importe"
            m_TMPField.FieldType = "NUMERO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "D"
            m_TMPField.TabIndex = 3
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 65
            m_TMPField.Description = "noIdentificacion"
            m_TMPField.FieldName = "noIdentificacion"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 500
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "D"
            m_TMPField.TabIndex = 4
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 85
            m_TMPField.Description = "unidad"
            m_TMPField.FieldName = "unidad"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 500
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "D"
            m_TMPField.TabIndex = 5
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 105
            m_TMPField.Description = "valorUnitario"
            m_TMPField.FieldName = "valorUnitario"
            m_TMPField.FieldType = "NUMERO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "D"
            m_TMPField.TabIndex = 6
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 125
            m_TMPField.Description = "ClaveProdServ"
            m_TMPField.FieldName = "ClaveProdServ"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "D"
            m_TMPField.TabIndex = 7
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 145
            m_TMPField.Description = "ClaveUnidad"
            m_TMPField.FieldName = "ClaveUnidad"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "D"
            m_TMPField.TabIndex = 8
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 165
            m_TMPField.Description = "DescuentoConcepto"
            m_TMPField.FieldName = "DescuentoConcepto"
            m_TMPField.FieldType = "NUMERO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "D"
            m_TMPField.TabIndex = 9
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 185
            m_TMPField.Description = "TrasladoBase"
            m_TMPField.FieldName = "TrasladoBase"
            m_TMPField.FieldType = "NUMERO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "D"
            ' TabIndex 9 is shared by DescuentoConcepto and by every tax field through
            ' RetencionImporte, so this value does not order those fields among themselves.
            m_TMPField.TabIndex = 9
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 205
            m_TMPField.Description = "TrasladoImpuesto"
            m_TMPField.FieldName = "TrasladoImpuesto"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "D"
            m_TMPField.TabIndex = 9
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 225
            m_TMPField.Description = "TrasladoTipoFactor"
            m_TMPField.FieldName = "TrasladoTipoFactor"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "D"
            m_TMPField.TabIndex = 9
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 245
            m_TMPField.Description = "TrasladoTasaoCuota"
            m_TMPField.FieldName = "TrasladoTasaoCuota"
            m_TMPField.FieldType = "NUMERO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "D"
            m_TMPField.TabIndex = 9
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 265
            m_TMPField.Description = "TrasladoImporte"
            m_TMPField.FieldName = "TrasladoImporte"
            m_TMPField.FieldType = "NUMERO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            ' TrasladoImporte, IvaTraslado and IEPSTraslado are the only fields given a
            ' DefaultValue, 0; the retention fields below have none.
            m_TMPField.DefaultValue = "0"
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "D"
            m_TMPField.TabIndex = 9
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 285
            m_TMPField.Description = "IvaTraslado"
            m_TMPField.FieldName = "IvaTraslado"
            m_TMPField.FieldType = "NUMERO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.DefaultValue = "0"
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "D"
            m_TMPField.TabIndex = 9
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 305
            m_TMPField.Description = "IEPSTraslado"
            m_TMPField.FieldName = "IEPSTraslado"
            m_TMPField.FieldType = "NUMERO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.DefaultValue = "0"
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "D"
            m_TMPField.TabIndex = 9
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 325
            m_TMPField.Description = "RetencionBase"
            m_TMPField.FieldName = "RetencionBase"
            m_TMPField.FieldType = "NUMERO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "D"
            m_TMPField.TabIndex = 9
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 345
            m_TMPField.Description = "RetencionImpuesto"
            m_TMPField.FieldName = "RetencionImpuesto"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "D"
            m_TMPField.TabIndex = 9
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 365
            m_TMPField.Description = "RetencionTipoFactor"
            m_TMPField.FieldName = "RetencionTipoFactor"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "D"
            m_TMPField.TabIndex = 9
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 385
            m_TMPField.Description = "RetencionTasaoCuota"
            m_TMPField.FieldName = "RetencionTasaoCuota"
            m_TMPField.FieldType = "NUMERO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "D"
            m_TMPField.TabIndex = 9
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 405
            m_TMPField.Description = "RetencionImporte"
            m_TMPField.FieldName = "RetencionImporte"
            m_TMPField.FieldType = "NUMERO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "D"
            m_TMPField.TabIndex = 9
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            ' Coord_Y jumps from 405 to 525, leaving 425 to 505 unused in the detail column.
            ' ObjetoImp and ClaveGuidDet both sit at (5,525) with TabIndex 15.
            m_TMPField.Coord_Y = 525
            m_TMPField.Description = "ObjetoImp"
            m_TMPField.FieldName = "ObjetoImp"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 255
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "D"
            m_TMPField.TabIndex = 15
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 525
            m_TMPField.Description = "ClaveGuidDet"
            m_TMPField.FieldName = "ClaveGuidDet"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            m_TMPField.Length = 50
            m_TMPField.Letter = ""
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "D"
            m_TMPField.TabIndex = 15
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            m_TMPField = New CLS_Template_Fields
            m_TMPField.Coord_X = 5
            m_TMPField.Coord_Y = 545
            m_TMPField.Description = "NumeroPedimento"
            m_TMPField.FieldName = "NumeroPedimento"
            m_TMPField.FieldType = "TEXTO"
            m_TMPField.Hide = False
            ' At Length 30, NumeroPedimento is the shortest field, and it is the only one that
            ' leaves Letter unset, so it keeps whatever CLS_Template_Fields assigns by default.
            m_TMPField.Length = 30
            m_TMPField.Read_Only = False
            m_TMPField.SectionType = "D"
            m_TMPField.TabIndex = 16
            m_TMPField.Width = 112
            m_Coll.Add(m_TMPField)

            ' Returned in insertion order: all header fields, followed by all detail fields.
            Return m_Coll

        Catch ex As Exception
            ' Any failure while filling the collection is rethrown as a plain Exception carrying
            ' only its message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Overridable Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
        ' Stays Nothing only on the failure path, and that path always throws, so a Nothing is
        ' never returned.
        Dim m_BookStruct As CLS_BookStructure = Nothing
        Try

            Dim m_BookInfo As CLS_BookInfo = New CLS_BookInfo
            m_BookInfo.Description = "Tabla de comprobantes"
            ' IsForModule is set to True, and Name is m_BookName, which matches the template
            ' Description set below.
            m_BookInfo.IsForModule = True
            m_BookInfo.Name = m_BookName

            Dim m_Template As CLS_Template = New CLS_Template
            m_Template.Description = m_BookName
            ' Called through the Overridable method, so a derived class that overrides
            ' GetTemplateFieldCollection changes the fields here without overriding this method.
            m_Template.Fields = GetTemplateFieldCollection()
            ' Ties the template to m_Version, so this value travels with whatever field set
            ' GetTemplateFieldCollection returns.
            m_Template.Version = m_Version

            ' The same description text goes to the book info and again as the structure's own
            ' description argument; AssemblyName is passed through unchanged.
            m_BookStruct = New CLS_BookStructure(AssemblyName, m_BookInfo, "Tabla de comprobantes", m_Template)

        Catch ex As Exception
            ' Unlike the other wrapping catches in this class, this one keeps the original
            ' exception as InnerException and adds a GetBookStructure: prefix to the message.
            Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
        End Try
        ' Reached only on success, when m_BookStruct has been assigned by the constructor call
        ' above.
        Return m_BookStruct
    End Function

End Class
End Namespace
