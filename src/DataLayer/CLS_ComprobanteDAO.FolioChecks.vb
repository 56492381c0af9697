' Looks up comprobantes (vouchers) and checks folio, UUID and order-number uniqueness against the
' header table of a book, and adjusts in-memory voucher tables against payment rows. Each lookup
' first resolves a header table name, either through CLS_MAESTRA by book id or name, or through a
' dbconf_bloq/dbmaestra join on a block name built from a month or a series. It then runs a select
' with single quotes doubled in the searched value. Results come back as a mapped comprobante, a
' Boolean, a block table or an integer flag. Errors go back to the caller, usually as a new
' exception carrying only the original message.
Imports System.Text
Imports Ionic.Zip
Imports LORVAVEX.CFDI.PDF.Interface
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.OracleDataAccess
Namespace DataLayer
Partial Public Class CLS_ComprobanteDAO
    Inherits CLS_BaseDataObject

#Region "RevisaArchivo"
    ''' <summary>
    ''' Works only on the given tables. First it marks for deletion each voucher row whose UUID
    ''' equals some payment's PUUID. Then it sets Complementos to True on each voucher row whose
    ''' UUID equals some payment's own UUID. dt must have UUID and Complementos columns, and dtPagos
    ''' must have UUID and PUUID columns.
    ''' </summary>
    Public Function RemoverSeriePago(ByVal dt As DataTable, ByVal dtPagos As DataTable) As DataTable
        Try
            Dim irow As Integer
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim drComp As DataRow = dt.Rows(i)
                For Each drpago As DataRow In dtPagos.Rows
                    ' Both sides are compared as strings, so a DBNull on each side becomes an
                    ' empty string and the two count as a match.
                    If drComp("UUID").ToString = drpago("PUUID").ToString Then
                        ' Exit For stops after the first matching payment, since the row is
                        ' already marked and needs nothing more.
                        drComp.Delete()
                        Exit For
                    End If
                Next

                ' Rows.Count is read again on every pass. If Delete took a newly added row out of
                ' the collection, the loop stops once irow reaches the smaller count.
                irow += 1
                If irow = dt.Rows.Count Then
                    Exit For
                End If
            Next

            'se marca los comprobantes complemento 
            For Each drPago As DataRow In dtPagos.Rows
                ' DataTable.Select returns only current rows by default, so rows deleted in the
                ' first loop are not flagged here.
                Dim dr() As DataRow = dt.Select(String.Format("UUID='{0}'", drPago("UUID")))
                If dr.Length > 0 Then
                    For Each f As DataRow In dr
                        f("Complementos") = True
                    Next
                End If
            Next
            Return dt
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Requires a non-empty UUID and a BooId above zero; otherwise it throws. The header table
    ''' comes from BooId, and only rows with num_doc &gt; 0 are considered. The first matching row
    ''' is mapped by GetComprobante, and the result is Nothing when no row matches.
    ''' </summary>
    Public Function GetComprobante2(ByVal UUID As String, ByVal BooId As Integer) As CLS_ComprobanteInfo

        Dim _comprobante As CLS_ComprobanteInfo = Nothing
        Try
            If (Not String.IsNullOrEmpty(UUID)) AndAlso (BooId > 0) Then

                Dim _maestraDAO As New CLS_MAESTRA
                _maestraDAO.ConnectionString = Me.ConnectionString
                Dim _tablaEnc As String = _maestraDAO.GetHeaderTableName(BooId)

                If (Not String.IsNullOrEmpty(_tablaEnc)) Then
                    Dim _sqlString As New StringBuilder
                    _sqlString.AppendLine(String.Format("select {0} from {1} where {2} = '{3}' and num_doc > 0",
                                                         Me.GetComprobanteFieldList(False),
                                                         _tablaEnc, "UUID", UUID.Replace("'", "''")))
                    Dim _dt As DataTable = SqlHelper.ExecuteDatatable(_sqlString.ToString, Me.ConnectionString)
                    If (Not _dt Is Nothing) AndAlso (_dt.Rows.Count > 0) Then
                        _comprobante = Me.GetComprobante(_dt.Rows(0))
                    End If
                Else
                    Throw New Exception(String.Format("No fue posible encontrar la tabla de encabezado del book {0}.", BooId))
                End If
            Else
                Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función")
            End If
        Catch ex As Exception
            ' The parameter and missing-table exceptions above also pass through here, so the
            ' caller always gets the prefixed message.
            Dim _msg As String = String.Format("CLS_ComprobanteDAO.GetComprobante2: {0}", ex.Message)
            Console.WriteLine(_msg)
            Throw New Exception(_msg)
        End Try
        Return _comprobante
    End Function

    ''' <summary>
    ''' Num_Doc is a string compared with 0, so Visual Basic converts it to a number. A non-numeric
    ''' value raises a cast error, which the catch below wraps.
    ''' </summary>
    Public Function GetComprobanteByNum_DocFecha(Num_Doc As String, FechaAlta As Date) As CLS_ComprobanteInfo
        Dim _comprobante As CLS_ComprobanteInfo = Nothing
        Try
            If (Num_Doc > 0) Then
                ' The "0#" format only pads to two digits, so a year such as 2024 stays "2024".
                Dim _year As String = Format(CType(FechaAlta.Year, Integer), "0#")
                ' Pads one-digit months, for example 3 becomes "03". A March 2024 date then gives
                ' the m_BookNamePrefix value followed by "202403".
                Dim _month As String = IIf(FechaAlta.Month < 10, String.Format("0{0}", FechaAlta.Month), FechaAlta.Month.ToString())
                Dim _bookName As String = String.Format("{0}{1}{2}", m_BookNamePrefix, _year, _month)

                Dim _maestraDAO As New CLS_MAESTRA
                _maestraDAO.ConnectionString = Me.ConnectionString
                Dim _tablaEnc As String = _maestraDAO.GetHeaderTableName(_bookName)
                Dim _sqlString As New StringBuilder

                _sqlString.AppendLine(String.Format("select * from {0} where num_doc = '{1}' and num_doc > 0", _tablaEnc, Num_Doc.Replace("'", "''")))
                If (String.IsNullOrEmpty(_sqlString.ToString.Trim)) Then
                    Exit Function
                End If
                Dim _dt As DataTable = SqlHelper.ExecuteDatatable(_sqlString.ToString, Me.ConnectionString, 90)
                If (Not _dt Is Nothing) AndAlso (_dt.Rows.Count > 0) Then
                    _comprobante = Me.GetComprobante(_dt.Rows(0))
                End If
            Else
                Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función")
            End If
        Catch ex As Exception
            ' The message prefix names GetComprobante, not this method.
            Dim _msg As String = String.Format("CLS_ComprobanteDAO.GetComprobante: {0}", ex.Message)
            Console.WriteLine(_msg)
            Throw New Exception(_msg)
        End Try
        Return _comprobante
    End Function

    ''' <summary>
    ''' Returns True when the month's book already has a row with num_doc &gt; 0 and this
    ''' FolioNumber. It returns False when the active block is missing or nothing matches.
    ''' </summary>
    Public Function FolioRepetidoBMensual(FolioNumber As String, Fecha As Date) As Boolean
        Dim result As Boolean = False
        Try

            Using cmd As New CLS_SqlCommandWithTransaction(Me.ConnectionString)
                Dim SqlString As New System.Text.StringBuilder

                ' The block name is eFact_Cfds plus the year and a two-digit month, for example
                ' eFact_Cfds202403 for March 2024. Only blocks with status 'A' are used, and
                ' ordering by cve_bloq descending makes row 0 the highest key.
                SqlString.AppendFormat("select b.des_bloq, m.tab_enc from dbconf_bloq b left outer join dbmaestra m on " +
                        "(b.cve_bloq = m.cve_bloq) where b.des_bloq = 'eFact_Cfds{0}{1}' and b.estatus = 'A' order by b.cve_bloq desc",
                        Fecha.Year, Fecha.Month.ToString.PadLeft(2, "0"c))
                Dim dt As DataTable = cmd.ExecuteDatable(SqlString.ToString)

                If (dt.Rows.Count > 0) Then
                    SqlString.Clear()
                    SqlString.AppendFormat("select * from {0} where num_doc > 0 and {1} = '{2}'",
                                dt.Rows(0)("tab_enc"), "FolioNumber", If(FolioNumber, "").Replace("'", "''"))
                    dt.Clear()
                    dt = cmd.ExecuteDatable(SqlString.ToString)
                    If (dt.Rows.Count > 0) Then
                        Return True
                    End If
                End If
            End Using

        Catch ex As Exception
            ' Only the message is kept; the original exception type and stack trace are not passed
            ' on.
            Throw New Exception(ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns True only when the month's active block exists and no row with num_doc &gt; 0 has
    ''' this UUID. A month without an active block returns False, the same answer as a duplicate.
    ''' </summary>
    Public Function UniqueUUIDBMes(UUID As String, Fecha As Date) As Boolean
        Dim result As Boolean = False
        Try

            Using cmd As New CLS_SqlCommandWithTransaction(Me.ConnectionString)
                Dim SqlString As New System.Text.StringBuilder

                SqlString.AppendFormat("select b.des_bloq, m.tab_enc from dbconf_bloq b left outer join dbmaestra m on " +
                        "(b.cve_bloq = m.cve_bloq) where b.des_bloq = 'eFact_Cfds{0}{1}' and b.estatus = 'A' order by b.cve_bloq desc",
                        Fecha.Year, Fecha.Month.ToString.PadLeft(2, "0"c))
                Dim dt As DataTable = cmd.ExecuteDatable(SqlString.ToString)

                If (dt.Rows.Count > 0) Then
                    SqlString.Clear()
                    SqlString.AppendFormat("select * from {0} where num_doc > 0 and {1} = '{2}'",
                                dt.Rows(0)("tab_enc"), "UUID", If(UUID, "").Replace("'", "''"))
                    dt.Clear()
                    dt = cmd.ExecuteDatable(SqlString.ToString)
                    If (dt.Rows.Count = 0) Then
                        Return True
                    End If
                End If
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Finds the active block named efact_S plus the series plus 09, for example efact_SA09 for
    ''' series "A". It returns that block's rows, including tab_enc and tab_det, or Nothing when
    ''' none exists.
    ''' </summary>
    Public Function ValidFolioSerie(FolioSerie As String) As DataTable
        Dim result As DataTable = Nothing
        Try

            Using cmd As New CLS_SqlCommandWithTransaction(Me.ConnectionString)
                Dim SqlString As New System.Text.StringBuilder

                SqlString.AppendFormat("select b.des_bloq, m.tab_enc,m.tab_det from dbconf_bloq b left outer join dbmaestra m on " +
                        "(b.cve_bloq = m.cve_bloq) where b.des_bloq = 'efact_S{0}09' and b.estatus = 'A' order by b.cve_bloq desc",
                        If(FolioSerie, "").Replace("'", "''"))
                Dim dt As DataTable = cmd.ExecuteDatable(SqlString.ToString)

                If (dt.Rows.Count > 0) Then
                    Return dt
                End If
            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' With no declared return type the function returns Object: a boxed True when no row with
    ''' num_doc &gt; 0 has the UUID, and False otherwise.
    ''' </summary>
    Public Function UniqueUUIDSerie(UUID As String, TabEnc As String)
        Dim result As Object = False
        Try

            Using cmd As New CLS_SqlCommandWithTransaction(Me.ConnectionString)
                Dim SqlString As New System.Text.StringBuilder


                ' TabEnc is inserted as given, as a table name, for example the tab_enc value
                ' returned by ValidFolioSerie; only the UUID has its quotes doubled.
                SqlString.AppendFormat("select * from {0} where num_doc > 0 and {1} = '{2}'",
                            TabEnc, "UUID", If(UUID, "").Replace("'", "''"))
                Dim dt As DataTable = cmd.ExecuteDatable(SqlString.ToString)
                If (dt.Rows.Count = 0) Then
                    Return True
                End If

            End Using

        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns 1 when the order number is already in the book and 0 otherwise. Any error is thrown
    ''' to the caller. Unlike the other lookups, this one does not filter on num_doc &gt; 0.
    ''' </summary>
    Public Function ValidarOC(ByVal OrdenCompra As String, ByVal Book_Name As String) As Integer
        Try
            Dim MaestraDAO As New CLS_MAESTRA
            MaestraDAO.ConnectionString = Me.ConnectionString
            Dim _Sqlstring As New StringBuilder
            ' The header table is resolved from the book name through CLS_MAESTRA, as
            ' GetComprobanteByNum_DocFecha does.
            Dim tabla As String = MaestraDAO.GetHeaderTableName(Book_Name)
            ' A Nothing order number is searched as an empty string.
            _Sqlstring.AppendFormat("Select * from {0} where NoDeOrden='{1}'", tabla, If(OrdenCompra, "").Replace("'", "''"))
            Dim dtOC As DataTable = SqlHelper.ExecuteDatatable(_Sqlstring.ToString, ConnectionString)
            If dtOC.Rows.Count > 0 Then
                Return 1
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return 0
    End Function

End Class
End Namespace
