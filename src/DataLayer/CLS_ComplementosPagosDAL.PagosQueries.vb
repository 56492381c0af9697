' Builds and runs SQL against the payment-complement books: it marks a payment record as
' generated, reads payments joined to their related documents and master header rows, lists
' payments in a date range, and adds missing template fields and table columns. The three UUID
' queries share one join path: related-document rows join payment rows on the operation id, and
' payment rows join the master header on NUM_DOC. Each picks the SAT master table when BookName2
' is "ComplementosPagosPagoSAT". The UUID variants differ in where the UUIDs come from: an inline
' quoted list, a caller-made table, or the session temp table #TEMP_MAESTRA. The last two must
' therefore run on the same open SqlConnection that created those tables.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports LORVAVEX.MINETRA.CoreFoundation.Common.Types
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.Utils
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.Progress
Imports LORVAVEX.PROCNASA.Types
Imports LORVAVEX.PROCNASA.Validations
Imports LORVAVEX.PROCNASA.Comprobantes
Imports LORVAVEX.PROCNASA.DataAccess
Imports eFacturasCore.Core.EfacturasEscritorio.MX21.Struct
Imports eFacturasCore.Core.EfacturasEscritorio.MX40.Struct
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Namespace DataLayer
Partial Public Class CLS_ComplementosPagosDAL
    Inherits CLS_BaseDataObject

#Region "Constantes"

#End Region

#Region "UpdatePagoGen"

    ''' <summary>
    ''' Writes IsGenerated = 1 plus the generated voucher ids onto the payment record PagoId in book
    ''' m_BookName2, and returns how many records UpdateinBook reports as changed.
    ''' </summary>
    Public Function UpdatePagoGen(ByVal PagoId As Integer, ByVal ComprobanteId As Integer, ByVal ComprobanteBookId As Integer, ByVal ConexionDataBase As String) As Integer
        Try
            Dim lFields As New List(Of CLS_FieldValues)

            ' Each value is tagged as Text, including the numeric ids and the flag, so
            ' UpdateinBook receives the same field type for all three.
            lFields.Add(New CLS_FieldValues("IsGenerated", 1, ModEnums.FieldType.Text))
            lFields.Add(New CLS_FieldValues("ComprobanteId", ComprobanteId, ModEnums.FieldType.Text))
            lFields.Add(New CLS_FieldValues("ComprobanteBookId", ComprobanteBookId, ModEnums.FieldType.Text))


            ' The Nothing argument and PagoId are passed straight to UpdateinBook. Only this call
            ' decides which row is touched and on which database.
            Dim ObjectsUpdates As Integer = UpdateinBook(m_BookName2, lFields, Nothing, PagoId, ConexionDataBase)

            ' A positive count is returned as is; zero or any negative result from UpdateinBook
            ' becomes 0, so callers can test for greater than zero to detect success.
            Return IIf(ObjectsUpdates > 0, ObjectsUpdates, 0)

        Catch ex As Exception
            ' Rethrows the caught exception unchanged in type and message.
            Throw ex
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Returns one row per related document whose document id is in the comma-separated UUIDs
    ''' string. Each row carries the payment date, amount, currency and exchange rate, the master
    ''' UUID, series, folio and cancel flag, and the partial-payment number and balances. A null or
    ''' empty UUIDs string yields a table with the right columns and no rows.
    ''' </summary>
    Public Function GetPagosDtByUUIDs(ByVal UUIDs As String,
                                  ByVal FieldsMaestra As CLS_gMaestraInfo.FieldNames,
                                    ByVal FieldsPago As CLS_Pago.FieldNames,
                                    ByVal FieldsDocto As CLS_DoctoRelacionado.FieldNames) As DataTable


        Try
            Dim oBook As New CLS_MAESTRA
            Dim PagoTableName As String = String.Empty
            ' The SAT payment book pairs with the master book whose name has "SAT" appended. Any
            ' other BookName2 uses the plain master book name.
            If BookName2 = "ComplementosPagosPagoSAT" Then
                PagoTableName = oBook.GetHeaderTableName(String.Format("{0}SAT", CLS_gMaestraInfo.BookName))
            Else
                PagoTableName = oBook.GetHeaderTableName(CLS_gMaestraInfo.BookName)
            End If

            ' PagoTable and DoctoTable are the header tables of BookName2 and BookName3. They are
            ' joined below as PAG and DOCREL.
            Dim PagoTable = oBook.GetHeaderTableName(BookName2)
            Dim DoctoTable = oBook.GetHeaderTableName(BookName3)


            '*** Armado del Query
            Dim oSBQuery As New System.Text.StringBuilder()

            '*** Llenado en la tabla principal los datos generales del comprobante
            oSBQuery.AppendLine(String.Format("SELECT PAG.{0} AS [FechaPagoPago], MAESTRA.{1} AS [UUIDPago], ISNULL(MAESTRA.{2},'') AS [SeriePago], MAESTRA.{3} AS [FolioPago], CAST( ISNULL(PAG.{4},0) AS DECIMAL(19,2)) AS [ImportePago],",
                                              FieldsPago.FechaPago,
                                              FieldsMaestra.uuid,
                                              FieldsMaestra.Serie,
                                              FieldsMaestra.Folio,
                                              FieldsPago.Monto))

            '*** Marcando a las facturas
            oSBQuery.AppendLine(String.Format("ISNULL(DOCREL.{0},1) AS [ParcialidadPago], CASE WHEN DOCREL.{1} = '' THEN 0 ELSE CAST(ISNULL(DOCREL.{1},0) AS DECIMAL(19,2)) END AS [ImportePagado], CASE WHEN DOCREL.{2} = '' THEN 0 ELSE CAST( ISNULL(DOCREL.{2},0) AS DECIMAL(19,2)) END AS [SaldoAnterior], CASE WHEN DOCREL.{3} = '' THEN 0 ELSE CAST( ISNULL(DOCREL.{3},0) AS DECIMAL(19,2)) END AS [SaldoActual], DOCREL.{4} as [UUIDDoctoRel],",
                       FieldsDocto.NumParcialidad,
                       FieldsDocto.ImpPagado,
                       FieldsDocto.ImpSaldoAnt,
                       FieldsDocto.ImpSaldoInsoluto,
                       FieldsDocto.IdDocumento))

            ' A null cancel flag reads as 0, and the CAST yields an integer column rather than the
            ' stored type.
            oSBQuery.AppendLine(String.Format("CAST(ISNULL(MAESTRA.{0},0) AS INT) AS [CanceladoPago],",
                                              FieldsMaestra.Cancelado))

            ' Null currency becomes an empty string. The exchange rate on the next line defaults
            ' to 1, so callers can multiply by it without a null check.
            oSBQuery.AppendLine(String.Format("ISNULL(PAG.{0},'') AS [MonedaPago],",
                                              FieldsPago.MonedaP))

            oSBQuery.AppendLine(String.Format("ISNULL(PAG.{0},1) AS [TipoCambioPago]",
                                              FieldsPago.TipoCambioP))


            '*** Empezando con los FROM
            oSBQuery.AppendLine(String.Format("FROM {0} DOCREL ", DoctoTable))
            ' Inner joins drop any related-document row whose payment or master header row is
            ' missing. Only documents tied to an existing payment and master record come back.
            oSBQuery.AppendLine(String.Format("INNER JOIN {0} PAG ON DOCREL.{1} = PAG.{2} ", PagoTable, FieldsDocto.OperacionId, FieldsPago.ID))
            ' NUM_DOC is the master header key, and the payment's operation id points at it.
            oSBQuery.AppendLine(String.Format("INNER JOIN {0} MAESTRA ON PAG.{1} = MAESTRA.{2} ", PagoTableName, FieldsPago.OperacionId, "NUM_DOC"))
            ' BuildQuotedList normalizes and re-quotes each entry. The same step handles plain,
            ' quoted and N-prefixed values.
            Dim UUIDList As String = If(String.IsNullOrEmpty(UUIDs), String.Empty, BuildQuotedList(UUIDs))
            If Not String.IsNullOrEmpty(UUIDList) Then
                oSBQuery.AppendLine(String.Format("WHERE DOCREL.{0} IN ({1}) ;", FieldsDocto.IdDocumento, UUIDList))
            Else
                ' WHERE 1=2 keeps the query valid when no UUIDs survive. The result then has the
                ' SELECT's columns and no rows.
                oSBQuery.AppendLine(String.Format("WHERE 1=2 ;"))
            End If


            ' Runs on CONN_STRING_BOOK, unlike the two variants below, which use a connection the
            ' caller supplies.
            Return SqlHelper.ExecuteDatatable(oSBQuery.ToString, CONN_STRING_BOOK, 900)


        Catch ex As Exception
            ' Rethrown as a new Exception that carries only the original message.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Splits on commas, trims each piece, strips one optional N prefix and one pair of surrounding
    ''' single quotes, then re-quotes with inner quotes doubled. Empty pieces are dropped. Example:
    ''' "abc, N'def', 'g''h', " becomes 'abc','def','g''h'.
    ''' </summary>
    Private Shared Function BuildQuotedList(ByVal Values As String) As String
        Dim Items As New List(Of String)
        For Each Item As String In Values.Split(","c)
            Dim Value As String = Item.Trim()
            ' Checking for N' without regard to case also accepts n'. Only the N is removed here;
            ' the quotes are removed next.
            If Value.StartsWith("N'", StringComparison.OrdinalIgnoreCase) Then
                Value = Value.Substring(1)
            End If
            If Value.Length >= 2 AndAlso Value.StartsWith("'") AndAlso Value.EndsWith("'") Then
                Value = Value.Substring(1, Value.Length - 2).Replace("''", "'")
            End If
            ' Blank entries, such as those left by a trailing comma, add nothing to the list.
            If Value.Length > 0 Then
                Items.Add("'" & Value.Replace("'", "''") & "'")
            End If
        Next
        Return String.Join(",", Items)
    End Function

    ''' <summary>
    ''' Same columns and joins as GetPagosDtByUUIDs, but the UUIDs come from the table
    ''' TableNameUUID, read as TMP. That table must have a column named after FieldsMaestra.uuid and
    ''' must be reachable on Connection. The batch drops TableNameUUID after the select, so a given
    ''' table can feed only one call.
    ''' </summary>
    Public Function GetPagosDtByUUIDs2(ByVal FieldsMaestra As CLS_gMaestraInfo.FieldNames,
                                     ByVal FieldsPago As CLS_Pago.FieldNames,
                                     ByVal FieldsDocto As CLS_DoctoRelacionado.FieldNames,
                                     ByVal TableNameUUID As String,
                                     ByRef Connection As SqlConnection) As DataTable


        Try

            Dim oBook As New CLS_MAESTRA
            Dim PagoTableName As String = String.Empty
            If BookName2 = "ComplementosPagosPagoSAT" Then
                PagoTableName = oBook.GetHeaderTableName(String.Format("{0}SAT", CLS_gMaestraInfo.BookName))
            Else
                PagoTableName = oBook.GetHeaderTableName(CLS_gMaestraInfo.BookName)
            End If

            Dim PagoTable = oBook.GetHeaderTableName(BookName2)
            Dim DoctoTable = oBook.GetHeaderTableName(BookName3)


            '*** Armando Query
            Dim oSBQuery As New System.Text.StringBuilder()
            oSBQuery.AppendLine(String.Format("SELECT PAG.{0} AS [FechaPagoPago], MAESTRA.{1} AS [UUIDPago], ISNULL(MAESTRA.{2},'') AS [SeriePago], MAESTRA.{3} AS [FolioPago], CAST( ISNULL(PAG.{4},0) AS DECIMAL(19,2)) AS [ImportePago],",
                                              FieldsPago.FechaPago,
                                              FieldsMaestra.uuid,
                                              FieldsMaestra.Serie,
                                              FieldsMaestra.Folio,
                                              FieldsPago.Monto))


            '*** Marcando a las facturas
            oSBQuery.AppendLine(String.Format("ISNULL(DOCREL.{0},1) AS [ParcialidadPago], CASE WHEN DOCREL.{1} = '' THEN 0 ELSE CAST(ISNULL(DOCREL.{1},0) AS DECIMAL(19,2)) END AS [ImportePagado], CASE WHEN DOCREL.{2} = '' THEN 0 ELSE CAST( ISNULL(DOCREL.{2},0) AS DECIMAL(19,2)) END AS [SaldoAnterior], CASE WHEN DOCREL.{3} = '' THEN 0 ELSE CAST( ISNULL(DOCREL.{3},0) AS DECIMAL(19,2)) END AS [SaldoActual], DOCREL.{4} as [UUIDDoctoRel],",
                                              FieldsDocto.NumParcialidad,
                                              FieldsDocto.ImpPagado,
                                              FieldsDocto.ImpSaldoAnt,
                                              FieldsDocto.ImpSaldoInsoluto,
                                              FieldsDocto.IdDocumento))

            oSBQuery.AppendLine(String.Format("CAST(ISNULL(MAESTRA.{0},0) AS INT) AS [CanceladoPago],",
                                              FieldsMaestra.Cancelado))

            oSBQuery.AppendLine(String.Format("ISNULL(PAG.{0},'') AS [MonedaPago],",
                                              FieldsPago.MonedaP))

            oSBQuery.AppendLine(String.Format("ISNULL(PAG.{0},1) AS [TipoCambioPago]",
                                              FieldsPago.TipoCambioP))

            oSBQuery.AppendLine(String.Format("FROM {0} TMP ", TableNameUUID))
            ' The caller's UUID column is matched to the related-document id, so only documents
            ' listed in TableNameUUID are returned.
            oSBQuery.AppendLine(String.Format("INNER JOIN {0} DOCREL ON TMP.{1} = DOCREL.{2}", DoctoTable, FieldsMaestra.uuid, FieldsDocto.IdDocumento))
            oSBQuery.AppendLine(String.Format("INNER JOIN {0} PAG ON DOCREL.{1} = PAG.{2} ", PagoTable, FieldsDocto.OperacionId, FieldsPago.ID))
            oSBQuery.AppendLine(String.Format("INNER JOIN {0} MAESTRA ON PAG.{1} = MAESTRA.{2} ;", PagoTableName, FieldsPago.OperacionId, "NUM_DOC"))
            ' The DROP runs in the same batch after the SELECT has produced its rows.
            oSBQuery.AppendLine(String.Format("DROP TABLE {0};", TableNameUUID))

            ' Connection is used as given, not opened here. A temp table named in TableNameUUID is
            ' only visible on the session that created it.
            Return SqlHelper.ExecuteDatatable(oSBQuery.ToString, Connection, 900)


        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Takes the UUIDs from the session temp table #TEMP_MAESTRA, so Connection must be the session
    ''' that filled it. The result uses the same column layout as the other UUID queries, but with
    ''' the payment UUID and the document UUID upper-cased. The batch stages UUIDs in
    ''' #TEMPUUIDSPAGOS, fills #TEMP_PAGOSTODOS, selects from it and drops the staging table.
    ''' </summary>
    Public Function GetPagosDtByUUIDsCalculado(ByVal FieldsMaestra As CLS_gMaestraInfo.FieldNames,
                                               ByVal FieldsPago As CLS_Pago.FieldNames,
                                               ByVal FieldsDocto As CLS_DoctoRelacionado.FieldNames,
                                               ByRef Connection As SqlConnection) As DataTable


        Try

            Dim oBook As New CLS_MAESTRA
            Dim PagoTableName As String = String.Empty
            If BookName2 = "ComplementosPagosPagoSAT" Then
                PagoTableName = oBook.GetHeaderTableName(String.Format("{0}SAT", CLS_gMaestraInfo.BookName))
            Else
                PagoTableName = oBook.GetHeaderTableName(CLS_gMaestraInfo.BookName)
            End If

            Dim PagoTable = oBook.GetHeaderTableName(BookName2)
            Dim DoctoTable = oBook.GetHeaderTableName(BookName3)


            '*** Armando Query
            Dim oSBQuery As New System.Text.StringBuilder()
            oSBQuery.AppendLine(String.Format("SELECT UUID AS {0} INTO #TEMPUUIDSPAGOS FROM #TEMP_MAESTRA WHERE VERSION = '3.3' OR VERSION = '4.0'", FieldsMaestra.uuid))
            ' UPPER makes the returned UUIDs compare equal to upper-case keys whatever case they
            ' are stored in. The document UUID gets the same treatment on the next SELECT line.
            oSBQuery.AppendLine(String.Format("SELECT PAG.{0} AS [FechaPagoPago], UPPER(MAESTRA.{1}) AS [UUIDPago], ISNULL(MAESTRA.{2},'') AS [SeriePago], MAESTRA.{3} AS [FolioPago], CAST( ISNULL(PAG.{4},0) AS DECIMAL(19,2)) AS [ImportePago],",
                                              FieldsPago.FechaPago,
                                              FieldsMaestra.uuid,
                                              FieldsMaestra.Serie,
                                              FieldsMaestra.Folio,
                                              FieldsPago.Monto))


            '*** Marcando a las facturas
            oSBQuery.AppendLine(String.Format("ISNULL(DOCREL.{0},1) AS [ParcialidadPago], CASE WHEN DOCREL.{1} = '' THEN 0 ELSE CAST(ISNULL(DOCREL.{1},0) AS DECIMAL(19,2)) END AS [ImportePagado], CASE WHEN DOCREL.{2} = '' THEN 0 ELSE CAST( ISNULL(DOCREL.{2},0) AS DECIMAL(19,2)) END AS [SaldoAnterior], CASE WHEN DOCREL.{3} = '' THEN 0 ELSE CAST( ISNULL(DOCREL.{3},0) AS DECIMAL(19,2)) END AS [SaldoActual], UPPER(DOCREL.{4}) as [UUIDDoctoRel],",
                                              FieldsDocto.NumParcialidad,
                                              FieldsDocto.ImpPagado,
                                              FieldsDocto.ImpSaldoAnt,
                                              FieldsDocto.ImpSaldoInsoluto,
                                              FieldsDocto.IdDocumento))

            oSBQuery.AppendLine(String.Format("CAST(ISNULL(MAESTRA.{0},0) AS INT) AS [CanceladoPago],",
                                              FieldsMaestra.Cancelado))

            oSBQuery.AppendLine(String.Format("ISNULL(PAG.{0},'') AS [MonedaPago],",
                                              FieldsPago.MonedaP))

            oSBQuery.AppendLine(String.Format("ISNULL(PAG.{0},1) AS [TipoCambioPago]",
                                              FieldsPago.TipoCambioP))
            oSBQuery.AppendLine(String.Format("INTO #TEMP_PAGOSTODOS",
                                              FieldsPago.TipoCambioP))

            oSBQuery.AppendLine(String.Format("FROM #TEMPUUIDSPAGOS TMP "))
            oSBQuery.AppendLine(String.Format("INNER JOIN {0} DOCREL ON TMP.{1} = DOCREL.{2}", DoctoTable, FieldsMaestra.uuid, FieldsDocto.IdDocumento))
            oSBQuery.AppendLine(String.Format("INNER JOIN {0} PAG ON DOCREL.{1} = PAG.{2} ", PagoTable, FieldsDocto.OperacionId, FieldsPago.ID))
            oSBQuery.AppendLine(String.Format("INNER JOIN {0} MAESTRA ON PAG.{1} = MAESTRA.{2} ;", PagoTableName, FieldsPago.OperacionId, "NUM_DOC"))
            ' This SELECT produces the rows the method returns.
            oSBQuery.AppendLine(String.Format("SELECT * FROM #TEMP_PAGOSTODOS;"))
            ' Only the staging table is dropped here.
            oSBQuery.AppendLine(String.Format("DROP TABLE #TEMPUUIDSPAGOS;"))

            Return SqlHelper.ExecuteDatatable(oSBQuery.ToString, Connection, 900)


        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Lists payment vouchers from the master book, with payment amount and date, whose origin
    ''' equals Filter. The rows are limited to a date range on either the payment date or the
    ''' stamping date.
    ''' </summary>
    Public Function GetPagos(ByVal FechaInicial As DateTime,
                             ByVal FechaFin As DateTime,
                             ByVal ByFechaPago As Boolean,
                             ByVal Filter As String) As DataTable

        Try
            Dim oBook As New CLS_MAESTRA
            Dim MaestraTableName As String = String.Empty
            If BookName2 = "ComplementosPagosPagoSAT" Then
                MaestraTableName = oBook.GetHeaderTableName(String.Format("{0}SAT", CLS_gMaestraInfo.BookName))
            Else
                MaestraTableName = oBook.GetHeaderTableName(CLS_gMaestraInfo.BookName)
            End If

            Dim PagoTableName As String = oBook.GetHeaderTableName(BookName2)
            Dim DoctoRelTableName As String = oBook.GetHeaderTableName(BookName3)

            Dim SBQuery As New System.Text.StringBuilder()
            ' GM.NUM_DOC is returned as ID. The column names carry the SAT suffix, matching the
            ' header tables chosen above.
            SBQuery.AppendLine(String.Format("SELECT GM.NUM_DOC AS ID, GM.RFCRECEPTORSAT, GM.RFCEMISORSAT, GM.RAZONSOCIALEMISORSAT, GM.FOLIOSAT, GM.SERIESAT, GM.UUIDSAT, PAGO.MONTOSAT, PAGO.FECHAPAGOSAT, GM.FECHATIMBRADOSAT, GM.FECHAFACTURACIONSAT  FROM {0} GM ", MaestraTableName))
            ' The left join keeps master rows that have no payment row, with null MONTOSAT and
            ' FECHAPAGOSAT.
            SBQuery.AppendLine(String.Format("LEFT OUTER JOIN {0} PAGO ON PAGO.OPERACIONIDSAT = GM.NUM_DOC ", PagoTableName))
            ' Filter is matched against ORIGENSAT with its quotes doubled; Nothing becomes an
            ' empty string. Only rows typed 'PAGO' are kept.
            SBQuery.AppendLine(String.Format("WHERE GM.ORIGENSAT = '{0}' AND GM.TIPOCOMPROBANTESAT = 'PAGO' ", If(Filter, String.Empty).Replace("'", "''")))


            If ByFechaPago Then
                ' The payment-date filter reads FECHAPAGOSAT from the payment table PAGO, not from
                ' GM.
                SBQuery.AppendLine(String.Format("AND dateadd(dd, datediff(dd, 0, PAGO.FECHAPAGOSAT), 0) BETWEEN dateadd(dd, datediff(dd, 0, '{0}'), 0) AND dateadd(dd, datediff(dd, 0, '{1}'), 0)", FechaInicial.ToString("yyyy-MM-dd"), FechaFin.ToString("yyyy-MM-dd")))
            Else
                ' The dateadd/datediff pair cuts each value to midnight, so the whole end day is
                ' included. A voucher stamped late on FechaFin's day still matches, because its
                ' stamp becomes midnight of that day.
                SBQuery.AppendLine(String.Format("AND dateadd(dd, datediff(dd, 0, GM.FECHATIMBRADOSAT), 0) BETWEEN dateadd(dd, datediff(dd, 0, '{0}'), 0) AND dateadd(dd, datediff(dd, 0, '{1}'), 0)", FechaInicial.ToString("yyyy-MM-dd"), FechaFin.ToString("yyyy-MM-dd")))
            End If


            ' The dates were formatted as yyyy-MM-dd, so the time parts of FechaInicial and
            ' FechaFin never reach the query.
            Return SqlHelper.ExecuteDatatable(SBQuery.ToString, CONN_STRING_BOOK, 900)

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' For books m_BookName2, m_BookName3, m_BookName6 and m_BookName5, in that order, looks up the
    ''' active template key (CVE_DOC with ESTATUS 'A') by book name. It passes each key to that
    ''' book's field check. The return value is never assigned, so it is the default 0.
    ''' </summary>
    Public Function CheckFields() As Integer
        Try
            ' If the lookup returns Nothing, CInt gives 0 and the check routine skips its work,
            ' since it requires a positive TemplateId.
            Dim ClaveDoc = SqlHelper.ExecuteScalar(String.Format("SELECT CVE_DOC FROM dbCONF_BLOQ WHERE (DES_BLOQ = '{0}') AND (ESTATUS = 'A');", m_BookName2), Config.SystemConnectionString)
            CheckFieldsHeaderComPagPag(m_BookName2, CInt(ClaveDoc))
            Dim ClaveDoc2 = SqlHelper.ExecuteScalar(String.Format("SELECT CVE_DOC FROM dbCONF_BLOQ WHERE (DES_BLOQ = '{0}') AND (ESTATUS = 'A');", m_BookName3), Config.SystemConnectionString)
            CheckFieldsHeaderComPagDocRel(m_BookName3, CInt(ClaveDoc2))
            Dim ClaveDoc4 = SqlHelper.ExecuteScalar(String.Format("SELECT CVE_DOC FROM dbCONF_BLOQ WHERE (DES_BLOQ = '{0}') AND (ESTATUS = 'A');", m_BookName6), Config.SystemConnectionString)
            CheckFieldsHeaderComPagTras(m_BookName6, CInt(ClaveDoc4))
            Dim ClaveDoc3 = SqlHelper.ExecuteScalar(String.Format("SELECT CVE_DOC FROM dbCONF_BLOQ WHERE (DES_BLOQ = '{0}') AND (ESTATUS = 'A');", m_BookName5), Config.SystemConnectionString)
            CheckFieldsHeaderComPagRet(m_BookName5, CInt(ClaveDoc3))


        Catch ex As Exception
            ' Any failure in the four steps stops the rest and is rethrown with only its message.
            Throw New Exception(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Makes sure the payment book has a Version field. It looks for a template field record by
    ''' name and template key, reuses the first match or starts a new record, and sets the layout
    ''' properties on it. When Id_Dato01 is 0, it adds the column to the header table if the schema
    ''' lacks it, then inserts the record.
    ''' </summary>
    Private Function CheckFieldsHeaderComPagPag(ByVal BookName As String, ByVal TemplateId As Integer) As Integer
        Dim TableSchema As DataTable = GetHeaderTableSchema(BookName)
        Dim newFields As String = ""
        Dim templateField As String
        Dim templateFieldDefinition As String
        Dim templateFieldDoc As String

        Dim Script As String

        Script = "SELECT CAST(SERVERPROPERTY('productversion') AS VARCHAR)"

        Dim V As String
        Try
            V = SqlHelper.ExecuteScalar(Script, Config.SystemConnectionString, 9999)
        Catch ex As Exception
            ' Ignoring exception
        End Try

        Dim oTemplateField As CLS_DOC_GRL01
        Dim aTemplateField As CLS_DOC_GRL01()
        ' Nothing is done when the header schema is missing or has no columns, or when TemplateId
        ' is 0 or less, as when CheckFields found no active template.
        If TableSchema IsNot Nothing AndAlso TableSchema.Columns.Count > 0 AndAlso TemplateId > 0 Then

            'CAMPO: VERSION
            templateField = "Version"
            templateFieldDefinition = "[" + templateField + "] " + "NVARCHAR(100)"
            templateFieldDoc = "Version del Pago"

            If Not TableSchema.Columns.Contains(templateField) Then
                newFields += IIf(newFields.Trim = "", templateFieldDefinition, ", " & templateFieldDefinition)
            End If

            oTemplateField = New CLS_DOC_GRL01
            oTemplateField.Nombre = templateField
            oTemplateField.Cve_Doc = TemplateId
            aTemplateField = CLS_DOC_GRL01.SimpleHelp_FindBy(oTemplateField)
            If (aTemplateField Is Nothing OrElse aTemplateField.Length = 0) Then
                oTemplateField = New CLS_DOC_GRL01
            Else
                oTemplateField = aTemplateField(0)
            End If

            With oTemplateField
                .C_Dato = 0
                .Cmp_Binding = ""
                .Coord_X = 5
                .Coord_Y = 440
                .Cve_Doc = TemplateId
                .Dato_Gen = templateField
                .O_Dato = "0"
                .Documentacion = templateFieldDoc
                .F_Obs = "0"
                .Idx_Tab = 4
                .Llave = "No"
                .Longitud = 100
                .Nombre = templateField
                .Oculto = "No"
                .Plantilla = TemplateId
                .Rel_Def = "0"
                .Tab_Bng = 0
                .Tipo_Sec = "E"
                .Width = 200
                .ActualizaChecka = "Si"
                .Nom_Col = templateField
                ' Only records with Id_Dato01 of 0 get the ALTER and the Insert. A matched record
                ' with a nonzero id has its properties set in memory but is not saved by this
                ' method.
                If .Id_Dato01 = 0 Then
                    Try
                        If (Not String.IsNullOrWhiteSpace(templateFieldDefinition)) AndAlso Not TableSchema.Columns.Contains(templateField) Then
                            ' The table name is resolved through a CLS_MAESTRA using this object's
                            ' ConnectionString. The ALTER itself runs on
                            ' Config.SystemConnectionString.
                            Dim oTpl As New CLS_MAESTRA() With {
                                        .ConnectionString = Me.ConnectionString
                                    }
                            Dim TablaNombre As String = oTpl.GetHeaderTableName(BookName)
                            ' ALTER TABLE runs only when the schema lacks the column, so a
                            ' missing template record can be written even if the column is
                            ' already there.
                            Script = String.Format("ALTER TABLE {0} ADD {1}", TablaNombre, templateFieldDefinition)
                            SqlHelper.ExecuteNonQuery(Script, Config.SystemConnectionString, 9999)
                        End If
                    Catch ex As Exception
                        ' The error names the script that failed. Script still holds the version
                        ' query if the failure came before the ALTER text was built.
                        Throw New Exception(String.Format("Error: Al intentar ejecutar el siguiente script: {0}{1}{2}", Script, vbNewLine, ex.Message))
                    End Try
                    ' Insert runs after the column check whether or not an ALTER was needed.
                    .Insert()
                End If
            End With
        End If
    End Function

    ''' <summary>
    ''' Does the same for the related-document book and its ObjectoImpDR field. It uses its own
    ''' placement values and applies the same rule: the column is added and the record inserted only
    ''' when Id_Dato01 is 0.
    ''' </summary>
    Private Function CheckFieldsHeaderComPagDocRel(ByVal BookName As String, ByVal TemplateId As Integer) As Integer
        Dim TableSchema As DataTable = GetHeaderTableSchema(BookName)
        Dim newFields As String = ""
        Dim templateField As String
        Dim templateFieldDefinition As String
        Dim templateFieldDoc As String

        Dim Script As String

        Script = "SELECT CAST(SERVERPROPERTY('productversion') AS VARCHAR)"

        Dim V As String
        Try
            V = SqlHelper.ExecuteScalar(Script, Config.SystemConnectionString, 9999)
        Catch ex As Exception
            ' Ignoring exception
        End Try

        Dim oTemplateField As CLS_DOC_GRL01
        Dim aTemplateField As CLS_DOC_GRL01()
        Dim TemplateFieldLetter As String
        Dim oBL As New CLS_Template
        ' An empty last letter from the template is replaced by "A" before moving to the next one.
        TemplateFieldLetter = oBL.GetLastLetter(TemplateId)
        If (String.IsNullOrEmpty(TemplateFieldLetter)) Then
            TemplateFieldLetter = "A"
        End If
        TemplateFieldLetter = CLS_AlphaNumericCodes.GetNextLetter(TemplateFieldLetter)
        Dim ConfBL As New CLS_GeneralConfigBAL
        Dim oGralConfig As CLS_GeneralConfigInfo = ConfBL.GetGeneralConfig()
        ' Same guard as the payment book: no schema columns, or a TemplateId of 0 or less, skips
        ' all work.
        If TableSchema IsNot Nothing AndAlso TableSchema.Columns.Count > 0 AndAlso TemplateId > 0 Then


            'CAMPO: OBJETOIMPDR
            templateField = "ObjetoImpDR"
            templateFieldDefinition = "[" + templateField + "] " + "nvarchar(100)"
            templateFieldDoc = "Si el pago del documento relacionado es objeto o no de impuesto"

            If Not TableSchema.Columns.Contains(templateField) Then
                newFields += IIf(newFields.Trim = "", templateFieldDefinition, ", " & templateFieldDefinition)
            End If

            oTemplateField = New CLS_DOC_GRL01
            oTemplateField.Nombre = templateField
            oTemplateField.Cve_Doc = TemplateId
            ' Lookup and reuse follow the same rule as in CheckFieldsHeaderComPagPag: the first
            ' match wins, otherwise a new record is used.
            aTemplateField = CLS_DOC_GRL01.SimpleHelp_FindBy(oTemplateField)
            If (aTemplateField Is Nothing OrElse aTemplateField.Length = 0) Then
                oTemplateField = New CLS_DOC_GRL01
            Else
                oTemplateField = aTemplateField(0)
            End If

            With oTemplateField
                .C_Dato = 0
                .Cmp_Binding = ""
                .Coord_X = 5
                .Coord_Y = 240
                .Cve_Doc = TemplateId
                .Dato_Gen = templateField
                .O_Dato = "0"
                .Documentacion = templateFieldDoc
                .F_Obs = "0"
                .Idx_Tab = 4
                .Llave = "No"
                .Longitud = 100
                .Nombre = templateField
                .Oculto = "No"
                .Plantilla = TemplateId
                .Rel_Def = "0"
                .Tab_Bng = 0
                .Tipo_Sec = "E"
                .Width = 200
                .ActualizaChecka = "Si"
                .Nom_Col = templateField
                ' A matched record with a nonzero Id_Dato01 is left unsaved here, as in the
                ' payment-book routine.
                If .Id_Dato01 = 0 Then
                    Try
                        If (Not String.IsNullOrWhiteSpace(templateFieldDefinition)) AndAlso Not TableSchema.Columns.Contains(templateField) Then
                            Dim oTpl As New CLS_MAESTRA() With {
                                        .ConnectionString = Me.ConnectionString
                                    }
                            Dim TablaNombre As String = oTpl.GetHeaderTableName(BookName)
                            ' As above, the column is added only when the schema lacks it.
                            Script = String.Format("ALTER TABLE {0} ADD {1}", TablaNombre, templateFieldDefinition)
                            SqlHelper.ExecuteNonQuery(Script, Config.SystemConnectionString, 9999)
                        End If
                    Catch ex As Exception
                        ' Failures carry the script text and the original message, so the failing
                        ' statement can be rerun by hand.
                        Throw New Exception(String.Format("Error: Al intentar ejecutar el siguiente script: {0}{1}{2}", Script, vbNewLine, ex.Message))
                    End Try
                    ' The template record is inserted after the column step, so a failed ALTER
                    ' leaves no new record.
                    .Insert()
                End If
            End With
        End If


    End Function

End Class
End Namespace
