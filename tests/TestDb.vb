Imports LORVAVEX.PROCNASA.GLOBAL

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Gives each test a fresh PostgreSQL database and points the host's CONFIG at it.</summary>
Public Module TestDb
    ''' <summary>
    ''' Creates the database, then overwrites the shared globals CONFIG and gUsuario; tests
    ''' therefore must not run in parallel, and every call repoints them at the newest database. The
    ''' connection string it returns is the one all those settings use.
    ''' </summary>
    Public Function NewDatabase() As String
        ' The GUARDATA_PG environment variable, when set, replaces the default admin connection.
        Dim admin As New Npgsql.NpgsqlConnectionStringBuilder(If(Environment.GetEnvironmentVariable("GUARDATA_PG"),
            "Host=127.0.0.1;Username=guardata;Password=guardata;Database=guardata"))
        Npgsql.NpgsqlConnection.ClearAllPools()
        ' The first 16 hex digits of a new GUID, after a letter prefix, give a unique database
        ' name that needs no quoting in CREATE DATABASE.
        Dim name As String = "gdt_" & Guid.NewGuid.ToString("N").Substring(0, 16)
        Using cn As New Npgsql.NpgsqlConnection(admin.ConnectionString)
            cn.Open()
            Using cmd As New Npgsql.NpgsqlCommand("CREATE DATABASE " & name, cn)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        ' The returned string uses Data Source and Initial Catalog keywords with the port after a
        ' comma, not Npgsql's keywords. OracleSourceTests turns it back with
        ' PgDb.MapConnectionString.
        Dim conn As String = $"Data Source={admin.Host},{admin.Port};Initial Catalog={name};User ID={admin.Username};Password={admin.Password}"
        ' Every connection setting points at the same database, so system, password and book data
        ' all land in it.
        CONFIG = New CLS_Config99("LORVAVEX") With {.SystemConnectionString = conn, .EstuderConnectionString = conn,
            .PassConnectionString = conn, .CONN_STRING_SIST = conn, .CONN_STRING_PASS = conn, .CONN_STRING_BOOK = conn}
        gUsuario = New LORVAVEX.PROCNASA.Classes.CLS_USUARIO With {.ID = 1, .Login = "test", .Iniciales = "TST", .Nombre = "Test"}
        Return conn
    End Function
End Module
