' Reads and writes rows of the c_Estado_ENC catalogue table, each mapped to a CLS_EstadoInfo.
' GetSimpleDatatableBy builds a query from whichever entity fields differ from a default instance.
' FindBy and GetEntityObjects turn the resulting rows into entities through GetEntityObject.
' Inserts and updates hand the column list from GetListValues to shared book routines. Delete
' marks rows by negating NUM_DOC, which hides them from every query here, since the filter always
' requires NUM_DOC > 0.
Imports System.Reflection
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.CatalogoSAT
Imports LORVAVEX.PROCNASA
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.DataAccess

Namespace DataLayer.CatalogoSAT
Public Class CLS_EstadoDAL

    Public Const BookName As String = "c_Estado_ENC"
    Public Const BookNameDet As String = "c_Estado_DET"
    ''' <summary>
    ''' Set from the global configuration on construction; stays Nothing when none is configured.
    ''' </summary>
    Public Property ConnectionString As String

    Sub New()
        If [GLOBAL].CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty([GLOBAL].CONFIG.SystemConnectionString) Then
            ConnectionString = [GLOBAL].CONFIG.SystemConnectionString
        End If
    End Sub

    ''' <summary>
    ''' Id is not in this list; Update passes it separately as the row key.
    ''' </summary>
    Private Function GetListValues(ObjInfo As CLS_EstadoInfo) As List(Of CLS_FieldValues)
        Return New List(Of CLS_FieldValues) _
        From {
         New CLS_FieldValues("c_Estado", ObjInfo.C_Estado, CoreFoundation.eBOOK.DataLayer.FieldType.Str),
         New CLS_FieldValues("c_Pais", ObjInfo.C_Pais, CoreFoundation.eBOOK.DataLayer.FieldType.Str),
         New CLS_FieldValues("NombreEstado", ObjInfo.NombreEstado, CoreFoundation.eBOOK.DataLayer.FieldType.Str)
         }
    End Function

    ''' <summary>
    ''' Only fields that differ from a default-constructed entity become filters, so an entity with
    ''' just C_Pais = "MEX" produces WHERE NUM_DOC &gt; 0 AND c_Pais = 'MEX'. Single quotes in text
    ''' values are doubled, and a Nothing entity is rejected.
    ''' </summary>
    Public Function GetSimpleDatatableBy(ObjInfo As CLS_EstadoInfo) As DataTable
        Try
            If ObjInfo Is Nothing Then Throw New Exception("Sin datos en la entidad")
            Dim Comparar As New CLS_EstadoInfo()
            ' Rows with NUM_DOC <= 0 are those marked by Delete or DeleteAll, so they never
            ' appear.
            Dim filter = "WHERE NUM_DOC > 0 "
            If ObjInfo.Id > Comparar.Id Then
                filter += $"AND NUM_DOC = {ObjInfo.Id} "
            End If
            If ObjInfo.C_Estado <> Comparar.C_Estado Then
                filter += $"AND c_Estado = '{Replace(ObjInfo.C_Estado, "'", "''")}' "
            End If
            If ObjInfo.C_Pais <> Comparar.C_Pais Then
                filter += $"AND c_Pais = '{Replace(ObjInfo.C_Pais, "'", "''")}' "
            End If
            If ObjInfo.NombreEstado <> Comparar.NombreEstado Then
                filter += $"AND NombreEstado = '{Replace(ObjInfo.NombreEstado, "'", "''")}' "
            End If
            Dim sqlQuery = "SELECT NUM_DOC, "
            sqlQuery += "c_Estado, c_Pais, "
            sqlQuery += "NombreEstado "
            sqlQuery += $"FROM {BookName} {filter}"
            Return SqlHelper.ExecuteDatatable(sqlQuery, ConnectionString)
        Catch ex As Exception
            Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

    Public Function GetSimpleDatatable() As DataTable
        Try
            ' Only Id is set, to 0, so the other fields match the defaults and add no filter.
            Dim ObjInfo = New CLS_EstadoInfo() With {.Id = 0}
            Return GetSimpleDatatableBy(ObjInfo)
        Catch ex As Exception
            Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

    ''' <summary>
    ''' NUM_DOC is mapped to Id, so the returned entities can be passed to Update.
    ''' </summary>
    Public Function GetEntityObject(Row As DataRow) As CLS_EstadoInfo
        Try
            ' CInt and CStr throw on DBNull, so a row with an empty column fails here and the
            ' error is rewrapped.
            If Row Is Nothing Then Throw New Exception("Sin datos en DataRow")
            Return New CLS_EstadoInfo() With {
            .Id = CInt(Row("NUM_DOC")),
            .C_Pais = CStr(Row("c_Pais")),
            .C_Estado = CStr(Row("c_Estado")),
            .NombreEstado = CStr(Row("NombreEstado"))
            }
        Catch ex As Exception
            Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty list, not Nothing, when no row matches.
    ''' </summary>
    Public Function FindBy(ObjInfo As CLS_EstadoInfo) As List(Of CLS_EstadoInfo)
        Try
            Dim dt = GetSimpleDatatableBy(ObjInfo)
            Dim list = New List(Of CLS_EstadoInfo)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                For Each row As DataRow In dt.Rows
                    list.Add(GetEntityObject(row))
                Next
            End If
            Return list
        Catch ex As Exception
            Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

    Public Function GetEntityObjects() As List(Of CLS_EstadoInfo)
        Try
            ' A default entity adds no field filters, so this lists every row with NUM_DOC > 0.
            Dim ObjInfo = New CLS_EstadoInfo()
            Return FindBy(ObjInfo)
        Catch ex As Exception
            Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

    Public Function Insert(ObjInfo As CLS_EstadoInfo) As Integer
        Try
            Return InsertinBook(BookName, GetListValues(ObjInfo), Nothing)
        Catch ex As Exception
            Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

    Public Function Update(ObjInfo As CLS_EstadoInfo) As Integer
        Try
            Return UpdateinBook(BookName, GetListValues(ObjInfo), Nothing, ObjInfo.Id)
        Catch ex As Exception
            Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

    Public Function Delete(Id As Integer) As Integer
        Try
            ' NUM_DOC 12 becomes -12 and drops out of every query here; Destroy(12) then no longer
            ' finds that row.
            Dim sqlQuery As String = $"UPDATE {BookName} SET NUM_DOC = NUM_DOC * (-1) WHERE NUM_DOC = {Id}"
            Return SqlHelper.ExecuteNonQuery(sqlQuery, ConnectionString)
        Catch ex As Exception
            Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

    Public Function DeleteAll() As Integer
        Try
            ' Marks every active row at once; rows already marked keep their negative NUM_DOC.
            Dim sqlQuery As String = $"UPDATE {BookName} SET NUM_DOC = NUM_DOC * (-1) WHERE NUM_DOC > 0"
            Return SqlHelper.ExecuteNonQuery(sqlQuery, ConnectionString)
        Catch ex As Exception
            Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

    Public Function Destroy(Id As Integer) As Integer
        Try
            ' Removes the row for good by exact NUM_DOC, so a row already marked by Delete is
            ' reached only through its negative value.
            Dim sqlQuery As String = $"DELETE FROM {BookName} WHERE NUM_DOC = {Id}"
            Return SqlHelper.ExecuteNonQuery(sqlQuery, ConnectionString)
        Catch ex As Exception
            Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

    Public Function DestroyAll() As Integer
        Try
            ' Empties the whole header table, marked rows included.
            Dim sqlQuery As String = $"TRUNCATE TABLE {BookName}"
            Return SqlHelper.ExecuteNonQuery(sqlQuery, ConnectionString)
        Catch ex As Exception
            Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
        End Try
    End Function

End Class
End Namespace
