Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL

Namespace DataLayer
''' <summary>
''' Data access for the TipoRelacionCFDI book. It maps rows to CLS_TipoRelacionCFDI_Info, reads all
''' rows or one operation's rows, inserts and updates through the shared book functions, and marks a
''' row deleted by negating its Id.
''' </summary>
Public Class CLS_TipoRelacionCFDI_DAL
    ''' <summary>
    ''' Passed to CLS_MAESTRA.GetHeaderTableName to resolve the physical table. It is also given
    ''' directly to InsertinBook and UpdateinBook, which take the book name rather than the table
    ''' name.
    ''' </summary>
    Public Const m_BookName As String = "TipoRelacionCFDI"
    ''' <summary>
    ''' Every read and write method overwrites this with the table resolved for BookName. It holds
    ''' only the latest call's result and is never read across calls.
    ''' </summary>
    Dim HeaderTableName As String = String.Empty
    ''' <summary>
    ''' Stored as Object and cast back by the FieldName property. It supplies the column names used
    ''' in every query and in the row mapping.
    ''' </summary>
    Private m_fieldNames As Object = New CLS_TipoRelacionCFDI_Info.FieldNames()
    Private m_ConnectionString As String


    ''' <summary>
    ''' A null, empty or whitespace-only argument falls back to CONFIG.SystemConnectionString, so an
    ''' instance built with no argument uses the system connection.
    ''' </summary>
    Sub New(Optional ConnectionString As String = "")
        If Not String.IsNullOrWhiteSpace(ConnectionString) Then
            Me.ConnectionString = ConnectionString
        Else
            Me.ConnectionString = CONFIG.SystemConnectionString
        End If
    End Sub

    Public Property ConnectionString() As String
        Get
            Return m_ConnectionString
        End Get
        Set(ByVal Value As String)
            m_ConnectionString = Value
        End Set
    End Property


    Public Overridable ReadOnly Property FieldName() As CLS_TipoRelacionCFDI_Info.FieldNames
        Get
            Return CType(m_fieldNames, CLS_TipoRelacionCFDI_Info.FieldNames)
        End Get
    End Property

    Public Overridable ReadOnly Property BookName As String
        Get
            Return m_BookName
        End Get
    End Property

    ''' <summary>
    ''' Builds one entity from a row and is used by both list overloads for each row. A DBNull
    ''' column becomes a default: 0 for Id and IdOperacion, an empty string for Tipo and
    ''' UUIDMaestra. Callers therefore never see DBNull.
    ''' </summary>
    Public Function GetEntityObjects(ByVal Row As DataRow) As CLS_TipoRelacionCFDI_Info
        Dim result As CLS_TipoRelacionCFDI_Info
        Try
            Dim Temp As New CLS_TipoRelacionCFDI_Info
            With Temp
                If Not IsDBNull(Row(FieldName.Id)) Then .Id = Row(FieldName.Id) : Else : .Id = 0
                If Not IsDBNull(Row(FieldName.Tipo)) Then .Tipo = Row(FieldName.Tipo) : Else : .Tipo = ""
                If Not IsDBNull(Row(FieldName.UUIDMaestra)) Then .UUIDMaestra = Row(FieldName.UUIDMaestra) : Else : .UUIDMaestra = ""
                If Not IsDBNull(Row(FieldName.IdOperacion)) Then .IdOperacion = Row(FieldName.IdOperacion) : Else : .IdOperacion = 0

            End With

            result = Temp
        Catch ex As Exception
            ' Only the original message is carried into the new exception. The inner exception's
            ' type and stack trace are dropped, here and in the other methods of this class.
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the live rows (Id &gt; 0) whose IdOperacion equals the argument. It returns an empty
    ''' list, not Nothing, when the book has no table or no row matches.
    ''' </summary>
    Public Function GetEntityObjects(ByVal IdOperacion As Integer) As List(Of CLS_TipoRelacionCFDI_Info)
        Dim result As List(Of CLS_TipoRelacionCFDI_Info)
        Try
            Dim lista As New List(Of CLS_TipoRelacionCFDI_Info)
            Dim maestraInstance As New CLS_MAESTRA With {.ConnectionString = m_ConnectionString}
            HeaderTableName = maestraInstance.GetHeaderTableName(BookName)

            If Not String.IsNullOrEmpty(HeaderTableName) Then
                Dim datos As DataTable

                ' The Id > 0 condition excludes rows soft-deleted by Delete, whose Id is negative.
                ' IdOperacion is formatted straight into the SQL text; for example, 15 yields "...
                ' WHERE <Id column> > 0 AND <IdOperacion column> = 15".
                datos = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1} > 0 AND {2} = {3}", HeaderTableName, FieldName.Id, FieldName.IdOperacion, IdOperacion), Me.ConnectionString, 0)

                If datos IsNot Nothing Then
                    If datos.Rows.Count > 0 Then
                        For Each registro As DataRow In datos.Rows
                            lista.Add(Me.GetEntityObjects(registro))
                        Next
                    End If
                End If
            End If

            result = lista
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Unlike the IdOperacion overload, this returns Nothing rather than an empty list when the
    ''' table name is empty or no live row exists. Callers must test for Nothing before iterating.
    ''' </summary>
    Public Function GetEntityObjects() As List(Of CLS_TipoRelacionCFDI_Info)
        Try
            Dim maestraInstance As New CLS_MAESTRA With {.ConnectionString = m_ConnectionString}
            HeaderTableName = maestraInstance.GetHeaderTableName(BookName)

            If Not String.IsNullOrEmpty(HeaderTableName) Then
                Dim datos As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE {1} > 0", HeaderTableName, FieldName.Id), Me.ConnectionString)
                If datos IsNot Nothing Then
                    If datos.Rows.Count > 0 Then
                        Dim lista As New List(Of CLS_TipoRelacionCFDI_Info)
                        For Each registro As DataRow In datos.Rows
                            lista.Add(Me.GetEntityObjects(registro))
                        Next

                        Return lista
                    End If
                End If
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Id is not sent; the new identifier comes back from Functions.InsertinBook. The method
    ''' returns 0 without raising an error when the entity is Nothing or the book has no table.
    ''' </summary>
    Public Function Insert(ByVal TipoRelacionCFDIInfo As CLS_TipoRelacionCFDI_Info) As Integer
        Dim resultId As Integer
        Try
            If Not TipoRelacionCFDIInfo Is Nothing Then
                With TipoRelacionCFDIInfo
                    Dim record As New List(Of CLS_FieldValues)
                    record.Add(New CLS_FieldValues(FieldName.Tipo, .Tipo, ModEnums.FieldType.Alfanumerico))
                    record.Add(New CLS_FieldValues(FieldName.UUIDMaestra, .UUIDMaestra, ModEnums.FieldType.Alfanumerico))
                    record.Add(New CLS_FieldValues(FieldName.IdOperacion, .IdOperacion, ModEnums.FieldType.Numerico))

                    Dim maestraInstance As New CLS_MAESTRA With {.ConnectionString = m_ConnectionString}
                    ' Serves only as an existence check here, because the insert itself is
                    ' addressed by BookName.
                    HeaderTableName = maestraInstance.GetHeaderTableName(BookName)
                    If Not String.IsNullOrWhiteSpace(HeaderTableName) Then
                        resultId = Functions.InsertinBook(BookName, record, Nothing, Me.ConnectionString)
                    End If
                End With
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return resultId
    End Function

    ''' <summary>
    ''' Writes Tipo, UUIDMaestra and IdOperacion to the row keyed by the entity's Id and returns
    ''' UpdateinBook's result. It returns 0 when the entity is Nothing or no table is found.
    ''' </summary>
    Public Function Update(ByVal TipoRelacionCFDIInfo As CLS_TipoRelacionCFDI_Info) As Integer
        Dim result As Integer
        Try
            If Not TipoRelacionCFDIInfo Is Nothing Then
                With TipoRelacionCFDIInfo
                    Dim record As New List(Of CLS_FieldValues)
                    record.Add(New CLS_FieldValues(FieldName.Tipo, .Tipo, ModEnums.FieldType.Alfanumerico))
                    record.Add(New CLS_FieldValues(FieldName.UUIDMaestra, .UUIDMaestra, ModEnums.FieldType.Alfanumerico))
                    record.Add(New CLS_FieldValues(FieldName.IdOperacion, .IdOperacion, ModEnums.FieldType.Numerico))


                    Dim maestraInstance As New CLS_MAESTRA With {.ConnectionString = m_ConnectionString}
                    HeaderTableName = maestraInstance.GetHeaderTableName(BookName)
                    If Not String.IsNullOrWhiteSpace(HeaderTableName) Then
                        result = Functions.UpdateinBook(BookName, record, Nothing, TipoRelacionCFDIInfo.Id, Me.ConnectionString)
                    End If
                End With
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

    Public Function Delete(ByVal Id As Integer) As Integer
        Dim result As Integer
        Try
            Dim maestraInstance As New CLS_MAESTRA With {.ConnectionString = m_ConnectionString}
            HeaderTableName = maestraInstance.GetHeaderTableName(BookName)

            If Not String.IsNullOrEmpty(HeaderTableName) Then
                ' Example: Delete(7) turns Id 7 into -7 and returns 1. A second Delete(7) matches
                ' nothing and returns 0. Delete(-7) would turn that row back into 7 and make it
                ' visible again.
                result = SqlHelper.ExecuteScalar(String.Format("UPDATE {0} SET {1} = ({2} * -1) WHERE {3} = {4}; SELECT @@RowCount ", HeaderTableName, FieldName.Id, FieldName.Id, FieldName.Id, Id), Me.ConnectionString, 0)
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try

        Return result
    End Function

End Class
End Namespace
