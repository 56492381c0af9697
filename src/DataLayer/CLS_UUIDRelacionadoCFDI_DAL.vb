' Maps rows of the book "UUIDRelacionadoCFDI" to CLS_UUIDRelacionadoCFDI_Info objects and writes
' them back. Every operation first asks CLS_MAESTRA for the book's header table name and does
' nothing when that name comes back empty. Reads build a SELECT on that table and turn each row
' into an entity through the DataRow overload of GetEntityObjects. Insert and Update pass a
' field/value list to InsertinBook and UpdateinBook. Delete negates the row's Id rather than
' removing the row, which the readers honour by selecting only rows with Id > 0.
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

Namespace DataLayer
Public Class CLS_UUIDRelacionadoCFDI_DAL
    ''' <summary>
    ''' Key passed to CLS_MAESTRA.GetHeaderTableName and to the book insert/update helpers to locate
    ''' this book's table.
    ''' </summary>
    Public Const m_BookName As String = "UUIDRelacionadoCFDI"
    ''' <summary>
    ''' Instance state overwritten by every public operation before use, so its value only reflects
    ''' the most recent lookup.
    ''' </summary>
    Dim HeaderTableName As String = String.Empty

    ''' <summary>
    ''' Held as Object and cast back through the FieldName property on each access; it supplies the
    ''' column names used in every query and field list.
    ''' </summary>
    Dim m_fieldNames As Object = New CLS_UUIDRelacionadoCFDI_Info.FieldNames
    Dim m_ConnectionString As String

    ''' <summary>
    ''' An empty or whitespace-only argument falls back to the system-wide connection string from
    ''' configuration.
    ''' </summary>
    Public Sub New(Optional ConnectionString As String = "")
        If Not String.IsNullOrWhiteSpace(ConnectionString) Then
            Me.ConnectionString = ConnectionString
        Else
            Me.ConnectionString = PROCNASA.[GLOBAL].CONFIG.SystemConnectionString
        End If
    End Sub

    Public Property ConnectionString() As String
        Get
            Return Me.m_ConnectionString
        End Get
        Set(value As String)
            Me.m_ConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the column names used to read rows and build SQL; derived classes may override it to
    ''' point at different columns.
    ''' </summary>
    Public Overridable ReadOnly Property FieldName() As CLS_UUIDRelacionadoCFDI_Info.FieldNames
        Get
            Return CType(Me.m_fieldNames, CLS_UUIDRelacionadoCFDI_Info.FieldNames)
        End Get
    End Property

    Public Overridable ReadOnly Property BookName() As String
        Get
            Return m_BookName
        End Get
    End Property

#Region "Funciones Basicas del CRUD"


    ''' <summary>
    ''' Converts one row into an entity, mapping DBNull to 0 for the integer columns and to an empty
    ''' string for the text columns. A missing column or a value that cannot be cast raises an
    ''' exception that is rethrown as a new Exception carrying only the message.
    ''' </summary>
    Public Function GetEntityObjects(Row As DataRow) As CLS_UUIDRelacionadoCFDI_Info
        Try
            Dim tEntityObjects As New CLS_UUIDRelacionadoCFDI_Info
            With tEntityObjects
                If Not IsDBNull(Row(FieldName.Id)) Then
                    .Id = CType(Row(FieldName.Id), Int32)
                Else
                    .Id = 0
                End If
                If Not IsDBNull(Row(FieldName.IdTipo)) Then
                    .IdTipo = CType(Row(FieldName.IdTipo), Int32)
                Else
                    .IdTipo = 0
                End If
                If Not IsDBNull(Row(FieldName.TipoRelacion)) Then
                    .TipoRelacion = CType(Row(FieldName.TipoRelacion), String)
                Else
                    .TipoRelacion = ""
                End If
                If Not IsDBNull(Row(FieldName.UUIDMaestra)) Then
                    .UUIDMaestra = CType(Row(FieldName.UUIDMaestra), String)
                Else
                    .UUIDMaestra = ""
                End If
                If Not IsDBNull(Row(FieldName.IdOperacion)) Then
                    .IdOperacion = CType(Row(FieldName.IdOperacion), Int32)
                Else
                    .IdOperacion = 0
                End If
                If Not IsDBNull(Row(FieldName.UUIDRelacionado)) Then
                    .UUIDRelacionado = CType(Row(FieldName.UUIDRelacionado), String)
                Else
                    .UUIDRelacionado = ""
                End If
            End With
            Return tEntityObjects
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads every live row for one operation. When no header table is found or no rows match, it
    ''' returns an empty list, unlike the parameterless overload, which returns Nothing.
    ''' </summary>
    Public Function GetEntityObjects(IdOperacion As Integer) As List(Of CLS_UUIDRelacionadoCFDI_Info)
        Try
            Dim tListEntityObjects As New List(Of CLS_UUIDRelacionadoCFDI_Info)
            Dim LBLib As New CLS_MAESTRA With {.ConnectionString = Me.m_ConnectionString}
            HeaderTableName = LBLib.GetHeaderTableName(BookName)
            If Not String.IsNullOrEmpty(HeaderTableName) Then
                Dim tDataTable As DataTable
                ' IdOperacion is an Integer, so it is formatted into the WHERE clause as a plain
                ' number. The condition Id > 0 hides rows that Delete has negated.
                tDataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1} > 0 AND {2} = {3}", HeaderTableName, FieldName.Id, FieldName.IdOperacion, IdOperacion), ConnectionString, 0)
                If tDataTable IsNot Nothing AndAlso tDataTable.Rows.Count > 0 Then
                    For Each tDataRow As DataRow In tDataTable.Rows
                        tListEntityObjects.Add(GetEntityObjects(tDataRow))
                    Next
                End If
            End If
            Return tListEntityObjects
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads every live row in the book. It returns Nothing, not an empty list, when the table name
    ''' is empty or the query yields no rows, so callers must check for Nothing.
    ''' </summary>
    Public Function GetEntityObjects() As List(Of CLS_UUIDRelacionadoCFDI_Info)
        Try
            Dim LBLib As New CLS_MAESTRA With {.ConnectionString = Me.m_ConnectionString}
            HeaderTableName = LBLib.GetHeaderTableName(BookName)
            If Not String.IsNullOrEmpty(HeaderTableName) Then
                Dim tDataTable As DataTable
                ' This call omits the trailing argument passed by the IdOperacion overload and
                ' relies on the helper's default for it.
                tDataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1} > 0", HeaderTableName, FieldName.Id), ConnectionString)
                If tDataTable IsNot Nothing AndAlso tDataTable.Rows.Count > 0 Then
                    Dim tListEntityObjects As New List(Of CLS_UUIDRelacionadoCFDI_Info)
                    For Each tDataRow As DataRow In tDataTable.Rows
                        tListEntityObjects.Add(GetEntityObjects(tDataRow))
                    Next
                    Return tListEntityObjects
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Sends five columns to InsertinBook. Id is not among them, so its value is left to the insert
    ''' routine or the database. The result is InsertinBook's return value, or 0 when the entity is
    ''' Nothing or no header table is found.
    ''' </summary>
    Public Function Insert(UUIDRelacionadoCFDIInfo As CLS_UUIDRelacionadoCFDI_Info) As Integer
        Try
            If UUIDRelacionadoCFDIInfo IsNot Nothing Then
                With UUIDRelacionadoCFDIInfo
                    Dim Campos As New List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues)

                    Campos.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues(FieldName.IdTipo, .IdTipo, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numerico))
                    Campos.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues(FieldName.TipoRelacion, .TipoRelacion, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))
                    Campos.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues(FieldName.UUIDMaestra, .UUIDMaestra, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))
                    Campos.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues(FieldName.IdOperacion, .IdOperacion, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numerico))
                    Campos.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues(FieldName.UUIDRelacionado, .UUIDRelacionado, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))

                    Dim LBLib As New CLS_MAESTRA With {.ConnectionString = Me.m_ConnectionString}
                    HeaderTableName = LBLib.GetHeaderTableName(BookName)
                    ' This check uses IsNullOrWhiteSpace, while the read and delete paths use
                    ' IsNullOrEmpty, so a whitespace-only table name is skipped here but would
                    ' still be used there.
                    If Not String.IsNullOrWhiteSpace(HeaderTableName) Then
                        Return InsertinBook(BookName, Campos, Nothing, ConnectionString)
                    End If

                End With
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        ' Reached only when the entity is Nothing or the table lookup fails. An exception is
        ' rethrown instead of reaching this line.
        Return 0
    End Function

    ''' <summary>
    ''' Writes the same five columns as Insert and uses the entity's Id as the row key. It returns
    ''' UpdateinBook's result, or 0 when the entity is Nothing or no header table is found.
    ''' </summary>
    Public Function Update(UUIDRelacionadoCFDIInfo As CLS_UUIDRelacionadoCFDI_Info) As Integer
        Try
            If UUIDRelacionadoCFDIInfo IsNot Nothing Then
                With UUIDRelacionadoCFDIInfo
                    Dim Campos As New List(Of LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues)

                    Campos.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues(FieldName.IdTipo, .IdTipo, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numerico))
                    Campos.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues(FieldName.TipoRelacion, .TipoRelacion, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))
                    Campos.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues(FieldName.UUIDMaestra, .UUIDMaestra, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))
                    Campos.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues(FieldName.IdOperacion, .IdOperacion, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Numerico))
                    Campos.Add(New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues(FieldName.UUIDRelacionado, .UUIDRelacionado, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Texto))

                    Dim LBLib As New CLS_MAESTRA With {.ConnectionString = Me.m_ConnectionString}
                    HeaderTableName = LBLib.GetHeaderTableName(BookName)
                    If Not String.IsNullOrWhiteSpace(HeaderTableName) Then
                        ' Id is not in Campos, so the update cannot change a row's key. A negated
                        ' (deleted) Id is passed through as given.
                        Return UpdateinBook(BookName, Campos, Nothing, UUIDRelacionadoCFDIInfo.Id, ConnectionString)
                    End If
                End With
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Soft delete: the row's Id is multiplied by -1 so the readers' Id &gt; 0 filter skips it. The
    ''' function returns the number of rows affected.
    ''' </summary>
    Public Function Delete(Id As Int32) As Integer
        Try
            Dim LBLib As New CLS_MAESTRA With {.ConnectionString = Me.m_ConnectionString}
            HeaderTableName = LBLib.GetHeaderTableName(BookName)
            If Not String.IsNullOrEmpty(HeaderTableName) Then
                ' For example, Id 42 runs "UPDATE t SET Id = (Id * -1) WHERE Id = 42; SELECT
                ' @@RowCount". The stored Id becomes -42 and the scalar returns 1. Calling
                ' Delete(42) again matches no row and returns 0, because the row now holds -42.
                Dim strSQL As String = String.Format("UPDATE {0} SET {1} = ({2} * -1) WHERE {3} = {4}; SELECT @@RowCount ", HeaderTableName, FieldName.Id, FieldName.Id, FieldName.Id, Id)
                Return CType(PROCNASA.DataAccess.SqlHelper.ExecuteScalar(strSQL, Me.ConnectionString, 0), Int32)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
        ' Returned only when the header table name is empty. Database errors surface as a rethrown
        ' Exception instead of reaching this line.
        Return 0
    End Function
#End Region

#Region "Funciones de Negocio"
#End Region

End Class
End Namespace
