' Stands in for the host's SQL Server data access (PROCNASA.DataAccess): the SQL runs on PostgreSQL through PgDb.
Imports Npgsql

Namespace LORVAVEX.PROCNASA.DataAccess

    ''' <summary>Runs SQL text against a connection string.</summary>
    Public Class SqlHelper

        ''' <summary>The install's connections, set while the module verifies its structure.</summary>
        Public Shared Property CHKConnections As CLS_CHKConnections

        Public Shared Function ExecuteDatatable(sql As String, connectionString As String, Optional timeout As Integer = -1) As DataTable
            Using cn = OpenConnection(connectionString), cmd = NewCommand(sql, cn, timeout:=timeout)
                Return Fill(cmd)
            End Using
        End Function

        Public Shared Function ExecuteDatatable(sql As String, connection As SqlClient.SqlConnection, Optional timeout As Integer = -1) As DataTable
            Return ExecuteDatatable(sql, connection.ConnectionString, timeout)
        End Function

        ''' <summary>
        ''' The transaction is not used here. The SQL runs on a fresh connection opened from its
        ''' connection string and commits on its own. A SqlClient command given that transaction
        ''' would run inside it and see its uncommitted rows.
        ''' </summary>
        Public Shared Function ExecuteDatatable(sql As String, transaction As SqlClient.SqlTransaction) As DataTable
            Return ExecuteDatatable(sql, transaction.Connection.ConnectionString)
        End Function

        Public Shared Function ExecuteNonQuery(sql As String, connectionString As String, Optional timeout As Integer = -1) As Integer
            Using cn = OpenConnection(connectionString), cmd = NewCommand(sql, cn, timeout:=timeout)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>
        ''' The connection and transaction are not used, only the connection's string. The statement
        ''' runs and commits on a new connection, outside the caller's transaction. A SqlClient
        ''' command bound to them would commit or roll back with that transaction.
        ''' </summary>
        Public Shared Function ExecuteNonQuery(sql As String, connection As SqlClient.SqlConnection, transaction As SqlClient.SqlTransaction, timeout As Integer) As Integer
            Return ExecuteNonQuery(sql, connection.ConnectionString, timeout)
        End Function

        Public Shared Function ExecuteScalar(sql As String, connectionString As String, Optional timeout As Integer = -1) As Object
            Using cn = OpenConnection(connectionString), cmd = NewCommand(sql, cn, timeout:=timeout)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>Reads the rows of a set-returning function, or EXECs a T-SQL procedure the stand-in keeps, the arguments passed by name.</summary>
        Public Shared Function GetTableFromStoredProcedure(name As String, args As Hashtable, connectionString As String, Optional timeout As Integer = -1) As DataTable
            Dim names As String() = args.Keys.Cast(Of String).ToArray
            Dim sql As String = $"SELECT * FROM {name}({String.Join(", ", names.Select(Function(n) $"{n.TrimStart("@"c)} => @{n.TrimStart("@"c)}"))})"
            If Exists("SELECT count(*) FROM tsql_procs WHERE name = @name", name, connectionString) Then sql = $"EXEC {name} {String.Join(", ", names.Select(Function(n) $"@{n.TrimStart("@"c)} = @{n.TrimStart("@"c)}"))}"
            Using cn = OpenConnection(connectionString), cmd = NewCommand(sql, cn, Nothing, names, names.Select(Function(n) args(n)), timeout)
                Return Fill(cmd)
            End Using
        End Function

        Public Shared Function StoreProcedureExists(name As String) As Boolean
            Return Exists("SELECT count(*) FROM sysobjects WHERE name = @name AND xtype IN ('P', 'FN')", name, [GLOBAL].CONFIG.SystemConnectionString)
        End Function

        Public Shared Function TableExists(name As String, connectionString As String) As Boolean
            Return Exists("SELECT count(*) FROM information_schema.tables WHERE table_name = @name", name, connectionString)
        End Function

        Private Shared Function Exists(sql As String, name As String, connectionString As String) As Boolean
            Using cn = OpenConnection(connectionString), cmd = NewCommand(sql, cn, Nothing, {"@name"}, {name})
                Return CLng(cmd.ExecuteScalar()) > 0
            End Using
        End Function

        ''' <summary>A SQL Server style connection string (PgDb maps it on use).</summary>
        Public Shared Function BuildSQLConnectionString(server As String, user As String, password As String, database As String) As String
            Return New SqlClient.SqlConnectionStringBuilder With {.DataSource = server, .InitialCatalog = database, .UserID = user, .Password = password}.ConnectionString
        End Function

        Public Shared Function VerifyDatabaseConnection(connectionString As String) As Boolean
            Try
                OpenConnection(connectionString).Dispose()
                Return True
            Catch
                Return False
            End Try
        End Function

    End Class

    ''' <summary>One connection with one open transaction.</summary>
    Public Class CLS_SqlCommandWithTransaction
        Implements IDisposable

        Public ReadOnly Property Connection As NpgsqlConnection
        Public ReadOnly Property Transaction As NpgsqlTransaction

        Public Sub New(connectionString As String)
            Connection = OpenConnection(connectionString)
            Transaction = Connection.BeginTransaction()
        End Sub

        Public Function ExecuteDatable(sql As String) As DataTable
            Using cmd = NewCommand(sql, Connection, Transaction)
                Return Fill(cmd)
            End Using
        End Function

        Public Function ExecuteNonQuery(sql As String) As Integer
            Using cmd = NewCommand(sql, Connection, Transaction)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalar(sql As String) As Object
            Using cmd = NewCommand(sql, Connection, Transaction)
                Return cmd.ExecuteScalar()
            End Using
        End Function

        ''' <summary>True once CommitTransaction has run.</summary>
        Private m_Committed As Boolean

        Public Sub CommitTransaction()
            Transaction.Commit()
            m_Committed = True
        End Sub

        ''' <summary>Rolls back the open transaction; one already committed is left as it is.</summary>
        Public Sub RollBackTransaction()
            If Not m_Committed Then Transaction.Rollback()
        End Sub

        ''' <summary>Closes the connection; work not committed is rolled back.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Dispose()
        End Sub
    End Class

    ''' <summary>The connection and transaction held open while the module installs.</summary>
    Public Class CLS_CHKConnections
        Public Property Connection As NpgsqlConnection
        Public Property Transaction As NpgsqlTransaction
        ''' <summary>The database whose connections OpenConnection lends from here while SqlHelper.CHKConnections is this.</summary>
        Friend MappedConnectionString As String

        ''' <summary>Makes the stand-in's registry tables (committed), then opens the connection and its transaction.</summary>
        Public Sub StartConnectionsAndTransactions()
            Dim cs As String = [GLOBAL].CONFIG.SystemConnectionString
            MINETRA.CoreFoundation.eBOOK.DataLayer.HostRegistry.Run(cs, "SELECT 1") : MINETRA.CoreFoundation.eBOOK.DataLayer.BookDb.Use(cs, Nothing, Function(c, t) 0)
            Connection = OpenConnection(cs)
            Transaction = Connection.BeginTransaction()
            MappedConnectionString = MapConnectionString(cs)
        End Sub

        Public Sub CloseWithCommit()
            Transaction.Commit()
            Connection.Dispose()
        End Sub

        Public Sub CloseWithRollBack()
            Transaction.Rollback()
            Connection.Dispose()
        End Sub
    End Class

End Namespace
