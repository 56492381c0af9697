Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess

Namespace DataLayer
    ''' <summary>
    ''' Data access for the gComprobanteENC book: the CFDI header linked to gMaestra by IdgMaestra,
    ''' with its concept lines in the book's detail table (NUM_DOC = header id). Pre-invoices use the
    ''' gOperacionENC book.
    ''' </summary>
    Public Class CLS_gComprobanteDAL
        Inherits CLS_BaseDataObject

        ''' <summary>
        ''' Moves CFDI comprobantes between CLS_gComprobanteInfo objects and the header and detail
        ''' tables of the gComprobanteENC book; pre-invoice headers go to gOperacionENC instead.
        ''' Reads select live header rows (NUM_DOC &gt; 0), turn the first row into an object
        ''' through GetEntityObjects(Row), and load lines from the detail table by NUM_DOC when
        ''' asked. Writes convert objects with the GetFieldValues overloads, pair the values with
        ''' the book's header ("1") or detail ("2") schema, and hand them to the host's InsertinBook
        ''' or UpdateinBook. The Alter, Verify and index methods check before changing older tables,
        ''' so calling them again changes nothing already done.
        ''' </summary>
        Public Const m_BookName As String = "gComprobanteENC"
        ''' <summary>Name the bulk import gives the detail rows in its book list.</summary>
        Public Const m_BookDetailName As String = "gComprobanteDET"
        Public Const m_BookNameOperacion As String = "gOperacionENC"
        ''' <summary>
        ''' Header column names shared by the row reader, the value writer and the index methods, so
        ''' reads and writes always use the same name for a property.
        ''' </summary>
        Private m_FieldName As New CLS_gComprobanteInfo.FieldNames

        ''' <summary>
        ''' Every header and detail query in this class gets its table from BookName, so a subclass
        ''' that overrides it redirects them all. The pre-invoice methods use m_BookNameOperacion
        ''' directly and are not affected.
        ''' </summary>
        Public Overridable ReadOnly Property BookName As String
            Get
                Return m_BookName
            End Get
        End Property

        Public Overridable ReadOnly Property BookDetailName As String
            Get
                Return m_BookDetailName
            End Get
        End Property

        ''' <summary>
        ''' Overriding this changes the column names used for reading, writing and indexing at the
        ''' same time.
        ''' </summary>
        Public Overridable ReadOnly Property FieldName As CLS_gComprobanteInfo.FieldNames
            Get
                Return m_FieldName
            End Get
        End Property

        ''' <summary>
        ''' A new CLS_MAESTRA is built on each call, so a ConnectionString changed after
        ''' construction is still honored; the same holds for Gm.
        ''' </summary>
        Private Function Maestra() As CLS_MAESTRA
            Return New CLS_MAESTRA With {.ConnectionString = ConnectionString}
        End Function

        Private Function Q(Sql As String, Name As String, Value As Object) As DataTable
            Return ExecuteDatatable(Sql, {Name}, {Value})
        End Function

        ''' <summary>
        ''' Provides the table schemas and index creation used below, always on the current
        ''' connection.
        ''' </summary>
        Private Function Gm() As CLS_gMaestraDAL
            Return New CLS_gMaestraDAL With {.ConnectionString = ConnectionString}
        End Function

        ''' <summary>Reads a comprobante (without its lines) from a row; a field whose column the row lacks or holds NULL keeps its default.</summary>
        Public Function GetEntityObjects(Row As DataRow) As CLS_gComprobanteInfo
            ' Text columns are checked with HasField and trimmed, so a NULL text becomes an empty
            ' string through DBNull.ToString. Numbers and dates are checked with HasValue, because
            ' assigning DBNull to them would raise InvalidCastException.
            Try
                Dim gComprobanteInfo As New CLS_gComprobanteInfo
                With gComprobanteInfo
                    If CLS_gMaestraDAL.HasValue(Row, FieldName.Id) Then .Id = Row(FieldName.Id)
                    If CLS_gMaestraDAL.HasValue(Row, FieldName.IdgMaestra) Then .IdgMaestra = Row(FieldName.IdgMaestra)
                    If CLS_gMaestraDAL.HasField(Row, FieldName.Serie) Then .Serie = Row(FieldName.Serie).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.Folio) Then .Folio = Row(FieldName.Folio).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.UUID) Then .UUID = Row(FieldName.UUID).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.NoCertificadoSAT) Then .NoCertificadoSAT = Row(FieldName.NoCertificadoSAT).ToString.Trim
                    If CLS_gMaestraDAL.HasValue(Row, FieldName.InvoiceDate) Then .InvoiceDate = Row(FieldName.InvoiceDate)
                    If CLS_gMaestraDAL.HasValue(Row, FieldName.FechaTimbrado) Then .FechaTimbrado = Row(FieldName.FechaTimbrado)
                    If CLS_gMaestraDAL.HasField(Row, FieldName.Confirmacion) Then .Confirmacion = Row(FieldName.Confirmacion).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.CfdiRelacionadoTipoRelacion) Then .CfdiRelacionadoTipoRelacion = Row(FieldName.CfdiRelacionadoTipoRelacion).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.CfdiRelacionadoUUID) Then .CfdiRelacionadoUUID = Row(FieldName.CfdiRelacionadoUUID).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.EmisorRFC) Then .EmisorRFC = Row(FieldName.EmisorRFC).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.EmisorRazonSocial) Then .EmisorRazonSocial = Row(FieldName.EmisorRazonSocial).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.EmisorCalle) Then .EmisorCalle = Row(FieldName.EmisorCalle).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.EmisorNoExterior) Then .EmisorNoExterior = Row(FieldName.EmisorNoExterior).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.EmisorColonia) Then .EmisorColonia = Row(FieldName.EmisorColonia).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.EmisorCodigoPostal) Then .EmisorCodigoPostal = Row(FieldName.EmisorCodigoPostal).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.EmisorMunicipio) Then .EmisorMunicipio = Row(FieldName.EmisorMunicipio).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.EmisorEstado) Then .EmisorEstado = Row(FieldName.EmisorEstado).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.EmisorPais) Then .EmisorPais = Row(FieldName.EmisorPais).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.ReceptorRFC) Then .ReceptorRFC = Row(FieldName.ReceptorRFC).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.ReceptorRazonSocial) Then .ReceptorRazonSocial = Row(FieldName.ReceptorRazonSocial).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.ReceptorCalle) Then .ReceptorCalle = Row(FieldName.ReceptorCalle).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.ReceptorNoExterior) Then .ReceptorNoExterior = Row(FieldName.ReceptorNoExterior).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.ReceptorColonia) Then .ReceptorColonia = Row(FieldName.ReceptorColonia).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.ReceptorCodigoPostal) Then .ReceptorCodigoPostal = Row(FieldName.ReceptorCodigoPostal).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.ReceptorMunicipio) Then .ReceptorMunicipio = Row(FieldName.ReceptorMunicipio).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.ReceptorEstado) Then .ReceptorEstado = Row(FieldName.ReceptorEstado).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.ReceptorPais) Then .ReceptorPais = Row(FieldName.ReceptorPais).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.ReceptorResidenciafiscal) Then .ReceptorResidenciafiscal = Row(FieldName.ReceptorResidenciafiscal).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.ReceptorNumRegIdTrib) Then .ReceptorNumRegIdTrib = Row(FieldName.ReceptorNumRegIdTrib).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.ReceptorUsoCFDI) Then .ReceptorUsoCFDI = Row(FieldName.ReceptorUsoCFDI).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.CondicionesDePago) Then .CondicionesDePago = Row(FieldName.CondicionesDePago).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.FormaDePago) Then .FormaDePago = Row(FieldName.FormaDePago).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.CantidadConLetra) Then .CantidadConLetra = Row(FieldName.CantidadConLetra).ToString.Trim
                    If CLS_gMaestraDAL.HasValue(Row, FieldName.Subtotal) Then .Subtotal = Row(FieldName.Subtotal)
                    If CLS_gMaestraDAL.HasValue(Row, FieldName.Descuento) Then .Descuento = Row(FieldName.Descuento)
                    If CLS_gMaestraDAL.HasValue(Row, FieldName.Iva) Then .Iva = Row(FieldName.Iva)
                    If CLS_gMaestraDAL.HasValue(Row, FieldName.Total) Then .Total = Row(FieldName.Total)
                    If CLS_gMaestraDAL.HasField(Row, FieldName.SelloCFD) Then .SelloCFD = Row(FieldName.SelloCFD).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.SelloSAT) Then .SelloSAT = Row(FieldName.SelloSAT).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.PeriodicidadSAT) Then .PeriodicidadSAT = Row(FieldName.PeriodicidadSAT).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.Meses) Then .Meses = Row(FieldName.Meses).ToString.Trim
                    If CLS_gMaestraDAL.HasValue(Row, FieldName.Anio) Then .Anio = Row(FieldName.Anio)
                    If CLS_gMaestraDAL.HasField(Row, FieldName.Exportacion) Then .Exportacion = Row(FieldName.Exportacion).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.EmisorFacAtrAdquerente) Then .EmisorFacAtrAdquerente = Row(FieldName.EmisorFacAtrAdquerente).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.DomicilioFiscalReceptor) Then .DomicilioFiscalReceptor = Row(FieldName.DomicilioFiscalReceptor).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FieldName.RegimenFiscalReceptor) Then .RegimenFiscalReceptor = Row(FieldName.RegimenFiscalReceptor).ToString.Trim
                End With
                Return gComprobanteInfo
            Catch ex As Exception
                ' Any failure surfaces as a plain Exception whose message starts with the method
                ' name. The original exception is not attached as InnerException, and the other
                ' converters below follow the same pattern.
                Throw New Exception(String.Format("GetEntityObjects: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>Reads a concept line from a row of the detail table.</summary>
        Private Function GetDetalleObject(Row As DataRow) As CLS_gComprobanteDetalleInfo
            Try
                ' Detail column names come from the line class's own FieldNames, not from the
                ' overridable header FieldName.
                Dim FN As New CLS_gComprobanteDetalleInfo.FieldNames
                Dim Detalle As New CLS_gComprobanteDetalleInfo
                With Detalle
                    If CLS_gMaestraDAL.HasValue(Row, FN.Id) Then .Id = Row(FN.Id)
                    ' ComprobanteId is read only when the detail table has that column. Lines are
                    ' fetched by NUM_DOC, not by this field.
                    If CLS_gMaestraDAL.HasValue(Row, FN.ComprobanteId) Then .ComprobanteId = Row(FN.ComprobanteId)
                    If CLS_gMaestraDAL.HasValue(Row, FN.Importe) Then .Importe = Row(FN.Importe)
                    If CLS_gMaestraDAL.HasValue(Row, FN.Cantidad) Then .Cantidad = Row(FN.Cantidad)
                    If CLS_gMaestraDAL.HasField(Row, FN.Descripcion) Then .Descripcion = Row(FN.Descripcion).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FN.NoIdentificacion) Then .NoIdentificacion = Row(FN.NoIdentificacion).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FN.Unidad) Then .Unidad = Row(FN.Unidad).ToString.Trim
                    If CLS_gMaestraDAL.HasValue(Row, FN.valorUnitario) Then .valorUnitario = Row(FN.valorUnitario)
                    If CLS_gMaestraDAL.HasField(Row, FN.Clave) Then .Clave = Row(FN.Clave).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FN.ClaveProdServ) Then .ClaveProdServ = Row(FN.ClaveProdServ).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FN.ClaveUnidad) Then .ClaveUnidad = Row(FN.ClaveUnidad).ToString.Trim
                    If CLS_gMaestraDAL.HasValue(Row, FN.DescuentoC) Then .DescuentoC = Row(FN.DescuentoC)
                    If CLS_gMaestraDAL.HasValue(Row, FN.Tras_Base) Then .Tras_Base = Row(FN.Tras_Base)
                    If CLS_gMaestraDAL.HasField(Row, FN.Tras_Impuesto) Then .Tras_Impuesto = Row(FN.Tras_Impuesto).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FN.Tras_TipoFactor) Then .Tras_TipoFactor = Row(FN.Tras_TipoFactor).ToString.Trim
                    If CLS_gMaestraDAL.HasValue(Row, FN.Tras_TasaoCuota) Then .Tras_TasaoCuota = Row(FN.Tras_TasaoCuota)
                    If CLS_gMaestraDAL.HasValue(Row, FN.Tras_Importe) Then .Tras_Importe = Row(FN.Tras_Importe)
                    If CLS_gMaestraDAL.HasValue(Row, FN.Tras_Iva) Then .Tras_Iva = Row(FN.Tras_Iva)
                    If CLS_gMaestraDAL.HasValue(Row, FN.Tras_IEPS) Then .Tras_IEPS = Row(FN.Tras_IEPS)
                    If CLS_gMaestraDAL.HasValue(Row, FN.Ret_Base) Then .Ret_Base = Row(FN.Ret_Base)
                    If CLS_gMaestraDAL.HasField(Row, FN.Ret_Impuesto) Then .Ret_Impuesto = Row(FN.Ret_Impuesto).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FN.Ret_TipoFactor) Then .Ret_TipoFactor = Row(FN.Ret_TipoFactor).ToString.Trim
                    If CLS_gMaestraDAL.HasValue(Row, FN.Ret_TasaoCuota) Then .Ret_TasaoCuota = Row(FN.Ret_TasaoCuota)
                    If CLS_gMaestraDAL.HasValue(Row, FN.Ret_Importe) Then .Ret_Importe = Row(FN.Ret_Importe)
                    If CLS_gMaestraDAL.HasField(Row, FN.ObjetoImp) Then .ObjetoImp = Row(FN.ObjetoImp).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FN.ClaveGuidDet) Then .ClaveGuidDet = Row(FN.ClaveGuidDet).ToString.Trim
                    If CLS_gMaestraDAL.HasField(Row, FN.NumeroPedimento) Then .NumeroPedimento = Row(FN.NumeroPedimento).ToString.Trim
                End With
                Return Detalle
            Catch ex As Exception
                Throw New Exception(String.Format("GetDetalleObject: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>The values of a comprobante for the columns of its book.</summary>
        Friend Function GetFieldValues(gComprobanteInfo As CLS_gComprobanteInfo) As List(Of CLS_FieldValues)
            Try
                Dim Values As New List(Of CLS_FieldValues)
                With gComprobanteInfo
                    ' Id is not in the list, because the host's insert returns the new key and
                    ' updates receive the id as a separate argument.
                    Values.Add(New CLS_FieldValues(FieldName.IdgMaestra, .IdgMaestra, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FieldName.Serie, .Serie, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.Folio, .Folio, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.UUID, .UUID, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.NoCertificadoSAT, .NoCertificadoSAT, ModEnums.FieldType.Texto))
                    ' Dates go out unchanged, so an unset InvoiceDate or FechaTimbrado is sent as
                    ' its default value. Each value carries a FieldType that tells the host how to
                    ' treat it.
                    Values.Add(New CLS_FieldValues(FieldName.InvoiceDate, .InvoiceDate, ModEnums.FieldType.DateTime))
                    Values.Add(New CLS_FieldValues(FieldName.FechaTimbrado, .FechaTimbrado, ModEnums.FieldType.DateTime))
                    Values.Add(New CLS_FieldValues(FieldName.Confirmacion, .Confirmacion, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.CfdiRelacionadoTipoRelacion, .CfdiRelacionadoTipoRelacion, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.CfdiRelacionadoUUID, .CfdiRelacionadoUUID, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.EmisorRFC, .EmisorRFC, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.EmisorRazonSocial, .EmisorRazonSocial, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.EmisorCalle, .EmisorCalle, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.EmisorNoExterior, .EmisorNoExterior, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.EmisorColonia, .EmisorColonia, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.EmisorCodigoPostal, .EmisorCodigoPostal, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.EmisorMunicipio, .EmisorMunicipio, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.EmisorEstado, .EmisorEstado, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.EmisorPais, .EmisorPais, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.ReceptorRFC, .ReceptorRFC, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.ReceptorRazonSocial, .ReceptorRazonSocial, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.ReceptorCalle, .ReceptorCalle, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.ReceptorNoExterior, .ReceptorNoExterior, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.ReceptorColonia, .ReceptorColonia, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.ReceptorCodigoPostal, .ReceptorCodigoPostal, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.ReceptorMunicipio, .ReceptorMunicipio, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.ReceptorEstado, .ReceptorEstado, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.ReceptorPais, .ReceptorPais, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.ReceptorResidenciafiscal, .ReceptorResidenciafiscal, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.ReceptorNumRegIdTrib, .ReceptorNumRegIdTrib, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.ReceptorUsoCFDI, .ReceptorUsoCFDI, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.CondicionesDePago, .CondicionesDePago, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.FormaDePago, .FormaDePago, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.CantidadConLetra, .CantidadConLetra, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.Subtotal, .Subtotal, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FieldName.Descuento, .Descuento, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FieldName.Iva, .Iva, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FieldName.Total, .Total, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FieldName.SelloCFD, .SelloCFD, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.SelloSAT, .SelloSAT, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.PeriodicidadSAT, .PeriodicidadSAT, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.Meses, .Meses, ModEnums.FieldType.Texto))
                    ' Anio is sent as Numeric to match the FLOAT column that
                    ' AlterFieldsComprobanteENC adds.
                    Values.Add(New CLS_FieldValues(FieldName.Anio, .Anio, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FieldName.Exportacion, .Exportacion, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.EmisorFacAtrAdquerente, .EmisorFacAtrAdquerente, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.DomicilioFiscalReceptor, .DomicilioFiscalReceptor, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FieldName.RegimenFiscalReceptor, .RegimenFiscalReceptor, ModEnums.FieldType.Texto))
                End With
                Return Values
            Catch ex As Exception
                Throw New Exception(String.Format("GetFieldValues: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>The values of a concept line for the columns of the detail table.</summary>
        Friend Function GetFieldValues(Detalle As CLS_gComprobanteDetalleInfo) As List(Of CLS_FieldValues)
            Try
                Dim FN As New CLS_gComprobanteDetalleInfo.FieldNames
                Dim Values As New List(Of CLS_FieldValues)
                With Detalle
                    ' Neither the line Id nor ComprobanteId is sent. The lines reach the host
                    ' together with their header in the same InsertinBook or UpdateinBook call.
                    Values.Add(New CLS_FieldValues(FN.Importe, .Importe, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Cantidad, .Cantidad, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Descripcion, .Descripcion, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.NoIdentificacion, .NoIdentificacion, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Unidad, .Unidad, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.valorUnitario, .valorUnitario, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Clave, .Clave, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.ClaveProdServ, .ClaveProdServ, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.ClaveUnidad, .ClaveUnidad, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.DescuentoC, .DescuentoC, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Tras_Base, .Tras_Base, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Tras_Impuesto, .Tras_Impuesto, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Tras_TipoFactor, .Tras_TipoFactor, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Tras_TasaoCuota, .Tras_TasaoCuota, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Tras_Importe, .Tras_Importe, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Tras_Iva, .Tras_Iva, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Tras_IEPS, .Tras_IEPS, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Ret_Base, .Ret_Base, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Ret_Impuesto, .Ret_Impuesto, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Ret_TipoFactor, .Ret_TipoFactor, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.Ret_TasaoCuota, .Ret_TasaoCuota, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.Ret_Importe, .Ret_Importe, ModEnums.FieldType.Numeric))
                    Values.Add(New CLS_FieldValues(FN.ObjetoImp, .ObjetoImp, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.ClaveGuidDet, .ClaveGuidDet, ModEnums.FieldType.Texto))
                    Values.Add(New CLS_FieldValues(FN.NumeroPedimento, .NumeroPedimento, ModEnums.FieldType.Texto))
                End With
                Return Values
            Catch ex As Exception
                Throw New Exception(String.Format("GetFieldValues: {0}", ex.Message))
            End Try
        End Function

        Private Function First(Dt As DataTable, Detalle As Boolean) As CLS_gComprobanteInfo
            ' An empty result gives Nothing; otherwise only the first row is used. The selects
            ' that call this have no ORDER BY, so with several matches the row is whichever one
            ' the server returns first.
            If Dt.Rows.Count = 0 Then Return Nothing
            Dim Info = GetEntityObjects(Dt.Rows(0))
            ' Loading lines costs a second query on the detail table, which read-only callers can
            ' skip with Detalle = False.
            If Detalle Then Info.Detalle = GetDetalle(Info.Id)
            Return Info
        End Function

        Public Function GetEntityObjects() As List(Of CLS_gComprobanteInfo)
            ' Returns every live header without its lines; soft-deleted rows (negative NUM_DOC)
            ' are left out.
            Return ExecuteDatatable($"SELECT * FROM {Maestra.GetHeaderTableName(BookName)} WHERE NUM_DOC > 0", Nothing, Nothing).Rows.Cast(Of DataRow).Select(Function(r) GetEntityObjects(r)).ToList
        End Function

        ''' <summary>The comprobante with its lines.</summary>
        Public Function GetEntityObjects(Id As Integer) As CLS_gComprobanteInfo
            ' A soft-deleted comprobante is never found by its old id, because its NUM_DOC is now
            ' negative: after Delete(57) the row holds -57.
            Return First(Q($"SELECT * FROM {Maestra.GetHeaderTableName(BookName)} WHERE NUM_DOC > 0 AND NUM_DOC = @Id", "@Id", Id), True)
        End Function

        ''' <summary>First comprobante the caller's SQL filter selects, read on conn.</summary>
        Public Function GetEntityObjects(Filtro As String, conn As String) As CLS_gComprobanteInfo
            ' A separate DAL carries conn, so this instance's ConnectionString is left unchanged.
            ' The table name still comes from this instance's BookName, resolved on conn through
            ' Dal.Maestra.
            Dim Dal As New CLS_gComprobanteDAL With {.ConnectionString = conn}
            ' The filter is wrapped in parentheses so an OR inside it stays under the NUM_DOC > 0
            ' test. For example, "Folio = '10' OR Folio = '11'" becomes NUM_DOC > 0 AND (Folio =
            ' '10' OR Folio = '11'). The filter is inserted as text, without parameters.
            Return Dal.First(Dal.ExecuteDatatable($"SELECT * FROM {Dal.Maestra.GetHeaderTableName(BookName)} WHERE NUM_DOC > 0 AND ({Filtro})", Nothing, Nothing), True)
        End Function

        ''' <summary>The comprobante of a gMaestra record, without lines; Nothing when there is none.</summary>
        Public Function GetEntityObject(IdgMaestra As Integer) As CLS_gComprobanteInfo
            ' Matches on the IdgMaestra column. When several live comprobantes point to the same
            ' gMaestra record, only one of them comes back.
            Return First(Q($"SELECT * FROM {Maestra.GetHeaderTableName(BookName)} WHERE NUM_DOC > 0 AND {FieldName.IdgMaestra} = @Id", "@Id", IdgMaestra), False)
        End Function

        ''' <summary>As GetEntityObject, with the lines.</summary>
        Public Function GetEntityObject2(IdgMaestra As Integer) As CLS_gComprobanteInfo
            Return First(Q($"SELECT * FROM {Maestra.GetHeaderTableName(BookName)} WHERE NUM_DOC > 0 AND {FieldName.IdgMaestra} = @Id", "@Id", IdgMaestra), True)
        End Function

        Public Function GetDetalle(gComprobanteId As Integer) As List(Of CLS_gComprobanteDetalleInfo)
            ' The detail table is resolved from BookName, so the lines come from the same book as
            ' the header.
            Return GetDetalleComprobante(gComprobanteId, Maestra.GetDetailTableName(BookName))
        End Function

        ''' <summary>Lines of a comprobante read from the detail table NombreTablaeFacts.</summary>
        Public Function GetDetalleComprobante(Id As Integer, NombreTablaeFacts As String) As List(Of CLS_gComprobanteDetalleInfo)
            ' This query has no NUM_DOC > 0 filter, and Delete does not touch detail rows. The
            ' lines of a soft-deleted header are therefore still returned for its former positive
            ' id.
            Return Q($"SELECT * FROM {NombreTablaeFacts} WHERE NUM_DOC = @Id", "@Id", Id).Rows.Cast(Of DataRow).Select(Function(r) GetDetalleObject(r)).ToList
        End Function

        Private Function Header(Book As String, Info As CLS_gComprobanteInfo) As List(Of CLS_FieldValues)
            ' Pairs the values with the schema of the book's header table ("1"), the same schema
            ' the Alter methods inspect before adding columns.
            Return CLS_gMaestraDAL.GetTableFieldValues(GetFieldValues(Info), Gm.GetTableSchemaG(Book, "1"))
        End Function

        Private Function Lines(Book As String, Info As CLS_gComprobanteInfo) As List(Of List(Of CLS_FieldValues))
            ' The host is handed Nothing rather than an empty list when the record has no lines.
            If Info.Detalle Is Nothing OrElse Info.Detalle.Count = 0 Then Return Nothing
            ' The detail schema ("2") is read once and reused for every line.
            Dim Table As DataTable = Gm.GetTableSchemaG(Book, "2")
            Dim Result As New List(Of List(Of CLS_FieldValues))
            For Each Detalle As CLS_gComprobanteDetalleInfo In Info.Detalle
                Result.Add(CLS_gMaestraDAL.GetTableFieldValues(GetFieldValues(Detalle), Table))
            Next
            Return Result
        End Function

        ''' <summary>Writes the comprobante with its lines; the new id is also set on it.</summary>
        Public Function Insert(gComprobanteInfo As CLS_gComprobanteInfo) As Integer
            ' Header and lines go to the host in a single call. The returned key is stored on the
            ' object, so callers can read it from either place.
            gComprobanteInfo.Id = Functions.InsertinBook(BookName, Header(BookName, gComprobanteInfo), Lines(BookName, gComprobanteInfo), ConnectionString)
            Return gComprobanteInfo.Id
        End Function

        ''' <summary>The host's book functions take no transaction.</summary>
        Public Function Insert(gComprobanteInfo As CLS_gComprobanteInfo, Transaction As CLS_SqlCommandWithTransaction) As Integer
            ' Transaction is not passed on, so this write runs on ConnectionString by itself and
            ' is not undone when the caller rolls that transaction back.
            Return Insert(gComprobanteInfo)
        End Function

        ''' <summary>Writes the header of a comprobante read from a TXT layout (layouts carry no lines).</summary>
        Public Function InsertLayout(gComprobanteInfo As CLS_gComprobanteInfo) As Integer
            ' Same as Insert with the lines argument fixed to Nothing; only the header schema is
            ' consulted.
            gComprobanteInfo.Id = Functions.InsertinBook(BookName, Header(BookName, gComprobanteInfo), Nothing, ConnectionString)
            Return gComprobanteInfo.Id
        End Function

        Public Function InsertLayoutPreFacturas(gComprobanteInfo As CLS_gComprobanteInfo) As Integer
            ' Writes to the gOperacionENC book and pairs the comprobante's values with that book's
            ' header schema. Overriding BookName does not change this target.
            gComprobanteInfo.Id = Functions.InsertinBook(m_BookNameOperacion, Header(m_BookNameOperacion, gComprobanteInfo), Nothing, ConnectionString)
            Return gComprobanteInfo.Id
        End Function

        ''' <summary>Rewrites the header and, when the record carries lines, the lines.</summary>
        Public Function Update(gComprobanteInfo As CLS_gComprobanteInfo) As Integer
            ' The id passed to the host picks the row. The result is the host's return value, not
            ' the id.
            Return Functions.UpdateinBook(BookName, Header(BookName, gComprobanteInfo), Lines(BookName, gComprobanteInfo), gComprobanteInfo.Id, ConnectionString)
        End Function

        Public Function Update(gComprobanteInfo As CLS_gComprobanteInfo, Transaction As CLS_SqlCommandWithTransaction) As Integer
            ' As with Insert, the transaction is not used and the update runs on ConnectionString.
            Return Update(gComprobanteInfo)
        End Function

        Public Function UpdatePreFacturas(gComprobanteInfo As CLS_gComprobanteInfo) As Integer
            ' Header only: no lines are ever sent to the pre-invoice book.
            Return Functions.UpdateinBook(m_BookNameOperacion, Header(m_BookNameOperacion, gComprobanteInfo), Nothing, gComprobanteInfo.Id, ConnectionString)
        End Function

        ''' <summary>Soft delete: NUM_DOC turns negative. Returns the rows changed.</summary>
        Public Function Delete(Id As Integer) As Integer
            ' Negating the key hides the row from every reader in this class, since each requires
            ' NUM_DOC > 0; for example, 57 becomes -57. A second call with 57 finds no row and
            ' returns 0, and the detail rows keep their NUM_DOC.
            Return ExecuteNonQuery($"UPDATE {Maestra.GetHeaderTableName(BookName)} SET NUM_DOC = NUM_DOC * -1 WHERE NUM_DOC = @Id", {"@Id"}, {Id})
        End Function

        ''' <summary>Statement of the GetComprobantes print report: gMaestra, comprobante and lines of the ids listed in @gMaestraIds (comma list).</summary>
        Public Function GetStoredProcedureScript() As String
            ' The id list is matched by wrapping both sides in commas. For @gMaestraIds "3,15",
            ' m.NUM_DOC 15 gives ",15,", which is found inside ",3,15,", while 1 gives ",1," and
            ' does not match, so the list must contain no spaces. The inner JOIN drops gMaestra
            ' records that have no comprobante. The LEFT JOIN keeps a comprobante without lines as
            ' one row, and a comprobante with several lines repeats its header on each row.
            Return $"SELECT m.*, c.EmisorCalle, c.EmisorNoExterior, c.EmisorColonia, c.EmisorCodigoPostal, c.EmisorMunicipio, c.EmisorEstado, c.EmisorPais, c.ReceptorCalle, c.ReceptorNoExterior, c.ReceptorColonia, c.ReceptorCodigoPostal, " &
                   "c.ReceptorMunicipio, c.ReceptorEstado, c.ReceptorPais, c.CondicionesDePago, c.CantidadConLetra, c.NoCertificadoSAT, c.SelloCFD, c.SelloSAT, d.Cantidad, d.unidad, d.noIdentificacion, d.Descripcion, d.valorUnitario, d.Importe " &
                   $"FROM {Maestra.GetHeaderTableName(CLS_gMaestraDAL.m_BookName)} m JOIN {Maestra.GetHeaderTableName(BookName)} c ON c.IdgMaestra = m.NUM_DOC LEFT JOIN {Maestra.GetDetailTableName(BookName)} d ON d.NUM_DOC = c.NUM_DOC " &
                   "WHERE m.NUM_DOC > 0 AND CHARINDEX(',' + CAST(m.NUM_DOC AS NVARCHAR(20)) + ',', ',' + @gMaestraIds + ',') > 0 ORDER BY m.NUM_DOC"
        End Function

        Public Function CreateIdgMaestraIndex() As Boolean
            ' The check by index name means a repeated call creates nothing. The index name embeds
            ' the header table name, so each book gets its own index.
            Return Gm.CreateIndex(String.Format("IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'idx_{0}_IdgMaestra') CREATE INDEX [idx_{0}_IdgMaestra] ON [dbo].[{0}] ({1})", Maestra.GetHeaderTableName(BookName), FieldName.IdgMaestra))
        End Function

        Public Function CreateIndexComprobanteCFDIRelacionado() As Boolean
            ' Same pattern as CreateIdgMaestraIndex, applied to the column that holds the related
            ' CFDI UUID.
            Return Gm.CreateIndex(String.Format("IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'idx_{0}_CfdiRelacionado') CREATE INDEX [idx_{0}_CfdiRelacionado] ON [dbo].[{0}] ({1})", Maestra.GetHeaderTableName(BookName), FieldName.CfdiRelacionadoUUID))
        End Function

        ''' <summary>Gives older tables the CFDI 3.3 header columns.</summary>
        Public Sub AltergComprobante()
            Try
                ' The header schema is read once, and the ALTER statements target the table name
                ' that schema reports. Each ALTER runs as its own statement, so a failure midway
                ' keeps the columns already added and a later call adds only the rest.
                Dim TableSchema As DataTable = Gm.GetTableSchemaG(BookName, "1")
                Dim TableName As String = TableSchema.TableName
                If Not TableSchema.Columns.Contains("Confirmacion") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD Confirmacion NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("TipoRelacion") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD TipoRelacion NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("CfdiRelacionadoUUID") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD CfdiRelacionadoUUID NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("ReceptorResidenciafiscal") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD ReceptorResidenciafiscal NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("ReceptorNumRegIdTrib") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD ReceptorNumRegIdTrib NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("ReceptorUsoCFDI") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD ReceptorUsoCFDI NVARCHAR(MAX)", TableName), Nothing, Nothing)
            Catch ex As Exception
                Throw New Exception(String.Format("AltergComprobante: {0}", ex.Message))
            End Try
        End Sub

        ''' <summary>Gives older tables the CFDI 4.0 header columns.</summary>
        Public Sub AlterFieldsComprobanteENC()
            Try
                Dim TableSchema As DataTable = Gm.GetTableSchemaG(BookName, "1")
                Dim TableName As String = TableSchema.TableName
                ' Anio is added as FLOAT, matching its numeric handling in GetFieldValues and
                ' GetEntityObjects; every other new column is NVARCHAR(MAX).
                If Not TableSchema.Columns.Contains("PeriodicidadSAT") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD PeriodicidadSAT NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("Meses") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD Meses NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("Anio") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD Anio FLOAT", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("Exportacion") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD Exportacion NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("EmisorFacAtrAdquerente") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD EmisorFacAtrAdquerente NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("DomicilioFiscalReceptor") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD DomicilioFiscalReceptor NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("RegimenFiscalReceptor") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD RegimenFiscalReceptor NVARCHAR(MAX)", TableName), Nothing, Nothing)
            Catch ex As Exception
                Throw New Exception(String.Format("AlterFieldsComprobanteENC: {0}", ex.Message))
            End Try
        End Sub

        ''' <summary>Gives older detail tables the line columns later versions added.</summary>
        Public Sub VerifyDetailDescription()
            Try
                ' Works on the detail table (schema "2"), whose columns GetDetalleObject reads and
                ' the line GetFieldValues writes. The same one-statement-per-column rule as
                ' AltergComprobante applies.
                Dim TableSchema As DataTable = Gm.GetTableSchemaG(BookName, "2")
                Dim TableName As String = TableSchema.TableName
                If Not TableSchema.Columns.Contains("Descripcion") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD Descripcion NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("ClaveProdServ") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD ClaveProdServ NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("ClaveUnidad") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD ClaveUnidad NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("ClaveProducto") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD ClaveProducto NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("ObjetoImp") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD ObjetoImp NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("ClaveGuidDet") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD ClaveGuidDet NVARCHAR(MAX)", TableName), Nothing, Nothing)
                If Not TableSchema.Columns.Contains("NumeroPedimento") Then ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD NumeroPedimento NVARCHAR(MAX)", TableName), Nothing, Nothing)
            Catch ex As Exception
                Throw New Exception(String.Format("VerifyDetailDescription: {0}", ex.Message))
            End Try
        End Sub

    End Class
End Namespace
