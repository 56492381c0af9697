Imports System.Text
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.GLOBAL

Namespace DataLayer
''' <summary>
''' Define las propiedades y métodos específicos para manipular objetos del tipo CLS_InterfazSql en la Base de Datos.
''' </summary>
Public Class CLS_InterfazSql_DAL
    ''' <summary>
    ''' Builds SQL text against an external table of comprobantes and runs it through
    ''' DataAccess.SqlHelper to read rows, list databases, tables and columns, count and page
    ''' results, and mark or delete rows by a status column. ConnectionString is the state every
    ''' query shares, and several methods accept an override connection.
    ''' UpdateExternalImportationStatus writes a status only where the status column is blank, and
    ''' DeleteProcessed removes rows whose status is non-blank, so calling them in that order
    ''' deletes the rows just marked. Each query method rethrows any failure as a new Exception
    ''' whose message is prefixed with a label.
    ''' </summary>
    Public Property ConnectionString As String

    Public Sub New()
        ' When the configured string is empty, ConnectionString stays Nothing until a caller
        ' assigns it.
        If Not String.IsNullOrEmpty(CONFIG.SystemConnectionString) Then
            ConnectionString = CONFIG.SystemConnectionString
        End If
    End Sub

    ''' <summary>
    ''' Permite obtener los comprobantes de una tabla externa.
    ''' </summary>
    Public Function GetComprobantes(TableName As String, Fields As String, Filter As String) As DataTable
        Try
            ' This throw is caught below and rewrapped, so the caller sees "GetComprobantes: No se
            ' recibió el nombre de la tabla."
            If String.IsNullOrWhiteSpace(TableName) Then Throw New Exception("No se recibió el nombre de la tabla.")
            Dim Where As String = String.Empty
            If Not String.IsNullOrWhiteSpace(Filter) Then
                ' Filter is a raw SQL condition, so Filter "Status = ''" yields "where Status =
                ' ''"; with no filter, the query just ends in a harmless space.
                Where = String.Format("where {0}", Filter)
            End If
            ' Fields and TableName go into the SQL text exactly as given, and this is the only
            ' call here that passes 600 as a third argument to SqlHelper.
            Dim datos As DataTable = DataAccess.SqlHelper.ExecuteDatatable(String.Format("select {0} from {1} {2}", Fields, TableName, Where), ConnectionString, 600)
            ' Naming the DataTable after its source table lets callers tell which table the rows
            ' came from.
            datos.TableName = TableName
            Return datos
        Catch ex As Exception
            Throw New Exception(String.Format("GetComprobantes: {0}", ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Obtiene el nombre de las columnas de la {TableName}
    ''' </summary>
    ''' <param name="TableName">Nombre de la tabla</param>
    ''' <returns>List(Of String)</returns>
    Public Function GetTableColumns(TableName As String, Optional vConnectionString As String = "") As List(Of String)
        Try
            If String.IsNullOrWhiteSpace(TableName) Then Throw New Exception("No se recibió el nombre de la tabla.")
            ' A non-blank vConnectionString takes precedence over the property, and only TableName
            ' passes through Funciones.sqlEscape.
            Dim dt As DataTable = DataAccess.SqlHelper.ExecuteDatatable(String.Format("select COLUMN_NAME from information_schema.columns where TABLE_NAME = '{0}'", Funciones.sqlEscape(TableName)), If(String.IsNullOrWhiteSpace(vConnectionString), ConnectionString, vConnectionString))
            ' An empty result returns Nothing rather than an empty list, so callers must check for
            ' Nothing before iterating.
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Dim lst As New List(Of String)
                For Each dr As DataRow In dt.Rows
                    lst.Add(dr("COLUMN_NAME").ToString)
                Next
                Return lst
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("GetTableColumns: {0}", ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Permite cambiar el status de los comprobantes procesados.
    ''' </summary>
    ''' <param name="UUID">UUID procesado.</param>
    ''' <param name="Status">Estatus con el que se debe de marcar el comprobante.</param>
    Public Function UpdateExternalImportationStatus(TableName As String, UUIDFieldName As String, UUID As String, StatusFieldName As String, Status As String) As Integer
        Try
            If String.IsNullOrWhiteSpace(TableName) Then Throw New Exception("No se recibió el parámetro <TableName>")
            If String.IsNullOrWhiteSpace(UUIDFieldName) Then Throw New Exception("No se recibió el parámetro <UUIDFieldName>")
            If String.IsNullOrWhiteSpace(UUID) Then Throw New Exception("No se recibió el parámetro <UUID>")
            If String.IsNullOrWhiteSpace(StatusFieldName) Then Throw New Exception("No se recibió el parámetro <StatusFieldName>")
            ' The blank-status condition means only rows whose status is null or spaces are
            ' updated, so a row already marked is untouched and the method returns 0 for it.
            Return DataAccess.SqlHelper.ExecuteNonQuery(String.Format("update {0} set {1} = '{2}' where {3} = '{4}' and rtrim(isnull({1},'')) = ''", TableName, StatusFieldName, Funciones.sqlEscape(Status), UUIDFieldName, Funciones.sqlEscape(UUID)), ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("UpdateExternalImportationStatus: {0}", ex.Message))
        End Try
    End Function
    ''' <summary>
    ''' Permite eliminar los comprobantes ya procesados.
    ''' </summary>
    Public Function DeleteProcessed(TableName As String, FieldStatus As String) As Integer
        Try
            ' Neither argument is checked, and every row whose status column holds any non-blank
            ' value, such as 'P', is deleted; the affected row count is returned.
            Return DataAccess.SqlHelper.ExecuteNonQuery(String.Format("Delete from {0} where rtrim(isnull({1},'')) <> ''", TableName, FieldStatus), ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("DeleteProcessed: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Obtener el nombre de bases de datos
    ''' </summary>
    Public Function GetDatabases() As DataTable
        Try
            ' Returns one row per database on the server that the login can see.
            Return DataAccess.SqlHelper.ExecuteDatatable("select name from sys.databases;", ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("GetDatabases: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Obtener las tablas de la base de datos
    ''' </summary>
    Public Function GetTablesName() As DataTable
        Try
            ' Returns every table and view name in the database of the current connection.
            Return DataAccess.SqlHelper.ExecuteDatatable("select table_name from information_schema.tables;", ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("GetDatabases: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Obtener todo lo que contenga las columnas para hacer las campos maestro
    ''' </summary>
    Public Function GetColumnsNameByExternalTable(TableName As String) As DataTable
        Try
            ' An empty or Nothing TableName returns Nothing instead of throwing, unlike
            ' GetTableColumns.
            If Not String.IsNullOrEmpty(TableName) Then
                Return DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT COLUMN_NAME as [ColumnName] FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = N'{0}'", Funciones.sqlEscape(TableName)), ConnectionString)
            End If
            Return Nothing
        Catch ex As Exception
            Throw New Exception(String.Format("GetColumnsNameByTable: {0}", ex.Message))
        End Try
    End Function

    Public Function GetTotalCFDI(TableName As String, Filter As String, Optional _ConnectionString As String = "") As Integer
        Try
            If String.IsNullOrEmpty(_ConnectionString) Then
                _ConnectionString = ConnectionString
            End If
            ' Filter is prefixed with WHERE only when present, so an empty filter counts the whole
            ' table.
            If Not String.IsNullOrEmpty(Filter) Then
                Filter = " WHERE " & Filter
            End If
            Return CInt(DataAccess.SqlHelper.ExecuteScalar(String.Format("select count(*) from {0} {1}", TableName, Filter), _ConnectionString))
        Catch ex As Exception
            Throw New Exception(String.Format("GetCFDIByRange: {0}", ex.Message))
        End Try
    End Function

    Public Function GetCFDIByRange(TableName As String, Offset As Integer, Top As Integer, Filter As String, ColumnOrder As String, Optional _ConnectionString As String = "") As DataTable
        Try
            If String.IsNullOrEmpty(_ConnectionString) Then
                _ConnectionString = ConnectionString
            End If
            If Not String.IsNullOrEmpty(Filter) Then
                Filter = " WHERE " & Filter
            End If
            ' OFFSET/FETCH needs the ORDER BY, so ColumnOrder must not be empty; for example,
            ' Offset 100 and Top 50 return the 101st through 150th rows in that order.
            Return DataAccess.SqlHelper.ExecuteDatatable(String.Format("select * from {0} {1} ORDER BY {2} OFFSET {3} ROWS FETCH NEXT {4} ROWS ONLY", TableName, Filter, ColumnOrder, Offset, Top), _ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("GetCFDIByRange: {0}", ex.Message))
        End Try
    End Function

    Public Function GetXMLCFDIByRange(TableName As String, Offset As Integer, Top As Integer, Columns As String, Filter As String, ColumnOrder As String, Optional _ConnectionString As String = "") As DataTable
        Try
            If String.IsNullOrEmpty(_ConnectionString) Then
                _ConnectionString = ConnectionString
            End If

            If Not String.IsNullOrEmpty(Filter) Then
                Filter = "WHERE " & Filter
            Else
                ' "WHERE 1 = 1" gives the fixed "AND ... IS NOT NULL" below a valid clause to
                ' attach to when no filter is given.
                Filter = "WHERE 1 = 1"
            End If
            ' Takes the first listed column after removing spaces, so Columns "Xml, UUID" gives
            ' "Xml"; rows where that column is NULL are then excluded.
            Dim vColumnXML As String = Columns.Replace(" ", "").Split(","c)(0)
            Return DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT {0} FROM {1} {2} AND [{3}] IS NOT NULL ORDER BY {4} OFFSET {5} ROWS FETCH NEXT {6} ROWS ONLY", Columns, TableName, Filter, vColumnXML, ColumnOrder, Offset, Top), _ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("GetCFDIByRange: {0}", ex.Message))
        End Try
    End Function

    Public Function UpdateStatuImport(TableName As String, List As String, ColumnUpdate As String, ColumnKey As String, ValueUpdate As String, Optional _ConnectionString As String = "") As String
        Try
            If String.IsNullOrEmpty(_ConnectionString) Then
                _ConnectionString = ConnectionString
            End If
            ' When List or TableName is empty, no query runs and the string "0" is returned.
            If Not String.IsNullOrEmpty(List) AndAlso Not String.IsNullOrEmpty(TableName) Then
                Dim Query As New Text.StringBuilder
                ' List is placed verbatim inside IN(...), so the caller must supply already-quoted
                ' values such as "'A','B'"; a Nothing ValueUpdate is written as an empty string.
                Query.AppendFormat("UPDATE {0} SET {4} = '{1}' WHERE {2} IN({3})", TableName, Funciones.sqlEscape(If(ValueUpdate, String.Empty)), ColumnKey, List, ColumnUpdate)
                ' The number of affected rows is returned as a string.
                Return CStr(DataAccess.SqlHelper.ExecuteNonQuery(Query.ToString, _ConnectionString))
            Else
                Return CStr(0)
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("UpdateStatuImport: {0}", ex.Message))
        End Try
    End Function
End Class
End Namespace
