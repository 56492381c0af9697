Imports ThoughtWorks.QRCode.Codec
Imports ThoughtWorks.QRCode.Codec.Data
Imports ThoughtWorks.QRCode.Codec.Util

Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.DataAccess.SqlHelper
Imports LORVAVEX.PROCNASA.Data.Oracle
Imports LORVAVEX.PROCNASA.CFDi
Imports LORVAVEX.PROCNASA.CFDi.Complementos
Imports LORVAVEX.PROCNASA.CFDi.Complementos.Banco
Imports LORVAVEX.PROCNASA.CFDi.Complemetos.Pagos.Pago20

Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.PROCNASA.Comprobantes.DAO
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DAO
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects

Namespace DataLayer
Partial Public Class CLS_ComprobanteDAO
  Inherits CLS_BaseDataObject

#Region "Propiedades"

#Region "Constantes"

#End Region

#End Region

#Region "Métodos"


  ''' <summary>
  ''' Busca cfds que concidan con los atributos especificados
  ''' </summary>
  ''' <param name="ComprobanteInfo"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Overloads Function FindBy(ComprobanteInfo As CLS_ComprobanteInfo) As List(Of CLS_ComprobanteInfo)

    ' The result starts as Nothing and stays Nothing when no header table resolves for the month
    ' of InvoiceDate, while a resolved table with no matches gives an empty list, so callers must
    ' handle both.
    Dim oResult As List(Of CLS_ComprobanteInfo) = Nothing

    ' Any failure inside, including the null-argument check, is caught below and rethrown as a new
    ' Exception that keeps only the message, prefixed with the method name.
    Try
      '1. Verificar parametros
      If ComprobanteInfo Is Nothing Then
        ' A null argument is rejected before any query runs, and the catch block then rewraps this
        ' message with the method prefix.
        Throw New System.Exception(String.Format("No pude encontrar la tabla de encabezado del book {0}", BookName))
      End If

      '2. Armar el filtro de WHERE
      Dim Parameters As CLS_ComprobanteInfo = New CLS_ComprobanteInfo
      ' The filter starts with num_doc > 0 so every later clause can simply begin with " AND". A
      ' field adds a clause only when it differs from the value in a freshly built
      ' CLS_ComprobanteInfo, so defaults mean "no filter". For example, with only UUID set the
      ' condition becomes "(num_doc > 0) AND UUID = '...'", and a criterion equal to its default
      ' cannot be searched for.
      Dim sbWhere As New Text.StringBuilder("(num_doc > 0)")
      With ComprobanteInfo
        ' Text criteria are compared to the default without regard to case, passed through
        ' sqlEscape and quoted in the SQL text.
        If String.Compare(ComprobanteInfo.Email, Parameters.Email, True) <> 0 Then sbWhere.Append(String.Format(" AND {0} = '{1}'", "Email", sqlEscape(.Email)))
        ' Numeric criteria are compared with <> against the default and formatted into the SQL
        ' unquoted.
        If ComprobanteInfo.FolioNumber <> Parameters.FolioNumber Then sbWhere.Append(String.Format(" AND {0} = {1}", "FolioNumber", .FolioNumber))
        If String.Compare(ComprobanteInfo.FolioSeries, Parameters.FolioSeries, True) <> 0 Then sbWhere.Append(String.Format(" AND {0} = '{1}'", "FolioSeries", sqlEscape(.FolioSeries)))
        If ComprobanteInfo.OperationBookId <> Parameters.OperationBookId Then sbWhere.Append(String.Format(" AND {0} = {1}", "OperationBookId", .OperationBookId))
        If ComprobanteInfo.OperationId <> Parameters.OperationId Then sbWhere.Append(String.Format(" AND {0} = {1}", "OperationId", .OperationId))
        If ComprobanteInfo.OperationType <> Parameters.OperationType Then sbWhere.Append(String.Format(" AND {0} = {1}", "OperationType", .OperationType))
        If String.Compare(ComprobanteInfo.ReceptorName, Parameters.ReceptorName, True) <> 0 Then sbWhere.Append(String.Format(" AND {0} = '{1}'", "ReceptorName", sqlEscape(.ReceptorName)))
        If String.Compare(ComprobanteInfo.ReceptorRfc, Parameters.ReceptorRfc, True) <> 0 Then sbWhere.Append(String.Format(" AND {0} = '{1}'", "ReceptorRFC", sqlEscape(.ReceptorRfc)))
        If ComprobanteInfo.SerieId <> Parameters.SerieId Then sbWhere.Append(String.Format(" AND {0} = {1}", "SerieId", .SerieId))
        If String.Compare(ComprobanteInfo.UUID, Parameters.UUID, True) <> 0 Then sbWhere.Append(String.Format(" AND {0} = '{1}'", "UUID", sqlEscape(.UUID)))
        If String.Compare(ComprobanteInfo.EmisorClave, Parameters.EmisorClave, True) <> 0 Then sbWhere.Append(String.Format(" AND {0} = '{1}'", "EmisorClave", sqlEscape(.EmisorClave)))
        If String.Compare(ComprobanteInfo.EmisorRFC, Parameters.EmisorRFC, True) <> 0 Then sbWhere.Append(String.Format(" AND {0} = '{1}'", "EmisorRFC", sqlEscape(.EmisorRFC)))
        If String.Compare(ComprobanteInfo.EmisorName, Parameters.EmisorName, True) <> 0 Then sbWhere.Append(String.Format(" AND {0} = '{1}'", "EmisorName", sqlEscape(.EmisorName)))

        ' Moneda and Departamento follow the same rule as the other text criteria. InvoiceDate
        ' never becomes a clause; it only picks the monthly table below.
        If String.Compare(ComprobanteInfo.Moneda, Parameters.Moneda, True) <> 0 Then sbWhere.Append(String.Format(" AND {0} = '{1}'", "Moneda", sqlEscape(.Moneda)))
        If String.Compare(ComprobanteInfo.Departamento, Parameters.Departamento, True) <> 0 Then sbWhere.Append(String.Format(" AND {0} = '{1}'", "Departamento", sqlEscape(.Departamento)))

      End With

      '3. Obtener el nombre físico de la tabla que corresponde al book "Comprobantes"
      Dim Anio As String = Format(ComprobanteInfo.InvoiceDate.Year, "0#")
      ' The month is padded to two digits and appended after the four-digit year. For an
      ' InvoiceDate in March 2024, Mes is "03" and nomBook is m_BookNamePrefix followed by
      ' "202403".
      Dim Mes As String = IIf(ComprobanteInfo.InvoiceDate.Month < 10, String.Format("0{0}", ComprobanteInfo.InvoiceDate.Month), ComprobanteInfo.InvoiceDate.Month.ToString)
      Dim nomBook As String = String.Format("{0}{1}{2}", m_BookNamePrefix, Anio, Mes)
      ' The monthly book name is mapped to its physical header table. A null or empty name skips
      ' the query and leaves the result as Nothing.
      Dim HeaderTableName As String = (New CLS_MAESTRA With {.ConnectionString = ConnectionString}).GetHeaderTableName(nomBook)
      If Not String.IsNullOrEmpty(HeaderTableName) Then

        '4. Armar el SQL y ejecutar
        Dim sql As String = String.Format("select * from {0} where {1}", HeaderTableName, sbWhere.ToString)
        ' The whole condition is already inlined in the SQL text, so no parameters are passed.
        Dim Rows As DataTable = ExecuteDatatable(sql, Nothing, Nothing)
        oResult = New List(Of CLS_ComprobanteInfo)
        ' A null or empty table leaves the list empty rather than Nothing.
        If Not Rows Is Nothing AndAlso Rows.Rows.Count > 0 Then
          For Each Row As DataRow In Rows.Rows
            ' Each row becomes an entity through GetComprobante, in the order the database returns
            ' them, because no ORDER BY is applied.
            oResult.Add(GetComprobante(Row))
          Next
        End If

      End If

    Catch ex As Exception
      ' The message is written to the console before rethrowing, so the failure is visible even if
      ' a caller discards the exception.
      Dim Msg As String = String.Format("CLS_ComprobanteDAO.FindBy: {0}", ex.Message)
      Console.WriteLine(Msg)
      Throw New Exception(Msg)
    End Try

    Return oResult

  End Function

  ''' <summary>
  ''' Obtiene el Comprobante solicitado (por UUID o por ID)
  ''' </summary>
  ''' <param name="ComprobanteInfo">Descripción de los datos principales del cfd.</param>
  ''' <returns>Datatable que contiene la información del Comprobante solicitado.</returns>
  ''' <remarks></remarks>
  Public Overloads Function GetComprobanteAsTable(ComprobanteInfo As CLS_ComprobanteInfo) As DataTable

    ' The raw DataTable is returned without mapping rows to entities.
    Dim oResult As DataTable

    Try

      ' Unlike FindBy, the header table comes from ComprobanteBookId and not from the invoice
      ' date.
      Dim nomTablaEnc As String = (New CLS_MAESTRA() With {.ConnectionString = ConnectionString}).GetHeaderTableName(ComprobanteInfo.ComprobanteBookId)

      '2. Armar el SQL y ejecutar
      Dim sql As String
      ' UUID takes priority over Id. In Visual Basic a Nothing string compares equal to "", so an
      ' unset UUID also falls through to the Id branch.
      If ComprobanteInfo.UUID <> "" Then
        ' Single quotes in the UUID are doubled. Both branches also require isnull(SerieID,0)<>0,
        ' so rows with no series or series 0 are never returned.
        sql = String.Format("select * from {0} where (num_doc>0)and(uuid='{1}') and isnull(SerieID,0)<>0;", nomTablaEnc, Replace(ComprobanteInfo.UUID, "'", "''"))
        oResult = ExecuteDatatable(sql, Nothing, Nothing)
      Else
        ' Id is matched against num_doc and written unquoted.
        sql = String.Format("select * from {0} where (num_doc>0)and(num_doc={1}) and isnull(SerieID,0)<>0;", nomTablaEnc, ComprobanteInfo.Id)
        oResult = ExecuteDatatable(sql, Nothing, Nothing)
      End If

    Catch ex As Exception
      ' Errors reach the caller with their original message and no method prefix, unlike FindBy.
      Throw ex
    End Try

    Return oResult

  End Function

#Region "ComprobanteRecibido"

  ''' <summary>
  ''' Obtiene el Comprobante Recibido
  ''' </summary>
  ''' <param name="FolioNumber"></param>
  ''' <returns>objeto que contiene la información del cfd</returns>
  ''' <remarks></remarks>
  Overloads Function GetComprobanteRecibido(FolioNumber As String) As CLS_ComprobanteInfo
    ' The builder collects one SELECT per received-documents table, joined with "union all".
    Dim sbSql As New System.Text.StringBuilder
    Dim dttFacturas As DataTable
    Dim dttBooks As DataTable
    Dim drwBook As DataRow
    Dim oResult As CLS_ComprobanteInfo = Nothing

    Try
      '1. Verifiar datos
      '2. Encontrar la tabla de Encabezado
      If FolioNumber IsNot Nothing Then

        ' Lists active books whose description starts with eFact_Received, highest key first. The
        ' left join can leave tab_enc null when a book has no master row.
        dttBooks = SqlHelper.ExecuteDatatable("select b.des_bloq, m.tab_enc from dbconf_bloq b left outer join dbmaestra m on (b.cve_bloq = m.cve_bloq) where b.des_bloq like 'eFact_Received%' and b.estatus = 'A' order by b.cve_bloq desc", ConnectionString)

        '3. Enlistar Facturas

        If dttBooks IsNot Nothing AndAlso dttBooks.Rows.Count > 0 Then
          For Each drwBook In dttBooks.Rows

            ' A null tab_enc converts to an empty string, so books without a header table add no
            ' SELECT.
            If Not String.IsNullOrEmpty(drwBook("tab_enc").ToString) Then

              ' "union all" goes in only when the builder already holds text, so three usable
              ' books give SELECT1, union all, SELECT2, union all, SELECT3. Duplicate rows across
              ' tables are kept.
              If Not String.IsNullOrEmpty(sbSql.ToString.Trim) Then
                sbSql.AppendLine("union all ")
              End If

              ' The folio column is converted to nvarchar(50) with null read as 0, so the match is
              ' textual against the string argument. A stored null folio therefore matches "0".
              ' Every branch uses the same field list, so the union columns line up.
              sbSql.AppendLine((String.Format("select {0} from {1} where convert(nvarchar(50),isnull({2},0)) = '{3}' and num_doc > 0",
                                              GetComprobanteFieldList(False),
                                              drwBook("tab_enc").ToString.Trim,
                                              "FolioNumber",
                                              Replace(FolioNumber, "'", "''"))))

            End If

          Next
        End If

        ' When no book has a header table the builder is empty, no query runs and Nothing is
        ' returned.
        If Not String.IsNullOrEmpty(sbSql.ToString.Trim) Then
          dttFacturas = SqlHelper.ExecuteDatatable(sbSql.ToString, ConnectionString, 600)
          If dttFacturas IsNot Nothing AndAlso dttFacturas.Rows.Count > 0 Then
            ' Only the first row is mapped. The union has no ORDER BY, so the SQL does not fix
            ' which match comes first when several tables hold the folio.
            oResult = GetComprobante(dttFacturas.Rows(0))
          End If
        End If

        Return oResult
      Else
        ' A Nothing folio throws, and the catch below rewraps the message.
        Throw New System.Exception("No recibí los parámetros necesarios para ejecutar esta función")
      End If

    Catch ex As Exception
      ' The message prefix is the same as in the Integer overload, so the log line alone does not
      ' tell the two overloads apart.
      Dim Msg As String = String.Format("CLS_ComprobanteDAO.GetComprobante: {0}", ex.Message)
      Console.WriteLine(Msg)
      Throw New Exception(Msg)
    End Try

    Return oResult

  End Function

  ''' <summary>
  ''' Obtiene el Comprobante Recibido
  ''' </summary>
  ''' <param name="ComprobanteId">ID único del documento </param>
  ''' <returns>objeto que contiene la información del cfd</returns>
  ''' <remarks></remarks>
  Overloads Function GetComprobanteRecibido(ComprobanteId As Integer) As CLS_ComprobanteInfo
    ' Mirrors the folio overload step for step, but matches num_doc and passes True to
    ' GetComprobanteFieldList.
    Dim sbSql As New System.Text.StringBuilder
    Dim dttFacturas As DataTable
    Dim dttBooks As DataTable
    Dim drwBook As DataRow
    Dim oResult As CLS_ComprobanteInfo = Nothing

    Try
      '1. Verifiar datos
      '2. Encontrar la tabla de Encabezado
      If ComprobanteId > 0 Then

        dttBooks = SqlHelper.ExecuteDatatable("select b.des_bloq, m.tab_enc from dbconf_bloq b left outer join dbmaestra m on (b.cve_bloq = m.cve_bloq) where b.des_bloq like 'eFact_Received%' and b.estatus = 'A' order by b.cve_bloq desc", ConnectionString)

        '3. Enlistar Facturas

        If dttBooks IsNot Nothing AndAlso dttBooks.Rows.Count > 0 Then
          For Each drwBook In dttBooks.Rows

            If Not String.IsNullOrEmpty(drwBook("tab_enc").ToString) Then

              If Not String.IsNullOrEmpty(sbSql.ToString.Trim) Then
                sbSql.AppendLine("union all ")
              End If

              ' The id is compared as text after conversion, so 42 produces
              ' "convert(nvarchar(50),isnull(num_doc,0)) = '42'".
              sbSql.AppendLine((String.Format("select {0} from {1} where convert(nvarchar(50),isnull({2},0)) = '{3}' and num_doc > 0",
                                              GetComprobanteFieldList(True),
                                              drwBook("tab_enc").ToString.Trim,
                                              "num_doc",
                                              ComprobanteId)))

            End If

          Next
        End If

        If Not String.IsNullOrEmpty(sbSql.ToString.Trim) Then
          dttFacturas = SqlHelper.ExecuteDatatable(sbSql.ToString, ConnectionString, 600)
          If dttFacturas IsNot Nothing AndAlso dttFacturas.Rows.Count > 0 Then
            ' As in the folio overload, only the first returned row becomes the result.
            oResult = GetComprobante(dttFacturas.Rows(0))
          End If
        End If

        Return oResult
      Else
        Throw New System.Exception("No recibí los parámetros necesarios para ejecutar esta función")
      End If

    Catch ex As Exception
      Dim Msg As String = String.Format("CLS_ComprobanteDAO.GetComprobante: {0}", ex.Message)
      Console.WriteLine(Msg)
      Throw New Exception(Msg)
    End Try

    Return oResult

  End Function

#End Region

#Region "ComprobantesEmitidos"

  ''' <summary>
  ''' Obtiene los Comprobantes Emitidos
  ''' </summary>
  ''' <param name="ClientRFC">RFC del cliente.</param>
  ''' <returns>Datatable que contiene la lista de los Comprobantes emitidos.</returns>
  ''' <remarks></remarks>
  Public Overloads Function GetComprobantesEmitidosTable(ClientRFC As String) As DataTable

    ' Searches every active issued-documents book, not one month, so the result spans all periods.
    Dim oResult As DataTable

    Try

      '1. Obtener los nombres físicos de las tablas de Encabezado y Detalle
      '   correspondientes al book de Comprobantes (eFactCfds201...)
      Dim dtbFacturasTbl As DataTable
      ' Books are chosen by a LIKE on m_BookNamePrefix followed by %, so every monthly book
      ' sharing the prefix takes part.
      Dim sql As String = String.Format("select b.cve_bloq, b.des_bloq, m.tab_enc from dbCONF_BLOQ b left outer join dbMaestra m on (b.cve_bloq = m.cve_bloq) where (b.des_bloq like '{0}%') and b.estatus = 'A'", m_BookNamePrefix)
      dtbFacturasTbl = ExecuteDatatable(sql, Nothing, Nothing)

      '2. Armar el SQL y ejecutar
      sql = ""
      ' UNION, unlike UNION ALL, drops rows that are identical across tables.
      Dim Union As String = "UNION"
      With dtbFacturasTbl
        Dim RowsCount As Integer = .Rows.Count
        Dim idx As Integer = 1
        Dim Table As String
        For Each oRow As DataRow In .Rows
          Dim BookId As Integer = CInt(oRow.Item("cve_bloq"))
          Table = oRow.Item("tab_enc").ToString.Trim
          ' Books with no header table add no SELECT.
          If String.IsNullOrEmpty(Table) Then Continue For
          ' The separator goes in before every SELECT except the first, decided by whether sql is
          ' still empty.
          sql = sql & IIf(sql <> "", String.Format("{0} {1} {0}", vbCrLf, Union), "")
          ' Every SELECT lists the same columns in the same order, which UNION needs. CVE_BLOQ
          ' appears twice, once aliased as BookId.
          sql = sql & String.Format("select CVE_BLOQ,NUM_DOC,USUARIO,ULTIMOUSR,Email,FolioSeries,FolioNumber, UUID,InvoiceDate, FechaTimbrado,ReceptorRFC,ReceptorName,SubTotal,Descuento,IVA,Total,isSent, NoControl, NoDeOrden, NoRemision, isCancelled,IsProgramado,isPaid,PaidOn, CVE_BLOQ as BookId, OperationBookId, OperationId, Moneda, Paridad, Departamento, OperationType from {0} where (num_doc>0)and(ReceptorRFC='{1}')", Table, Replace(ClientRFC, "'", "''"))
          idx += 1
        Next
        ' With no usable table, a new empty DataTable with no columns is returned and no query
        ' runs.
        If String.IsNullOrEmpty(sql) Then
          oResult = New DataTable
        Else
          ' The ORDER BY applies to the whole union, so the newest invoices across all books come
          ' first.
          sql = sql & vbCrLf & Space(1) & "ORDER BY InvoiceDate DESC"
          oResult = ExecuteDatatable(sql, Nothing, Nothing)
        End If
      End With
    Catch ex As Exception
      Throw ex
    End Try

    Return oResult

  End Function
  ''' <summary>
  ''' Returns issued documents whose InvoiceDate falls within the calendar day of Fecha, across all
  ''' active books.
  ''' </summary>
  Function GetComprobantesEmitidosByFecha(Fecha As Date) As DataTable
    Dim oResult As DataTable

    Try

      '1. Obtener los nombres físicos de las tablas de Encabezado y Detalle
      '   correspondientes al book de Comprobantes (eFactCfds201...)
      Dim dtbFacturasTbl As DataTable
      Dim sql As String = String.Format("select b.cve_bloq, b.des_bloq, m.tab_enc from dbCONF_BLOQ b left outer join dbMaestra m on (b.cve_bloq = m.cve_bloq) where (b.des_bloq like '{0}%') and b.estatus = 'A'", m_BookNamePrefix)
      dtbFacturasTbl = ExecuteDatatable(sql, Nothing, Nothing)

      '2. Armar el SQL y ejecutar
      sql = ""
      Dim Union As String = "UNION"
      With dtbFacturasTbl
        Dim RowsCount As Integer = .Rows.Count
        Dim idx As Integer = 1
        Dim Table As String
        '3. Agregar filtro por fecha
        Dim FechaInicio As Date = Fecha.AddHours(-1 * Fecha.Hour)
        FechaInicio = FechaInicio.AddMinutes(-1 * FechaInicio.Minute)
        FechaInicio = FechaInicio.AddSeconds(-1 * FechaInicio.Second)
        FechaInicio = FechaInicio.AddMilliseconds(-1 * FechaInicio.Millisecond)
        ' The end point is the last millisecond of that day, 23:59:59.999, so BETWEEN, which
        ' includes both ends, covers the whole day.
        Dim FechaFinal As Date = FechaInicio.AddHours(23)
        FechaFinal = FechaFinal.AddMinutes(59)
        FechaFinal = FechaFinal.AddSeconds(59)
        FechaFinal = FechaFinal.AddMilliseconds(999)
        ' Components are joined without zero padding, so the start reads "2024-3-15 0:0:0.0" and
        ' the end reads "2024-3-15 23:59:59.999".
        Dim dtStartNum As String = String.Concat(FechaInicio.Year.ToString, "-", FechaInicio.Month.ToString, "-", FechaInicio.Day.ToString, " ", FechaInicio.Hour.ToString, ":", FechaInicio.Minute.ToString, ":", FechaInicio.Second.ToString, ".", FechaInicio.Millisecond.ToString)
        Dim dtEndNum As String = String.Concat(FechaFinal.Year.ToString, "-", FechaFinal.Month.ToString, "-", FechaFinal.Day.ToString, " ", FechaFinal.Hour.ToString, ":", FechaFinal.Minute.ToString, ":", FechaFinal.Second.ToString, ".", FechaFinal.Millisecond.ToString)
        For Each oRow As DataRow In .Rows
          Dim BookId As Integer = CInt(oRow.Item("cve_bloq"))
          Table = oRow.Item("tab_enc").ToString.Trim
          ' This column list leaves out IsProgramado, PaidOn, OperationType and the plain CVE_BLOQ
          ' column that the other issued-document queries return.
          sql = sql & String.Format("select NUM_DOC,USUARIO,ULTIMOUSR,Email,FolioSeries,FolioNumber, UUID,InvoiceDate, FechaTimbrado,ReceptorRFC,ReceptorName,SubTotal,Descuento,IVA,Total,isSent, NoControl, NoDeOrden, NoRemision, isCancelled,isPaid, CVE_BLOQ as BookId, OperationBookId, OperationId, Moneda, Paridad, Departamento from {0} where (num_doc>0) and (InvoiceDate between '{1}' and '{2}')", Table, dtStartNum, dtEndNum)
          ' The separator is appended after each SELECT while idx is below RowsCount. With three
          ' books, UNION follows the first two SELECTs and not the third.
          sql = sql & IIf(RowsCount > idx, String.Format("{0} {1} {0}", vbCrLf, Union), "")
          idx += 1
        Next
        sql = sql & vbCrLf & Space(1) & "ORDER BY InvoiceDate DESC"
        oResult = ExecuteDatatable(sql, Nothing, Nothing)
      End With
    Catch ex As Exception
      Throw ex
    End Try

    Return oResult
  End Function

  ''' <summary>
  ''' Same shape as the RFC search, but filters on ClaveCliente and also returns that column.
  ''' </summary>
  Public Overloads Function GetComprobantesEmitidosTable_ByClaveCliente(ClaveCliente As String) As DataTable

    Dim oResult As DataTable

    Try

      '1. Obtener los nombres físicos de las tablas de Encabezado y Detalle
      '   correspondientes al book de Comprobantes (eFactCfds201...)
      Dim dtbFacturasTbl As DataTable
      Dim sql As String = String.Format("select b.cve_bloq, b.des_bloq, m.tab_enc from dbCONF_BLOQ b left outer join dbMaestra m on (b.cve_bloq = m.cve_bloq) where (b.des_bloq like '{0}%') and b.estatus = 'A'", m_BookNamePrefix)
      dtbFacturasTbl = ExecuteDatatable(sql, Nothing, Nothing)

      '2. Armar el SQL y ejecutar
      sql = ""
      Dim Union As String = "UNION"
      With dtbFacturasTbl
        Dim RowsCount As Integer = .Rows.Count
        Dim idx As Integer = 1
        Dim Table As String
        For Each oRow As DataRow In .Rows
          Dim BookId As Integer = CInt(oRow.Item("cve_bloq"))
          Table = oRow.Item("tab_enc").ToString.Trim
          sql = sql & String.Format("select CVE_BLOQ,NUM_DOC,USUARIO,ULTIMOUSR,Email,FolioSeries,FolioNumber, UUID,InvoiceDate, FechaTimbrado,ReceptorRFC,ReceptorName,SubTotal,Descuento,IVA,Total,isSent, NoControl, NoDeOrden, NoRemision, isCancelled,IsProgramado,isPaid,PaidOn, CVE_BLOQ as BookId, OperationBookId, OperationId, Moneda, Paridad, ClaveCliente, Departamento FROM {0} WHERE (num_doc>0) AND (ClaveCliente='{1}')", Table, Replace(ClaveCliente, "'", "''"))
          ' The separator goes after every SELECT but the last, tracked by idx against the book
          ' count.
          sql = sql & IIf(RowsCount > idx, String.Format("{0} {1} {0}", vbCrLf, Union), "")
          idx += 1
        Next
        sql = sql & vbCrLf & Space(1) & "ORDER BY InvoiceDate DESC"
        oResult = ExecuteDatatable(sql, Nothing, Nothing)
      End With

    Catch ex As Exception
      Throw ex
    End Try

    Return oResult

  End Function

  ''' <summary>
  ''' Restricts the search to the single monthly book for Anio and Mes instead of every active book.
  ''' </summary>
  Public Overloads Function GetComprobantesEmitidosTable_ByClaveCliente(ClaveCliente As String, Anio As Integer, Mes As Integer) As DataTable

    Dim oResult As DataTable

    Try

      '1. Obtener los nombres físicos de las tablas de Encabezado y Detalle
      '   correspondientes al book de Comprobantes (eFactCfds201...)
      Dim nomBook As String = String.Concat(m_BookNamePrefix, Anio.ToString, Mes.ToString.PadLeft(2, "0"c))
      Dim nomTabEnc As String = (New CLS_MAESTRA With {.ConnectionString = ConnectionString}).GetHeaderTableName(nomBook)

      '2. Armar el SQL y ejecutar
      Dim Parameters() As String = {nomTabEnc, Replace(ClaveCliente, "'", "''"), Anio.ToString, Mes.ToString}
      ' The string array binds to the format arguments, so {0} to {3} take its four elements in
      ' order. The YEAR/MONTH test also drops rows in that table dated outside the requested
      ' month.
      Dim sql As String = String.Format("select CVE_BLOQ,NUM_DOC,USUARIO,ULTIMOUSR,Email,FolioSeries,FolioNumber, UUID,InvoiceDate, FechaTimbrado,ReceptorRFC,ReceptorName,SubTotal,Descuento,IVA,Total,isSent, NoControl, NoDeOrden, NoRemision, isCancelled,IsProgramado,isPaid,PaidOn, CVE_BLOQ as BookId, OperationBookId, OperationId, Moneda, Paridad, ClaveCliente, Departamento FROM {0} WHERE (NUM_DOC>0) AND (ClaveCliente='{1}') and (YEAR(InvoiceDate)={2} and MONTH(InvoiceDate)={3})", Parameters)
      oResult = ExecuteDatatable(sql, Nothing, Nothing)

    Catch ex As Exception
      Throw ex
    End Try

    Return oResult

  End Function

  ''' <summary>
  ''' Same as the ClaveCliente search, but matched on RECEPTORRFC, with single quotes in the RFC
  ''' doubled.
  ''' </summary>
  Public Overloads Function GetComprobantesEmitidosTable_ByRFCCliente(RFCCliente As String) As DataTable

    Dim oResult As DataTable

    Try

      '1. Obtener los nombres físicos de las tablas de Encabezado y Detalle
      '   correspondientes al book de Comprobantes (eFactCfds201...)
      Dim dtbFacturasTbl As DataTable
      Dim sql As String = String.Format("select b.cve_bloq, b.des_bloq, m.tab_enc from dbCONF_BLOQ b left outer join dbMaestra m on (b.cve_bloq = m.cve_bloq) where (b.des_bloq like '{0}%') and b.estatus = 'A'", m_BookNamePrefix)
      dtbFacturasTbl = ExecuteDatatable(sql, Nothing, Nothing)

      '2. Armar el SQL y ejecutar
      sql = ""
      Dim Union As String = "UNION"
      With dtbFacturasTbl
        Dim RowsCount As Integer = .Rows.Count
        Dim idx As Integer = 1
        Dim Table As String
        For Each oRow As DataRow In .Rows
          Dim BookId As Integer = CInt(oRow.Item("cve_bloq"))
          Table = oRow.Item("tab_enc").ToString.Trim
          sql = sql & String.Format("select CVE_BLOQ,NUM_DOC,USUARIO,ULTIMOUSR,Email,FolioSeries,FolioNumber, UUID,InvoiceDate, FechaTimbrado,ReceptorRFC,ReceptorName,SubTotal,Descuento,IVA,Total,isSent, NoControl, NoDeOrden, NoRemision, isCancelled,IsProgramado,isPaid,PaidOn, CVE_BLOQ as BookId, OperationBookId, OperationId, Moneda, Paridad, ClaveCliente, Departamento FROM {0} WHERE (num_doc>0) AND (RECEPTORRFC='{1}')", Table, Replace(RFCCliente, "'", "''"))
          sql = sql & IIf(RowsCount > idx, String.Format("{0} {1} {0}", vbCrLf, Union), "")
          idx += 1
        Next
        sql = sql & vbCrLf & Space(1) & "ORDER BY InvoiceDate DESC"
        oResult = ExecuteDatatable(sql, Nothing, Nothing)
      End With

    Catch ex As Exception
      Throw ex
    End Try

    Return oResult

  End Function

  ''' <summary>
  ''' Obtiene los Comprobantes Emitidos
  ''' </summary>
  ''' <param name="FolioNumber">Folio del comprobante.</param>
  ''' <returns>Datatable que contiene la lista de los Comprobantes emitidos.</returns>
  ''' <remarks></remarks>
  Public Overloads Function GetComprobantesEmitidosTable_ByFolioNumber(FolioNumber As Integer) As DataTable

    Dim oResult As DataTable

    Try

      '1. Obtener los nombres físicos de las tablas de Encabezado y Detalle
      '   correspondientes al book de Comprobantes (eFactCfds201...)
      Dim dtbFacturasTbl As DataTable
      Dim sql As String = String.Format("select b.cve_bloq, b.des_bloq, m.tab_enc from dbCONF_BLOQ b left outer join dbMaestra m on (b.cve_bloq = m.cve_bloq) where (b.des_bloq like '{0}%') and b.estatus = 'A'", m_BookNamePrefix)
      dtbFacturasTbl = ExecuteDatatable(sql, Nothing, Nothing)

      '2. Armar el SQL y ejecutar
      sql = ""
      Dim Union As String = "UNION"
      With dtbFacturasTbl
        Dim RowsCount As Integer = .Rows.Count
        Dim idx As Integer = 1
        Dim Table As String
        For Each oRow As DataRow In .Rows
          Dim BookId As Integer = CInt(oRow.Item("cve_bloq"))
          Table = oRow.Item("tab_enc").ToString.Trim
          ' The integer is written inside quotes, so 125 gives FolioNumber='125'. The column list
          ' leaves out NoDeOrden and NoRemision.
          sql = sql & String.Format("select CVE_BLOQ,NUM_DOC,USUARIO,ULTIMOUSR,Email,FolioSeries,FolioNumber, UUID,InvoiceDate, FechaTimbrado,ReceptorRFC,ReceptorName,SubTotal,Descuento,IVA,Total,isSent, NoControl,isCancelled,IsProgramado,isPaid,PaidOn, CVE_BLOQ as BookId, OperationBookId, OperationId, Moneda, Paridad, Departamento from {0} where (num_doc>0)and(FolioNumber='{1}')", Table, FolioNumber)
          sql = sql & IIf(RowsCount > idx, String.Format("{0} {1} {0}", vbCrLf, Union), "")
          idx += 1
        Next
        ' No ORDER BY is added here, so rows come back in whatever order the union produces.
        oResult = ExecuteDatatable(sql, Nothing, Nothing)
      End With

    Catch ex As Exception
      Throw ex
    End Try

    Return oResult

  End Function


#End Region

#End Region

End Class
End Namespace
