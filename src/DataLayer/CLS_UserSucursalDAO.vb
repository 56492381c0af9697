Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL

Namespace DataLayer
''' <summary>
''' Data access for the Aud_UserSucursal book, which pairs a user (AsignadoAUsuario) with a branch
''' value (Sucursal). It follows the same pattern as CLS_UserSerieDAO, with the connection string
''' inherited from CLS_BaseDataObject.
''' </summary>
Public Class CLS_UserSucursalDAO : Inherits CLS_BaseDataObject
    Public Const m_BookNamePrefix As String = "Aud_UserSucursal"

    ''' <summary>
    ''' Filtro is spliced verbatim after "(num_doc&gt;0) and", so the caller must pass a complete
    ''' SQL condition. Rows with num_doc of zero or less are never returned.
    ''' </summary>
    Public Function GetUserSucursal(ByVal Filtro As String) As List(Of CLS_UserSucursalInfo)
        Dim List As List(Of CLS_UserSucursalInfo) = Nothing
        Try

            Dim result As DataTable = Nothing
            Dim InfoList As New List(Of CLS_UserSucursalInfo)
            Dim MaestraInstance As New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}
            Dim HeaderTableName As String = MaestraInstance.GetHeaderTableName(m_BookNamePrefix)

            ' The missing-book case throws with the book name in the message instead of returning
            ' an empty list.
            If String.IsNullOrEmpty(HeaderTableName) Then
                Throw New Exception("No existe book Aud_UserSucursal...")
            End If

            result = SqlHelper.ExecuteDatatable(String.Format("select * from {0} where (num_doc>0) and {1};", HeaderTableName, Filtro), Me.ConnectionString)

            If result IsNot Nothing And result.Rows.Count > 0 Then
                For Each Row As DataRow In result.Rows
                    Dim obj As New CLS_UserSucursalInfo
                    With obj
                        ' Id is taken from num_doc unchecked. Usuario and Sucursal are assigned
                        ' only when not DBNull; otherwise they keep the CLS_UserSucursalInfo
                        ' initial values.
                        .Id = Row("num_doc")
                        If Not IsDBNull(Row("AsignadoAUsuario")) Then .Usuario = Row("AsignadoAUsuario")
                        If Not IsDBNull(Row("Sucursal")) Then .Sucursal = Row("Sucursal")
                    End With
                    InfoList.Add(obj)
                Next Row
            End If

            ' The list is always created before the query, so a filter matching nothing yields an
            ' empty list rather than Nothing.
            List = InfoList

        Catch ex As Exception
            Throw ex
        End Try

        Return List

    End Function


    ''' <summary>
    ''' Sends AsignadoAUsuario and Sucursal only and returns whatever Functions.InsertinBook reports
    ''' for the new row. A Nothing argument raises the exception below, which the catch block
    ''' re-wraps.
    ''' </summary>
    Public Function Insert(ByVal UserSucursalInfo As CLS_UserSucursalInfo) As Integer
        Dim Result As Integer
        Try
            If UserSucursalInfo IsNot Nothing Then

                Dim Record As New List(Of CLS_FieldValues)
                With UserSucursalInfo
                    Record.Add(New CLS_FieldValues("AsignadoAUsuario", UserSucursalInfo.Usuario, ModEnums.FieldType.Alfanumerico))
                    Record.Add(New CLS_FieldValues("Sucursal", UserSucursalInfo.Sucursal, ModEnums.FieldType.Alfanumerico))
                End With

                Result = Functions.InsertinBook(m_BookNamePrefix, Record, Nothing, Me.ConnectionString)

            Else
                Throw New Exception("No recibí los parámetros necesarios para ejecutar esta función.")
            End If
        Catch ex As Exception
            ' Builds the message as "CLS_UserSucursalDAO.Insert: " plus the original message,
            ' writes it to the console, and throws it again. The original exception object and
            ' stack trace are not kept.
            Dim Msg As String = String.Format("CLS_UserSucursalDAO.Insert: {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try

        Return Result

    End Function


    ''' <summary>
    ''' Updates the row whose Id is given to UpdateinBook. num_doc is included in the record with
    ''' that same Id, alongside the two text columns.
    ''' </summary>
    Public Function Update(ByVal UserSucursalInfo As CLS_UserSucursalInfo) As Integer
        Dim Result As Integer

        Try
            If UserSucursalInfo IsNot Nothing Then
                With UserSucursalInfo
                    Dim Record As New List(Of CLS_FieldValues)
                    Record.Add(New CLS_FieldValues("num_doc", UserSucursalInfo.Id, ModEnums.FieldType.Numerico))
                    Record.Add(New CLS_FieldValues("AsignadoAUsuario", .Usuario, ModEnums.FieldType.Alfanumerico))
                    Record.Add(New CLS_FieldValues("Sucursal", .Sucursal, ModEnums.FieldType.Alfanumerico))
                    Result = Functions.UpdateinBook(m_BookNamePrefix, Record, Nothing, UserSucursalInfo.Id)
                End With
            Else
                Throw New Exception("No recibí los parámetros necesarios para ejecutar esta funcion.")
            End If
        Catch ex As Exception
            Dim Msg As String = String.Format("CLS_UserSucursalDAO.Update: {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try


        Return Result

    End Function

    ''' <summary>
    ''' Unlike the read, this is a hard DELETE with only Filtro as its condition. It returns the
    ''' number of rows removed, as reported by ExecuteNonQuery. A null or empty filter is rejected
    ''' so the call cannot remove every row.
    ''' </summary>
    Public Function DeleteByUser(ByVal Filtro As String) As Integer
        Dim Result As Integer

        Try
            If Not String.IsNullOrEmpty(Filtro) Then
                ' The table name here comes from Functions.GetHeaderTableName, not from
                ' CLS_MAESTRA as in GetUserSucursal.
                Dim HeaderTableName As String = Functions.GetHeaderTableName(m_BookNamePrefix)
                Result = SqlHelper.ExecuteNonQuery(String.Format("DELETE FROM {0} WHERE {1};", HeaderTableName, Filtro), Me.ConnectionString)
            Else
                Throw New Exception("No recibí los parámetros necesarios para ejecutar esta funcion.")
            End If
        Catch ex As Exception
            Dim Msg As String = String.Format("CLS_UserSucursalDAO.DeleteByUser: {0}", ex.Message)
            Console.WriteLine(Msg)
            Throw New Exception(Msg)
        End Try


        Return Result

    End Function


End Class
End Namespace
