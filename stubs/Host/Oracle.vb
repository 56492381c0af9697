' Stands in for the host's Oracle access (PROCNASA.OracleDataAccess): the other company database is served from
' PostgreSQL on this machine; a package function PKG.FN becomes the function FN of the schema PKG.
Imports System.Text.RegularExpressions

Namespace LORVAVEX.PROCNASA.OracleDataAccess
    Public Class OracleHelper
        ''' <summary>Builds the connection to the source database; Database, else ServiceName, names it.</summary>
        Public Shared Function BuildConnectionString(Server As String, Protocol As String, Port As String, ServiceName As String, Database As String, User As String, Password As String) As String
            Return $"Host={Server};Port={If(String.IsNullOrEmpty(Port), "5432", Port)};Database={If(String.IsNullOrEmpty(Database), ServiceName, Database)};Username={User};Password={Password}"
        End Function

        ''' <summary>Runs Oracle SQL with :NAME parameters; SELECT * FROM TABLE(f(...)) reads the rows the function returns.</summary>
        Public Shared Function ExecuteDatatable(Sql As String, ConnectionString As String, Names() As String, Values() As Object) As DataTable
            Sql = Regex.Replace(Sql, "\bTABLE\s*\((.*)\)\s*$", "$1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Sql = Regex.Replace(Sql, ":([A-Za-z_]\w*)", "@$1")
            Using cn = DataAccess.OpenConnection(ConnectionString)
                Using cmd = DataAccess.NewCommand(Sql, cn, Nothing, Names.Select(Function(n) "@" & n), Values)
                    Return DataAccess.Fill(cmd)
                End Using
            End Using
        End Function
    End Class
End Namespace
