Imports System.Data.SqlClient
Imports System.Text
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.DIOT
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA

Namespace DataLayer.DIOT
''' <summary>
''' Runs the tax-report queries for a given year and month, deletes rows from a named table by key,
''' fetches a stored SAT XML by UUID and lists catalog accounts from two possible sources. Five of
''' the report methods share one pattern: they load a saved report definition by name through
''' CLS_ReportBAL, then substitute the year and month into its SQL text before running it. The
''' stored-procedure methods pass the same values as real parameters instead.
''' </summary>
Public Class CLS_DIOT_DAL
#Region "Public Constants"
    Public Const ReportDIOT As String = "Guardata_DIOT"
    Public Const ReportFacturas As String = "Facturas_DIOT"
    Public Const ReportPagos As String = "Pagos_DIOT"
    Public Const ReporteDIOT As String = "Reporte_DIOT"
    Public Const ReportePedimentosPartidas As String = "Reporte_PedimentosYPartidas_DIOT"
    Public Const storeProcedurePagosAuditaNet As String = "usp_PAGOS_DIOT_AUDITANET"
    Public Const storeProcedureFacturasAuditaNet As String = "usp_FACTURAS_DIOT_AUDITANET"
#End Region

#Region "Private Objects"
    ''' <summary>
    ''' Resolves the physical header and detail table names that getCatalogoCuentas builds into its
    ''' joins.
    ''' </summary>
    Private MaestraDAL As CLS_MAESTRA
#End Region

#Region "Private Variables"
    Private _ConnectionString As String
#End Region

#Region "Public Properties"
    Public Property ConnectionString As String
        Set(value As String)
            _ConnectionString = value
        End Set
        Get
            Return _ConnectionString
        End Get
    End Property
#End Region

#Region "Constructors"
    Public Sub New()
        ' The system connection string is copied only when one is configured; otherwise
        ' ConnectionString stays Nothing until a caller sets it, and every query below uses
        ' whatever value it holds at call time.
        If String.IsNullOrEmpty(ConnectionString) AndAlso Not LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString Is Nothing AndAlso Not String.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
            ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString
        End If

        MaestraDAL = New CLS_MAESTRA
    End Sub
#End Region

#Region "Get Functions"
    Public Function GetDIOT(Year As Integer, Month As Integer) As DataTable
        Try
            Dim bal As New CLS_ReportBAL With {
                .ConnectionString = ConnectionString
            }
            ' The report definition is looked up by its constant name on every call, so editing
            ' the stored SQL changes the result without rebuilding this class.
            Dim uReport As CoreFoundation.eBook.EntityObjects.CLS_ReportInfo = bal.GetReport(ReportDIOT)
            ' Substitution is plain text replacement, not parameter binding: every occurrence of
            ' "@ANIO" and "@MES" in the stored SQL becomes the integer's digits. For example, Year
            ' 2023 and Month 7 turn "WHERE ANIO = @ANIO AND MES = @MES" into "WHERE ANIO = 2023
            ' AND MES = 7".
            Return SqlHelper.ExecuteDatatable(uReport.SQLStatement.Replace("@ANIO", Year).Replace("@MES", Month), ConnectionString, 0)
        Catch ex As Exception
            ' Only the message is kept in the new exception, prefixed with the method name; the
            ' original exception and its stack are not attached.
            Throw New Exception($"GetDIOT: {ex.Message}")
        End Try
    End Function

    Public Function GetFacturas(Year As Integer, Month As Integer) As DataTable
        Try
            Dim bal As New CLS_ReportBAL With {
                .ConnectionString = ConnectionString
            }
            Dim uReport As CoreFoundation.eBook.EntityObjects.CLS_ReportInfo = bal.GetReport(ReportFacturas)
            Return SqlHelper.ExecuteDatatable(uReport.SQLStatement.Replace("@ANIO", Year).Replace("@MES", Month), ConnectionString, 0)
        Catch ex As Exception
            Throw New Exception($"GetFacturas: {ex.Message}")
        End Try
    End Function

    Public Function GetPagos(Year As Integer, Month As Integer) As DataTable
        Try
            Dim bal As New CLS_ReportBAL With {
                .ConnectionString = ConnectionString
            }
            Dim uReport As CoreFoundation.eBook.EntityObjects.CLS_ReportInfo = bal.GetReport(ReportPagos)
            Return SqlHelper.ExecuteDatatable(uReport.SQLStatement.Replace("@ANIO", Year).Replace("@MES", Month), ConnectionString, 0)
        Catch ex As Exception
            Throw New Exception($"GetPagos: {ex.Message}")
        End Try
    End Function

    Public Function GetReporteDIOT(Year As Integer, Month As Integer) As DataTable
        Try
            Dim bal As New CLS_ReportBAL With {
                .ConnectionString = ConnectionString
            }
            Dim uReport As CoreFoundation.eBook.EntityObjects.CLS_ReportInfo = bal.GetReport(ReporteDIOT)
            Return SqlHelper.ExecuteDatatable(uReport.SQLStatement.Replace("@ANIO", Year).Replace("@MES", Month), ConnectionString, 0)
        Catch ex As Exception
            Throw New Exception($"GetReporteDIOT: {ex.Message}")
        End Try
    End Function

    Public Function GetReportePartidasPedimentos(Year As Integer, Month As Integer, Type As String) As DataTable
        Try
            Dim bal As New CLS_ReportBAL With {
                .ConnectionString = ConnectionString
            }
            Dim uReport As CoreFoundation.eBook.EntityObjects.CLS_ReportInfo = bal.GetReport(ReportePedimentosPartidas)
            ' @TIPO must be a string literal in the SQL, so the value is wrapped in single quotes
            ' and any inner quote is doubled. Nothing becomes ''. For example, Type A'B becomes
            ' 'A''B'.
            Return SqlHelper.ExecuteDatatable(uReport.SQLStatement.Replace("@ANIO", Year).Replace("@MES", Month).Replace("@TIPO", $"'{If(Type, "").Replace("'", "''")}'"), ConnectionString, 0)
        Catch ex As Exception
            Throw New Exception($"GetReportePartidasPedimentos: {ex.Message}")
        End Try
    End Function

    Public Function GetPagosAuditaNet(Year As Integer, Month As Integer) As DataTable
        Try
            ' Unlike the report methods, the year and month travel as named procedure parameters
            ' in this table, keyed by their SQL names.
            Dim ht As New Hashtable
            ht.Add("@ANIO", Year)
            ht.Add("@MES", Month)
            Return SqlHelper.GetTableFromStoredProcedure(storeProcedurePagosAuditaNet, ht, ConnectionString, 0)
        Catch ex As Exception
            Throw New Exception($"GetPagosAuditaNet: {ex.Message}")
        End Try
    End Function

    Public Function GetFacturasAuditaNet(Year As Integer, Month As Integer) As DataTable
        Try
            Dim ht As New Hashtable
            ht.Add("@ANIO", Year)
            ht.Add("@MES", Month)
            Return SqlHelper.GetTableFromStoredProcedure(storeProcedureFacturasAuditaNet, ht, ConnectionString, 0)
        Catch ex As Exception
            Throw New Exception($"GetFacturasAuditaNet: {ex.Message}")
        End Try
    End Function
#End Region

#Region "Delete Functions"
    Public Function DeleteByClave(BookName As String, Row As String) As Object
        Try
            If Not BookName Is Nothing AndAlso Not Row Is Nothing Then
                ' Row is placed verbatim inside IN (...), so callers must pass an already
                ' formatted SQL list such as 1,2,3, or quoted values for text keys. BookName is
                ' used directly as the table name. If either argument is Nothing, no statement
                ' runs and the method returns Nothing.
                Return SqlHelper.ExecuteDatatable($"DELETE FROM {BookName} WHERE Clave in ({Row})", ConnectionString, 0)
            End If
        Catch ex As Exception
            Throw New Exception($"DeleteByClave: {ex.Message}")
        End Try
        Return Nothing
    End Function

    Public Function DeleteByNumFolio(bookName As String, row As String) As Object
        Try
            If Not bookName Is Nothing AndAlso Not row Is Nothing Then
                ' Same pattern as DeleteByClave, but it matches on the NumFolio column.
                Return SqlHelper.ExecuteDatatable($"DELETE FROM {bookName} WHERE NumFolio in ({row})", ConnectionString, 0)
            End If
        Catch ex As Exception
            Throw New Exception($"DeleteByNumFolion: {ex.Message}")
        End Try
        Return Nothing
    End Function
#End Region

    Public Function getXMLAuditaNet(UUID As String) As String
        Try
            ' A missing UUID is treated as an empty string, and single quotes are doubled.
            ' Convert.ToString turns a null or DBNull scalar into an empty string, so an unmatched
            ' UUID returns "" rather than Nothing.
            Return Convert.ToString(SqlHelper.ExecuteScalar(String.Format("SELECT XMLSAT FROM GMAESTRASAT WHERE UUIDSAT = '{0}'", If(UUID, "").Replace("'", "''")), ConnectionString))
        Catch ex As Exception
            Throw New Exception($"getXMLAuditaNet: {ex.Message}")
        End Try
    End Function

    Public Function getCatalogoCuentas(origen As String) As DataTable
        Try
            Dim strSql As New StringBuilder

            ' Matching ignores case. A Nothing origen throws inside ToUpper, and the error is
            ' reported with this method's prefix. Any value other than the two cases leaves the
            ' builder empty, so an empty statement is executed.
            Select Case origen.ToUpper()
                Case "AUDITANET"
                    strSql.AppendLine("SELECT CAST(DET.CodAgrup AS FLOAT) AS CodigoAgrupador, DET.[Desc] AS Descripcion, DET.NUMCTA As NumeroCuenta ")
                    strSql.AppendLine(String.Format("FROM {0} DET ", MaestraDAL.GetDetailTableName("Aud_CatalogoCuenta")))
                    ' The subquery selects the NUM_DOC of the newest catalog header, ordered by
                    ' year and then month, so only that catalog's detail rows are returned.
                    strSql.AppendLine(String.Format("INNER JOIN (SELECT TOP 1 NUM_DOC FROM {0} ORDER BY ANIOSAT DESC, MESSAT DESC) ENC ON ENC.NUM_DOC = DET.NUM_DOC", MaestraDAL.GetHeaderTableName("Aud_CatalogoCuenta")))
                    strSql.AppendLine(String.Format("LEFT OUTER JOIN {0} CUENTA ON CUENTA.NUMEROCUENTA = DET.NUMCTA", MaestraDAL.GetHeaderTableName("gCuentasTerceros")))
                    ' Together with the left join, this keeps only accounts that have no row in
                    ' the gCuentasTerceros header table.
                    strSql.AppendLine("WHERE CUENTA.NUMEROCUENTA Is NULL")
                Case "CONTANET"
                    strSql.AppendLine(String.Format("SELECT CAST(ENC.CodigoAgrupSAT AS FLOAT) AS CodigoAgrupador, DET.NombreCuentaSAT AS Descripcion, ENC.NumCuenta AS NumeroCuenta FROM {0} ENC ", MaestraDAL.GetHeaderTableName("ContaNET_CatalogoSAT")))
                    ' Grouping codes are joined to their SAT description table; both names here
                    ' are resolved as header tables.
                    strSql.AppendLine(String.Format("INNER JOIN {0} DET ON DET.CodigoAgrupadorSAT = ENC.CodigoAgrupSAT", MaestraDAL.GetHeaderTableName("ContaNET_CodAgrupCuentasSAT")))
                    strSql.AppendLine(String.Format("LEFT OUTER JOIN {0} CUENTA ON CUENTA.NUMEROCUENTA = ENC.NUMCUENTA", MaestraDAL.GetHeaderTableName("gCuentasTerceros")))
                    strSql.AppendLine("WHERE CUENTA.NUMEROCUENTA Is NULL")
            End Select

            Console.WriteLine(strSql.ToString())
            Return SqlHelper.ExecuteDatatable(strSql.ToString(), ConnectionString)
        Catch ex As Exception
            Throw New Exception($"getCatalogoCuentas: {ex.Message}")
        End Try
    End Function

End Class
End Namespace
