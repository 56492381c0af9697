Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Complementos
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Importacion

Namespace BusinessLayer
    ''' <summary>
    ''' A small book of the module whose structure is one header field per property of its Info
    ''' class (or the given fields).
    ''' </summary>
    Public MustInherit Class CLS_SmallBookBAL
        Private ReadOnly m_BookName As String, m_Description As String, m_Fields As Func(Of CLS_Template_Field_Collection)

        Protected Sub New(BookName As String, Description As String, InfoType As Type, ParamArray Fields() As String)
            m_BookName = BookName : m_Description = Description
            m_Fields = If(InfoType Is Nothing, Function() AddFields(New CLS_Template_Field_Collection, Fields), Function() InfoFields(InfoType))
        End Sub

        Public Function GetBookStructure(AssemblyName As String) As CLS_BookStructure
            Return NewBookStructure(AssemblyName, m_BookName, m_Description, "1.0.0.0", m_Fields())
        End Function

        ''' <summary>
        ''' Adds the records (field name, value pairs) whose first field value is not stored yet.
        ''' </summary>
        Protected Sub InsertMissing(ParamArray Records()() As String)
            Dim TableName As String = New CLS_MAESTRA().GetHeaderTableName(m_BookName)
            For Each r In Records
                If New CoreFoundation.Common.DataLayer.CLS_BaseDataObject().ExecuteDatatable($"SELECT NUM_DOC FROM {TableName} WHERE NUM_DOC > 0 AND {r(0)} = @Value", {"@Value"}, {r(1)}).Rows.Count = 0 Then
                    Functions.InsertinBook(m_BookName, Enumerable.Range(0, r.Length \ 2).Select(Function(i) New CLS_FieldValues(r(2 * i), r(2 * i + 1))).ToList)
                End If
            Next
        End Sub
    End Class

    Public Class CLS_gMaestraObservaciones_BAL
        Inherits CLS_SmallBookBAL
        Public Sub New()
            MyBase.New("gMaestraObservaciones", "Observaciones de los comprobantes", GetType(CLS_gMaestraObservaciones_Info))
        End Sub
    End Class

    Public Class CLS_gImportFail_BAL
        Inherits CLS_SmallBookBAL
        Public Sub New()
            MyBase.New("gImportFail", "Comprobantes que no se importaron", GetType(CLS_gImportFail_Info))
        End Sub
    End Class

    Public Class CLS_FilesAttachedBAL
        Inherits CLS_SmallBookBAL
        Public Sub New()
            MyBase.New("gFilesAttached", "Archivos anexos de los comprobantes", Nothing, "ComprobanteId:NUMERO:10", "FileName:TEXTO:255", "Descripcion:TEXTO:255")
        End Sub
    End Class

    Public Class CLS_UserSerieBAL
        Inherits CLS_SmallBookBAL
        Public Sub New()
            MyBase.New(CLS_UserSerieDAO.m_BookNamePrefix, "Series por usuario", Nothing, "AsignadoAUsuario:TEXTO:50", "Serie:TEXTO:50")
        End Sub
    End Class

    Public Class CLS_UserSucursalBAL
        Inherits CLS_SmallBookBAL
        Public Sub New()
            MyBase.New(CLS_UserSucursalDAO.m_BookNamePrefix, "Sucursales por usuario", Nothing, "AsignadoAUsuario:TEXTO:50", "Sucursal:TEXTO:50")
        End Sub
    End Class

    Public Class CLS_gTipoDocumentoBAL
        Inherits CLS_SmallBookBAL
        Public Sub New()
            MyBase.New("gTipoDocumento", "Tipos de documento", GetType(CLS_gTipoDocumentoInfo))
        End Sub

        Public Sub InsertDefaultRegisters()
            InsertMissing({"TypeDocument", "I", "Description", "Ingreso"}, {"TypeDocument", "E", "Description", "Egreso"}, {"TypeDocument", "T", "Description", "Traslado"},
                          {"TypeDocument", "N", "Description", "Nómina"}, {"TypeDocument", "P", "Description", "Pago"})
        End Sub
    End Class

    Public Class CLS_gConfiguracionWS_BAL
        Inherits CLS_SmallBookBAL
        Public Sub New()
            MyBase.New("gConfiguracionWS", "Configuración del servicio de timbrado", GetType(CLS_gConfiguracionWS_Info))
        End Sub

        ''' <summary>
        ''' Adds the one empty configuration record when there is none.
        ''' </summary>
        Public Sub InsertDefaultRegisters()
            InsertMissing({"UserName", ""})
        End Sub
    End Class

    Public Class CLS_gConfigMultiempresa_BAL
        Inherits CLS_SmallBookBAL
        Public Sub New()
            MyBase.New("gConfigMultiempresa", "Configuración multiempresa", GetType(CLS_gConfigMultiempresa_Info))
        End Sub
    End Class

    Public Class CLS_BitacoraImportacion_BAL
        Inherits CLS_SmallBookBAL
        Public Const ReportName As String = "Bitácora de Importación"
        Public Sub New()
            MyBase.New("gBitacoraImportacion", "Bitácora de importación", Nothing, "Fecha:FECHA:10", "Archivo:TEXTO:255", "Usuario:TEXTO:50", "Mensaje:TEXTO:255")
        End Sub

        ''' <summary>
        ''' The id of the report over the import log, made when missing.
        ''' </summary>
        Public Function GetOrCreateReporteBitacora() As Integer
            Dim ReportBAL As New CLS_ReportBAL
            Dim Id As Integer = ReportBAL.GetId(ReportName)
            If Id > 0 Then Return Id
            Return ReportBAL.Save(New CLS_ReportInfo With {.Name = ReportName, .Description = ReportName, .ReportType = CLS_ReportInfo.eReportType.SQLStatement,
                .SQLStatement = $"SELECT * FROM {New CLS_MAESTRA().GetHeaderTableName("gBitacoraImportacion")} WHERE NUM_DOC > 0"}, Nothing)
        End Function
    End Class

    Public Class CLS_AddendaNumOrden_BAL
        Inherits CLS_SmallBookBAL
        Public Sub New()
            MyBase.New("AddendaNumOrden", "Número de orden de la addenda", Nothing, "ComprobanteId:NUMERO:10", "NumOrden:TEXTO:100")
        End Sub
    End Class

    Public Class CLS_EstadoDeCuentaCombustibleBAL
        Inherits CLS_SmallBookBAL
        Public Sub New()
            MyBase.New("EstadoDeCuentaCombustible", "Estado de cuenta de combustibles", GetType(CLS_EstadoDeCuentaCombustibleInfo))
        End Sub
    End Class

    Public Class CLS_TipoRelacionCFDI_BAL
        Inherits CLS_SmallBookBAL
        Public Sub New(ConnectionString As String)
            MyBase.New(CLS_TipoRelacionCFDI_DAL.m_BookName, "Tipo de relación de los CFDI", GetType(CLS_TipoRelacionCFDI_Info))
        End Sub
    End Class

    Public Class CLS_UUIDRelacionadoCFDI_BAL
        Inherits CLS_SmallBookBAL
        Public Sub New(ConnectionString As String)
            MyBase.New(CLS_UUIDRelacionadoCFDI_DAL.m_BookName, "UUID relacionados de los CFDI", GetType(CLS_UUIDRelacionadoCFDI_Info))
        End Sub
    End Class

    Public Class CLS_FailsImport_BAL
        Inherits CLS_SmallBookBAL
        Public Sub New(ConnectionString As String)
            MyBase.New("gFailsImport", "Fallas de la importación", GetType(CLS_FailsImport_Info))
        End Sub
    End Class

    Public Class CLS_ImpuestosLocalesBAL
        Inherits CLS_SmallBookBAL
        Public Sub New()
            MyBase.New("ImpuestosLocales", "Complemento de impuestos locales", GetType(CLS_ImpuestosLocalesInfo))
        End Sub
    End Class

    Public Class CLS_TrasladosLocalesBAL
        Inherits CLS_SmallBookBAL
        Public Sub New()
            MyBase.New("ImpuestosTrasladosLocales", "Traslados locales", GetType(CLS_TrasladosLocalesInfo))
        End Sub
    End Class

    Public Class CLS_RetencionesLocalesBAL
        Inherits CLS_SmallBookBAL
        Public Sub New()
            MyBase.New("ImpuestosRetencionesLocales", "Retenciones locales", GetType(CLS_RetencionesLocalesInfo))
        End Sub
    End Class

    ''' <summary>
    ''' The CFDI types (gTipoComprobante) that the report prompts' helps list.
    ''' </summary>
    Public Class CLS_gTipoComprobante
        Inherits CLS_SmallBookBAL
        Public Sub New()
            MyBase.New("gTipoComprobante", "Tipos de comprobante", Nothing, "Nombre:TEXTO:100", "Descripcion:TEXTO:255")
        End Sub

        ''' <summary>
        ''' Adds the CFDI types that are missing, and the default document types of the host's
        ''' book eFact_OperType.
        ''' </summary>
        Public Sub FillDefaulDataBase()
            InsertMissing({"Nombre", "Ingreso", "Descripcion", "Ingreso"}, {"Nombre", "Egreso", "Descripcion", "Egreso"}, {"Nombre", "Traslado", "Descripcion", "Traslado"},
                          {"Nombre", "Nomina", "Descripcion", "Nómina"}, {"Nombre", "Pago", "Descripcion", "Pago"})
            Call New CLS_TipoComprobanteDAO().VerifyDefaultCFDTypes()
        End Sub
    End Class

    Public Class CLS_DefaultProceduresBAL
        Public Sub VerifyBulkUploadProcedure()
            Call New CLS_DefaultProceduresDAL().VerifyBulkUploadProcedure()
        End Sub
    End Class
End Namespace
