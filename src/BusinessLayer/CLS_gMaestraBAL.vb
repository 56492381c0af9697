' Acts as the business layer over one data-access object. It publishes report and stored-procedure
' names as constants, and nearly every method passes its arguments on to the DAL and returns the
' result unchanged. The field m_gMaestraDAL is created with the object, and the constructor also
' assigns it to the gMaestraDAL property, so both paths reach one instance until a caller sets
' that property. ConnectionString always reads and writes the field's instance, so it must be set
' before any query runs. The XML readers combine three steps: a DAL lookup, a book id resolved
' through CLS_MAESTRA from a table name, and a MinetraStorage document fetch whose stream is read
' as text.
Imports System.IO
Imports System.Xml
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.PROCNASA
Imports System.Windows.Forms

Namespace BusinessLayer
  Partial Public Class CLS_gMaestraBAL

#Region " Propiedades "
    ''' <summary>
    ''' Public constants describing this book; none of the methods in this class read
    ''' m_BookDescription, m_Version or m_BookName, so changing them only affects outside code that
    ''' references them.
    ''' </summary>
    Public Const m_BookDescription As String = ""
    Public Const m_Version As String = "4.4.6.5"
    Public Const m_BookName As String = "gMaestra"
    ''' <summary>
    ''' Referencia a la capa de acceso de datos.
    ''' </summary>
    Private m_gMaestraDAL As New CLS_gMaestraDAL
    ''' <summary>
    ''' Report names come in pairs, one with the Guardata prefix and one with the AuditaNET prefix;
    ''' nothing in this class chooses between them, so the choice is left to callers, and renaming
    ''' one side of a pair does not touch the other.
    ''' </summary>
    Public Const GetGenericPaymentsReportName_GDTA As String = "Guardata_GetGenericPayments"
    Public Const GetGenericPaymentsReportName_AUD As String = "AuditaNET_GetGenericPayments"
    Public Const GetGenericRecibosDuplicadosName_GDT As String = "Guardata_RecibosDuplicados"
    Public Const GetGenericRecibosDuplicadosName_AUD As String = "AuditaNET_RecibosDuplicados"
    Public Const GetGenericNomiExcelName_GDT As String = "Guardata_NomiExcel"
    Public Const GetGenericNomiExcelName_AUD As String = "AuditaNET_NomiExcel"
    Public Const GetGenericPagosProveedores_GDT As String = "Guardata_ComplementosPagosRecibidos"
    Public Const GetGenericPagosProveedores_AUD As String = "AuditaNET_ComplementosPagosRecibidos"
    Public Const GetGenericPagosClientes_GDT As String = "Guardata_ComplementosPagosEmitidos"
    Public Const GetGenericPagosClientes_AUD As String = "AuditaNET_ComplementosPagosEmitidos"


    Public Const GetGenericComprobantes_AUD As String = "AuditaNET_Comprobantes"
    Public Const GetGenericComprobantes_GDT As String = "Guardata_Comprobantes"

    Public Const ResumenMensualCanceladosReportName As String = "Guardata_ResumenMensualCancelados"

    Public Const GetGenericReporteFacturasDetallado_AUD As String = "AuditaNET_ReporteFacturasDetallado"
    Public Const GetGenericReporteFacturasDetallado_GDT As String = "Guardata_ReporteFacturasDetallado"
    Public Const GetFacturasDetallado_GDT As String = "Guardata_FacturasDetallado"
    Public Const GetFacturasDetallado_AUD As String = "AuditaNET_FacturasDetallado"

    Public Const GetReporteFacturasResumen_GDT As String = "Guardata_FacturasResumen"
    Public Const GetReporteFacturasResumen_AUD As String = "AuditaNET_FacturasResumen"

    Public Const GetReporteGetVentasCliente_100_GDT As String = "Guardata_GetVentasCliente_100"
    Public Const GetReporteGetVentasCliente_100_AUD As String = "AuditaNET_GetVentasCliente_100"

    Public Const GetReporteGetComprasProveedor_100_GDT As String = "Guardata_GetComprasProveedor_100"
    Public Const GetReporteGetComprasProveedor_100_AUD As String = "AuditaNET_GetComprasProveedor_100"

    Public Const GetReporteGetComprasProducto_100_GDT As String = "Guardata_GetComprasProducto_100"
    Public Const GetReporteGetComprasProducto_100_AUD As String = "AuditaNET_GetComprasProducto_100"

    Public Const GetReporteGetVentasProducto_100_GDT As String = "Guardata_GetVentasProducto_100"
    Public Const GetReporteGetVentasProducto_100_AUD As String = "AuditaNET_GetVentasProducto_100"

    Public Const GetReporteGetFacturasDuplicadas_GDT As String = "Guardata_GetFacturasDuplicadas"
    Public Const GetReporteGetFacturasDuplicadas_AUD As String = "AuditaNET_GetFacturasDuplicadas"

    ''' <summary>
    ''' These annual, 80-20 and summary names follow a different pattern: the Guardata variant
    ''' carries a _Guardata suffix while the AuditaNET variant has no suffix at all.
    ''' </summary>
    Public Const GetVentasAnualAuditaNET As String = "GetVentasAnual"
    Public Const GetVentasAnualGuardata As String = "GetVentasAnual_Guardata"
    Public Const GetComprasAnualAuditaNET As String = "GetComprasAnual"
    Public Const GetComprasAnualGuardata As String = "GetComprasAnual_Guardata"


    Public Const GetClientes8020Guardata As String = "GetVentasCliente80-20_Guardata"
    Public Const GetClientes8020AuditaNET As String = "GetVentasCliente80-20"

    Public Const GetProveedores8020Guardata As String = "GetComprasProveedor80-20_Guardata"
    Public Const GetProveedores8020AuditaNET As String = "GetComprasProveedor80-20"

    Public Const GetComprasProductos8020Guardata As String = "GetComprasProducto80-20_Guardata"
    Public Const GetComprasProductos8020AuditaNET As String = "GetComprasProducto80-20"

    Public Const GetIngresoVsEgresoAnualGuardata As String = "IngresoVsEgresoAnual_Guardata"
    Public Const GetIngresoVsEgresoAnualAuditaNET As String = "IngresoVsEgresoAnual"

    Public Const GetVentasProductos8020Guardata As String = "GetVentasProducto80-20_Guardata"
    Public Const GetVentasProductos8020AuditaNET As String = "GetVentasProducto80-20"

    Public Const GetProductosAnual2Guardata As String = "GetProductosAnual2_Guardata"
    Public Const GetProductosAnual2AuditaNET As String = "GetProductosAnual2"

    Public Const GetClientSupplierRepCubeGuardata As String = "GetResumenClientSuplier_Guardata"
    Public Const GetClientSupplierRepCubeAuditaNET As String = "GetResumenClientSuplier"

    Public Const GetClientSupplierCubeGuardata As String = "ResumenAnualClientSupplier_Guardata"
    Public Const GetClientSupplierCubeAuditaNET As String = "ResumenAnualClientSupplier"

    ''' <summary>
    ''' Stands alone, without a Guardata/AuditaNET pair like the names around it.
    ''' </summary>
    Public Const EmpresaVsSATAnual As String = "eDash_EmpresaVsSATAnual"

    Public Const GetGenericFacturasPagosProveedores_GDT As String = "Guardata_Facturas_ComplementosPagosRecibidos"
    Public Const GetGenericFacturasPagosProveedores_AUD As String = "AuditaNET_Facturas_ComplementosPagosRecibidos"
    Public Const GetGenericFacturasPagosClientes_GDT As String = "Guardata_Facturas_ComplementosPagosEmitidos"
    Public Const GetGenericFacturasPagosClientes_AUD As String = "AuditaNET_Facturas_ComplementosPagosEmitidos"

    ''' <summary>
    ''' A second book name and a stored-procedure name; like the other constants they are only
    ''' exposed here and are not used by any method of this class.
    ''' </summary>
    Public Const m_BookNameOperacion As String = "gMaestraOperacion"

    Public Const ReportedeOperacionesPrefac As String = "SP_RPT_Operacion"

    ''' <summary>
    ''' Backing field of the gMaestraDAL property; it stays Nothing until the constructor copies
    ''' m_gMaestraDAL into it.
    ''' </summary>
    Private _gMaestraDAL As CLS_gMaestraDAL
#End Region

    ''' <summary>
    ''' Routed to m_gMaestraDAL rather than to the gMaestraDAL property, so if a caller replaces
    ''' gMaestraDAL with another instance, setting this no longer reaches the DAL that most wrappers
    ''' call; the StorageManager and CLS_MAESTRA instances built below still take their connection
    ''' string from here.
    ''' </summary>
    Public Overloads Property ConnectionString() As String
      Get
        Return m_gMaestraDAL.ConnectionString
      End Get
      Set(ByVal Value As String)
        m_gMaestraDAL.ConnectionString = Value
      End Set
    End Property

    ''' <summary>
    ''' Exposes the DAL that most wrappers call; a caller may substitute another CLS_gMaestraDAL,
    ''' but overloads that call m_gMaestraDAL directly keep using the original instance.
    ''' </summary>
    Public Overloads Property gMaestraDAL() As CLS_gMaestraDAL
      Get
        Return _gMaestraDAL
      End Get
      Set(ByVal value As CLS_gMaestraDAL)
        _gMaestraDAL = value
      End Set
    End Property

#Region " Metodos "
    ''' <summary>
    ''' Field initializers run before this body, so m_gMaestraDAL already exists and both references
    ''' end up pointing at the same DAL.
    ''' </summary>
    Public Sub New()
      gMaestraDAL = m_gMaestraDAL
    End Sub

    ''' <summary>
    ''' Loads the stored XML for a numeric document id: the book id comes from the DAL's book table
    ''' name, and the storage filter asks for the XML field in section E of the current project.
    ''' </summary>
    Public Function GetXML(gMaestraID As Integer) As String
      'Obtener la instancia de la clase que realiza las consultas a la base de datos        
      Dim StorageManager As New MinetraStorage.StorageManager(ConnectionString)

      Dim EboBook As CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA = New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {
            .ConnectionString = Me.ConnectionString}
      Dim BookId As Integer

      BookId = EboBook.GetBookIdbyTableName(gMaestraDAL.BookName)

      'Información del archivo electrónico
      Dim Document As MinetraStorage.Entities.Document
      ' The project code from global configuration is converted with CInt, so a non-numeric code
      ' throws here before storage is queried.
      Document = StorageManager.GetDocument(New MinetraStorage.Entities.Filter With {
            .BookId = BookId,
            .BookSection = "E", 'eBody
            .DocumentId = gMaestraID,
            .FieldName = gMaestraDAL.FieldName.XML,
            .ProjectId = CInt([GLOBAL].CONFIG.ProjectCode)})

      Dim XML As String

      ' If storage finds no document, XML is never assigned, so the method returns Nothing.
      If Document IsNot Nothing Then
        ' Reads from the stream's current position without rewinding it first; disposing the
        ' reader also closes Document.FileData, so the stream cannot be read a second time.
        Using XMLFile As New StreamReader(Document.FileData)
          XML = XMLFile.ReadToEnd
        End Using
      End If

      Return XML
    End Function

    ''' <summary>
    ''' Obtiene los Datos del xml del comprobante de gDocumento.
    ''' </summary>
    ''' <param name="gMaestraUUID">Identificador único del Comprobante en la base de datos. </param>
    Public Function GetGenericXML(gMaestraUUID As String) As String

      ' Two lookups must both succeed before storage is touched: the DAL maps the UUID to a
      ' document id, and CLS_MAESTRA maps a table name to a book id.
      Dim EboBook As CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA = New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {
            .ConnectionString = Me.ConnectionString}

      ' Stays unassigned when storage returns no document, so the method then returns Nothing.
      Dim XML As String
      Dim StorageManager As New MinetraStorage.StorageManager(Me.ConnectionString)
      Dim DocumentId As Integer = Me.gMaestraDAL.GetGenericXMLId(gMaestraUUID)
      'Se tiene que obtener el Book ID con el nombre de la tabla del encabezado
      Dim BookId As Integer = EboBook.GetBookIdbyTableName(EboBook.GetHeaderTableName(Me.gMaestraDAL.BookName))

      Dim locDocument As MinetraStorage.Entities.Document
      locDocument = StorageManager.GetDocument(New MinetraStorage.Entities.Filter With {
                  .BookId = BookId,
                  .BookSection = "E",
                  .DocumentId = DocumentId,
                  .FieldName = Me.gMaestraDAL.FieldName.XML,
                  .ProjectId = CInt([GLOBAL].CONFIG.ProjectCode)})
      If locDocument IsNot Nothing Then
        ' Rewinds the stream so the whole file is read even if the storage layer left the position
        ' at the end after filling it.
        locDocument.FileData.Position = 0
        Using XMLFile As New StreamReader(locDocument.FileData)
          XML = XMLFile.ReadToEnd
        End Using
      End If
      Return XML
    End Function

    ''' <summary>
    ''' Same UUID-to-id step as GetGenericXML, but the book id is resolved from the DAL's book table
    ''' itself, and the filter additionally names FolderOrTable.
    ''' </summary>
    Public Function GetXML(UUID As String) As String
      Dim EboBook As CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA = New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {
            .ConnectionString = Me.ConnectionString}
      Dim XML As String
      Dim StorageManager As New MinetraStorage.StorageManager(Me.ConnectionString)
      Dim DocumentId As Integer = Me.gMaestraDAL.GetGenericXMLId(UUID) 'Esto es diferente del otro metodo
      Dim BookId As Integer = EboBook.GetBookIdbyTableName(Me.gMaestraDAL.BookName)

      'Información del archivo electrónico
      Dim Document As MinetraStorage.Entities.Document
      Dim lvobjFilter As New MinetraStorage.Entities.Filter
      lvobjFilter.BookId = BookId
      lvobjFilter.BookSection = "E" 'eBody
      lvobjFilter.DocumentId = DocumentId
      lvobjFilter.FieldName = gMaestraDAL.FieldName.XML
      ' FolderOrTable is the book id followed directly by the field name, with no separator; for
      ' book id 12 and a field name of XML it becomes 12XML.
      lvobjFilter.FolderOrTable = $"{lvobjFilter.BookId}{lvobjFilter.FieldName}"
      lvobjFilter.ProjectId = CInt([GLOBAL].CONFIG.ProjectCode)
      Document = StorageManager.GetDocument(lvobjFilter)

      ' Without a document the result is Nothing; the stream is read from its current position,
      ' with no rewind.
      If Document IsNot Nothing Then
        Using XMLFile As New StreamReader(Document.FileData)
          XML = XMLFile.ReadToEnd
        End Using
      End If
      Return XML
    End Function

    Public Function GetUUIDLByID(ID As String) As String
      ' Plain pass-through with no Try block, so DAL errors reach the caller with their original
      ' type.
      Return gMaestraDAL.GetUUIDByID(ID)
    End Function

    ''' <summary>
    ''' Obtiene el acuse de cancelacion
    ''' </summary>
    ''' <param name="gMaestraID">Identificador único del Comprobante en la base de datos.</param>
    Public Function GetAcuseCancelado(gMaestraID As Integer) As String
      ' Direct pass-through keyed by the numeric id; the overload below does the same lookup by
      ' UUID string.
      Return gMaestraDAL.GetAcuseCancelado(gMaestraID)
    End Function

    ''' <summary>
    ''' Obtiene el acuse de cancelacion por UUIDL del Comprobante en la base de datos. 
    ''' </summary>
    ''' <param name="UUID">Identificador único del Comprobante en la base de datos. </param>
    Public Function GetAcuseCancelado(UUID As String) As String
      Return gMaestraDAL.GetAcuseCancelado(UUID)
    End Function

    Public Overloads Function GetEntityObjects(Row As DataRow) As CLS_gMaestraInfo
      ' Each wrapper in this group catches any exception and throws a new Exception holding only
      ' the message, so callers lose the original exception type, inner exception and stack trace.
      Try
        Return m_gMaestraDAL.GetEntityObjects(Row)
      Catch ex As Exception
        Throw New Exception(ex.Message)
      End Try
    End Function

    Public Overloads Function GetEntityObjects(Row As DataRow, FieldName As CLS_gMaestraInfo.FieldNames) As CLS_gMaestraInfo
      Try
        ' Calls through the gMaestraDAL property, whereas the single-argument overloads call
        ' m_gMaestraDAL directly; the two differ only if the property was replaced.
        Return gMaestraDAL.GetEntityObjects(Row, FieldName)
      Catch ex As Exception
        Throw New Exception(ex.Message)
      End Try
    End Function

    Public Overridable Overloads Function GetEntityObjects(Id As Integer) As CLS_gMaestraInfo
      ' Fills in the XML when the DAL returns the record without it: a blank or whitespace-only
      ' XML triggers a storage lookup by the same id. If storage has no document, XML becomes
      ' Nothing, and a Nothing record from the DAL is returned as is.
      Try
        Dim gMaestraInfo As CLS_gMaestraInfo = m_gMaestraDAL.GetEntityObjects(Id)
        If gMaestraInfo IsNot Nothing AndAlso String.IsNullOrWhiteSpace(gMaestraInfo.XML) Then
          gMaestraInfo.XML = GetXML(Id)
        End If
        Return gMaestraInfo
      Catch ex As Exception
        Throw New Exception(ex.Message)
      End Try
    End Function

    Public Overloads Function GetEntityObjects(Origen As String) As List(Of CLS_gMaestraInfo)
      Try
        Return m_gMaestraDAL.GetEntityObjects(Origen)
      Catch ex As Exception
        Throw New Exception(ex.Message)
      End Try
    End Function

    Public Overloads Function GetEntityObjects(Origen As String, FieldName As CLS_gMaestraInfo.FieldNames) As List(Of CLS_gMaestraInfo)
      Try
        Return gMaestraDAL.GetEntityObjects(Origen, FieldName)
      Catch ex As Exception
        Throw New Exception(ex.Message)
      End Try
    End Function

    Public Function GetTaxes(FechaInicial As DateTime, FechaFinal As DateTime) As DataTable
      Try
        Return gMaestraDAL.GetTaxes(FechaInicial, FechaFinal)
      Catch ex As Exception
        ' Unlike the other wrappers, the rethrown message is prefixed with the method name; a DAL
        ' message of timeout surfaces as GetTaxes: timeout.
        Throw New Exception($"GetTaxes: {ex.Message}")
      End Try
    End Function

    Public Overloads Function GetEntityObjectsByFechas(FechaInicial As DateTime, FechaFinal As DateTime) As List(Of CLS_gMaestraInfo)
      Try
        Return m_gMaestraDAL.GetEntityObjectsByFechas(FechaInicial, FechaFinal)
      Catch ex As Exception
        Throw New Exception(ex.Message)
      End Try
    End Function

    ''' <summary>
    ''' Its default Origen is a plain comma-separated list, while some overloads default to
    ''' single-quoted names; a caller passing its own Origen should follow the format used by the
    ''' default of the overload it calls.
    ''' </summary>
    Public Overloads Function GetEntityObjectsByFechas2(FechaInicial As DateTime, FechaFinal As DateTime, FieldName As CLS_gMaestraInfo.FieldNames, Optional Origen As String = "Clientes,Proveedores,Recibos de Nómina") As List(Of CLS_gMaestraInfo)
      Try
        Return m_gMaestraDAL.GetEntityObjectsbyFechas2(FechaInicial, FechaFinal, FieldName, Origen)
      Catch ex As Exception
        Throw New Exception(ex.Message)
      End Try
    End Function

    Public Overloads Function GetEntityObjectsByFechas(FechaInicial As DateTime, FechaFinal As DateTime, FieldName As CLS_gMaestraInfo.FieldNames) As List(Of CLS_gMaestraInfo)
      Try
        Return gMaestraDAL.GetEntityObjectsByFechas(FechaInicial, FechaFinal, FieldName)
      Catch ex As Exception
        Throw New Exception(ex.Message)
      End Try
    End Function

    ''' <summary>
    ''' Default Origen here wraps each name in single quotes, unlike the unquoted default of the
    ''' overload that also takes FieldName.
    ''' </summary>
    Public Overloads Function GetEntityObjectsbyMesAño(Mes As String, Anio As Integer, IncludeXML As Boolean, Optional Origen As String = "'Clientes','Proveedores','Recibos de Nómina'") As List(Of CLS_gMaestraInfo)
      Try
        Return m_gMaestraDAL.GetEntityObjectsbyMesAño(Mes, Anio, IncludeXML, Origen)
      Catch ex As Exception
        Throw New Exception(ex.Message)
      End Try
    End Function

    Public Overloads Function GetEntityObjectsbyMesAño(Mes As String, Anio As Integer, IncludeXML As Boolean, FieldName As CLS_gMaestraInfo.FieldNames, Optional Origen As String = "Clientes,Proveedores,Recibos de Nómina") As List(Of CLS_gMaestraInfo)
      Try
        Return gMaestraDAL.GetEntityObjectsbyMesAño(Mes, Anio, IncludeXML, FieldName, Origen)
      Catch ex As Exception
        Throw New Exception(ex.Message)
      End Try
    End Function

    Public Function GetEntityObjectsbyMesAño2(Mes As String, Anio As Integer, IncludeXML As Boolean, FieldName As CLS_gMaestraInfo.FieldNames, Optional Origen As String = "Clientes,Proveedores,Recibos de Nómina") As List(Of CLS_gMaestraInfo)
      Try
        Return gMaestraDAL.GetEntityObjectsbyMesAño2(Mes, Anio, IncludeXML, FieldName, Origen)
      Catch ex As Exception
        Throw New Exception(ex.Message)
      End Try
    End Function

    ''' <summary>
    ''' The date column, start and end are passed as strings and the grouping ids as a list, all
    ''' forwarded without any checks here.
    ''' </summary>
    Public Function GetEntityObjectsbyMesAño_BRADEVIK(CampoFecha As String, fechainicial As String, fechafinal As String, IncludeXML As Boolean, FieldName As CLS_gMaestraInfo.FieldNames, AgrupacionIdList As List(Of Integer), Optional Origen As String = "Clientes,Proveedores,Recibos de Nómina") As List(Of CLS_gMaestraInfo)
      Try
        Return gMaestraDAL.GetEntityObjectsbyMesAño_BRADEVIK(CampoFecha, fechainicial, fechafinal, IncludeXML, FieldName, AgrupacionIdList, Origen)
      Catch ex As Exception
        Throw New Exception(ex.Message)
      End Try
    End Function

    Public Function GetEntityObjectsbyMesAño_Detalle_BRADEVIK(CampoFecha As String, fechainicial As String, fechafinal As String, IncludeXML As Boolean, FieldName As CLS_gMaestraInfo.FieldNames, AgrupacionIdList As List(Of Integer), Optional Origen As String = "Clientes,Proveedores,Recibos de Nómina") As List(Of CLS_gMaestraInfo)
      Try
        Return gMaestraDAL.GetEntityObjectsbyMesAño_Detalle_BRADEVIK(CampoFecha, fechainicial, fechafinal, IncludeXML, FieldName, AgrupacionIdList, Origen)
      Catch ex As Exception
        Throw New Exception(ex.Message)
      End Try
    End Function

    ''' <summary>
    ''' Differs from the previous overload only by the leading IsRecibo flag, which goes to the DAL
    ''' overload of the same shape.
    ''' </summary>
    Public Function GetEntityObjectsbyMesAño_Detalle_BRADEVIK(IsRecibo As Boolean, CampoFecha As String, fechainicial As String, fechafinal As String, IncludeXML As Boolean, FieldName As CLS_gMaestraInfo.FieldNames, AgrupacionIdList As List(Of Integer), Optional Origen As String = "Clientes,Proveedores,Recibos de Nómina") As List(Of CLS_gMaestraInfo)
      Try
        Return gMaestraDAL.GetEntityObjectsbyMesAño_Detalle_BRADEVIK(IsRecibo, CampoFecha, fechainicial, fechafinal, IncludeXML, FieldName, AgrupacionIdList, Origen)
      Catch ex As Exception
        Throw New Exception(ex.Message)
      End Try
    End Function

    ''' <summary>
    ''' Takes the same arguments as GetEntityObjectsbyMesAño2 but calls the DAL's query for
    ''' cancelled records.
    ''' </summary>
    Public Function GetCancelledEntityObjectsbyMesAño(Mes As String, Anio As Integer, IncludeXML As Boolean, FieldName As CLS_gMaestraInfo.FieldNames, Optional Origen As String = "Clientes,Proveedores,Recibos de Nómina") As List(Of CLS_gMaestraInfo)
      Try
        Return gMaestraDAL.GetCancelledEntityObjectsbyMesAño(Mes, Anio, IncludeXML, FieldName, Origen)
      Catch ex As Exception
        Throw New Exception(ex.Message)
      End Try
    End Function


    ''' <summary>
    ''' From here the tax and invoice queries come in pairs, a plain one and a 3_3 one, each passing
    ''' month, year and Origen to the DAL method of the same name.
    ''' </summary>
    Public Function GetImpuestosbyMesAño(Mes As String, Anio As Integer, Optional Origen As String = "Clientes,Proveedores,Recibos de Nómina") As DataTable
      Try
        Return gMaestraDAL.GetImpuestosbyMesAño(Mes, Anio, Origen)
      Catch ex As Exception
        Throw New Exception(ex.Message)
      End Try
    End Function

    Public Function GetImpuestosbyMesAño3_3(Mes As String, Anio As Integer, Optional Origen As String = "Clientes,Proveedores,Recibos de Nómina") As DataTable
      Try
        Return gMaestraDAL.GetImpuestosbyMesAño3_3(Mes, Anio, Origen)
      Catch ex As Exception
        Throw New Exception(ex.Message)
      End Try
    End Function

    Public Function GetFacturasAndImpuestosbyMesAño(Mes As String, Anio As Integer, Optional Origen As String = "Clientes,Proveedores,Recibos de Nómina") As DataTable
      Try
        Return gMaestraDAL.GetFacturasAndImpuestosbyMesAño(Mes, Anio, Origen)
      Catch ex As Exception
        Throw New Exception(ex.Message)
      End Try
    End Function

    Public Function GetFacturasAndImpuestosbyMesAño3_3(Mes As String, Anio As Integer, Optional Origen As String = "Clientes,Proveedores,Recibos de Nómina") As DataTable
      Try
        Return gMaestraDAL.GetFacturasAndImpuestosbyMesAño3_3(Mes, Anio, Origen)
      Catch ex As Exception
        Throw New Exception(ex.Message)
      End Try
    End Function

    Public Function GetImpuestosbyMesAñoSum(Mes As String, Anio As Integer, Optional Origen As String = "Clientes,Proveedores,Recibos de Nómina") As DataTable
      Try
        Return gMaestraDAL.GetImpuestosbyMesAñoSum(Mes, Anio, Origen)
      Catch ex As Exception
        Throw New Exception(ex.Message)
      End Try
    End Function

    Public Function GetImpuestosbyMesAñoSum3_3(Mes As String, Anio As Integer, Optional Origen As String = "Clientes,Proveedores,Recibos de Nómina") As DataTable
      Try
        Return gMaestraDAL.GetImpuestosbyMesAñoSum3_3(Mes, Anio, Origen)
      Catch ex As Exception
        Throw New Exception(ex.Message)
      End Try
    End Function

    Public Function GetFacturasAndImpuestosbyMesAñoSum(Mes As String, Anio As Integer, Optional Origen As String = "Clientes,Proveedores,Recibos de Nómina") As DataTable
      Try
        Return gMaestraDAL.GetFacturasAndImpuestosbyMesAñoSum(Mes, Anio, Origen)
      Catch ex As Exception
        Throw New Exception(ex.Message)
      End Try
    End Function

    Public Function GetFacturasAndImpuestosbyMesAñoSum3_3(Mes As String, Anio As Integer, Optional Origen As String = "Clientes,Proveedores,Recibos de Nómina") As DataTable
      Try
        Return gMaestraDAL.GetFacturasAndImpuestosbyMesAñoSum3_3(Mes, Anio, Origen)
      Catch ex As Exception
        Throw New Exception(ex.Message)
      End Try
    End Function


    ''' <summary>
    ''' From here the plain pass-throughs have no Try block, so DAL exceptions reach the caller with
    ''' their original type and stack trace.
    ''' </summary>
    Public Function GetDTbyMesAño(Mes As String, Anio As Integer, IncludeXML As Boolean) As DataTable
      Return gMaestraDAL.GetDTbyMesAño(Mes, Anio, IncludeXML)
    End Function

    ''' <summary>
    ''' Defaults Origen to the single-quoted list, matching the other single-quoted defaults above.
    ''' </summary>
    Public Function GetDTbyMesAño(Mes As String, Anio As Integer, IncludeCancelled As Boolean, FieldName As CLS_gMaestraInfo.FieldNames, Optional Origen As String = "'Clientes','Proveedores','Recibos de Nómina'") As DataTable
      Return gMaestraDAL.GetDTbyMesAño(Mes, Anio, IncludeCancelled, FieldName, Origen)
    End Function

    ''' <summary>
    ''' Connection is passed ByRef, so if the DAL assigns a different SqlConnection the caller's
    ''' variable sees it; the Boolean from the DAL is returned unchanged.
    ''' </summary>
    Public Function GetDTbyMesAñoCalculado(Mes As String, Anio As Integer, IncludeCancelled As Boolean, Origen As String,
                                           FieldName As CLS_gMaestraInfo.FieldNames, ByRef Connection As SqlClient.SqlConnection) As Boolean
      Return gMaestraDAL.GetDTbyMesAñoCalculado(Mes, Anio, IncludeCancelled, Origen, FieldName, Connection)
    End Function

    ''' <summary>
    ''' UUIDs is one string handed to the DAL untouched; nothing is split or checked here.
    ''' </summary>
    Public Function GetNCDtByUUIDs(Anio As Integer, Mes As Integer, UUIDs As String, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames) As DataTable
      Return gMaestraDAL.GetNCDtByUUIDs(Anio, Mes, UUIDs, FieldsMaestra, FieldsComprobante)
    End Function

    ''' <summary>
    ''' Takes a table name instead of a UUID list and, like the Calculado methods, passes the
    ''' connection ByRef.
    ''' </summary>
    Public Function GetNCDtByUUIDs2(Anio As Integer, Mes As Integer, TableName As String, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames, ByRef Connection As SqlClient.SqlConnection) As DataTable
      Return gMaestraDAL.GetNCDtByUUIDs2(Anio, Mes, TableName, FieldsMaestra, FieldsComprobante, Connection)
    End Function

    Public Function GetNCDtByUUIDsCalculado(Anio As Integer, Mes As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames, ByRef Connection As SqlClient.SqlConnection) As DataTable
      Return gMaestraDAL.GetNCDtByUUIDsCalculado(Anio, Mes, FieldsMaestra, FieldsComprobante, Connection)
    End Function


    Public Function GetDtTotalesCalculado(ByRef Connection As SqlClient.SqlConnection) As DataTable
      Return gMaestraDAL.GetDtTotalesCalculado(Connection)
    End Function


    Public Function getVersionAud_Sucursal() As String
      Return gMaestraDAL.getVersionAud_Sucursal()
    End Function
    ''' <summary>
    ''' Declared without types, so both the parameter and the return value are Object; no return
    ''' value is assigned, so callers always get Nothing.
    ''' </summary>
    Public Function UpdateVersionAud_Suc(version)
      gMaestraDAL.UpdateVersionAud_Suc(version)
    End Function

    ''' <summary>
    ''' Builds a file name from a template: each [COLUMN] placeholder in OutputFormat is replaced by
    ''' that column's value in the record's row. An empty or Nothing template yields the UUID, and
    ''' so does any failure while reading the row.
    ''' </summary>
    Public Function GetMaestraOutputFileName(gMaestraInfo As CLS_gMaestraInfo, OutputFormat As String) As String
      If String.IsNullOrEmpty(OutputFormat) Then
        Return gMaestraInfo.uuid
      Else
        Dim FileName As String = gMaestraInfo.uuid
        Dim dt As DataTable

        Try
          'Obtiene la información de la factura.
          dt = gMaestraDAL.GetDtMaestraById(gMaestraInfo.ID)

          'Obtener y reemplazar los datos del Archivo.
          FileName = OutputFormat
          ' Only the first row is used, and placeholders are matched case-sensitively against the
          ' upper-cased column name, so the template must write them in capitals; with template
          ' [SERIE]-[FOLIO], Serie A and Folio ' 15 ', the result is A-15.
          For Each col As DataColumn In dt.Columns
            Dim strColumn As String = $"[{col.ColumnName}]"
            Dim strValueColumn As String = dt.Rows(0)(col.ColumnName).ToString
            Dim strDateColumn As DateTime
            ' A value that parses as a date under the current culture is formatted with the
            ' yyyy/MM/dd pattern and stripped of slashes, so with a slash date separator it
            ' becomes eight digits: year, month, day.
            If DateTime.TryParse(strValueColumn, strDateColumn) Then
              strValueColumn = strDateColumn.ToString("yyyy/MM/dd")
              strValueColumn = strValueColumn.Replace("/", "")
            End If

            ' Placeholders with no matching column stay in the name as written, and the
            ' replacement runs on the partly filled name from the previous columns.
            FileName = FileName.Replace(strColumn.ToString.Trim.ToUpper, strValueColumn.ToString.Trim)
          Next
          Return FileName
        Catch ex As Exception
          ' A Nothing table, a table without rows, or any other error while filling the template
          ' all end here and return the UUID instead of throwing.
          Return gMaestraInfo.uuid
        End Try
      End If
    End Function


    Public Function GetEntityObjectsbyAño(Anio As Integer) As List(Of CLS_gMaestraInfo)
      ' Year-only queries, with and without a field selection, forwarded unchanged.
      Return gMaestraDAL.GetEntityObjectsbyAño(Anio)
    End Function

    Public Function GetEntityObjectsbyAño(Anio As Integer, FieldName As CLS_gMaestraInfo.FieldNames) As List(Of CLS_gMaestraInfo)
      Return gMaestraDAL.GetEntityObjectsbyAño(Anio, FieldName)
    End Function

    Public Function GetDTbyAño(Anio As Integer) As DataTable
      ' DataTable versions of the two year queries above, also without exception wrapping.
      Return gMaestraDAL.GetDTbyAño(Anio)
    End Function

    Public Function GetDTbyAño(Anio As Integer, FieldName As CLS_gMaestraInfo.FieldNames) As DataTable
      Return gMaestraDAL.GetDTbyAño(Anio, FieldName)
    End Function


#End Region
  End Class
End Namespace
