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

        Public Const m_BookName As String = "gComprobanteENC"
        ''' <summary>Name the bulk import gives the detail rows in its book list.</summary>
        Public Const m_BookDetailName As String = "gComprobanteDET"
        Public Const m_BookNameOperacion As String = "gOperacionENC"
        Private m_FieldName As New CLS_gComprobanteInfo.FieldNames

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

        Public Overridable ReadOnly Property FieldName As CLS_gComprobanteInfo.FieldNames
            Get
                Return m_FieldName
            End Get
        End Property

        Private Function Maestra() As CLS_MAESTRA
            Return New CLS_MAESTRA With {.ConnectionString = ConnectionString}
        End Function

        Private Function Q(Sql As String, Name As String, Value As Object) As DataTable
            Return ExecuteDatatable(Sql, {Name}, {Value})
        End Function

        Private Function Gm() As CLS_gMaestraDAL
            Return New CLS_gMaestraDAL With {.ConnectionString = ConnectionString}
        End Function

        Public Function GetEntityObjects(Row As DataRow) As CLS_gComprobanteInfo
            Return CLS_gMaestraDAL.ToEntity(Of CLS_gComprobanteInfo)(Row, FieldName)
        End Function

        Private Function First(Dt As DataTable, Detalle As Boolean) As CLS_gComprobanteInfo
            If Dt.Rows.Count = 0 Then Return Nothing
            Dim Info = GetEntityObjects(Dt.Rows(0))
            If Detalle Then Info.Detalle = GetDetalle(Info.Id)
            Return Info
        End Function

        Public Function GetEntityObjects() As List(Of CLS_gComprobanteInfo)
            Return ExecuteDatatable($"SELECT * FROM {Maestra.GetHeaderTableName(BookName)} WHERE NUM_DOC > 0", Nothing, Nothing).Rows.Cast(Of DataRow).Select(Function(r) GetEntityObjects(r)).ToList
        End Function

        ''' <summary>The comprobante with its lines.</summary>
        Public Function GetEntityObjects(Id As Integer) As CLS_gComprobanteInfo
            Return First(Q($"SELECT * FROM {Maestra.GetHeaderTableName(BookName)} WHERE NUM_DOC > 0 AND NUM_DOC = @Id", "@Id", Id), True)
        End Function

        ''' <summary>First comprobante the caller's SQL filter selects, read on conn.</summary>
        Public Function GetEntityObjects(Filtro As String, conn As String) As CLS_gComprobanteInfo
            Dim Dal As New CLS_gComprobanteDAL With {.ConnectionString = conn}
            Return Dal.First(Dal.ExecuteDatatable($"SELECT * FROM {Dal.Maestra.GetHeaderTableName(BookName)} WHERE NUM_DOC > 0 AND ({Filtro})", Nothing, Nothing), True)
        End Function

        ''' <summary>The comprobante of a gMaestra record, without lines; Nothing when there is none.</summary>
        Public Function GetEntityObject(IdgMaestra As Integer) As CLS_gComprobanteInfo
            Return First(Q($"SELECT * FROM {Maestra.GetHeaderTableName(BookName)} WHERE NUM_DOC > 0 AND {FieldName.IdgMaestra} = @Id", "@Id", IdgMaestra), False)
        End Function

        ''' <summary>As GetEntityObject, with the lines.</summary>
        Public Function GetEntityObject2(IdgMaestra As Integer) As CLS_gComprobanteInfo
            Return First(Q($"SELECT * FROM {Maestra.GetHeaderTableName(BookName)} WHERE NUM_DOC > 0 AND {FieldName.IdgMaestra} = @Id", "@Id", IdgMaestra), True)
        End Function

        Public Function GetDetalle(gComprobanteId As Integer) As List(Of CLS_gComprobanteDetalleInfo)
            Return GetDetalleComprobante(gComprobanteId, Maestra.GetDetailTableName(BookName))
        End Function

        ''' <summary>Lines of a comprobante read from the detail table NombreTablaeFacts.</summary>
        Public Function GetDetalleComprobante(Id As Integer, NombreTablaeFacts As String) As List(Of CLS_gComprobanteDetalleInfo)
            Return Q($"SELECT * FROM {NombreTablaeFacts} WHERE NUM_DOC = @Id", "@Id", Id).Rows.Cast(Of DataRow).Select(Function(r) CLS_gMaestraDAL.ToEntity(Of CLS_gComprobanteDetalleInfo)(r)).ToList
        End Function

        Private Function Header(Book As String, Info As CLS_gComprobanteInfo) As List(Of CLS_FieldValues)
            Return CLS_gMaestraDAL.ToFieldValues(CLS_gMaestraDAL.Fields(Info, Gm.GetTableSchemaG(Book, "1").Columns, FieldName))
        End Function

        Private Function Lines(Book As String, Info As CLS_gComprobanteInfo) As List(Of List(Of CLS_FieldValues))
            If Info.Detalle Is Nothing OrElse Info.Detalle.Count = 0 Then Return Nothing
            Dim Cols = Gm.GetTableSchemaG(Book, "2").Columns
            Return Info.Detalle.Select(Function(d) CLS_gMaestraDAL.ToFieldValues(CLS_gMaestraDAL.Fields(d, Cols))).ToList
        End Function

        ''' <summary>Writes the comprobante with its lines; the new id is also set on it.</summary>
        Public Function Insert(gComprobanteInfo As CLS_gComprobanteInfo) As Integer
            gComprobanteInfo.Id = Functions.InsertinBook(BookName, Header(BookName, gComprobanteInfo), Lines(BookName, gComprobanteInfo), ConnectionString)
            Return gComprobanteInfo.Id
        End Function

        ''' <summary>The host's book functions take no transaction.</summary>
        Public Function Insert(gComprobanteInfo As CLS_gComprobanteInfo, Transaction As CLS_SqlCommandWithTransaction) As Integer
            Return Insert(gComprobanteInfo)
        End Function

        ''' <summary>Writes the header of a comprobante read from a TXT layout (layouts carry no lines).</summary>
        Public Function InsertLayout(gComprobanteInfo As CLS_gComprobanteInfo) As Integer
            gComprobanteInfo.Id = Functions.InsertinBook(BookName, Header(BookName, gComprobanteInfo), Nothing, ConnectionString)
            Return gComprobanteInfo.Id
        End Function

        Public Function InsertLayoutPreFacturas(gComprobanteInfo As CLS_gComprobanteInfo) As Integer
            gComprobanteInfo.Id = Functions.InsertinBook(m_BookNameOperacion, Header(m_BookNameOperacion, gComprobanteInfo), Nothing, ConnectionString)
            Return gComprobanteInfo.Id
        End Function

        ''' <summary>Rewrites the header and, when the record carries lines, the lines.</summary>
        Public Function Update(gComprobanteInfo As CLS_gComprobanteInfo) As Integer
            Return Functions.UpdateinBook(BookName, Header(BookName, gComprobanteInfo), Lines(BookName, gComprobanteInfo), gComprobanteInfo.Id, ConnectionString)
        End Function

        Public Function Update(gComprobanteInfo As CLS_gComprobanteInfo, Transaction As CLS_SqlCommandWithTransaction) As Integer
            Return Update(gComprobanteInfo)
        End Function

        Public Function UpdatePreFacturas(gComprobanteInfo As CLS_gComprobanteInfo) As Integer
            Return Functions.UpdateinBook(m_BookNameOperacion, Header(m_BookNameOperacion, gComprobanteInfo), Nothing, gComprobanteInfo.Id, ConnectionString)
        End Function

        ''' <summary>Soft delete: NUM_DOC turns negative. Returns the rows changed.</summary>
        Public Function Delete(Id As Integer) As Integer
            Return ExecuteNonQuery($"UPDATE {Maestra.GetHeaderTableName(BookName)} SET NUM_DOC = NUM_DOC * -1 WHERE NUM_DOC = @Id", {"@Id"}, {Id})
        End Function

        ''' <summary>Statement of the GetComprobantes print report: gMaestra, comprobante and lines of the ids listed in @gMaestraIds (comma list).</summary>
        Public Function GetStoredProcedureScript() As String
            Return $"SELECT m.*, c.EmisorCalle, c.EmisorNoExterior, c.EmisorColonia, c.EmisorCodigoPostal, c.EmisorMunicipio, c.EmisorEstado, c.EmisorPais, c.ReceptorCalle, c.ReceptorNoExterior, c.ReceptorColonia, c.ReceptorCodigoPostal, " &
                   "c.ReceptorMunicipio, c.ReceptorEstado, c.ReceptorPais, c.CondicionesDePago, c.CantidadConLetra, c.NoCertificadoSAT, c.SelloCFD, c.SelloSAT, d.Cantidad, d.unidad, d.noIdentificacion, d.Descripcion, d.valorUnitario, d.Importe " &
                   $"FROM {Maestra.GetHeaderTableName(CLS_gMaestraDAL.m_BookName)} m JOIN {Maestra.GetHeaderTableName(BookName)} c ON c.IdgMaestra = m.NUM_DOC LEFT JOIN {Maestra.GetDetailTableName(BookName)} d ON d.NUM_DOC = c.NUM_DOC " &
                   "WHERE m.NUM_DOC > 0 AND CHARINDEX(',' + CAST(m.NUM_DOC AS NVARCHAR(20)) + ',', ',' + @gMaestraIds + ',') > 0 ORDER BY m.NUM_DOC"
        End Function

        Public Function CreateIdgMaestraIndex() As Boolean
            Return Gm.CreateIndex(CLS_gMaestraDAL.IndexQuery(Maestra.GetHeaderTableName(BookName), "IdgMaestra", FieldName.IdgMaestra))
        End Function

        Public Function CreateIndexComprobanteCFDIRelacionado() As Boolean
            Return Gm.CreateIndex(CLS_gMaestraDAL.IndexQuery(Maestra.GetHeaderTableName(BookName), "CfdiRelacionado", FieldName.CfdiRelacionadoUUID))
        End Function

        ''' <summary>Gives older tables the CFDI 3.3 header columns.</summary>
        Public Sub AltergComprobante()
            Gm.AddColumns(BookName, False, "Confirmacion", "TipoRelacion", "CfdiRelacionadoUUID", "ReceptorResidenciafiscal", "ReceptorNumRegIdTrib", "ReceptorUsoCFDI")
        End Sub

        ''' <summary>Gives older tables the CFDI 4.0 header columns.</summary>
        Public Sub AlterFieldsComprobanteENC()
            Gm.AddColumns(BookName, False, "PeriodicidadSAT", "Meses", "Anio:N", "Exportacion", "EmisorFacAtrAdquerente", "DomicilioFiscalReceptor", "RegimenFiscalReceptor")
        End Sub

        ''' <summary>Gives older detail tables the line columns later versions added.</summary>
        Public Sub VerifyDetailDescription()
            Gm.AddColumns(BookName, True, "Descripcion", "ClaveProdServ", "ClaveUnidad", "ClaveProducto", "ObjetoImp", "ClaveGuidDet", "NumeroPedimento")
        End Sub

    End Class
End Namespace
