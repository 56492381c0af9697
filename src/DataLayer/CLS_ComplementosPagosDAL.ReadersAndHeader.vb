' Reads payment-complement records from book tables into entity objects, and writes payment
' records into books. Each list reader resolves a physical table name for its book through
' CLS_MAESTRA, using this instance's ConnectionString. It then selects the rows for one
' OperacionId and maps each row with the matching GetEntityObjectN. Tax totals are built in two
' stages: the header row is mapped first, and its NUM_DOC is then used as the OperacionId for
' loading retentions and transfers. The writers build a list of CLS_FieldValues and hand it to
' Functions.InsertinBook or UpdateinBook; the overloads differ only in which connection string
' they pass.
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

Namespace DataLayer
    Partial Public Class CLS_ComplementosPagosDAL
        Inherits CLS_BaseDataObject


#Region "Procedimientos Privados de Impuestos Totales"
        ''' <summary>
        ''' Returns Nothing when row is Nothing. Otherwise the child lists are loaded with this
        ''' row's NUM_DOC as the OperacionId filter, so each tax row costs two further queries. A
        ''' row with NUM_DOC 7 gets the retentions and transfers whose OperacionId is 7.
        ''' </summary>
        Private Function GetEntityObject4(ByVal row As DataRow) As CLS_Impuestos
            Dim Pago As CLS_Impuestos = Nothing
            If Not row Is Nothing Then
                Pago = New CLS_Impuestos
                ' The DataRow indexer throws if a named column is missing, so the selected table
                ' must have all three columns.
                Pago.Id = row("NUM_DOC")
                Pago.TotalImpuestosRetenidos = row("TotalImpuestosRetenidos")
                Pago.TotalImpuestosTrasladados = row("TotalImpuestosTrasladados")
                Pago.Retenciones = New List(Of CLS_Retencion)
                ' The reader returns an empty list rather than Nothing when there is no table name
                ' or no matching row, so Retenciones is a list unless the query throws.
                Pago.Retenciones = GetComplementoByOperationId5(Pago.Id)
                Pago.Traslados = New List(Of CLS_Traslado)
                Pago.Traslados = GetComplementoByOperationId6(Pago.Id)
            End If
            Return Pago
        End Function
#End Region


#Region "Procedimientos Privados de Retenciones"
        ''' <summary>
        ''' Returns the retentions for one operation. The list is empty when the book has no table
        ''' name or no row matches.
        ''' </summary>
        Public Function GetComplementoByOperationId5(ByVal OperationId As Integer) As List(Of CLS_Retencion)
            Dim Query As String
            Dim DaTa As DataTable = New DataTable
            Dim TableName As String
            Dim ComplementoPagos As New List(Of CLS_Retencion)
            Try
                ' A new CLS_MAESTRA is created on every call, so the table name is looked up again
                ' each time rather than cached.
                TableName = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(m_BookName5)
                If Not String.IsNullOrEmpty(TableName) Then
                    ' With table T and OperationId 42 this gives "select * from T where (num_doc >
                    ' 0) and (OperacionId=42);". The num_doc > 0 condition drops rows whose
                    ' document number is zero or negative. OperationId is an Integer, so only a
                    ' number is formatted into the text.
                    Query = String.Format("select * from {0} where (num_doc > 0) and (OperacionId={1});", TableName, OperationId)
                    DaTa = ExecuteDatatable(Query, Nothing, Nothing)
                    If Not DaTa Is Nothing AndAlso DaTa.Rows.Count > 0 Then
                        For Each row As DataRow In DaTa.Rows
                            ' Rows are added in the order the query returns them, and no ORDER BY
                            ' is given.
                            ComplementoPagos.Add(GetEntityObject5(row))
                        Next
                    End If
                End If
                Return ComplementoPagos
            Catch ex As Exception
                ' Any failure in the lookup, the query or the mapping reaches the caller; nothing
                ' is swallowed here.
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Copies eight named columns into a CLS_Retencion. Every column must exist in the row, or
        ''' the indexer throws.
        ''' </summary>
        Private Function GetEntityObject5(ByVal row As DataRow) As CLS_Retencion
            Dim Retenciones As CLS_Retencion = Nothing
            If Not row Is Nothing Then
                Retenciones = New CLS_Retencion
                Retenciones.Id = row("NUM_DOC")
                Retenciones.Impuesto = row("Impuesto")
                Retenciones.Importe = row("Importe")
                Retenciones.OperacionId = row("OperacionId")
                Retenciones.Retencion = row("Retencion")
                Retenciones.TasaOCuota = row("TasaOCuota")
                Retenciones.TipoFactor = row("TipoFactor")
                Retenciones.Base = row("Base")
            End If
            Return Retenciones
        End Function
#End Region

#Region "Procedimientos Privados de Traslados"
        ''' <summary>
        ''' Same flow as the retention reader, but uses m_BookName6 and maps each row to a
        ''' CLS_Traslado.
        ''' </summary>
        Public Function GetComplementoByOperationId6(ByVal OperationId As Integer) As List(Of CLS_Traslado)
            Dim Query As String
            Dim DaTa As DataTable = New DataTable
            Dim TableName As String
            Dim ComplementoPagos As New List(Of CLS_Traslado)
            Try
                TableName = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(m_BookName6)
                If Not String.IsNullOrEmpty(TableName) Then
                    ' Uses the same filter as the other operation readers: rows with a positive
                    ' num_doc whose OperacionId equals the argument.
                    Query = String.Format("select * from {0} where (num_doc > 0) and (OperacionId={1});", TableName, OperationId)
                    DaTa = ExecuteDatatable(Query, Nothing, Nothing)
                    If Not DaTa Is Nothing AndAlso DaTa.Rows.Count > 0 Then
                        For Each row As DataRow In DaTa.Rows
                            ComplementoPagos.Add(GetEntityObject6(row))
                        Next
                    End If
                End If
                Return ComplementoPagos
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Returns Nothing for a Nothing row; otherwise copies eight columns, each of which must
        ''' exist.
        ''' </summary>
        Private Function GetEntityObject6(ByVal row As DataRow) As CLS_Traslado
            Dim Traslados As CLS_Traslado = Nothing
            If Not row Is Nothing Then
                Traslados = New CLS_Traslado
                Traslados.Id = row("NUM_DOC")
                Traslados.Impuesto = row("Impuesto")
                Traslados.TipoFactor = row("TipoFactor")
                Traslados.TasaOCuota = row("TasaOCuota")
                Traslados.Importe = row("Importe")
                Traslados.Base = row("Base")
                Traslados.Traslado = row("Traslado")
                Traslados.OperacionId = row("OperacionId")
            End If
            Return Traslados
        End Function
#End Region

#Region "Procedimientos Publicos de Pagos Totales"

        ''' <summary>
        ''' Returns the payment totals rows for one operation from m_BookName7. The list is empty
        ''' when there is no table name or no matching row.
        ''' </summary>
        Public Function GetComplementoByOperationId7(ByVal OperationId As Integer) As List(Of CLS_PagosTotales)
            Dim Query As String
            Dim DaTa As DataTable = New DataTable
            Dim TableName As String
            Dim ComplementoPagos As New List(Of CLS_PagosTotales)
            Try
                TableName = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(m_BookName7)
                If Not String.IsNullOrEmpty(TableName) Then
                    Query = String.Format("select * from {0} where (num_doc > 0) and (OperacionId={1});", TableName, OperationId)
                    DaTa = ExecuteDatatable(Query, Nothing, Nothing)
                    If Not DaTa Is Nothing AndAlso DaTa.Rows.Count > 0 Then
                        For Each row As DataRow In DaTa.Rows
                            ' Every matching row becomes one entry, so several totals rows for one
                            ' operation all appear in the result.
                            ComplementoPagos.Add(GetEntityObject7(row))
                        Next
                    End If
                End If
                Return ComplementoPagos
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Maps retention totals per tax, transfer bases and amounts per IVA rate column, the
        ''' overall payment amount and OperacionId. Each column name must exist in the row.
        ''' </summary>
        Private Function GetEntityObject7(ByVal row As DataRow) As CLS_PagosTotales
            Dim Pago As CLS_PagosTotales = Nothing
            If Not row Is Nothing Then
                Pago = New CLS_PagosTotales
                Pago.Id = row("NUM_DOC")
                Pago.TotalRetencionesIVA = row("TotalRetencionesIVA")
                Pago.TotalRetencionesISR = row("TotalRetencionesISR")
                Pago.TotalRetencionesIEPS = row("TotalRetencionesIEPS")
                Pago.TotalTrasladosBaseIVA0 = row("TotalTrasladosBaseIVA0")
                Pago.TotalTrasladosBaseIVA8 = row("TotalTrasladosBaseIVA8")
                Pago.TotalTrasladosBaseIVA16 = row("TotalTrasladosBaseIVA16")
                Pago.TotalTrasladosBaseIVAExento = row("TotalTrasladosBaseIVAExento")
                Pago.TotalTrasladosImpuestoIVA0 = row("TotalTrasladosImpuestoIVA0")
                Pago.TotalTrasladosImpuestoIVA8 = row("TotalTrasladosImpuestoIVA8")
                Pago.TotalTrasladosImpuestoIVA16 = row("TotalTrasladosImpuestoIVA16")
                Pago.MontoTotalPagos = row("MontoTotalPagos")
                Pago.OperacionId = row("OperacionId")
            End If
            Return Pago
        End Function
#End Region


#Region "Procedimientos Publicos de Pagos Pago"
        ''' <summary>
        ''' Looks up a single payment by NUM_DOC in m_BookName2. Unlike the operation readers, it
        ''' has no num_doc &gt; 0 condition.
        ''' </summary>
        Public Function GetComplementoByNumDoc(ByVal NumDoc As Integer) As CLS_Pago
            Dim Query As String
            Dim DaTa As DataTable = New DataTable
            Dim TableName As String
            ' A blank CLS_Pago is returned when there is no table name or no row, so callers never
            ' get Nothing and must check the object's contents to detect "not found".
            Dim ComplementoPago As CLS_Pago = New CLS_Pago
            Try
                TableName = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(m_BookName2)
                If Not String.IsNullOrEmpty(TableName) Then
                    Query = String.Format("select * from {0} where (NUM_DOC={1});", TableName, NumDoc)
                    DaTa = ExecuteDatatable(Query, Nothing, Nothing)
                    If Not DaTa Is Nothing AndAlso DaTa.Rows.Count > 0 Then
                        ' Only the first returned row is mapped, through GetEntityObject2; any
                        ' further rows with the same NUM_DOC are ignored.
                        ComplementoPago = GetEntityObject2(DaTa.Rows(0))
                    End If
                End If
                Return ComplementoPago
            Catch ex As Exception
                Throw ex
            End Try
        End Function
#End Region

#Region "Procedimientos GUARDATA "

#Region "Procedimientos GUARDATA Pago"

        ''' <summary>
        ''' Writes a new header into m_BookName through the instance ConnectionString and returns
        ''' whatever InsertinBook reports.
        ''' </summary>
        Public Function Insert(ByVal RecepcionPagos As CLS_ComplementosPagosInfo) As Integer
            Try
                Dim Res As Integer
                Dim FieldValues As New List(Of CLS_FieldValues)
                With RecepcionPagos
                    FieldValues.Add(New CLS_FieldValues("Version", .Version, ModEnums.FieldType.Cadena))
                    ' Integer properties are passed through CStr, and the Entero tag tells the
                    ' field list how to treat the text.
                    FieldValues.Add(New CLS_FieldValues("OperacionId", CStr(.OperacionId), ModEnums.FieldType.Entero))
                    FieldValues.Add(New CLS_FieldValues("OperacionBookId", CStr(.OperacionBookId), ModEnums.FieldType.Entero))
                End With
                Res = Functions.InsertinBook(m_BookName, FieldValues, Nothing, ConnectionString)
                Return Res

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Same field list as the other Insert, but written through the caller's connection string.
        ''' Both overloads must be changed together to keep them writing the same columns.
        ''' </summary>
        Public Function Insert(ByVal RecepcionPagos As CLS_ComplementosPagosInfo, ByVal ConexionDataBase As String) As Integer
            Try
                Dim Res As Integer
                Dim FieldValues As New List(Of CLS_FieldValues)
                With RecepcionPagos
                    FieldValues.Add(New CLS_FieldValues("Version", .Version, ModEnums.FieldType.Cadena))
                    FieldValues.Add(New CLS_FieldValues("OperacionId", CStr(.OperacionId), ModEnums.FieldType.Entero))
                    FieldValues.Add(New CLS_FieldValues("OperacionBookId", CStr(.OperacionBookId), ModEnums.FieldType.Entero))
                End With
                Res = Functions.InsertinBook(m_BookName, FieldValues, Nothing, ConexionDataBase)
                Return Res

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Sets NUM_DOC from Id and rewrites Version in m_BookName. Returns Id when UpdateinBook
        ''' reports more than zero, otherwise 0. For Id 15, a result of 1 gives 15 and a result of 0
        ''' gives 0; an Id of 0 yields 0 either way.
        ''' </summary>
        Public Function Update(ByVal RecepcionPagos As CLS_ComplementosPagosInfo) As Integer
            Try
                Dim Res As Integer
                Dim FieldValues As New List(Of CLS_FieldValues)
                With RecepcionPagos
                    FieldValues.Add(New CLS_FieldValues("NUM_DOC", CStr(.Id), ModEnums.FieldType.Entero))
                    FieldValues.Add(New CLS_FieldValues("Version", .Version, ModEnums.FieldType.Cadena))
                End With
                ' IIf evaluates both branches and returns Object, which is converted to Integer on
                ' assignment to Res.
                Res = IIf(Functions.UpdateinBook(m_BookName, FieldValues, Nothing, RecepcionPagos.Id, ConnectionString) > 0, RecepcionPagos.Id, 0)
                Return Res

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Same update as the other overload, using the caller's connection string instead of the
        ''' instance one.
        ''' </summary>
        Public Function Update(ByVal RecepcionPagos As CLS_ComplementosPagosInfo, ByVal ConexionDataBase As String) As Integer
            Try
                Dim Res As Integer
                Dim FieldValues As New List(Of CLS_FieldValues)
                With RecepcionPagos
                    FieldValues.Add(New CLS_FieldValues("NUM_DOC", CStr(.Id), ModEnums.FieldType.Entero))
                    FieldValues.Add(New CLS_FieldValues("Version", .Version, ModEnums.FieldType.Cadena))
                End With
                Res = IIf(Functions.UpdateinBook(m_BookName, FieldValues, Nothing, RecepcionPagos.Id, ConexionDataBase) > 0, RecepcionPagos.Id, 0)
                Return Res

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        'Metodo Insert Pago
        Public Function Insert2(ByVal Pago As CLS_Pago, Optional ByVal Is_eFact_ReceivedCFD As Boolean = False) As Integer
            ' Builds one field list for a payment. The optional flag chooses between m_BookNameR2
            ' and m_BookName2, so both books need every column listed here.
            Try
                Dim Res As Integer
                Dim FieldValues As New List(Of CLS_FieldValues)
                With Pago
                    ' FechaPago is tagged Fecha, while Monto and TipoCambioP are passed with the
                    ' Cadena tag, so the book receives them through the text path.
                    FieldValues.Add(New CLS_FieldValues("FechaPago", .FechaPago, ModEnums.FieldType.Fecha))
                    FieldValues.Add(New CLS_FieldValues("FormaDePagoP", .FormaDePagoP, ModEnums.FieldType.Cadena))
                    FieldValues.Add(New CLS_FieldValues("MonedaP", .MonedaP, ModEnums.FieldType.Cadena))
                    FieldValues.Add(New CLS_FieldValues("TipoCambioP", .TipoCambioP, ModEnums.FieldType.Cadena))
                    FieldValues.Add(New CLS_FieldValues("Monto", .Monto, ModEnums.FieldType.Cadena))
                    FieldValues.Add(New CLS_FieldValues("NumOperacion", .NumOperacion, ModEnums.FieldType.Cadena))
                    FieldValues.Add(New CLS_FieldValues("RfcEmisorCtaOrd", .RfcEmisorCtaOrd, ModEnums.FieldType.Cadena))
                    FieldValues.Add(New CLS_FieldValues("NomBancoOrdExt", .NomBancoOrdExt, ModEnums.FieldType.Cadena))
                    FieldValues.Add(New CLS_FieldValues("CtaOrdenante", .CtaOrdenante, ModEnums.FieldType.Cadena))
                    FieldValues.Add(New CLS_FieldValues("RfcEmisorCtaBen", .RfcEmisorCtaBen, ModEnums.FieldType.Cadena))
                    FieldValues.Add(New CLS_FieldValues("CtaBeneficiario", .CtaBeneficiario, ModEnums.FieldType.Cadena))
                    FieldValues.Add(New CLS_FieldValues("TipoCadPago", .TipoCadPago, ModEnums.FieldType.Cadena))
                    FieldValues.Add(New CLS_FieldValues("CertPago", .CertPago, ModEnums.FieldType.Cadena))
                    FieldValues.Add(New CLS_FieldValues("CadPago", .CadPago, ModEnums.FieldType.Cadena))
                    FieldValues.Add(New CLS_FieldValues("SelloPago", .SelloPago, ModEnums.FieldType.Cadena))

                    ' Only OperacionId goes through CStr here; every other value is passed as the
                    ' property holds it.
                    FieldValues.Add(New CLS_FieldValues("OperacionId", CStr(.OperacionId), ModEnums.FieldType.Entero))
                    FieldValues.Add(New CLS_FieldValues("RFC", .RFC, ModEnums.FieldType.Cadena))
                    FieldValues.Add(New CLS_FieldValues("ComprobanteBookId", .ComprobanteBookId, ModEnums.FieldType.Cadena))
                    FieldValues.Add(New CLS_FieldValues("ComprobanteId", .ComprobanteId, ModEnums.FieldType.Cadena))

                    FieldValues.Add(New CLS_FieldValues("Version", .Version, ModEnums.FieldType.Cadena))

                End With
                ' True routes the record to m_BookNameR2, and the default False routes it to
                ' m_BookName2. Both use the instance ConnectionString.
                If Is_eFact_ReceivedCFD Then
                    Res = Functions.InsertinBook(m_BookNameR2, FieldValues, Nothing, ConnectionString)
                Else
                    Res = Functions.InsertinBook(m_BookName2, FieldValues, Nothing, ConnectionString)
                End If
                ' Returns InsertinBook's result unchanged, whichever book was chosen.
                Return Res

            Catch ex As Exception
                Throw ex
            End Try
        End Function

#End Region

#End Region


    End Class
End Namespace
