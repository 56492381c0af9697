' Data-access helpers for comprobante books, employee migration rows and stored XML. Each one
' builds a SQL text and runs it through SqlHelper or the inherited ExecuteDatatable, using the
' instance's ConnectionString. Most book-specific queries first ask a new CLS_MAESTRA, given the
' same connection string, for the header table name of a book (by id or by book description), then
' format that name into the query. Every employee read keeps only rows whose
' EstatusMigracionEspirit is null or 0, and MarcaEmployeeEspirit sets it to 1, so a marked
' employee drops out of later reads. The XML and cancellation-receipt lookups each come as three
' overloads: by record, by UUID within one book, and by UUID across all eFact_Cfds books.
#Region "Imports"

Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess
Imports System.Text

#End Region 'Imports

Namespace DataLayer
    Partial Public Class CLS_ComprobanteDAO
        Inherits CLS_BaseDataObject

#Region "Methods"


        ''' <summary>
        ''' Sets ValorUnitario on the detail table dbDET plus BookID (book 12 gives dbDET12) for
        ''' record NUM_DOC, on lines whose Codigo or ClaveProducto equals NoIdentificacion. The
        ''' ValorUnitario&lt;&gt;{1} condition leaves lines already at that price unwritten. Quotes
        ''' in NoIdentificacion are doubled so it stays one SQL literal, and the result is whatever
        ''' ExecuteNonQuery reports.
        ''' </summary>
        Public Function ReconstruirPrefactura(BookID As Integer, ValorUnitario As Decimal, NoIdentificacion As String, NUMDOC As Integer) As Integer

            Dim strSQL As New System.Text.StringBuilder()

            Try

                strSQL.AppendFormat("UPDATE dbDET{0} SET ValorUnitario= {1} where ValorUnitario<>{1}  and (Codigo='{2}' or ClaveProducto='{2}') and NUM_DOC='{3}'", BookID, ValorUnitario, Replace(NoIdentificacion, "'", "''"), NUMDOC)
                Return SqlHelper.ExecuteNonQuery(strSQL.ToString, ConnectionString)

            Catch ex As Exception
                Throw (ex)
            End Try
        End Function

        ''' <summary>
        ''' Employees with num_doc &gt; 0 not yet marked as migrated. Any error yields Nothing
        ''' instead of an exception, so callers must check for Nothing.
        ''' </summary>
        Public Function GetEmployeedAll() As DataTable

            Try
                Return SqlHelper.ExecuteDatatable("select * from eEmployee where (num_doc > 0) and ((EstatusMigracionEspirit is null) or (EstatusMigracionEspirit = 0))", Me.ConnectionString)
            Catch ex As Exception
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Returns a one-row, one-column table whose column is named NumEmpleado but holds the
        ''' count; COUNT skips rows with a null NumEmpleado. Uses the same filter as GetEmployeedAll
        ''' and also returns Nothing on error.
        ''' </summary>
        Public Function GetCountEmployees() As DataTable

            Try
                Return SqlHelper.ExecuteDatatable("select COUNT(NumEmpleado) as NumEmpleado from eEmployee where (num_doc > 0) and ((EstatusMigracionEspirit is null) or (EstatusMigracionEspirit = 0))", Me.ConnectionString)
            Catch ex As Exception
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Distinct combinations of company, RFC, employer registration, department, position and
        ''' union flag among unmigrated employees, each upper-cased in the output. Unlike the other
        ''' employee reads, it does not require num_doc &gt; 0. Returns Nothing on error.
        ''' </summary>
        Public Function GetCatalogos() As DataTable

            Try
                Return SqlHelper.ExecuteDatatable("select UPPER(RazonSocial) as RazonSocial, UPPER(RFCEmpresa) as RFCEmpresa, UPPER(RegistroPatronal) as RegistroPatronal, UPPER(Departamento) as Departamento, UPPER(Puesto) as Puesto, UPPER(Sindicalizado) as Sindicalizado from eEmployee where ((EstatusMigracionEspirit = 0) or (EstatusMigracionEspirit is null)) group by RazonSocial, RFCEmpresa, RegistroPatronal, Departamento, Puesto, Sindicalizado ;", Me.ConnectionString)
            Catch ex As Exception
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Same filter as GetEmployeedAll, limited to Registros rows and a fixed column list. With
        ''' no ORDER BY, which rows come back is up to the server. A negative count makes the
        ''' statement fail, which returns Nothing.
        ''' </summary>
        Public Function GetTopEmployeesAll(Registros As Integer) As DataTable

            Try
                Return SqlHelper.ExecuteDatatable(String.Format("select Top {0} RazonSocial, RFCEmpresa, NumEmpleado, RegistroPatronal, Departamento, Puesto, Sindicalizado, TipoContrato, FechaInicioRelLaboral, PeriodicidadPago, Nombre, SalarioBaseCotApor, SalarioDiarioIntegrado, CuentaBancaria, NumSeguridadSocial, Rfc, Curp, CLAVE_EMPRESA, CLAVE_SUCURSAL, CLAVE_DEPARTAMENTO, CLAVE_PUESTO, CLAVE_CENTROC from eEmployee where (num_doc > 0) and ((EstatusMigracionEspirit is null) or (EstatusMigracionEspirit = 0)) ;", Registros), Me.ConnectionString)
            Catch ex As Exception
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Sets EstatusMigracionEspirit to 1 for the employee whose NumEmpleado equals
        ''' CveTrabajador (trimmed, quotes doubled). This removes the employee from every employee
        ''' read above, since they keep only null or 0. Unlike those reads, failures here are
        ''' rethrown.
        ''' </summary>
        Public Function MarcaEmployeeEspirit(CveTrabajador As String) As Integer

            Try
                SqlHelper.ExecuteNonQuery(String.Format("update eEmployee set EstatusMigracionEspirit = 1 where (num_doc > 0) and (NumEmpleado = '{0}') ;", Replace(CveTrabajador.Trim(), "'", "''")), Me.ConnectionString)
                ' The result is 0 whether or not the update matches a row.
                Return 0
            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Obtiene el tipo de comprobante definido con el tipo de operacion mediante NUM_DOC
        ''' </summary>
        ''' <param name="OperType">Número clave de referencia de un bloque tipo "Remisión u operación"</param>
        ''' <returns>Clave del tipo de comprobante; 0 si no se encuentra.</returns>
        Public Function GetCFDTypeByOperType(OperType As Integer) As Integer

            Dim CFDType As Integer = 0
            Dim Cmd As String, TableName As String

            Try
                ' Resolves the header table of the eFact_OperType book; if no name comes back, the
                ' method returns 0 without querying.
                TableName = (New CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}).GetHeaderTableName("eFact_OperType")
                If Not String.IsNullOrEmpty(TableName) Then
                    Cmd = String.Format("select CFDType from {0} where num_doc = {1}", TableName, OperType)
                    Dim dt As DataTable = Me.ExecuteDatatable(Cmd, Nothing, Nothing)
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        ' Only the first row counts, and the value passes through its string form.
                        ' A null CFDType therefore becomes an empty string, Convert.ToInt32
                        ' throws, and the exception is rethrown to the caller.
                        CFDType = Convert.ToInt32(dt.Rows(0)("CFDType").ToString.Trim())
                    End If
                End If
                Return CFDType
            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Looks up a generated record (IsGenerated = 1) in book BookId by control number and folio
        ''' series, and builds a pipe-separated text from the first match. A miss and any failure,
        ''' including an unresolved table, both return the empty string.
        ''' </summary>
        Public Function GetCresfact06(NumControl As String, BookId As Integer, SeriesFolios As String) As String

            Dim cresfact06 As String = ""

            Dim Cmd As String, TableName As String
            Dim dt As DataTable

            Try
                TableName = (New CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}).GetHeaderTableName(BookId)
                Cmd = String.Format("select * from {0} where (num_doc>0) and (IsGenerated = 1) and (NoControl ='{1}') and (FolioSerie='{2}')", TableName, Replace(NumControl.Trim(), "'", "''"), Replace(SeriesFolios, "'", "''"))

                dt = Me.ExecuteDatatable(Cmd, Nothing, Nothing)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    ' Series and folio number sit side by side without a pipe: id 15, book 7,
                    ' series A, number 100 gives 15|7|A100| followed by the IsCancelled text.
                    cresfact06 = Convert.ToString(dt.Rows(0)("ComprobanteId")) + "|" + Convert.ToString(dt.Rows(0)("ComprobanteBookId")) + "|" + dt.Rows(0)("FolioSerie") + dt.Rows(0)("FolioNumber") + "|" + Convert.ToString(dt.Rows(0)("IsCancelled"))
                End If

                Return cresfact06
            Catch ex As Exception
                Return cresfact06
            End Try

        End Function

        ''' <summary>
        ''' Writes only EstadoPagado, as a numeric field, to record ComprobanteInfo.Id in book
        ''' ComprobanteBookId; the returned count comes from Functions.UpdateinBook.
        ''' </summary>
        Public Function UpdateStatusPagado2(ComprobanteInfo As CLS_ComprobanteInfo) As Integer

            Dim updates As List(Of CLS_FieldValues) = New List(Of CLS_FieldValues)

            Try
                With ComprobanteInfo

                    updates.Add(New CLS_FieldValues("EstadoPagado", CStr(.EstadoPagado), ModEnums.FieldType.Numeric))

                End With

                Return Functions.UpdateinBook(ComprobanteInfo.ComprobanteBookId, updates, Nothing, ComprobanteInfo.Id, ConnectionString)

            Catch ex As Exception
                Throw ex
            End Try

        End Function

        ''' <summary>
        ''' Returns 1 when any record in the COM_DocumentoGeneral book carries this purchase order
        ''' number. When none does, the function ends without a Return and gives the Integer default
        ''' 0; any error also gives 0.
        ''' </summary>
        Public Function ValidarOC(OrdenCompra As Integer) As Integer

            Try

                Dim strSQL As StringBuilder = New StringBuilder()
                Dim tablename As String = (New CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}).GetHeaderTableName("COM_DocumentoGeneral")

                strSQL.AppendFormat("Select * from {0} where OrdendeCompra={1}", tablename, OrdenCompra)

                Dim dt As DataTable = SqlHelper.ExecuteDatatable(strSQL.ToString(), Me.ConnectionString)
                If dt.Rows.Count > 0 Then
                    Return 1
                End If

            Catch ex As Exception
                Return 0
            End Try

        End Function

        ''' <summary>
        ''' Returns a SQL batch template filled from params: {0} is the main header table, {1} the
        ''' attachment table keyed by ClavePropietario and NoControl, {2} and {3} the invoice year
        ''' and month, and {4} the table whose NUM_DOC matches EstadoPagado. params needs at least
        ''' five entries, otherwise String.Format throws and the error is rethrown.
        ''' </summary>
        Private Function GetSpecialQueryForDigitalizer1(params As String()) As String
            Dim strSQL As New StringBuilder()

            Try
                ' #con1 counts attachment rows per owner and numeric control number, treating a
                ' null NoControl as '0'.
                strSQL.AppendLine("select b.ClavePropietario, convert(numeric(18,0),dbo.fGetNumericValueString(IsNull(b.NoControl,'0'))) AS NoControl, count(*) as ArchivosAdjuntos")
                strSQL.AppendLine("into #con1")
                strSQL.AppendLine(vbTab & vbTab & "   " & vbTab & vbTab & vbTab & vbTab & "      from {1} b")
                strSQL.AppendLine(vbTab & vbTab & "   " & vbTab & vbTab & vbTab & vbTab & "      where(b.num_doc > 0)")
                strSQL.AppendLine(vbTab & vbTab & "   " & vbTab & vbTab & vbTab & vbTab & "      group by b.ClavePropietario, dbo.fGetNumericValueString(IsNull(b.NoControl,'0'))")
                strSQL.AppendLine("select a.CVE_BLOQ")
                strSQL.AppendLine(", a.NUM_DOC")
                strSQL.AppendLine(", a.FHA_ALTA")
                strSQL.AppendLine(", a.USUARIO")
                strSQL.AppendLine(", a.ULTIMOUSR")
                strSQL.AppendLine(", a.Email")
                strSQL.AppendLine(", a.FolioSeries")
                strSQL.AppendLine(", a.FolioNumber")
                ' FolioNumberAux takes the numeric part of FolioNumber, or of the UUID when
                ' FolioNumber is null or '0'. It is the key matched against #con1.NoControl in the
                ' final select.
                strSQL.AppendLine(", (case when isnull(a.FolioNumber,'0')<>'0' then dbo.fGetNumericValueString(a.FolioNumber) else dbo.fGetNumericValueString(a.UUID) end) as FolioNumberAux")
                strSQL.AppendLine(", a.UUID")
                strSQL.AppendLine(", a.InvoiceDate")
                strSQL.AppendLine(", a.FechaTimbrado")
                strSQL.AppendLine(", a.EmisorClave")
                strSQL.AppendLine(", a.EmisorRFC")
                strSQL.AppendLine(", a.EmisorName")
                strSQL.AppendLine(", a.ReceptorRFC")
                strSQL.AppendLine(", a.ReceptorName")
                strSQL.AppendLine(", a.SubTotal")
                strSQL.AppendLine(", a.Descuento")
                strSQL.AppendLine(", a.IVA")
                strSQL.AppendLine(", a.Total")
                strSQL.AppendLine(", a.isSent")
                strSQL.AppendLine(", a.isCancelled")
                strSQL.AppendLine(", a.NoControl")
                strSQL.AppendLine(", a.CVE_BLOQ as BookId")
                strSQL.AppendLine(", a.Moneda")
                strSQL.AppendLine(", a.Paridad ")
                strSQL.AppendLine(", a.Departamento ")
                strSQL.AppendLine(",EP.Nombre ")
                strSQL.AppendLine(",a.IsProgramado")
                strSQL.AppendLine(",a.IsPaid")
                strSQL.AppendLine(",a.PaidOn")
                strSQL.AppendLine(",a.IsInGuardata")
                ' #con2 holds the chosen month's records with their payment-status name joined in;
                ' a record with no matching status row keeps a null Nombre.
                strSQL.AppendLine(" into #con2")
                strSQL.AppendLine("from {0} a left outer join {4} EP on a.EstadoPagado= EP.NUM_DOC")
                strSQL.AppendLine("where (a.num_doc>0)and(year(a.InvoiceDate)={2} and month(a.InvoiceDate)={3})")
                strSQL.AppendLine("select a.CVE_BLOQ")
                strSQL.AppendLine(", a.NUM_DOC")
                strSQL.AppendLine(", a.FHA_ALTA")
                strSQL.AppendLine(", a.USUARIO")
                strSQL.AppendLine(", a.ULTIMOUSR")
                strSQL.AppendLine(", a.Email")
                strSQL.AppendLine(", a.FolioSeries")
                strSQL.AppendLine(", a.FolioNumber")
                strSQL.AppendLine(", a.UUID")
                strSQL.AppendLine(", a.InvoiceDate")
                strSQL.AppendLine(", a.FechaTimbrado")
                strSQL.AppendLine(", a.EmisorClave")
                strSQL.AppendLine(", a.EmisorRFC")
                strSQL.AppendLine(", a.EmisorName")
                strSQL.AppendLine(", a.ReceptorRFC")
                strSQL.AppendLine(", a.ReceptorName")
                strSQL.AppendLine(", a.SubTotal")
                strSQL.AppendLine(", a.Descuento")
                strSQL.AppendLine(", a.IVA")
                strSQL.AppendLine(", a.Total")
                strSQL.AppendLine(", a.isSent")
                strSQL.AppendLine(", a.isCancelled")
                strSQL.AppendLine(", a.NoControl")
                strSQL.AppendLine(", a.CVE_BLOQ as BookId")
                strSQL.AppendLine(", a.Moneda")
                strSQL.AppendLine(", a.Paridad ")
                strSQL.AppendLine(", a.Departamento ")
                strSQL.AppendLine(", bb.NoControl")
                strSQL.AppendLine(", a.Nombre ")
                strSQL.AppendLine(",a.IsProgramado")
                strSQL.AppendLine(",a.IsPaid")
                strSQL.AppendLine(",a.PaidOn")
                strSQL.AppendLine(",a.IsInGuardata")
                ' A record with no matching #con1 row gets a null count, so both null and zero
                ' produce HasAttachment false.
                strSQL.AppendLine(", (case when bb.ArchivosAdjuntos=0 or bb.ArchivosAdjuntos is null then CAST(0 AS BIT) else CAST(1 AS BIT) end) AS HasAttachment ")
                strSQL.AppendLine("from #con2 a left join #con1 bb on (a.EmisorRFC=bb.ClavePropietario and convert(numeric(38,0),a.FolioNumberAux)=bb.NoControl) ")
                ' Both temporary tables are dropped inside the same batch, so the template can run
                ' again on the same connection without a name clash.
                strSQL.AppendLine("drop table #con1 ")
                strSQL.AppendLine("drop table #con2 ")
                Return String.Format(strSQL.ToString(), params)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Reads the stored CFDXML of record ComprobanteInfo.Id in its book, only when SerieID is
        ''' neither null nor 0. A null CFDXML yields an empty string; no matching row or an
        ''' unresolved table yields Nothing. Errors are rethrown keeping only their message,
        ''' prefixed with GetXml.
        ''' </summary>
        Public Function GetXml(ComprobanteInfo As CLS_ComprobanteInfo) As String
            Try
                Dim Cmd As String
                Dim tablename As String = (New CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}).GetHeaderTableName(ComprobanteInfo.ComprobanteBookId)

                If Not String.IsNullOrWhiteSpace(tablename) Then
                    Cmd = String.Format("select top 1 isnull(CFDXML,'') from {0} where NUM_DOC>0 and NUM_DOC={1} and isnull(SerieID,0)<>0;", tablename, ComprobanteInfo.Id)
                    Return SqlHelper.ExecuteScalar(Cmd, Me.ConnectionString)
                End If

                Return Nothing
            Catch ex As Exception
                Throw New Exception(String.Format("GetXml: {0}", ex.Message))
            End Try

        End Function

        ''' <summary>
        ''' Finds the XML by UUID within one book; a BookId of 0 or less hands the search to the
        ''' UUID-only overload, whose errors then carry the GetXml prefix twice. A blank UUID or an
        ''' unresolved book throws.
        ''' </summary>
        Public Function GetXml(ByVal UUID As String, BookId As Integer) As String
            Try
                If String.IsNullOrWhiteSpace(UUID) Then
                    Throw New Exception("No se puede obtener el comprobante, no se recibió el UUID.")
                End If
                If BookId <= 0 Then
                    Return Me.GetXml(UUID)
                End If
                Dim tablename As String = (New CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}).GetHeaderTableName(BookId)
                If String.IsNullOrWhiteSpace(tablename) Then
                    Throw New Exception(String.Format("No se puede obtener el comprobante, No existe el book {0}... con la clave {1}.", BookName, BookId))
                End If
                ' Unlike the record overload, there is no SerieID condition here, and the first
                ' matching row is taken.
                Dim Cmd As String = String.Format("select top 1 isnull(CFDXML,'') from {0} where NUM_DOC>0 and UUID='{1}'", tablename, Replace(UUID, "'", "''"))
                Return SqlHelper.ExecuteScalar(Cmd, Me.ConnectionString)
            Catch ex As Exception
                Throw New Exception(String.Format("GetXml: {0}", ex.Message))
            End Try
        End Function

        Public Function GetXml(UUID As String) As String
            Try
                If String.IsNullOrWhiteSpace(UUID) Then
                    Throw New Exception("No se puede obtener el comprobante, no se recibió el UUID.")
                End If
                Dim Cmd As String
                Cmd = String.Format("declare @Query as nvarchar(max) {0}", vbCrLf)
                Cmd = Cmd & String.Format("set @Query = 'declare @CFDXML as nvarchar(max)' + CHAR(13) + CHAR(10) {0}", vbCrLf)
                ' Quotes are quadrupled because the UUID sits inside a literal within a literal:
                ' O'X becomes O''''X in this batch, O''X in @Query, and O'X when @Query runs.
                Cmd = Cmd & String.Format("select @Query = @Query + 'if @CFDXML is NULL select top 1 @CFDXML=CFDXML from ' + TAB_ENC + ' where NUM_DOC>0 and UUID = ''{0}''' + CHAR(13) + CHAR(10) {1}", Replace(UUID, "'", "''''"), vbCrLf)
                Cmd = Cmd & String.Format("from dbMAESTRA where CVE_BLOQ in (select CVE_BLOQ from dbCONF_BLOQ where DES_BLOQ like 'eFact_Cfds%') {0}", vbCrLf)
                ' The final select turns a miss into an empty string, so this overload returns ''
                ' rather than Nothing when no book holds the UUID.
                Cmd = Cmd & String.Format("set @Query = @Query + 'select isnull(@CFDXML,'''') as [CFDXML]' {0}", vbCrLf)
                Cmd = Cmd & "exec (@Query)"
                Return SqlHelper.ExecuteScalar(Cmd, Me.ConnectionString)
            Catch ex As Exception
                Throw New Exception(String.Format("GetXml: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Same as the record overload of GetXml, reading AcuseCancelado instead of CFDXML.
        ''' </summary>
        Public Function GetXmlAcuseCancelado(ComprobanteInfo As CLS_ComprobanteInfo) As String
            Try
                Dim Cmd As String
                Dim tablename As String = (New CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}).GetHeaderTableName(ComprobanteInfo.ComprobanteBookId)

                If Not String.IsNullOrWhiteSpace(tablename) Then
                    Cmd = String.Format("select top 1 isnull(AcuseCancelado,'') from {0} where NUM_DOC>0 and NUM_DOC={1} and isnull(SerieID,0)<>0;", tablename, ComprobanteInfo.Id)
                    Return SqlHelper.ExecuteScalar(Cmd, Me.ConnectionString)
                End If

                Return Nothing
            Catch ex As Exception
                Throw New Exception(String.Format("GetXmlAcuseCancelado: {0}", ex.Message))
            End Try

        End Function

        ''' <summary>
        ''' Mirrors GetXml by UUID and book for AcuseCancelado, falling back to the all-books search
        ''' when BookId is 0 or less.
        ''' </summary>
        Public Function GetXmlAcuseCancelado(ByVal UUID As String, BookId As Integer) As String
            Try
                If String.IsNullOrWhiteSpace(UUID) Then
                    Throw New Exception("No se puede obtener el comprobante, no se recibió el UUID.")
                End If
                If BookId <= 0 Then
                    Return Me.GetXmlAcuseCancelado(UUID)
                End If
                Dim tablename As String = (New CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}).GetHeaderTableName(BookId)
                If String.IsNullOrWhiteSpace(tablename) Then
                    Throw New Exception(String.Format("No se puede obtener el comprobante, No existe el book {0}... con la clave {1}.", BookName, BookId))
                End If
                Dim Cmd As String = String.Format("select top 1 isnull(AcuseCancelado,'') from {0} where NUM_DOC>0 and UUID='{1}'", tablename, Replace(UUID, "'", "''"))
                Return SqlHelper.ExecuteScalar(Cmd, Me.ConnectionString)
            Catch ex As Exception
                Throw New Exception(String.Format("GetXmlAcuseCancelado: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Mirrors the all-books GetXml search for AcuseCancelado, including the quadrupled quotes
        ''' and the empty-string result on a miss.
        ''' </summary>
        Public Function GetXmlAcuseCancelado(UUID As String) As String
            Try
                If String.IsNullOrWhiteSpace(UUID) Then
                    Throw New Exception("No se puede obtener el comprobante, no se recibió el UUID.")
                End If
                Dim Cmd As String
                Cmd = String.Format("declare @Query as nvarchar(max) {0}", vbCrLf)
                Cmd = Cmd & String.Format("set @Query = 'declare @ACUSE as nvarchar(max)' + CHAR(13) + CHAR(10) {0}", vbCrLf)
                Cmd = Cmd & String.Format("select @Query = @Query + 'if @ACUSE is NULL select top 1 @ACUSE=AcuseCancelado from ' + TAB_ENC + ' where NUM_DOC>0 and UUID = ''{0}''' + CHAR(13) + CHAR(10) {1}", Replace(UUID, "'", "''''"), vbCrLf)
                Cmd = Cmd & String.Format("from dbMAESTRA where CVE_BLOQ in (select CVE_BLOQ from dbCONF_BLOQ where DES_BLOQ like 'eFact_Cfds%') {0}", vbCrLf)
                Cmd = Cmd & String.Format("set @Query = @Query + 'select isnull(@ACUSE,'''') as [AcuseCancelado]' {0}", vbCrLf)
                Cmd = Cmd & "exec (@Query)"
                Return SqlHelper.ExecuteScalar(Cmd, Me.ConnectionString)
            Catch ex As Exception
                Throw New Exception(String.Format("GetXmlAcuseCancelado: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Lists cancelled payment documents issued to RFCCliente that are reached through
        ''' payment-reception detail rows, returning UUID, payment date, series, number and amount.
        ''' Returns Nothing when no row is found or the eFact_SPAG09 book yields no table name.
        ''' Table names for the folio-series book and the reception detail book are resolved first
        ''' and formatted into one T-SQL batch.
        ''' </summary>
        Public Function GetAyudaPagosCancelados(RFCCliente As String) As DataTable
            Try

                Dim oMaestra As New CLS_MAESTRA() With {.ConnectionString = Me.ConnectionString}
                Dim strCveBloqPagos As String = oMaestra.GetHeaderTableName("eFact_SPAG09")
                Dim strOpTypes As String = oMaestra.GetHeaderTableName("efact_Folios")
                Dim strCveBloqRCPDET As String = oMaestra.GetHeaderTableName(Complementos.CLS_RecepcionPagosDAO.BookName2)
                If Not String.IsNullOrEmpty(strCveBloqPagos) Then
                    Dim strQuery As New Text.StringBuilder()
                    strQuery.AppendLine("Declare @BookIdPago INT")
                    strQuery.AppendLine("Declare @BOOKOPERTYPE NVARCHAR(50)")
                    strQuery.AppendLine("Declare @OPERTYPE NVARCHAR(50)")
                    strQuery.AppendLine("Declare @queryOT NVARCHAR(1000)")
                    strQuery.AppendLine("Declare @BOOKID AS INTEGER")
                    strQuery.AppendLine("Declare @QUERY AS NVARCHAR(MAX)")
                    strQuery.AppendLine("Declare @NUM_DOC AS INT ")
                    strQuery.AppendLine("Declare @COMP_ID AS INT")
                    strQuery.AppendLine("Declare @COMP_BOOKID AS INT")
                    strQuery.AppendLine("CREATE TABLE #PAGO1 (UUID NVARCHAR(100),FechaPago DATETIME, FOLIOSERIES NVARCHAR(50), FOLIONUMBER NVARCHAR(50),Monto float)")
                    strQuery.AppendLine("CREATE TABLE #TEMP1 (NUM_DOC INT, COMPROBANTEID INT,COMPROBANTEBOOKID INT)")
                    ' #TEMP1 keeps every reception detail row that points to a comprobante,
                    ' together with that comprobante's id and book.
                    strQuery.AppendLine(String.Format("Insert INTO  #TEMP1 Select NUM_DOC,COMPROBANTEID,COMPROBANTEBOOKID FROM {0} WHERE  COMPROBANTEID Is Not NULL And COMPROBANTEBOOKID Is Not NULL", strCveBloqRCPDET))
                    strQuery.AppendLine("SELECT @BOOKOPERTYPE = CVE_BLOQ FROM DBCONF_BLOQ WHERE DES_BLOQ = 'eFact_OperType'")
                    ' The payment operation type is found through dynamic SQL because the OperType
                    ' book's table name is known only at run time. The NUM_DOC whose
                    ' TypeDescription is PAGOS is matched against operationType in the
                    ' folio-series table.
                    strQuery.AppendLine(String.Format("Set @queryOT = 'SELECT @OPERTYPEOUT = operationType FROM {0} where operationType = (Select NUM_DOC from dbENC' + @BOOKOPERTYPE + ' WHERE TypeDescription = ''PAGOS'')' ", strOpTypes))
                    strQuery.AppendLine("EXECUTE SP_EXECUTESQL @queryOT,N'@OPERTYPEOUT nvarchar(50) output',@OPERTYPEOUT = @OPERTYPE output")
                    strQuery.AppendLine("Set @BookIdPago=0" & vbTab)
                    strQuery.AppendLine("Set @QUERY=''")
                    ' The outer cursor walks every active folio series with that payment operation
                    ' type; its BookId names the payment table aliased SP.
                    strQuery.AppendLine("Declare #SeriesPagos CURSOR LOCAL  ")
                    strQuery.AppendLine(String.Format("For SELECT  F.BookId FROM  {0} F   where F.active= 1 And F.num_doc > 0 And F.operationType =@OPERTYPE", strOpTypes))
                    strQuery.AppendLine("OPEN #SeriesPagos  ")
                    strQuery.AppendLine("FETCH #SeriesPagos INTO @BookIdPago")
                    strQuery.AppendLine("While @@FETCH_STATUS=0  ")
                    strQuery.AppendLine("BEGIN  ")
                    ' The inner cursor runs once per #TEMP1 row within each series. Each pass
                    ' inserts into #PAGO1 the matches for that detail NUM_DOC, with the
                    ' comprobante table (DBENC plus COMP_BOOKID) and payment table (DBENC plus
                    ' BookIdPago) spliced in as text.
                    strQuery.AppendLine("   Declare #PagosV CURSOR LOCAL  ")
                    strQuery.AppendLine("   For SELECT  * FROM #TEMP1 ")
                    strQuery.AppendLine("   OPEN #PagosV  ")
                    strQuery.AppendLine("   FETCH #PagosV INTO @NUM_DOC,@COMP_ID,@COMP_BOOKID")
                    strQuery.AppendLine("   While @@FETCH_STATUS=0  ")
                    strQuery.AppendLine("   BEGIN  ")
                    strQuery.AppendLine("       Set @QUERY =  N'INSERT INTO #PAGO1 SELECT SP.UUID,PP.FECHAPAGO, SP.FOLIOSERIE, SP.FOLIONUMBER ,PP.Monto")
                    strQuery.AppendLine("       FROM  #TEMP1 T")
                    strQuery.AppendLine(String.Format("       Left OUTER JOIN {0} PP On T.NUM_DOC=PP.NUM_DOC", strCveBloqRCPDET))
                    strQuery.AppendLine("       Left OUTER JOIN DBENC'+CAST(@COMP_BOOKID AS NVARCHAR(10))+' C ON PP.COMPROBANTEID=C.NUM_DOC AND PP.COMPROBANTEBOOKID=C.CVE_BLOQ")
                    strQuery.AppendLine("       Left OUTER JOIN DBENC'+CAST(@BookIdPago AS NVARCHAR(10))+' SP ON C.FOLIOSERIES=SP.FOLIOSERIE AND C.FOLIONUMBER=SP.FOLIONUMBER")
                    ' Rows are kept only when the comprobante belongs to this payment series, the
                    ' payment is cancelled, and its RFC equals RFCCliente. The RFC's quotes are
                    ' quadrupled because it sits in a literal inside the @QUERY literal: O'X
                    ' becomes O''''X here and O'X when run.
                    strQuery.AppendLine(String.Format("       WHERE PP.NUM_DOC = '+CAST(@NUM_DOC AS NVARCHAR(10))+' AND C.OperationBookId='+CAST(@BookIdPago AS NVARCHAR(10))+' and SP.IsCancelled=1 AND SP.RFC=''{0}''", Replace(RFCCliente, "'", "''''")))
                    ' GROUP BY collapses duplicate rows within one pass, such as those produced
                    ' when several #TEMP1 rows share a NUM_DOC.
                    strQuery.AppendLine("       GROUP BY SP.UUID,PP.FECHAPAGO,SP.FOLIOSERIE, SP.FOLIONUMBER ,PP.Monto'")
                    strQuery.AppendLine("       EXECUTE SP_EXECUTESQL @QUERY")
                    strQuery.AppendLine("   FETCH #PagosV INTO @NUM_DOC,@COMP_ID,@COMP_BOOKID")
                    strQuery.AppendLine("END")
                    strQuery.AppendLine("CLOSE #PagosV  ")
                    strQuery.AppendLine("DEALLOCATE #PagosV  ")
                    strQuery.AppendLine("FETCH #SeriesPagos INTO @BookIdPago  ")
                    strQuery.AppendLine("End")
                    strQuery.AppendLine("CLOSE #SeriesPagos  ")
                    strQuery.AppendLine("DEALLOCATE #SeriesPagos  ")
                    strQuery.AppendLine("Select * FROM #PAGO1")
                    strQuery.AppendLine("DROP TABLE #TEMP1")
                    strQuery.AppendLine("DROP TABLE #PAGO1")
                    ' The select from #PAGO1 is the batch's only result set; the temporary tables
                    ' are dropped after it in the same batch.
                    Dim dt As DataTable = SqlHelper.ExecuteDatatable(strQuery.ToString(), Me.ConnectionString)
                    If dt IsNot Nothing Then
                        If dt.Rows.Count > 0 Then
                            Return dt
                        End If
                    End If
                End If
                Return Nothing
            Catch ex As Exception
                ' Errors are rethrown as a new exception carrying only the original message.
                Throw New Exception(ex.Message)
            End Try
        End Function

#End Region 'Methods
    End Class
End Namespace
