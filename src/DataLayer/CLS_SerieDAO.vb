Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL

Namespace DataLayer
''' <summary>
''' Data access for invoice series stored as an eBOOK document book. Each series is a header row
''' holding num_doc, the series name, the next folio and flags, with detail rows holding its
''' approved folio ranges. Table names are not hard-coded: methods resolve them from a book name
''' through CLS_MAESTRA. The lookups fill a CLS_SerieInfo in three steps: header, then range list,
''' then the selected range.
''' </summary>
Public Class CLS_SerieDAO
    Inherits CLS_BaseDataObject

#Region "Constants"
    ''' <summary>
    ''' Book name handed to CLS_MAESTRA.GetHeaderTableName and GetDetailTableName to find the
    ''' physical header and detail tables. It is declared without As, so its type is inferred as
    ''' String from the literal.
    ''' </summary>
    Private Const m_BookNamePrefix = "eFact_Folios"
    ''' <summary>
    ''' Table queried directly, without book name resolution, by the SAT folio methods near the end
    ''' of the class.
    ''' </summary>
    Private Const SatFoliosTableName As String = "SATfolios"

#End Region

#Region "Properties"
    ''' <summary>
    ''' Exposes the book name to other classes. It is declared without a type, so callers receive it
    ''' as Object. GetSeriesPAG resolves its table through this property.
    ''' </summary>
    Public Shared ReadOnly Property BookName
        Get
            Return m_BookNamePrefix
        End Get
    End Property
#End Region

#Region "Methods"

    ''' <summary>
    ''' Creates a new series document from the header fields of SerieInfo plus one detail row per
    ''' folio range. It then stores the new document id in SerieInfo.Id and returns it.
    ''' </summary>
    Public Function Insert(SerieInfo As CLS_SerieInfo) As Integer
        Try
            ' Each CLS_FieldValues pairs a column name, its value as a string and a numeric code
            ' that is passed through to the book layer unchanged.
            Dim headerfieldValues As List(Of CLS_FieldValues) = New List(Of CLS_FieldValues)()
            With SerieInfo
                ' Serie must not be Nothing because Trim is called on it. The trimmed name is what
                ' gets stored, so the lookups that compare against a trimmed series still find it.
                headerfieldValues.Add(New CLS_FieldValues("Series", CStr(IIf(IsDBNull(.Serie.Trim), String.Empty, .Serie.Trim)), 0))
                ' A new series starts numbering at its FirstFolio, because that value becomes the
                ' stored NextFolio. With FirstFolio 1, the first folio handed out by
                ' GetFolioNumber is 1.
                headerfieldValues.Add(New CLS_FieldValues("NextFolio", CStr(.FirstFolio), 3))
                headerfieldValues.Add(New CLS_FieldValues("Rfc", .Rfc, 0))
                headerfieldValues.Add(New CLS_FieldValues("OperationType", CStr(.OperationType), 3))
                headerfieldValues.Add(New CLS_FieldValues("BookId", CStr(.BookId), 3))
                ' Booleans are written as 1 or 0; GetSerieHeader reads them back with CBool.
                headerfieldValues.Add(New CLS_FieldValues("Active", CStr(IIf(.Active, 1, 0)), 3))
                headerfieldValues.Add(New CLS_FieldValues("IsRetencion", CStr(IIf(.IsRetencion, 1, 0)), 3))
                headerfieldValues.Add(New CLS_FieldValues("TimbraFactura", .TimbraFactura, 0))
                headerfieldValues.Add(New CLS_FieldValues("OmitirFactura", CStr(.OmitirFactura), 0))
            End With

            ' Holds one inner list per folio range; the book layer receives them as the document's
            ' detail rows in the order of SerieInfo.Folios.
            Dim detailfieldValues As List(Of List(Of CLS_FieldValues)) = New List(Of List(Of CLS_FieldValues))()
            Dim fieldDetailValues As List(Of CLS_FieldValues)
            For Each dt In SerieInfo.Folios
                fieldDetailValues = New List(Of CLS_FieldValues)()
                With dt
                    fieldDetailValues.Add(New CLS_FieldValues("ApprovalNumber", CStr(.ApprovalNumber), 3))
                    fieldDetailValues.Add(New CLS_FieldValues("ApprovalYear", CStr(.ApprovalYear), 3))
                    fieldDetailValues.Add(New CLS_FieldValues("FirstFolio", CStr(.FirstFolio), 3))
                    fieldDetailValues.Add(New CLS_FieldValues("LastFolio", CStr(.LastFolio), 3))
                    fieldDetailValues.Add(New CLS_FieldValues("SerialKey", .SerialKey, 0))
                    fieldDetailValues.Add(New CLS_FieldValues("XmlFolios", .XmlFolios, 0))
                End With
                detailfieldValues.Add(fieldDetailValues)
            Next

            ' Header and details go in one call. The returned integer is the document's num_doc,
            ' the same key that GetSerieHeader later reads into Id and that GetSerieFolios uses to
            ' fetch the ranges.
            Dim BookId As Integer = Functions.InsertinBook(m_BookNamePrefix, headerfieldValues, detailfieldValues, ConnectionString)
            SerieInfo.Id = BookId

            ' Only for an empty series name, the Series field of the just-created document is
            ' written again with that empty value, through an update that carries no detail rows.
            If (SerieInfo.Serie = String.Empty) Then
                Dim seriesValues As New List(Of CLS_FieldValues)
                seriesValues.Add(New CLS_FieldValues("Series", SerieInfo.Serie, 0))
                LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(m_BookNamePrefix, seriesValues, Nothing, BookId, ConnectionString)
            End If

            Return BookId
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the series document identified by SerieInfo.Id and returns the value from
    ''' UpdateinBook. Unlike Insert, it writes NextFolio as held in SerieInfo and leaves Active and
    ''' IsRetencion out of the header.
    ''' </summary>
    Public Function Update(SerieInfo As CLS_SerieInfo) As Integer
        Try
            Dim headerfieldValues As List(Of CLS_FieldValues) = New List(Of CLS_FieldValues)()
            With SerieInfo
                headerfieldValues.Add(New CLS_FieldValues("Series", CStr(IIf(IsDBNull(.Serie.Trim), "", .Serie.Trim)), 0))
                headerfieldValues.Add(New CLS_FieldValues("NextFolio", CStr(.NextFolio), 3))
                headerfieldValues.Add(New CLS_FieldValues("Rfc", .Rfc, 0))
                headerfieldValues.Add(New CLS_FieldValues("OperationType", CStr(.OperationType), 3))
                headerfieldValues.Add(New CLS_FieldValues("BookId", CStr(.BookId), 3))
                headerfieldValues.Add(New CLS_FieldValues("TimbraFactura", .TimbraFactura, 0))
                headerfieldValues.Add(New CLS_FieldValues("OmitirFactura", CStr(.OmitirFactura), 0))
            End With
            ' Detail rows are rebuilt in full from SerieInfo.Folios, with the same columns as
            ' Insert except XmlFolios.
            Dim detailfieldValues As List(Of List(Of CLS_FieldValues)) = New List(Of List(Of CLS_FieldValues))()
            Dim fieldDetailValues As List(Of CLS_FieldValues)
            For Each dt In SerieInfo.Folios
                fieldDetailValues = New List(Of CLS_FieldValues)()
                With dt
                    fieldDetailValues.Add(New CLS_FieldValues("ApprovalNumber", CStr(.ApprovalNumber), 3))
                    fieldDetailValues.Add(New CLS_FieldValues("ApprovalYear", CStr(.ApprovalYear), 3))
                    fieldDetailValues.Add(New CLS_FieldValues("FirstFolio", CStr(.FirstFolio), 3))
                    fieldDetailValues.Add(New CLS_FieldValues("LastFolio", CStr(.LastFolio), 3))
                    fieldDetailValues.Add(New CLS_FieldValues("SerialKey", .SerialKey, 0))
                End With
                detailfieldValues.Add(fieldDetailValues)
            Next
            Dim DocId As Integer = Functions.UpdateinBook(m_BookNamePrefix, headerfieldValues, detailfieldValues, SerieInfo.Id, ConnectionString)
            Return DocId
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Finds the series whose trimmed name equals SerieName, using the instance ConnectionString.
    ''' Returns Nothing when no header row with num_doc &gt; 0 matches. Otherwise it returns the
    ''' header, all its folio ranges, and the range that contains NextFolio.
    ''' </summary>
    Public Function GetSerieBySerie(SerieName As String) As CLS_SerieInfo
        Try
            Dim book As CLS_MAESTRA = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim headerTableName As String = book.GetHeaderTableName(m_BookNamePrefix)
            ' Single quotes in the name are doubled so the value stays inside the SQL literal. The
            ' isnull and the trims let a NULL series match an empty or blank SerieName.
            Dim strSQL As String = String.Format("select * from {0} where num_doc>0 and (ltrim(rtrim(isnull(series,'')))='{1}');", headerTableName.Trim(), SerieName.Trim().Replace("'", "''"))
            Dim dt As DataTable = SqlHelper.ExecuteDatatable(strSQL, ConnectionString)
            Dim serieInfo As CLS_SerieInfo = Nothing
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' If several rows share the name, only the first one returned is used.
                Dim dr As DataRow = dt.Rows(0)
                serieInfo = GetSerieHeader(serieInfo, dr)
                GetSerieFolios(serieInfo)
                ' Passing NextFolio selects the range the next folio will fall in. GetSerieRange
                ' throws if Folios is Nothing.
                GetSerieRange(serieInfo, serieInfo.NextFolio)
            End If
            Return serieInfo
        Catch ex As Exception
            ' Any failure, including the "no active ranges" error from GetSerieRange, surfaces as
            ' a new Exception whose message is prefixed with the method name.
            Throw New Exception(String.Format("CLS_SerieDAO.GetSerieBySerie: {0}", ex.Message))
        End Try

    End Function
    ''' <summary>
    ''' Same lookup as the single-argument overload, but the header query runs against the given
    ''' connection string. The folio ranges are still loaded by GetSerieFolios, which uses the
    ''' instance ConnectionString.
    ''' </summary>
    Public Function GetSerieBySerie(SerieName As String, connectionString_ As String) As CLS_SerieInfo
        Try
            Dim MyconnectionString As String = connectionString_
            Dim book As CLS_MAESTRA = New CLS_MAESTRA With {.ConnectionString = MyconnectionString}
            Dim headerTableName As String = book.GetHeaderTableName(m_BookNamePrefix)
            Dim strSQL As String = String.Format("select * from {0} where (num_doc>0)and(ltrim(rtrim(isnull(series,'')))='{1}');", headerTableName, SerieName.Trim().Replace("'", "''"))
            Dim dt As DataTable = SqlHelper.ExecuteDatatable(strSQL, MyconnectionString)
            Dim serieInfo As CLS_SerieInfo = Nothing
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim dr As DataRow = dt.Rows(0)
                serieInfo = GetSerieHeader(serieInfo, dr)
                GetSerieFolios(serieInfo)
                GetSerieRange(serieInfo, serieInfo.NextFolio)
            End If
            Return serieInfo
        Catch ex As Exception
            Throw New Exception(String.Format("CLS_SerieDAO.GetSerieBySerie: {0}", ex.Message))
        End Try

    End Function

    ''' <summary>
    ''' Maps one header row onto SerieInfo, creating it when Nothing, and returns it. Each NULL
    ''' column gets a default: Id 0, Rfc and TimbraFactura empty, OperationType 1, Active False,
    ''' NextFolio 1, BookId 0, IsRetencion False, OmitirFactura True.
    ''' </summary>
    Private Function GetSerieHeader(SerieInfo As CLS_SerieInfo, Row As DataRow) As CLS_SerieInfo
        If SerieInfo Is Nothing Then
            SerieInfo = New CLS_SerieInfo
        End If
        SerieInfo.Id = CInt(IIf(Not IsDBNull(Row("num_doc")), Row("num_doc"), 0))
        SerieInfo.Rfc = CStr(IIf(Not IsDBNull(Row("rfc")), Row("rfc"), ""))
        ' The stored integer is cast to the TypeCFD enum; a NULL becomes enum value 1.
        SerieInfo.OperationType = CType(IIf(Not IsDBNull(Row("operationtype")), Row("operationtype"), 1), TypeCFD)
        ' Series is trimmed on read, matching the trimmed comparison used by the name lookups.
        SerieInfo.Serie = CStr(IIf(Not IsDBNull(Row("series")), Row("series").ToString.Trim, ""))
        SerieInfo.Active = CBool(IIf(Not IsDBNull(Row("active")), Row("active"), False))
        SerieInfo.NextFolio = CLng(IIf(Not IsDBNull(Row("nextFolio")), Row("nextFolio"), 1))
        SerieInfo.BookId = CInt(IIf(Not IsDBNull(Row("BookId")), Row("BookId"), 0))
        SerieInfo.IsRetencion = CBool(IIf(Not IsDBNull(Row("IsRetencion")), Row("IsRetencion"), 0))
        SerieInfo.TimbraFactura = CStr(IIf(Not IsDBNull(Row("TimbraFactura")), Row("TimbraFactura"), ""))
        SerieInfo.OmitirFactura = CBool(IIf(Not IsDBNull(Row("OmitirFactura")), Row("OmitirFactura"), True))
        Return SerieInfo
    End Function

    ''' <summary>
    ''' Copies onto SerieInfo the approval data and bounds of the folio range that FolioNumber falls
    ''' in, and stretches LastFolio to the highest LastFolio seen. A FolioNumber of 0 means use
    ''' NextFolio. It throws when SerieInfo or its Folios is Nothing; an empty Folios list leaves
    ''' SerieInfo unchanged.
    ''' </summary>
    Private Sub GetSerieRange(SerieInfo As CLS_SerieInfo, FolioNumber As Long)
        If SerieInfo IsNot Nothing Then
            If SerieInfo.Folios IsNot Nothing Then
                For Each dt In SerieInfo.Folios
                    ' The check sits inside the loop but changes FolioNumber at most once, because
                    ' after the first pass it is no longer 0 unless NextFolio is 0.
                    If FolioNumber = 0 Then
                        FolioNumber = SerieInfo.NextFolio
                    End If
                    ' A range matches when FirstFolio <= FolioNumber and LastFolio >= FolioNumber
                    ' - 1, so a folio one past a range's end still matches it. With ranges 1-100
                    ' and 101-200 and FolioNumber 101, both match; the later one is copied last,
                    ' leaving 101-200.
                    If dt IsNot Nothing And dt.FirstFolio <= FolioNumber And dt.LastFolio >= FolioNumber - 1 Then
                        SerieInfo.ApprovalNumber = dt.ApprovalNumber
                        SerieInfo.ApprovalYear = dt.ApprovalYear
                        SerieInfo.FirstFolio = dt.FirstFolio
                        SerieInfo.LastFolio = dt.LastFolio
                        SerieInfo.SerialKey = dt.SerialKey
                        SerieInfo.XmlFolios = dt.XmlFolios
                    End If

                    ' Runs for every range, matched or not. With FolioNumber 50 and ranges 1-100
                    ' then 101-200, the first range is copied. The second does not match, but
                    ' since 100 < 200, LastFolio becomes 200 and FirstFolio becomes 50. The result
                    ' spans 50-200 with the approval data of 1-100.
                    If SerieInfo.LastFolio < dt.LastFolio Then
                        SerieInfo.LastFolio = dt.LastFolio
                        SerieInfo.FirstFolio = FolioNumber
                    End If
                Next
            Else
                ' Thrown with a message saying the series has no active ranges; the public lookups
                ' wrap it with their own prefix.
                Throw New Exception("La serie especificada no tiene rangos activos. Favor de revisar con su administrador del sistema.")
            End If
        Else
            Throw New Exception("No recibí los datos de la serie a cargar.")
        End If

    End Sub

    ''' <summary>
    ''' Reads a series inside the caller's transaction. Unless Re_Timbrar is True, it also reserves
    ''' a folio on that series through GetFolioNumber in the same transaction. NextFolio is replaced
    ''' by the reserved folio, or 0 when Re_Timbrar is True, before the range is selected with
    ''' FolioNumber.
    ''' </summary>
    Public Function GetSerieFolio(SerieName As String, FolioNumber As String, Transaction As CLS_SqlCommandWithTransaction, Optional Re_Timbrar As Boolean = False) As CLS_SerieInfo
        Try
            Dim book As CLS_MAESTRA = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim headerTableName As String = book.GetHeaderTableName(m_BookNamePrefix)
            Dim strSQL As String = String.Format("select * from {0} where (num_doc>0)and(ltrim(rtrim(isnull(series,'')))='{1}');", headerTableName, SerieName.Trim().Replace("'", "''"))
            ' Reading through the transaction keeps this query and the folio update in
            ' GetFolioNumber on the same connection and transaction.
            Dim dt As DataTable = Transaction.ExecuteDatable(strSQL)
            Dim serieInfo As CLS_SerieInfo = Nothing
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim dr As DataRow = dt.Rows(0)
                serieInfo = GetSerieHeader(serieInfo, dr)
                Dim FolioActual As Long = 0
                If Re_Timbrar = False Then
                    FolioActual = GetFolioNumber(serieInfo.Serie, FolioNumber, Transaction)
                End If
                ' This is set before GetSerieRange so that a FolioNumber of "0" falls back to the
                ' folio just reserved. Example: with a stored NextFolio of 57 and FolioNumber "0",
                ' GetFolioNumber moves the table to 58 and returns 57, and the range containing 57
                ' is selected.
                serieInfo.NextFolio = FolioActual
                GetSerieFoliosWithTransact(serieInfo, Transaction)
                ' FolioNumber is a String here and is converted implicitly to Long for
                ' GetSerieRange, so a non-numeric value throws.
                GetSerieRange(serieInfo, FolioNumber)

            End If
            Return serieInfo
        Catch ex As Exception
            Throw New Exception(String.Format("CLS_SerieDAO.GetSerieBySerie: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Reserves a folio for a series in one SQL batch run through Transact, and returns it. The
    ''' function is declared without a return type, so callers get the Long boxed as Object.
    ''' </summary>
    Public Function GetFolioNumber(Serie As String, FolioNumber As String, Transact As CLS_SqlCommandWithTransaction)
        Dim book As CLS_MAESTRA = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
        Dim headerTableName As String = book.GetHeaderTableName(m_BookNamePrefix)
        ' Quotes are doubled but the name is not trimmed, and the batch compares IsNull(Series,'')
        ' exactly, so Serie must match the stored value as it is.
        Dim safeSerie As String = Replace(Serie, "'", "''")
        Dim SQL As New StringBuilder
        SQL.AppendFormat("declare @FolioNumber bigint {0}", vbCrLf)
        SQL.AppendFormat("declare @FolioActual bigint {0}", vbCrLf)
        ' CLng runs in VB before the batch is sent, so a non-numeric FolioNumber throws here.
        SQL.AppendFormat("set @FolioNumber = {1} {0}", vbCrLf, CLng(FolioNumber))
        ' @FolioActual holds NextFolio as it was before any update; the automatic branch returns
        ' it.
        SQL.AppendFormat("set @FolioActual = (Select NextFolio from {1} where IsNull(Series,'') = '{2}' AND NUM_DOC > 0) {0}", vbCrLf, headerTableName, safeSerie)
        ' The whole IF/ELSE below runs only when a header row with num_doc > 0 exists for the
        ' series; otherwise the batch selects nothing.
        SQL.AppendFormat("If exists (select num_doc from {1} where IsNull(Series,'') = '{2}' AND NUM_DOC > 0) {0}", vbCrLf, headerTableName, safeSerie)
        ' A positive FolioNumber is an explicit folio and is returned as given. Example with
        ' NextFolio 57: FolioNumber 60 returns 60 and moves NextFolio to 61, while FolioNumber 40
        ' returns 40 and leaves NextFolio at 57.
        SQL.AppendFormat("If @FolioNumber > 0 {0}", vbCrLf)
        SQL.AppendFormat("Begin {0}", vbCrLf)
        SQL.AppendFormat("If @FolioNumber >= @FolioActual {0}", vbCrLf)
        SQL.AppendFormat("Begin {0}", vbCrLf)
        SQL.AppendFormat("Update {1} set NextFolio = @FolioNumber + 1 where IsNull(Series,'') = '{2}' {0}", vbCrLf, headerTableName, safeSerie)
        SQL.AppendFormat("End {0}", vbCrLf)

        SQL.AppendFormat("Select @FolioNumber As [Folio]", vbCrLf)
        SQL.AppendFormat("End {0}", vbCrLf)
        ' A FolioNumber of 0 or below takes the next folio automatically: with NextFolio 57, the
        ' batch returns 57 and leaves 58 stored.
        SQL.AppendFormat("Else {0}", vbCrLf)
        SQL.AppendFormat("Begin {0}", vbCrLf)
        SQL.AppendFormat("Update {1} set NextFolio = NextFolio + 1 where IsNull(Series,'') = '{2}' {0}", vbCrLf, headerTableName, safeSerie)
        SQL.AppendFormat("Select @FolioActual As [Folio] {0}", vbCrLf)
        SQL.AppendFormat("End {0}", vbCrLf)

        ' The single Folio value selected by the batch is converted with CLng.
        Return CLng(Transact.ExecuteScalar(SQL.ToString()))
    End Function
    ''' <summary>
    ''' Returns the active series whose operation type description is exactly "RECIBOS DE NOMINA",
    ''' looking up each series' type through CLS_TipoComprobanteDAO, one call per series. It returns
    ''' Nothing, not an empty list, when there are no active series at all.
    ''' </summary>
    Public Function GetSeriesReciboNET() As List(Of CLS_SerieInfo)
        Try
            Dim myList As List(Of CLS_SerieInfo) = New List(Of CLS_SerieInfo)
            Dim mylistR As List(Of CLS_SerieInfo) = New List(Of CLS_SerieInfo)
            myList = GetSeries()
            If myList IsNot Nothing AndAlso myList.Count > 0 Then
                Dim sTDao As New CLS_TipoComprobanteDAO
                For Each s In myList
                    Dim sTR As New CLS_TipoComprobanteInfo
                    sTR = sTDao.GetTipoComprobante(s.OperationType)
                    Select Case sTR.Descripcion
                        Case "RECIBOS DE NOMINA"
                            mylistR.Add(s)
                    End Select
                Next
                Return mylistR
            End If
        Catch ex As Exception
            ' The rethrown exception keeps only the original message.
            Throw New Exception(ex.Message)
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' Transaction-bound variant of GetSerieBySerie: both the header and the folio ranges are read
    ''' through the given CLS_SqlCommandWithTransaction, and the range containing NextFolio is
    ''' selected. The parameter shares its name with its type.
    ''' </summary>
    Public Function GetSerieBySerie(SerieName As String, CLS_SqlCommandWithTransaction As CLS_SqlCommandWithTransaction) As CLS_SerieInfo
        Try
            Dim book As CLS_MAESTRA = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim headerTableName As String = book.GetHeaderTableName(m_BookNamePrefix)
            Dim strSQL As String = String.Format("select * from {0} where (num_doc>0)and(ltrim(rtrim(isnull(series,'')))='{1}');", headerTableName, SerieName.Trim().Replace("'", "''"))
            Dim dt As DataTable = CLS_SqlCommandWithTransaction.ExecuteDatable(strSQL)
            Dim serieInfo As CLS_SerieInfo = Nothing
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim dr As DataRow = dt.Rows(0)
                serieInfo = GetSerieHeader(serieInfo, dr)
                GetSerieFoliosWithTransact(serieInfo, CLS_SqlCommandWithTransaction)
                GetSerieRange(serieInfo, serieInfo.NextFolio)
            End If
            Return serieInfo
        Catch ex As Exception
            Throw New Exception(String.Format("CLS_SerieDAO.GetSerieBySerie: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Like GetSerieBySerie, but the range is chosen for FolioNumber instead of NextFolio. Passing
    ''' 0 falls back to NextFolio inside GetSerieRange.
    ''' </summary>
    Public Function GetSerieBySerieFolio(SerieName As String, FolioNumber As Long) As CLS_SerieInfo
        Try
            Dim book As CLS_MAESTRA = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim headerTableName As String = book.GetHeaderTableName(m_BookNamePrefix)
            Dim strSQL As String = String.Format("select * from {0} where (num_doc>0)and(ltrim(rtrim(isnull(series,'')))='{1}');", headerTableName, SerieName.Trim().Replace("'", "''"))
            Dim dt As DataTable = SqlHelper.ExecuteDatatable(strSQL, ConnectionString)
            Dim serieInfo As CLS_SerieInfo = Nothing
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim dr As DataRow = dt.Rows(0)
                serieInfo = GetSerieHeader(serieInfo, dr)
                GetSerieFolios(serieInfo)
                GetSerieRange(serieInfo, FolioNumber)
            End If
            Return serieInfo
        Catch ex As Exception
            Throw New Exception(String.Format("CLS_SerieDAO.GetSerieBySerieFolio: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Appends one CLS_FoliosInfo per detail row of document SerieInfo.Id to SerieInfo.Folios,
    ''' which must already be a list. Each call appends, so calling it twice on the same object
    ''' duplicates the ranges. It is declared without a return type and returns Nothing; the result
    ''' is the change to SerieInfo.
    ''' </summary>
    Private Function GetSerieFolios(SerieInfo As CLS_SerieInfo)
        Try
            Dim book As CLS_MAESTRA = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim detailTableName As String = book.GetDetailTableName(m_BookNamePrefix)
            Dim strSQL As String = String.Format("select * from {0} where (num_doc>0)and(num_doc={1});", detailTableName, SerieInfo.Id)
            Dim dt As DataTable = SqlHelper.ExecuteDatatable(strSQL, ConnectionString)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim serieFoliosInfo As CLS_FoliosInfo
                For Each dr As DataRow In dt.Rows
                    serieFoliosInfo = New CLS_FoliosInfo
                    ' Apart from serialKey and XmlFolios, columns are converted without NULL
                    ' checks, so a NULL number in a detail row throws.
                    serieFoliosInfo.Id = CInt(dr("idDet"))
                    serieFoliosInfo.ApprovalNumber = CInt(dr("approvalNumber"))
                    serieFoliosInfo.ApprovalYear = CInt(dr("approvalYear"))
                    serieFoliosInfo.FirstFolio = CLng(dr("firstFolio"))
                    serieFoliosInfo.LastFolio = CLng(dr("lastFolio"))
                    serieFoliosInfo.SerialKey = CStr(IIf(IsDBNull(dr("serialKey")), "", dr("serialKey")))
                    serieFoliosInfo.XmlFolios = CStr(IIf(IsDBNull(dr("XmlFolios")), "", dr("XmlFolios")))
                    SerieInfo.Folios.Add(serieFoliosInfo)
                Next
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Same mapping as GetSerieFolios, but the detail query runs through the given transaction, so
    ''' it also sees rows written earlier in that transaction.
    ''' </summary>
    Private Function GetSerieFoliosWithTransact(SerieInfo As CLS_SerieInfo, Transaction As CLS_SqlCommandWithTransaction)
        Try
            Dim book As CLS_MAESTRA = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim detailTableName As String = book.GetDetailTableName(m_BookNamePrefix)
            Dim strSQL As String = String.Format("select * from {0} where (num_doc>0)and(num_doc={1});", detailTableName, SerieInfo.Id)
            Dim dt As DataTable = Transaction.ExecuteDatable(strSQL)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim serieFoliosInfo As CLS_FoliosInfo
                For Each dr As DataRow In dt.Rows
                    serieFoliosInfo = New CLS_FoliosInfo
                    serieFoliosInfo.Id = CInt(dr("idDet"))
                    serieFoliosInfo.ApprovalNumber = CInt(dr("approvalNumber"))
                    serieFoliosInfo.ApprovalYear = CInt(dr("approvalYear"))
                    serieFoliosInfo.FirstFolio = CLng(dr("firstFolio"))
                    serieFoliosInfo.LastFolio = CLng(dr("lastFolio"))
                    serieFoliosInfo.SerialKey = CStr(IIf(IsDBNull(dr("serialKey")), "", dr("serialKey")))
                    serieFoliosInfo.XmlFolios = CStr(IIf(IsDBNull(dr("XmlFolios")), "", dr("XmlFolios")))
                    SerieInfo.Folios.Add(serieFoliosInfo)
                Next
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the raw header rows of all active series (Active = 1, num_doc &gt; 0); GetSeries
    ''' maps them to objects.
    ''' </summary>
    Public Function GetSeriesTable() As DataTable
        Try
            Dim book As CLS_MAESTRA = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim headerTableName As String = book.GetHeaderTableName(m_BookNamePrefix)
            Dim strSQL As String = String.Format("select * from {0} where (num_doc>0) and (Active=1)", headerTableName)
            Dim dt As DataTable = SqlHelper.ExecuteDatatable(strSQL, ConnectionString)
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Function GetSeriesComprobantesTables() As DataTable
        Try
            Dim book As CLS_MAESTRA = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim headerTableName As String = book.GetHeaderTableName(m_BookNamePrefix)
            ' Same as GetSeriesTable but excludes retention series; ISNULL treats a NULL
            ' IsRetencion as not retention.
            Dim strSQL As String = String.Format("select * from {0} where (num_doc>0) and (Active=1) and (ISNULL(IsRetencion,0)<>1)", headerTableName)
            Dim dt As DataTable = SqlHelper.ExecuteDatatable(strSQL, ConnectionString)
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Keeps only series that have a row in the user-series book whose serie equals the series
    ''' name. Filtro is inserted verbatim as the first WHERE condition, so it must be a complete SQL
    ''' predicate that uses the aliases s and us.
    ''' </summary>
    Public Function GetSeriesComprobantesTables(Filtro As String) As DataTable
        Try
            Dim book As CLS_MAESTRA = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim headerTableName As String = book.GetHeaderTableName(m_BookNamePrefix)
            Dim headerTableSUS As String = book.GetHeaderTableName(CLS_UserSerieDAO.m_BookNamePrefix)
            Dim strSQL As String = String.Format("select s.* from {0} s inner join {1} us on s.series=us.serie where {2} and (s.num_doc>0) and (s.Active=1) and (ISNULL(s.IsRetencion,0)<>1)", headerTableName, headerTableSUS, Filtro)
            Dim dt As DataTable = SqlHelper.ExecuteDatatable(strSQL, ConnectionString)
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns all detail rows with num_doc &gt; 0 for every series, read through the base class
    ''' ExecuteDatatable rather than SqlHelper.
    ''' </summary>
    Public Function GetSeriesDetailsTable() As DataTable
        Try
            Dim strSQL As String
            Dim book As CLS_MAESTRA = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim detailTableName As String = book.GetDetailTableName(m_BookNamePrefix)
            strSQL = String.Format("select * from {0} where (num_doc>0)", detailTableName)
            Dim dt As DataTable = ExecuteDatatable(strSQL, Nothing, Nothing)
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Builds a header-only list of active series: Folios and the range fields are not loaded. An
    ''' empty table yields an empty list.
    ''' </summary>
    Public Function GetSeries() As List(Of CLS_SerieInfo)
        Try
            Dim mySerieList As New List(Of CLS_SerieInfo)
            Dim serieInfo As CLS_SerieInfo = Nothing
            Dim dt As DataTable = GetSeriesTable()
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    serieInfo = New CLS_SerieInfo
                    serieInfo = GetSerieHeader(serieInfo, dr)
                    mySerieList.Add(serieInfo)
                Next
            End If
            Return mySerieList
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Schema maintenance over every active non-retention series, applied to each series' own
    ''' detail table. It drops any default constraint on column GeneraISH, then changes that column
    ''' to FLOAT if it exists. It returns the outcome for the last series only, and False when there
    ''' are none.
    ''' </summary>
    Public Function UpdateGeneraISHFieldFromTable() As Boolean
        Try
            Dim book As CLS_MAESTRA = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim serieInfoList As List(Of CLS_SerieInfo) = GetSeriesComprobantes()
            Dim strSQL = String.Empty
            Dim result As Boolean
            For Each item In serieInfoList
                ' Here the detail table is resolved from the series' BookId instead of from
                ' m_BookNamePrefix.
                Dim tableName = book.GetDetailTableName(item.BookId)
                ' A String array is passed as String.Format's argument array, so {0} in each line
                ' below is the table name.
                Dim param() As String = {tableName}
                Dim SQL_ = New StringBuilder
                SQL_.AppendLine(String.Format("DECLARE @Val VARCHAR(50); "))
                SQL_.AppendLine(String.Format("SET @Val='' ", param))
                ' SQL Server will not alter a column while a default constraint is bound to it, so
                ' the constraint is looked up by column and dropped first. @Val stays '' when
                ' there is no constraint, OBJECT_ID('') is NULL, and the drop is skipped.
                SQL_.AppendLine(String.Format("SELECT @Val = name FROM sys.default_constraints WHERE parent_object_id = object_id(N'{0}') AND col_name(parent_object_id, parent_column_id) = 'GeneraISH';", param))
                SQL_.AppendLine(String.Format("IF OBJECT_ID(@Val) IS NOT NULL "))
                SQL_.AppendLine(String.Format("BEGIN "))
                ' The constraint name is only known at run time, so the ALTER TABLE runs as
                ' dynamic SQL.
                SQL_.AppendLine(String.Format("EXECUTE ('ALTER TABLE {0} DROP CONSTRAINT ' + @Val) ", param))
                SQL_.AppendLine(String.Format("END; "))
                SQL_.AppendLine(String.Format("IF EXISTS ("))
                SQL_.AppendLine(String.Format("SELECT * "))
                SQL_.AppendLine(String.Format("FROM INFORMATION_SCHEMA.COLUMNS "))
                SQL_.AppendLine(String.Format("WHERE COLUMN_NAME = 'GeneraISH' and TABLE_NAME='{0}'", param))
                SQL_.AppendLine(String.Format(") "))
                SQL_.AppendLine(String.Format("BEGIN"))
                SQL_.AppendLine(String.Format("ALTER TABLE {0} ALTER COLUMN GeneraISH FLOAT ", param))
                SQL_.AppendLine(String.Format("END;"))

                ' True when the batch reports a non-zero count; each series overwrites the result
                ' of the previous one.
                result = SqlHelper.ExecuteNonQuery(SQL_.ToString(), ConnectionString) <> 0
                strSQL = String.Empty
            Next
            Return result
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' For each active non-retention series, removes the GeneraISH field definition from the
    ''' template that dbCONF_BLOQ links to the series' BookId. The result follows the same rule as
    ''' UpdateGeneraISHFieldFromTable: last series only, and False when there are none.
    ''' </summary>
    Public Function DeleteUnnecessaryFieldsFromTemplate() As Boolean
        Dim serieInfoList As List(Of CLS_SerieInfo) = GetSeriesComprobantes()
        Dim strSQL = String.Empty
        Dim result As Boolean
        Try
            For Each item In serieInfoList
                Dim SQL_ = New StringBuilder
                SQL_.AppendLine(String.Format("DECLARE @IdPlantilla INT; "))
                ' If no dbCONF_BLOQ row matches, @IdPlantilla stays NULL and the DELETE below
                ' matches no rows.
                SQL_.AppendLine(String.Format("SELECT @IdPlantilla = ISNULL(CVE_DOC, 0) FROM dbCONF_BLOQ WHERE CVE_BLOQ = {0}; ", item.BookId))
                SQL_.AppendLine(String.Format("DELETE FROM dbDOC_CVE02 WHERE NOMBRE='GeneraISH' and cve_doc=@IdPlantilla;"))
                result = SqlHelper.ExecuteNonQuery(SQL_.ToString(), ConnectionString) <> 0
                strSQL = String.Empty
            Next
            Return result
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Maps the active non-retention series to header-only objects, as GetSeries does.
    ''' UpdateGeneraISHFieldFromTable and DeleteUnnecessaryFieldsFromTemplate iterate this list.
    ''' </summary>
    Public Function GetSeriesComprobantes() As List(Of CLS_SerieInfo)
        Try
            Dim mySerieList As New List(Of CLS_SerieInfo)
            Dim serieInfo As CLS_SerieInfo = Nothing
            Dim dt As DataTable = GetSeriesComprobantesTables()
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    serieInfo = New CLS_SerieInfo
                    serieInfo = GetSerieHeader(serieInfo, dr)
                    mySerieList.Add(serieInfo)
                Next
            End If
            Return mySerieList
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Filtered variant: Filtro goes to GetSeriesComprobantesTables(Filtro), so that method's join
    ''' with the user-series book applies.
    ''' </summary>
    Public Function GetSeriesComprobantes(Filtro As String) As List(Of CLS_SerieInfo)
        Try
            Dim mySerieList As New List(Of CLS_SerieInfo)
            Dim serieInfo As CLS_SerieInfo = Nothing
            Dim dt As DataTable = GetSeriesComprobantesTables(Filtro)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each dr As DataRow In dt.Rows
                    serieInfo = New CLS_SerieInfo
                    serieInfo = GetSerieHeader(serieInfo, dr)
                    mySerieList.Add(serieInfo)
                Next
            End If
            Return mySerieList
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Loads a series by document id, together with its ranges and the range containing NextFolio.
    ''' Unlike the name lookups, it does not require num_doc &gt; 0. It returns Nothing when no row
    ''' has that id.
    ''' </summary>
    Public Function GetSerie(ID As Integer) As CLS_SerieInfo
        Try
            Dim book As CLS_MAESTRA = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim headerTableName As String = book.GetHeaderTableName(m_BookNamePrefix)
            Dim strSQL As String = String.Format("select * from {0} where num_doc={1}", headerTableName, ID)
            Dim dt As DataTable = SqlHelper.ExecuteDatatable(strSQL, ConnectionString)
            Dim serieInfo As CLS_SerieInfo = Nothing
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim dr As DataRow = dt.Rows(0)
                serieInfo = GetSerieHeader(serieInfo, dr)
                GetSerieFolios(serieInfo)
                GetSerieRange(serieInfo, serieInfo.NextFolio)
            End If
            Return serieInfo
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Advances the stored NextFolio by one, computed in SQL from the stored value rather than from
    ''' SerieInfo.NextFolio. It returns the affected row count, which is 0 if no document has
    ''' SerieInfo.Id.
    ''' </summary>
    Public Function SetNextFolio(SerieInfo As CLS_SerieInfo) As Integer
        Try
            Dim book As CLS_MAESTRA = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim headerTableName As String = book.GetHeaderTableName(m_BookNamePrefix)
            Return SqlHelper.ExecuteNonQuery(String.Format("update {0} set NextFolio=NextFolio+1 where(num_doc={1});", headerTableName, SerieInfo.Id.ToString), ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("CLS_SerieDAO.SetNextFolio: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Same increment, executed through the caller's transaction so it commits or rolls back with
    ''' it.
    ''' </summary>
    Public Function SetNextFolio(SerieInfo As CLS_SerieInfo, CLS_SQLCommandWithTransaction As CLS_SqlCommandWithTransaction) As Integer
        Try
            Dim book As CLS_MAESTRA = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim headerTableName As String = book.GetHeaderTableName(m_BookNamePrefix)
            Dim strSQL As String = String.Format("update {0} set NextFolio=NextFolio+1 where(num_doc={1});", headerTableName, SerieInfo.Id.ToString)
            Return CLS_SQLCommandWithTransaction.ExecuteNonQuery(strSQL)
        Catch ex As Exception
            Throw New Exception(String.Format("CLS_SerieDAO.SetNextFolio: {0}", ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Sets NextFolio to an absolute value instead of incrementing it. After setting 120, the next
    ''' automatic reservation in GetFolioNumber returns 120. It returns the affected row count.
    ''' </summary>
    Public Function SetNextFolioTo(SerieInfo As CLS_SerieInfo, NextFolio As Long) As Integer
        Try
            Dim book As CLS_MAESTRA = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim headerTableName As String = book.GetHeaderTableName(m_BookNamePrefix)
            Return SqlHelper.ExecuteNonQuery(String.Format("update {0} set NextFolio={2} where(num_doc={1});", headerTableName, SerieInfo.Id.ToString, NextFolio), ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("CLS_SerieDAO.SetNextFolio: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Transaction-bound variant of SetNextFolioTo.
    ''' </summary>
    Public Function SetNextFolioTo(SerieInfo As CLS_SerieInfo, NextFolio As Long, CLS_SQLComandWithTransact As CLS_SqlCommandWithTransaction) As Integer
        Try
            Dim book As CLS_MAESTRA = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim headerTableName As String = book.GetHeaderTableName(m_BookNamePrefix)
            Dim strSQL As String = String.Format("update {0} set NextFolio={2} where(num_doc={1});", headerTableName, SerieInfo.Id.ToString, NextFolio)
            Return CLS_SQLComandWithTransact.ExecuteNonQuery(strSQL)
        Catch ex As Exception
            Throw New Exception(String.Format("CLS_SerieDAO.SetNextFolio: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Returns the rows of the SAT folio table for one RFC, read through the base class
    ''' ExecuteDatatable. Quotes in emisorRFC are doubled so the value stays inside the literal.
    ''' </summary>
    Public Function GetFoliosSATbyRFC(emisorRFC As String) As DataTable
        Dim vRes As DataTable
        Dim strSQL As String
        Dim vTableS As String = CLS_SerieDAO.SatFoliosTableName
        Try
            strSQL = "SELECT * FROM " & vTableS & " WHERE rfc='" & Replace(emisorRFC, "'", "''") & "'"
            vRes = ExecuteDatatable(strSQL, Nothing, Nothing)
        Catch ex As Exception
            Throw New Exception(String.Format("CLS_SerieDAO.GetFoliosSATbyRFC: {0}", ex.Message))
        End Try
        Return vRes
    End Function

    ''' <summary>
    ''' Returns every row of the SAT folio table, unfiltered.
    ''' </summary>
    Public Function GetFoliosListadoSAT() As DataTable
        Dim vRes As DataTable
        Dim strSQL As String
        Dim vTableS As String = CLS_SerieDAO.SatFoliosTableName
        Try
            strSQL = "SELECT * FROM " & vTableS
            vRes = ExecuteDatatable(strSQL, Nothing, Nothing)
        Catch ex As Exception
            Throw New Exception(String.Format("CLS_SerieDAO.GetFoliosListadoSAT: {0}", ex.Message))
        End Try
        Return vRes
    End Function

    ''' <summary>
    ''' Checks for the SAT folio table against CONFIG.SystemConnectionString, not the instance
    ''' ConnectionString. A failure is written to the console before being rethrown with the method
    ''' name.
    ''' </summary>
    Public Function SatFoliosTableExists() As Boolean
        Try
            Return SqlHelper.TableExists(CLS_SerieDAO.SatFoliosTableName, CONFIG.SystemConnectionString)
        Catch ex As Exception
            Dim vMes As String = String.Format("CLS_SerieDAO.SatFoliosTableExists: {0}", ex.Message)
            Console.WriteLine(vMes)
            Throw New Exception(vMes)
        End Try
    End Function

    ''' <summary>
    ''' Returns the SERIALKEY column of every detail row with num_doc &gt; 0, across all series.
    ''' </summary>
    Public Function VerifyIfExistSerialKey(SerialKey As String) As DataTable
        Try
            Dim book As CLS_MAESTRA = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Dim detailTableName As String = book.GetDetailTableName(m_BookNamePrefix)
            Return SqlHelper.ExecuteDatatable(String.Format("SELECT SERIALKEY FROM {0} where num_doc > 0", detailTableName), ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("CLS_SerieDAO.SetNextFolio: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Lists template books from dbconf_doc whose description contains eFact_S, excluding the three
    ''' books named in the query, as columns Id and BookName.
    ''' </summary>
    Public Function GetSimpleSeriesTemplateTable() As DataTable
        Try
            Dim strSQL As New StringBuilder
            strSQL.AppendLine("select cve_doc as Id, desc_doc as BookName")
            strSQL.AppendLine("from dbconf_doc where desc_doc like '%eFact_S%' and desc_doc <> 'eFact_Sucursales' and desc_doc <> 'eFact_SRecibidas09' and desc_doc <> 'efact_Supplier'")
            Return SqlHelper.ExecuteDatatable(strSQL.ToString(), ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("CLS_SerieDAO.SetNextFolio: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Builds an extra SQL condition of the form " or (ep.SerieReferencia in (...))" that lists the
    ''' series linked to operation types with TipoOperacion 2. The caller's query must define the
    ''' alias ep. With no rows, it returns an empty string.
    ''' </summary>
    Public Function GetSeriesNotasCreditoQueryPart() As String
        Dim book As CLS_MAESTRA = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
        Dim headerTableName As String = book.GetHeaderTableName(m_BookNamePrefix)
        Dim headerOptype As String = book.GetHeaderTableName("eFact_OperType")
        Dim strSQL As String = String.Empty
        Try
            ' The left outer join keeps operation types that have no series; their Series is NULL,
            ' and ToString turns it into an empty entry.
            Dim DTseries As DataTable = SqlHelper.ExecuteDatatable(String.Format("select F.Series,F.OperationType from {0} OT left outer join {1} F on F.OperationType= OT.num_doc where OT.TipoOperacion={2} and OT.num_doc>0", headerOptype, headerTableName, 2), ConnectionString)
            If DTseries Is Nothing Then
                Return String.Empty
            End If
            For Each dr As DataRow In DTseries.Rows
                If String.IsNullOrEmpty(strSQL) Then
                    ' Example: series A and B give " or (ep.SerieReferencia in (''A'',''B''))";
                    ' the doubled quotes become single quotes once the fragment sits inside a
                    ' quoted SQL string.
                    strSQL = String.Format("''{0}''", dr("Series").ToString)
                Else
                    strSQL += String.Format(",''{0}''", dr("Series").ToString)
                End If
            Next
            If Not String.IsNullOrEmpty(strSQL) Then
                strSQL = String.Format(" or (ep.SerieReferencia in ({0}))", strSQL)
            End If
            Return strSQL
        Catch ex As Exception
            Throw New Exception(String.Format("CLS_SerieDAO.GetSeriesNotasCreditoQueryPart: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Returns the series name and BookId of each active series whose OperationType is the
    ''' operation type described as 'PAGOS'. The series table is resolved through BookName with
    ''' GetHeaderTableName. The subquery must return at most one row, or SQL Server raises an error.
    ''' </summary>
    Public Function GetSeriesPAG() As DataTable
        Dim book As CLS_MAESTRA = New CLS_MAESTRA With {.ConnectionString = ConnectionString}
        Dim detailTableName As String = book.GetHeaderTableName(BookName)
        Dim headerTableName As String = book.GetHeaderTableName("eFact_OperType")
        Return SqlHelper.ExecuteDatatable(String.Format("SELECT Series,BookId FROM {0} WHERE Active=1 AND num_doc > 0 AND OperationType=(select NUM_DOC from {1} where TypeDescription = 'PAGOS')", detailTableName, headerTableName), ConnectionString)
    End Function

#End Region

End Class
End Namespace
