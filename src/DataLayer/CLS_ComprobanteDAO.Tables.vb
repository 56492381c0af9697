Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess

Imports MinetraStorage.LORVAVEX.MINETRA.Satelites.Guardata.Core.CFD

Namespace DataLayer


    Partial Public Class CLS_ComprobanteDAO
        Inherits CLS_BaseDataObject

        ''' <summary>
        ''' Builds, but does not run, a T-SQL batch template. The caller must fill the single {0}
        ''' placeholder with a SELECT whose 18 columns match the INSERT list, for example through
        ''' String.Format. The batch loads those rows into a temporary table, fills NoControl book
        ''' by book through dynamic SQL, returns every row with SELECT *, and then drops the table.
        ''' Because the table name starts with ##, it is a global temporary table that other
        ''' sessions can see while the batch runs.
        ''' </summary>
        Private Function StrongQueryBuilder() As String
            Try
                Dim _sql As New Text.StringBuilder

                _sql.AppendLine("declare @BookId numeric(18,0)")
                _sql.AppendLine("declare @sql nvarchar(1000)")
                _sql.AppendLine("")
                ' NoControl is the last column and is left out of the INSERT below, so every row
                ' starts with NULL here until the cursor loop fills it in.
                _sql.AppendLine("create table ##DATOS")
                _sql.AppendLine("(")
                _sql.AppendLine("NUM_DOC numeric(18,0),")
                _sql.AppendLine("USUARIO nvarchar(50),")
                _sql.AppendLine("ULTIMOUSR nvarchar(50),")
                _sql.AppendLine("Email nvarchar(500),")
                _sql.AppendLine("FolioSeries nvarchar(50),")
                _sql.AppendLine("FolioNumber numeric(18,0),")
                _sql.AppendLine("InvoiceDate datetime,")
                _sql.AppendLine("ReceptorRFC nvarchar(50),")
                _sql.AppendLine("ReceptorName nvarchar(500),")
                _sql.AppendLine("SubTotal numeric(18,0),")
                _sql.AppendLine("Descuento numeric(18,0),")
                _sql.AppendLine("IVA numeric(18,0),")
                _sql.AppendLine("Total numeric(18,0),")
                _sql.AppendLine("isSent bit,")
                _sql.AppendLine("isCancelled bit,")
                _sql.AppendLine("BookId numeric(18,0),")
                _sql.AppendLine("OperationBookId numeric(18,0),")
                _sql.AppendLine("OperationId numeric(18,0),")
                _sql.AppendLine("NoControl nvarchar(50)")
                _sql.AppendLine(")")
                _sql.AppendLine("")
                ' The column list has 18 names, so the text put in for {0} must produce exactly 18
                ' columns in this order, or the INSERT fails.
                _sql.AppendLine("insert ##DATOS(NUM_DOC,USUARIO,ULTIMOUSR,Email,FolioSeries,FolioNumber,InvoiceDate,ReceptorRFC,ReceptorName,SubTotal,Descuento,IVA,Total,isSent,isCancelled,BookId,OperationBookId,OperationId)")
                _sql.AppendLine("{0}")
                _sql.AppendLine("")
                ' The cursor walks each distinct OperationBookId once, so a book shared by many
                ' rows causes only one dynamic UPDATE.
                _sql.AppendLine("declare #CURSOR cursor local")
                _sql.AppendLine("for")
                _sql.AppendLine("select distinct(OperationBookId)")
                _sql.AppendLine("from ##DATOS")
                _sql.AppendLine("open #CURSOR")
                _sql.AppendLine("")
                _sql.AppendLine("fetch #CURSOR into @BookId")
                _sql.AppendLine("")
                _sql.AppendLine("while (@@fetch_status=0)")
                _sql.AppendLine("begin")
                ' Only positive ids build a statement. Rows whose OperationBookId is 0, negative
                ' or NULL are skipped (NULL > 0 is not true), so their NoControl stays NULL.
                _sql.AppendLine("if(@BookId > 0)")
                _sql.AppendLine("begin")
                ' The table name is made by joining 'dbENC' and the book id, so it cannot be a
                ' static identifier and has to run through sp_executesql. With a left join, a row
                ' with no matching num_doc in that book gets NULL. For id 7 the statement reads
                ' from dbENC7 and updates only rows where OperationBookId=7.
                _sql.AppendLine("set @sql = 'update TMP ")
                _sql.AppendLine("set TMP.NoControl = BK.NoControl ")
                _sql.AppendLine("from ##DATOS TMP left join dbENC' + convert(nvarchar(10),@BookId) + ' BK on TMP.OperationId=BK.num_doc ")
                _sql.AppendLine("where (TMP.OperationBookId='+convert(nvarchar(10),@BookId)+');'")
                _sql.AppendLine("")
                _sql.AppendLine("exec sp_executesql @sql")
                _sql.AppendLine("end")
                _sql.AppendLine("")
                _sql.AppendLine("fetch #CURSOR into @BookId")
                _sql.AppendLine("end")
                _sql.AppendLine("close #CURSOR")
                _sql.AppendLine("deallocate #CURSOR")
                _sql.AppendLine("")
                ' The rows are selected before the DROP so the result set reaches the caller. The
                ' drop then frees the global name for the next run.
                _sql.AppendLine("select *")
                _sql.AppendLine("from ##DATOS")
                _sql.AppendLine("")
                _sql.AppendLine("drop table ##DATOS")

                Return _sql.ToString

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Returns the non-payment receipts of one book between two dates, optionally for one user.
        ''' XML attributes are pulled out of the stored CFDXML text with PATINDEX/SUBSTRING. Any
        ''' failure is swallowed and gives Nothing, so callers must check for Nothing, not catch an
        ''' exception.
        ''' </summary>
        Public Function GetComprobantesTable2(
                                    ByVal Book_Name As String,
                                    ByVal fini As String,
                                    ByVal ffin As String,
                                    ByVal usr As String
                                ) As DataTable

            Try
                Dim clsMaestra As New CLS_MAESTRA With {.ConnectionString = ConnectionString}

                ' The logical book name is turned into the physical header table name, which is
                ' put into the FROM clause as {0}.
                Dim BookHeaderName As String = clsMaestra.GetHeaderTableName(Book_Name)

                Return SqlHelper.ExecuteDatatable(String.Format("SELECT NUM_DOC,FHA_ALTA,SUBSTRING(RIGHT(A.CFDXML, LEN(A.CFDXML) - PATINDEX('%TipoDeComprobante=""%', A.CFDXML) - 18),0,PATINDEX('%""%',RIGHT(A.CFDXML, LEN(A.CFDXML) - PATINDEX('%TipoDeComprobante=""%', A.CFDXML) - 18))) AS TypeDescription,FolioSeries,FolioNumber,InvoiceDate,UUID,EmisorRFC,EmisorName,SUBSTRING(RIGHT(A.CFDXML, LEN(A.CFDXML) - PATINDEX((CASE WHEN VERSION=3.3 THEN '%FORMAPAGO=%' ELSE '%METODODEPAGO=""%' END),A.CFDXML) - (CASE WHEN VERSION=3.3 THEN 10 ELSE 13 END)),0, PATINDEX('%"" %',RIGHT(A.CFDXML, LEN(A.CFDXML) - PATINDEX((CASE WHEN VERSION=3.3 THEN '%FORMAPAGO=%' ELSE '%METODODEPAGO=""%' END),A.CFDXML) - (CASE WHEN VERSION=3.3 THEN 10 ELSE 13 END)))) AS MetodoPago ,SubTotal,Descuento,IVA,IvaRetenido,IsrRetenido,Total,Moneda,DocSap,MonSap,ImporteSap,CASE WHEN (ISNULL(ValInterna, '0') = '0') THEN CONVERT(BIT, 1) ELSE CONVERT(BIT, 0) END AS ValInterna,EstatusSat,FechaActualizacionSat,FhaInicialXML,EstatusIniSat,ListaNegra,USUARIO,Version,CVE_BLOQ as BookId, Email, EmisorClave, Referencia, IsInGuardata ,(cast(0 as bit)) as Complementos FROM {0} A where num_doc>0 and InvoiceDate>=CONVERT(DATETIME,'{1}',103) and InvoiceDate<=CONVERT(DATETIME,'{2}',103) and USUARIO = (CASE WHEN '{3}' = 'Todos' THEN USUARIO ELSE '{3}' END) and SUBSTRING(RIGHT(A.CFDXML, LEN(A.CFDXML) - PATINDEX('%TipoDeComprobante=""%', A.CFDXML) - 18),0,PATINDEX('%""%',RIGHT(A.CFDXML, LEN(A.CFDXML) - PATINDEX('%TipoDeComprobante=""%', A.CFDXML) - 18))) <> 'P' ORDER BY InvoiceDate ", BookHeaderName, Replace(fini, "'", "''"), Replace(ffin, "'", "''"), Replace(usr, "'", "''")), ConnectionString, 9999)

            Catch

            End Try

            ' This is reached only when the Try block threw. Callers see a failure as Nothing,
            ' with no exception or message.
            Return Nothing

        End Function


        ''' <summary>
        ''' Flips the ValInterna flag of one document by num_doc. It returns True when the statement
        ''' runs, even if no row matched, and False on any exception.
        ''' </summary>
        Public Function UpdateValInterna(
            Book_Name As String,
            Id As Integer) As Boolean

            Try
                Dim clsMaestra As New CLS_MAESTRA With {.ConnectionString = ConnectionString}

                Dim BookHeaderName As String = clsMaestra.GetHeaderTableName(Book_Name)

                ' The CASE is a toggle: 1 becomes 0, and 0 or any other value becomes 1. A NULL
                ' ValInterna makes "ValInterna <> 1" unknown, so it falls to ELSE and becomes 0,
                ' not 1.
                SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} SET ValInterna = (CASE WHEN ValInterna <> 1 THEN 1 ELSE 0 END) where num_doc={1}", BookHeaderName, Id), ConnectionString)
                Return True
            Catch

            End Try
            Return False
        End Function


        ''' <summary>
        ''' Writes the three SAP fields to every row of the book whose UUID matches. The values are
        ''' stored as quoted text. It returns True once the statement runs, even if no row matched,
        ''' and False on any exception.
        ''' </summary>
        Public Function UpdateSAP(
            Book_Name As String,
            UUID As String,
            DocSAP As String,
            MonSAP As String,
            ImporteSAP As String) As Boolean

            Try
                Dim clsMaestra As New CLS_MAESTRA With {.ConnectionString = ConnectionString}

                Dim BookHeaderName As String = clsMaestra.GetHeaderTableName(Book_Name)

                ' Every value, the UUID included, has each single quote doubled before it goes
                ' inside the quoted literals, so a value such as O'Neil is stored unchanged.
                SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} SET DocSAP = '{2}', MonSAP = '{3}', ImporteSAP = '{4}' where UUID='{1}'", BookHeaderName, Replace(UUID, "'", "''"), Replace(DocSAP, "'", "''"), Replace(MonSAP, "'", "''"), Replace(ImporteSAP, "'", "''")), ConnectionString)
                Return True

            Catch
            End Try

            Return False

        End Function
        ''' <summary>
        ''' Sets the Observaciones text of one document found by num_doc. Quotes are doubled as in
        ''' UpdateSAP, and the True/False result has the same meaning.
        ''' </summary>
        Public Function UpdateComentario(
            ByVal Book_Name As String,
            ByVal Id As Integer,
            ByVal Comment As String) As Boolean

            Try
                Dim clsMaestra As New CLS_MAESTRA With {.ConnectionString = ConnectionString}

                Dim BookHeaderName As String = clsMaestra.GetHeaderTableName(Book_Name)

                SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} SET Observaciones = '{1}' where num_doc={2}", BookHeaderName, Replace(Comment, "'", "''"), Id), ConnectionString)

                Return True

            Catch
            End Try
            Return False

        End Function
        ''' <summary>
        ''' Despite the parameter name Comment, the value goes into the Referencia column of the
        ''' document found by num_doc. The True/False result has the same meaning as in the other
        ''' update methods.
        ''' </summary>
        Public Function UpdateReferencia(
            ByVal Book_Name As String,
            ByVal Id As Integer,
            ByVal Comment As String) As Boolean

            Try
                Dim clsMaestra As New CLS_MAESTRA With {.ConnectionString = ConnectionString}

                Dim BookHeaderName As String = clsMaestra.GetHeaderTableName(Book_Name)

                SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} SET Referencia = '{1}' where num_doc={2}", BookHeaderName, Replace(Comment, "'", "''"), Id), ConnectionString)

                Return True

            Catch
            End Try
            Return False

        End Function
        ''' <summary>
        ''' Returns one book's documents for a calendar year and month. When a header table exists
        ''' for the book named Digital_Documents, it switches to a joined query that also reports
        ''' whether each document has attachments. Exceptions are rethrown.
        ''' </summary>
        Public Function GetComprobantesTableEx(
                                    ByVal Book_Name As String,
                                    Anio As Integer,
                                    Mes As Integer
                                ) As DataTable

            Dim cls As New CLS_MAESTRA With {.ConnectionString = ConnectionString}

            Try
                Dim BookHeaderName As String = cls.GetHeaderTableName(Book_Name)
                Dim digiHeader As String = cls.GetHeaderTableName("Digital_Documentos")

                Dim strQry As String

                ' An empty header name for Digital_Documentos is the signal that no digital
                ' documents book is available, so the plain single-table query is used.
                If digiHeader = String.Empty Then
                    strQry = String.Format(
                    "select CVE_BLOQ, NUM_DOC,FHA_ALTA,USUARIO,ULTIMOUSR,Email,FolioSeries,FolioNumber, UUID,InvoiceDate, FechaTimbrado,EmisorClave, EmisorRFC, EmisorName, ReceptorRFC,ReceptorName,SubTotal,Descuento,IVA,IvaRetenido,IsrRetenido,Total,isSent,isCancelled, NoControl,CVE_BLOQ as BookId, Moneda, Paridad from {0} where (num_doc>0)and(year(InvoiceDate)={1} and month(InvoiceDate)={2})",
                    BookHeaderName,
                    Anio.ToString,
                    Mes.ToString
                )
                Else
                    ' The array order fills the placeholders of the template: {0} is the invoice
                    ' header, {1} the digital documents header, {2} the year and {3} the month.
                    strQry = GetSpecialQueryForDigitalizer({BookHeaderName, digiHeader, Anio.ToString, Mes.ToString})
                End If

                Return SqlHelper.ExecuteDatatable(strQry,
                        ConnectionString)

            Catch ex As Exception
                Throw ex
            End Try

        End Function


        ''' <summary>
        ''' Builds the monthly book name from the prefix, the four-digit year and the two-digit
        ''' month, then returns all its columns plus a BookId alias. For 2024 and 3 the name is the
        ''' prefix followed by 202403.
        ''' </summary>
        Public Function GetComprobantesEmitidosByMesTable(
                                                                ByVal Anio As Integer,
                                                                ByVal Mes As Integer) As DataTable
            Try
                Dim BookHeader As String = (New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = ConnectionString}).GetHeaderTableName(
                                                                                                  m_BookNamePrefix &
                                                                                                  Format(Anio, "####") &
                                                                                                  Format(Mes, "0#"))

                Return SqlHelper.ExecuteDatatable(String.Format(
                                                      "select *,CVE_BLOQ as BookId from {0} where (num_doc>0);", BookHeader),
                                                  ConnectionString
                                                       )
            Catch ex As System.Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Gathers, from every active book whose description starts with the prefix, the documents
        ''' that are cancelled locally, have a UUID and are not yet marked cancelled at the SAT
        ''' (NULL or not 1). It returns them as one table.
        ''' </summary>
        Public Function GetCFDIsCanceladosPdtesSATTable() As DataTable
            Try
                Dim strQueryAux As String = String.Format(
                                                  "select cve_bloq,des_bloq from dbCONF_BLOQ where (des_bloq like '{0}%') and estatus = 'A'",
                                                  m_BookNamePrefix)
                Dim dtBooks As DataTable = SqlHelper.ExecuteDatatable(strQueryAux, ConnectionString)

                strQueryAux = ""

                ' The per-book SELECTs are joined with UNION, not UNION ALL, so identical rows
                ' from different books collapse into one. A separator follows a piece only while
                ' rowIndex is below the row count. With 3 books, UNION goes after the 1st and 2nd
                ' pieces and not after the 3rd.
                Dim strUnion As String = "UNION"
                Dim rowsCount As Integer = dtBooks.Rows.Count
                Dim rowIndex As Integer = 1
                Dim bookId As Integer
                Dim bookHeader As String

                For Each dr As DataRow In dtBooks.Rows

                    bookId = CInt(dr("cve_bloq"))

                    bookHeader = (New CLS_MAESTRA With {.ConnectionString = ConnectionString}).GetHeaderTableName(bookId)

                    strQueryAux &=
                            String.Format(
                              "select CVE_BLOQ,NUM_DOC,USUARIO,ULTIMOUSR,Email,FolioSeries,FolioNumber, UUID, FechaTimbrado,FolioApprovalYear,FolioApprovalNumber,InvoiceDate,ReceptorRFC,ReceptorName,SubTotal,Descuento,IVA,IvaRetenido,IsrRetenido,Total,isSent,isCancelled,CancelledOn, IsCancelledSAT, CancelledOnSAT, NoControl, CVE_BLOQ as BookId, OperationType, Moneda, Paridad, Departamento FROM {0} WHERE (num_doc>0) AND (isCancelled=1) AND (UUID <> '') AND (isCancelledSAT Is Null or isCancelledSAT <> 1)",
                              bookHeader
                            ) &
                            CStr(IIf(rowsCount > rowIndex, String.Format("{0} {1} {0}", vbCrLf, strUnion), ""))

                    rowIndex += 1
                Next

                ' With no matching books the loop adds nothing, so an empty string is sent as the
                ' query.
                Return SqlHelper.ExecuteDatatable(strQueryAux, ConnectionString, 999)

            Catch ex As System.Exception
                Dim msg As String = String.Format("CLS_ComprobanteDAO.GetComprobantesCanceladosTable: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' Cambio hecho el 09102020
        ''' A petición usuario se agregan los campos ClaveCliente, Departamento, según libro contable
        ''' </summary>
        Public Function GetAllComprobantesTable() As DataTable
            ' Uses the same active-book lookup and UNION assembly as the cancelled-documents
            ' query, but with no filter beyond num_doc>0. One CLS_MAESTRA instance is reused for
            ' every book.
            Try
                Dim strQueryAux As String = String.Format(
                                                  "select cve_bloq,des_bloq from dbCONF_BLOQ where (des_bloq like '{0}%') and estatus = 'A'",
                                                  m_BookNamePrefix)
                Dim dtBooks As DataTable = SqlHelper.ExecuteDatatable(strQueryAux, ConnectionString)

                strQueryAux = ""

                Dim strUnion As String = "UNION"
                Dim rowsCount As Integer = dtBooks.Rows.Count
                Dim rowIndex As Integer = 1
                Dim bookId As Integer
                Dim bookHeader As String
                Dim cls As New CLS_MAESTRA With {.ConnectionString = ConnectionString}

                For Each dr As DataRow In dtBooks.Rows

                    bookId = CInt(dr("cve_bloq"))

                    bookHeader = cls.GetHeaderTableName(bookId)

                    strQueryAux &=
                            String.Format(
                              "select CVE_BLOQ,NUM_DOC,FHA_ALTA,USUARIO,ULTIMOUSR,Email,FolioSeries,FolioNumber, UUID,InvoiceDate, FechaTimbrado,ReceptorRFC,ReceptorName,SubTotal,Descuento,IVA,IvaRetenido,IsrRetenido,Total,isSent, NoControl, NoDeOrden, NoRemision, isCancelled,IsProgramado,isPaid,PaidOn, CVE_BLOQ as BookId, OperationBookId, OperationId, Moneda, Paridad, ClaveCliente, Departamento FROM {0} WHERE (num_doc>0)",
                              bookHeader
                            ) &
                            CStr(IIf(rowsCount > rowIndex, String.Format("{0} {1} {0}", vbCrLf, strUnion), ""))

                    rowIndex += 1
                Next


                ' The ORDER BY is added once after the last SELECT, so it sorts the whole combined
                ' UNION result by InvoiceDate, newest first.
                Dim strOrderBy As String = "ORDER BY InvoiceDate DESC"
                strQueryAux &= vbCrLf & Space(1) &
                            strOrderBy

                Return SqlHelper.ExecuteDatatable(strQueryAux, ConnectionString)

            Catch ex As System.Exception

                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Returns the folio series, number and date of documents dated after InitialDate. It looks
        ''' in the book of InitialDate's month and in every active prefixed book whose key is equal
        ''' or greater.
        ''' </summary>
        Public Function GetComprobantesbyFecha(ByVal InitialDate As Date) As DataTable
            Try
                ' Month.ToString("##") gives no leading zero, so March becomes '3' and the name
                ' compared is the prefix, the year and then 3.
                Dim strQueryAux2 As String = "select cve_bloq from dbCONF_BLOQ where (des_bloq = '{0}{1}{2}')"
                Dim strQueryAux As String = String.Format(
                                                strQueryAux2,
                                                m_BookNamePrefix,
                                                InitialDate.Year,
                                                InitialDate.Month.ToString("##")
                                          )

                ' The key of the starting month's book becomes the lower bound on CVE_BLOQ below.
                ' The books are chosen by key order, not by date.
                Dim intBook As Integer = CInt(ExecuteScalar(strQueryAux, Nothing, Nothing))

                strQueryAux = String.Format(
                                  "select cve_bloq,des_bloq from dbCONF_BLOQ where (des_bloq like '{0}%') and estatus = 'A' and CVE_BLOQ >= {1}",
                                  m_BookNamePrefix,
                                  intBook
                              )
                Dim dtBooks As DataTable = SqlHelper.ExecuteDatatable(strQueryAux, ConnectionString)

                strQueryAux = ""

                Dim strUnion As String = "UNION"
                Dim rowsCount As Integer = dtBooks.Rows.Count
                Dim rowIndex As Integer = 1
                Dim bookId As Integer
                Dim bookHeader As String
                Dim cls As New CLS_MAESTRA With {.ConnectionString = ConnectionString}

                For Each dr As DataRow In dtBooks.Rows

                    bookId = CInt(dr("cve_bloq"))

                    bookHeader = cls.GetHeaderTableName(bookId)

                    ' The date is written as month/day/year text and compared as a string literal
                    ' against InvoiceDate, so the server's date settings decide how it is read.
                    ' The comparison is strictly greater, so a document stamped exactly at
                    ' InitialDate is left out.
                    strQueryAux &=
                            String.Format(
                              "select FolioSeries,FolioNumber,InvoiceDate from {0} where (num_doc>0)and({1}>'{2}')",
                              bookHeader,
                              "InvoiceDate",
                              Format(InitialDate, "MM/dd/yyyy HH:mm:ss")
                            ) &
                            CStr(IIf(rowsCount > rowIndex, String.Format("{0} {1} {0}", vbCrLf, strUnion), ""))

                    rowIndex += 1
                Next

                Return SqlHelper.ExecuteDatatable(strQueryAux, ConnectionString)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Returns the reporting columns, including customs fields and Departamento, for the book
        ''' named exactly by the prefix, year and two-digit month. Rows are also filtered by the
        ''' year and month of InvoiceDate.
        ''' </summary>
        Public Function GetComprobantesToReportTable(ByVal Anio As Integer, ByVal Mes As Integer) As DataTable
            Try
                Dim dtBooks As DataTable
                Dim bookId As Integer
                Dim bookHeader As String
                Dim strQueryAux As String
                Dim strBookPeriodo As String

                ' "0#" pads to at least two digits, so 2024 stays "2024" and month 3 becomes "03".
                Dim strYearPeriodo As String = Format(Anio, "0#")
                Dim strMonthPeriodo As String = Format(Mes, "0#")

                Dim strWhere As String

                strBookPeriodo = m_BookNamePrefix & strYearPeriodo & strMonthPeriodo
                ' The equality match normally finds a single book. The UNION loop still handles
                ' several rows, and zero rows leave the final query empty.
                strWhere = String.Format("where (des_bloq='{0}')", strBookPeriodo)
                strQueryAux = String.Format("select cve_bloq,des_bloq from dbCONF_BLOQ {0}", strWhere)
                dtBooks = ExecuteDatatable(strQueryAux, Nothing, Nothing)

                strQueryAux = ""

                Dim strUnion As String = "UNION"
                Dim rowsCount As Integer = dtBooks.Rows.Count
                Dim rowIndex As Integer = 1

                Dim cls As New CLS_MAESTRA With {.ConnectionString = ConnectionString}

                For Each dr As DataRow In dtBooks.Rows

                    bookId = CInt(dr("cve_bloq"))

                    bookHeader = cls.GetHeaderTableName(bookId)

                    strQueryAux &=
                            String.Format(
                              "select CVE_BLOQ,NUM_DOC,FHA_ALTA,USUARIO,ULTIMOUSR,Email,FolioSeries,FolioNumber, UUID, FechaTimbrado,FolioApprovalYear,FolioApprovalNumber,InvoiceDate,ReceptorRFC,ReceptorName,SubTotal,Descuento,IVA,Total,isSent,isCancelled, CancelledOn, NoControl, OperationType,Pedimento,FhaPedimento,Aduana,CVE_BLOQ as BookId, Moneda, Paridad, Departamento from {0} where (num_doc>0)and(year(InvoiceDate)={1} and month(InvoiceDate)={2})",
                              bookHeader, Anio.ToString, Mes.ToString
                            ) &
                            CStr(IIf(rowsCount > rowIndex, String.Format("{0} {1} {0}", vbCrLf, strUnion), ""))

                    rowIndex += 1
                Next

                ' Unlike the other builders, this one runs through the inherited ExecuteDatatable
                ' and not SqlHelper with the connection string.
                Return ExecuteDatatable(strQueryAux, Nothing, Nothing)

            Catch ex As System.Exception
                Dim msg As String = String.Format("CLS_ComprobanteDAO.GetComprobantesToReportTable: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' Lists every active prefixed book with its header and detail table names. The left outer
        ''' join keeps a book that has no dbMaestra row, with tab_enc and tab_det as NULL.
        ''' </summary>
        Public Function GetComprobantesTables() As DataTable

            Dim _sqlQueryAux As New System.Text.StringBuilder

            Try
                _sqlQueryAux.AppendFormat("select maestra.tab_enc, maestra.tab_det,configuracion.cve_bloq,configuracion.des_bloq from dbCONF_BLOQ configuracion {0}", vbCrLf)
                _sqlQueryAux.AppendFormat("left outer join dbMaestra maestra {0}", vbCrLf)
                _sqlQueryAux.AppendFormat("on configuracion.cve_bloq = maestra.Cve_Bloq {0}", vbCrLf)
                _sqlQueryAux.AppendFormat("where (des_bloq like '{0}%') and estatus = 'A';", m_BookNamePrefix)
                Return ExecuteDatatable(_sqlQueryAux.ToString, Nothing, Nothing)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Looks up one value in a catalog book. It selects column Descripcion where column Clave
        ''' equals FiltroValor and returns the first row's value as text, or "" when no row matches.
        ''' Clave and Descripcion are put in as column names, and only FiltroValor is quoted.
        ''' </summary>
        Public Function ReplaceByDescripcion(
                                                      BookName As String,
                                                      Clave As String,
                                                      Descripcion As String,
                                                      FiltroValor As String
                                                        ) As String
            Dim BookHeader As String = (New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = ConnectionString}).GetHeaderTableName(BookName)

            Dim dtCat As DataTable = SqlHelper.ExecuteDatatable(
                                                                                  String.Format(
                                                                                      "select {2} from {0} where num_doc>0 and {1} = '{3}';",
                                                                                      BookHeader,
                                                                                      Clave,
                                                                                      Descripcion,
                                                                                      Replace(FiltroValor, "'", "''")
                                                                                  ),
                                                                                  ConnectionString
                                                                              )

            ' Only the first row is used when several rows share the key, and a DBNull value
            ' becomes "" through ToString.
            If dtCat IsNot Nothing Then
                If dtCat.Rows.Count > 0 Then
                    Return dtCat.Rows(0)(Descripcion).ToString
                End If
            End If
            Return ""

        End Function

        ''' <summary>
        ''' Builds a three-step batch from positional parameters: header table, digital documents
        ''' table, year and month. Step one counts attachments per owner and numeric control number
        ''' into #con1. Step two copies the month's documents into #con2. Step three left-joins the
        ''' two and drops both temporary tables.
        ''' </summary>
        Private Function GetSpecialQueryForDigitalizer(ByVal params As String()) As String

            Dim strQueryAux As New Text.StringBuilder

            Try

                ' NULL NoControl values are grouped as '0' before numeric conversion, so every
                ' document without a control number counts under the same key per owner.
                strQueryAux.AppendLine("select b.ClavePropietario, convert(numeric(18,0),dbo.fGetNumericValueString(IsNull(b.NoControl,'0'))) AS NoControl, count(*) as ArchivosAdjuntos")
                strQueryAux.AppendLine("into #con1")
                strQueryAux.AppendLine(vbTab & vbTab & "   " & vbTab & vbTab & vbTab & vbTab & "      from {1} b")
                strQueryAux.AppendLine(vbTab & vbTab & "   " & vbTab & vbTab & vbTab & vbTab & "      where(b.num_doc > 0)")
                strQueryAux.AppendLine(vbTab & vbTab & "   " & vbTab & vbTab & vbTab & vbTab & "      group by b.ClavePropietario, dbo.fGetNumericValueString(IsNull(b.NoControl,'0'))")
                strQueryAux.AppendLine("select a.CVE_BLOQ")
                strQueryAux.AppendLine(", a.NUM_DOC")
                strQueryAux.AppendLine(", a.FHA_ALTA")
                strQueryAux.AppendLine(", a.USUARIO")
                strQueryAux.AppendLine(", a.ULTIMOUSR")
                strQueryAux.AppendLine(", a.Email")
                strQueryAux.AppendLine(", a.FolioSeries")
                strQueryAux.AppendLine(", a.FolioNumber")
                ' FolioNumberAux holds the join key. It is the numeric value of FolioNumber when
                ' that is present and not '0', and otherwise a numeric value taken from the UUID.
                strQueryAux.AppendLine(", (case when isnull(a.FolioNumber,'0')<>'0' then dbo.fGetNumericValueString(a.FolioNumber) else dbo.fGetNumericValueString(a.UUID) end) as FolioNumberAux")
                strQueryAux.AppendLine(", a.UUID")
                strQueryAux.AppendLine(", a.InvoiceDate")
                strQueryAux.AppendLine(", a.FechaTimbrado")
                strQueryAux.AppendLine(", a.EmisorClave")
                strQueryAux.AppendLine(", a.EmisorRFC")
                strQueryAux.AppendLine(", a.EmisorName")
                strQueryAux.AppendLine(", a.ReceptorRFC")
                strQueryAux.AppendLine(", a.ReceptorName")
                strQueryAux.AppendLine(", a.SubTotal")
                strQueryAux.AppendLine(", a.Descuento")
                strQueryAux.AppendLine(", a.IVA")
                strQueryAux.AppendLine(", a.Total")
                strQueryAux.AppendLine(", a.isSent")
                strQueryAux.AppendLine(", a.isCancelled")
                strQueryAux.AppendLine(", a.NoControl")
                strQueryAux.AppendLine(", a.CVE_BLOQ as BookId")
                strQueryAux.AppendLine(", a.Moneda")
                strQueryAux.AppendLine(", a.Paridad ")
                strQueryAux.AppendLine(", a.Departamento ")
                strQueryAux.AppendLine(" into #con2")
                strQueryAux.AppendLine("from {0} a ")
                strQueryAux.AppendLine("where (a.num_doc>0)and(year(a.InvoiceDate)={2} and month(a.InvoiceDate)={3})")
                strQueryAux.AppendLine("select a.CVE_BLOQ")
                strQueryAux.AppendLine(", a.NUM_DOC")
                strQueryAux.AppendLine(", a.FHA_ALTA")
                strQueryAux.AppendLine(", a.USUARIO")
                strQueryAux.AppendLine(", a.ULTIMOUSR")
                strQueryAux.AppendLine(", a.Email")
                strQueryAux.AppendLine(", a.FolioSeries")
                strQueryAux.AppendLine(", a.FolioNumber")
                strQueryAux.AppendLine(", a.UUID")
                strQueryAux.AppendLine(", a.InvoiceDate")
                strQueryAux.AppendLine(", a.FechaTimbrado")
                strQueryAux.AppendLine(", a.EmisorClave")
                strQueryAux.AppendLine(", a.EmisorRFC")
                strQueryAux.AppendLine(", a.EmisorName")
                strQueryAux.AppendLine(", a.ReceptorRFC")
                strQueryAux.AppendLine(", a.ReceptorName")
                strQueryAux.AppendLine(", a.SubTotal")
                strQueryAux.AppendLine(", a.Descuento")
                strQueryAux.AppendLine(", a.IVA")
                strQueryAux.AppendLine(", a.Total")
                strQueryAux.AppendLine(", a.isSent")
                strQueryAux.AppendLine(", a.isCancelled")
                strQueryAux.AppendLine(", a.NoControl")
                strQueryAux.AppendLine(", a.CVE_BLOQ as BookId")
                strQueryAux.AppendLine(", a.Moneda")
                strQueryAux.AppendLine(", a.Paridad ")
                strQueryAux.AppendLine(", a.Departamento ")
                strQueryAux.AppendLine(", bb.NoControl")
                ' A group in #con1 always has a count of at least one, so in practice
                ' HasAttachment is false only when the left join found no match and
                ' ArchivosAdjuntos is NULL.
                strQueryAux.AppendLine(", (case when bb.ArchivosAdjuntos=0 or bb.ArchivosAdjuntos is null then CAST(0 AS BIT) else CAST(1 AS BIT) end) AS HasAttachment ")
                ' A document matches when its issuer RFC equals the owner key and its numeric
                ' folio equals the grouped control number. This requires FolioNumberAux to convert
                ' to numeric(18,0).
                strQueryAux.AppendLine("from #con2 a left join #con1 bb on (a.EmisorRFC=bb.ClavePropietario and convert(numeric(18,0),a.FolioNumberAux)=bb.NoControl) ")
                strQueryAux.AppendLine("drop table #con1 ")
                strQueryAux.AppendLine("drop table #con2 ")

                ' params must hold at least four elements, because placeholders {0} to {3} are all
                ' used and String.Format throws on a missing index.
                Return String.Format(strQueryAux.ToString, params)

            Catch ex As Exception
                Throw ex
            End Try
        End Function


        ''' <summary>
        ''' Runs a free-form SELECT of Fields against a book's header table, always limited to
        ''' num_doc&gt;0. A non-empty Filters text is added after " and ", so it must be a bare
        ''' condition such as "isSent=1".
        ''' </summary>
        Public Function GetDBTable(ByVal BookName As String, ByVal Fields As String, Optional ByVal Filters As String = "") As DataTable
            Try

                Dim BookHeader As String = (New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA() With {.ConnectionString = ConnectionString}).
                                                        GetHeaderTableName(BookName.ToString.Trim)

                Dim variables As String = String.Empty
                ' A Filters value of Nothing makes ToString throw here, and the Catch below turns
                ' that into a result of Nothing.
                If Not String.IsNullOrEmpty(Filters.ToString.Trim) Then
                    variables = String.Format(" and {0}", Filters)
                End If

                Return SqlHelper.ExecuteDatatable(
                    String.Format("select {0} from {1} where num_doc>0 {2} ",
                        Fields.ToString.Trim,
                        BookHeader.ToString.Trim,
                        variables
                ), ConnectionString)

            Catch
                ' Any failure, from the name lookup to execution, gives Nothing with no exception,
                ' just like GetComprobantesTable2.
                Return Nothing
            End Try
        End Function

    End Class
End Namespace
