' Stands in for the host's base of data objects (CoreFoundation CLS_BaseDataObject, SQLDisconectedSchema): SQL with @parameters on PostgreSQL.
Imports LORVAVEX.PROCNASA.DataAccess

Namespace LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

    ''' <summary>Runs SQL on ConnectionString, values bound to the @names in the text.</summary>
    Public Class CLS_BaseDataObject
        Public Property ConnectionString As String

        Public Sub New()
            If PROCNASA.GLOBAL.CONFIG IsNot Nothing Then ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
        End Sub

        Public Function ExecuteDatatable(sql As String, Optional names() As String = Nothing, Optional values() As Object = Nothing) As DataTable
            Using cn = OpenConnection(ConnectionString), cmd = NewCommand(sql, cn, Nothing, names, values)
                Return Fill(cmd)
            End Using
        End Function

        Public Function ExecuteDatatable(sql As String, connectionString As String) As DataTable
            Return SqlHelper.ExecuteDatatable(sql, connectionString)
        End Function

        Public Function ExecuteNonQuery(sql As String, Optional names() As String = Nothing, Optional values() As Object = Nothing) As Integer
            Using cn = OpenConnection(ConnectionString), cmd = NewCommand(sql, cn, Nothing, names, values)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalar(sql As String, Optional names() As String = Nothing, Optional values() As Object = Nothing) As Object
            Using cn = OpenConnection(ConnectionString), cmd = NewCommand(sql, cn, Nothing, names, values)
                Return cmd.ExecuteScalar()
            End Using
        End Function
    End Class

End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.DataAccess.SQL

    ''' <summary>Reads and writes without a held connection.</summary>
    Public Class SQLDisconectedSchema
        Public Shared Function ExecuteDatatable(sql As String, connectionString As String) As DataTable
            Return SqlHelper.ExecuteDatatable(sql, connectionString)
        End Function

        Public Shared Function ExecuteNonQuery(sql As String, connectionString As String) As Integer
            Return SqlHelper.ExecuteNonQuery(sql, connectionString)
        End Function
    End Class

End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
    ''' <summary>The eBook layer's name for the same base.</summary>
    Public Class CLS_BaseDataObject
        Inherits Common.DataLayer.CLS_BaseDataObject
    End Class
End Namespace
