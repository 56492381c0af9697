' Stands in for SQL Server under the host's data access (PROCNASA): PostgreSQL through Npgsql, T-SQL idioms rewritten at run time.
Imports System.Text.RegularExpressions
Imports Npgsql

Namespace LORVAVEX.PROCNASA.DataAccess

    ''' <summary>Opens PostgreSQL connections from SQL Server style strings and translates T-SQL.</summary>
    Public Module PgDb

        Private ReadOnly mPrepared As New HashSet(Of String)
        Private Const RX As RegexOptions = RegexOptions.IgnoreCase

        ''' <summary>PostgreSQL objects standing for T-SQL built-ins, created once per database.</summary>
        Private ReadOnly ShimSql As String = "SELECT pg_advisory_xact_lock(7312001);
CREATE EXTENSION IF NOT EXISTS citext;
CREATE OR REPLACE FUNCTION isnull(anycompatible, anycompatible) RETURNS anycompatible LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2)';
CREATE OR REPLACE FUNCTION getdate() RETURNS timestamp LANGUAGE sql STABLE AS 'SELECT localtimestamp(3)';
CREATE OR REPLACE FUNCTION len(text) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT length(rtrim($1))';
CREATE OR REPLACE FUNCTION year(timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT extract(year FROM $1)::int';
CREATE OR REPLACE FUNCTION month(timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT extract(month FROM $1)::int';
CREATE OR REPLACE FUNCTION day(timestamp) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT extract(day FROM $1)::int';
CREATE OR REPLACE FUNCTION charindex(text, text, int DEFAULT 1) RETURNS int LANGUAGE sql IMMUTABLE AS
 'SELECT CASE WHEN strpos(lower(substr($2, greatest($3, 1))), lower($1)) = 0 THEN 0 ELSE strpos(lower(substr($2, greatest($3, 1))), lower($1)) + greatest($3, 1) - 1 END';
CREATE OR REPLACE FUNCTION tsql_textplus(text, text) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT $1 || $2';
CREATE OR REPLACE FUNCTION tsql_textplus(citext, citext) RETURNS citext LANGUAGE sql IMMUTABLE AS 'SELECT ($1 || $2)::citext';
DO $$ DECLARE t text; BEGIN
 FOREACH t IN ARRAY ARRAY['text', 'citext'] LOOP
  IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '+' AND oprleft = t::regtype AND oprright = t::regtype) THEN
   EXECUTE format('CREATE OPERATOR + (LEFTARG = %s, RIGHTARG = %s, FUNCTION = tsql_textplus)', t, t);
  END IF;
 END LOOP;
END $$;
CREATE TABLE IF NOT EXISTS dbFILESATTACH (num_doc int, cve_bloq int, programsec citext, idsec int, filename citext, filedata bytea);
CREATE OR REPLACE FUNCTION tsql_texteqnum(citext, int) RETURNS bool LANGUAGE sql IMMUTABLE AS 'SELECT coalesce(nullif(trim($1::text), ''''), ''0'')::numeric = $2';
DO $$ BEGIN IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '=' AND oprleft = 'citext'::regtype AND oprright = 'int'::regtype) THEN
 CREATE OPERATOR = (LEFTARG = citext, RIGHTARG = int, FUNCTION = tsql_texteqnum); END IF; END $$;
CREATE OR REPLACE FUNCTION tsql_numeqtext(int, citext) RETURNS bool LANGUAGE sql IMMUTABLE AS 'SELECT $2 = $1';
DO $$ BEGIN IF NOT EXISTS (SELECT 1 FROM pg_operator WHERE oprname = '=' AND oprleft = 'int'::regtype AND oprright = 'citext'::regtype) THEN
 CREATE OPERATOR = (LEFTARG = int, RIGHTARG = citext, FUNCTION = tsql_numeqtext); END IF; END $$;
CREATE OR REPLACE FUNCTION year(text) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT year($1::timestamp)';
CREATE OR REPLACE FUNCTION month(text) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT month($1::timestamp)';
CREATE OR REPLACE FUNCTION day(text) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT day($1::timestamp)';
CREATE OR REPLACE FUNCTION ltrim(citext) RETURNS citext LANGUAGE sql IMMUTABLE AS 'SELECT ltrim($1::text)::citext';
CREATE OR REPLACE FUNCTION rtrim(citext) RETURNS citext LANGUAGE sql IMMUTABLE AS 'SELECT rtrim($1::text)::citext';
CREATE OR REPLACE FUNCTION str(float8) RETURNS text LANGUAGE sql IMMUTABLE AS 'SELECT lpad(round($1)::text, 10)';
CREATE OR REPLACE FUNCTION patindex(text, text) RETURNS int LANGUAGE sql IMMUTABLE AS 'SELECT strpos(lower($2), lower(trim(both ''%'' from $1)))';
CREATE OR REPLACE VIEW sysobjects AS
 SELECT c.relname::citext AS name, c.oid::int AS id, (CASE c.relkind WHEN 'v' THEN 'V' ELSE 'U' END)::citext AS xtype FROM pg_class c
  WHERE c.relnamespace = current_schema()::regnamespace AND c.relkind IN ('r', 'v', 'p')
 UNION ALL SELECT p.proname::citext, p.oid::int, (CASE p.prokind WHEN 'p' THEN 'P' ELSE 'FN' END)::citext FROM pg_proc p WHERE p.pronamespace = current_schema()::regnamespace;
CREATE OR REPLACE FUNCTION object_id(text, text DEFAULT NULL) RETURNS int LANGUAGE sql STABLE AS
 'SELECT min(id) FROM sysobjects WHERE name = regexp_replace($1, ''^.*\.|[\[\]]'', '''', ''g'')::citext AND xtype = coalesce($2::citext, xtype)';
CREATE OR REPLACE VIEW sysindexes AS SELECT indexname::citext AS name FROM pg_indexes WHERE schemaname = current_schema();
CREATE SCHEMA IF NOT EXISTS tsql_info;
CREATE OR REPLACE VIEW tsql_info.tables AS SELECT 'dbo'::citext AS table_schema, table_name::citext AS table_name,
 (CASE table_type WHEN 'VIEW' THEN 'VIEW' ELSE 'BASE TABLE' END)::citext AS table_type FROM information_schema.tables WHERE table_schema = current_schema();
CREATE OR REPLACE VIEW tsql_info.columns AS SELECT 'dbo'::citext AS table_schema, table_name::citext AS table_name, column_name::citext AS column_name, ordinal_position, is_nullable::citext AS is_nullable,
 (CASE udt_name WHEN 'citext' THEN 'nvarchar' WHEN 'timestamp' THEN 'datetime' WHEN 'bytea' THEN 'image' ELSE data_type END)::citext AS data_type,
 (CASE WHEN udt_name IN ('citext', 'text', 'bytea') THEN -1 ELSE character_maximum_length END) AS character_maximum_length, numeric_precision, numeric_scale
 FROM information_schema.columns WHERE table_schema = current_schema();
CREATE OR REPLACE VIEW tsql_info.routines AS SELECT 'dbo'::citext AS specific_schema, routine_name::citext AS specific_name, routine_name::citext AS routine_name, routine_type::citext AS routine_type
 FROM information_schema.routines WHERE specific_schema = current_schema();"

        ''' <summary>Maps a SQL Server style connection string onto Npgsql keys.</summary>
        Public Function MapConnectionString(connectionString As String) As String
            Dim src As New Common.DbConnectionStringBuilder With {.ConnectionString = connectionString}
            Dim b As New NpgsqlConnectionStringBuilder
            For Each k As String In src.Keys
                Dim v As String = CStr(src(k))
                Select Case k.ToLowerInvariant.Replace(" ", "")
                    Case "datasource", "server", "host", "address", "addr", "networkaddress"
                        Dim h As String = v.Replace("tcp:", "").Split("\"c)(0)
                        If h.Contains(",") Then b.Port = CInt(h.Split(","c)(1)) : h = h.Split(","c)(0)
                        b.Host = If(h = "." OrElse h.ToLowerInvariant = "(local)", "127.0.0.1", h)
                    Case "port" : b.Port = CInt(v)
                    Case "initialcatalog", "database" : b.Database = v
                    Case "userid", "uid", "user", "username" : b.Username = v
                    Case "password", "pwd" : b.Password = v
                    Case "connecttimeout", "connectiontimeout", "timeout" : b.Timeout = Math.Min(CInt(v), 1024)
                End Select
            Next
            Return b.ConnectionString
        End Function

        ''' <summary>Opens a connection (the first one per connection string prepares the database), or lends the install's (SqlHelper.CHKConnections) while it serves this database.</summary>
        Public Function OpenConnection(connectionString As String) As PgConnection
            Dim cs As String = MapConnectionString(connectionString)
            Dim chk As CLS_CHKConnections = SqlHelper.CHKConnections
            If chk?.Transaction?.Connection IsNot Nothing AndAlso chk.MappedConnectionString = cs Then Return New PgConnection(chk.Connection, chk.Transaction)
            Dim cn As New NpgsqlConnection(cs)
            cn.Open()
            SyncLock mPrepared
                If Not mPrepared.Contains(cs) Then
                    Try
                        Using tr = cn.BeginTransaction(), cmd As New NpgsqlCommand(ShimSql, cn, tr)
                            cmd.ExecuteNonQuery()
                            tr.Commit()
                        End Using
                        cn.ReloadTypes()
                    Catch
                        cn.Dispose()
                        Throw
                    End Try
                    mPrepared.Add(cs)
                End If
            End SyncLock
            Return New PgConnection(cn, Nothing)
        End Function

        ''' <summary>A command on the connection with the T-SQL translated and the @parameters bound.</summary>
        Public Function NewCommand(sql As String, cn As NpgsqlConnection, Optional tr As NpgsqlTransaction = Nothing, Optional names As IEnumerable(Of String) = Nothing, Optional values As IEnumerable = Nothing, Optional timeout As Integer = -1) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(Translate(sql), cn, tr)
            If timeout >= 0 Then cmd.CommandTimeout = timeout
            If names IsNot Nothing Then
                Dim vals As Object() = values.Cast(Of Object).ToArray
                Dim i As Integer = 0
                For Each n As String In names
                    AddParameter(cmd, n, vals(i)) : i += 1
                Next
            End If
            Return cmd
        End Function

        ''' <summary>Binds one value: text as unknown (so citext compares as such), Boolean as 1/0 (bit is smallint).</summary>
        Public Sub AddParameter(cmd As NpgsqlCommand, name As String, value As Object)
            Dim p As New NpgsqlParameter(name.TrimStart("@"c), If(value, DBNull.Value))
            If TypeOf value Is String OrElse TypeOf value Is Char Then p.NpgsqlDbType = NpgsqlTypes.NpgsqlDbType.Unknown : p.Value = value.ToString
            If TypeOf value Is Boolean Then p.Value = CShort(If(CBool(value), 1, 0))
            If value IsNot Nothing AndAlso value.GetType.IsEnum Then p.Value = Convert.ToInt32(value)
            cmd.Parameters.Add(p)
        End Sub

        ''' <summary>Fills a DataTable from a command.</summary>
        Public Function Fill(cmd As NpgsqlCommand) As DataTable
            Dim dt As New DataTable
            Using rd = cmd.ExecuteReader()
                dt.Load(rd)
            End Using
            For Each c As DataColumn In dt.Columns : c.ReadOnly = False : Next
            Return dt
        End Function

        ''' <summary>Rewrites the T-SQL idioms of the module's SQL into PostgreSQL; string literals stay untouched.</summary>
        Public Function Translate(sql As String) As String
            If String.IsNullOrEmpty(sql) Then Return sql
            Dim lits As New List(Of String)
            Dim s As String = Regex.Replace(sql, "(?<![\w@#$])N(?=')|'(?:[^']|'')*'|--[^\r\n]*|/\*[\s\S]*?\*/",
                Function(m)
                    If m.Value.StartsWith("'") Then lits.Add(m.Value) : Return ChrW(&HE000) & (lits.Count - 1) & ChrW(&HE001)
                    Return If(m.Value = "N", "", " ")
                End Function)
            s = Regex.Replace(s, "(?<=[^;\s])[ \t]*\r?\n(?=\s*(update|delete)\s)", ";" & vbLf, RX)
            s = Regex.Replace(s, "(\[dbo\]|\bdbo)\s*\.", "", RX)
            s = Regex.Replace(s, "\[([^\]]+)\]", Function(m) """" & m.Groups(1).Value.ToLowerInvariant & """")
            s = Regex.Replace(s, "\s+collate\s+\w+", "", RX)
            s = Regex.Replace(s, """?\binformation_schema""?\s*\.", "tsql_info.", RX)
            s = Regex.Replace(s, "^\s*update\s+(?<a>\w+)\s+set\s+(?<set>[\s\S]+?)\s+from\s+(?<t>[\w.""]+)\s+(as\s+)?\k<a>\s+inner\s+join\s+(?<j>[\w.""]+\s+(as\s+)?\w+)\s+on\s+(?<on>[\s\S]+?)(\s+where\s+(?<w>[\s\S]+?))?\s*;?\s*$",
                Function(m) $"UPDATE {m.Groups("t").Value} {m.Groups("a").Value} SET {Regex.Replace(m.Groups("set").Value, "(^|,)\s*" & m.Groups("a").Value & "\.(?=\w+\s*=)", "$1 ", RX)} FROM {m.Groups("j").Value} WHERE ({m.Groups("on").Value})" &
                            If(m.Groups("w").Success, $" AND ({m.Groups("w").Value})", ""), RX)
            s = Regex.Replace(s, "^(\s*update\s+(?<t>\w+)\s+set\s+)([\s\S]*)$", Function(m) m.Groups(1).Value & Regex.Replace(m.Groups(2).Value, "(^|,)\s*" & m.Groups("t").Value & "\.(?=\w+\s*=)", "$1 ", RX), RX)
            s = Regex.Replace(s, "\balter\s+column\s+(?<c>[\w""]+)\s+(?!type\b)(?<t>\w+(\s*\([^)]*\))?)(\s+(not\s+)?null\b)?", "ALTER COLUMN ${c} TYPE ${t} USING ${c}::${t}", RX)
            s = Regex.Replace(s, "^(?<dml>\s*(insert|update|delete)\b[^;]*?);?\s*select\s+@@rowcount\s*;?\s*$", "WITH tsql_rc AS (${dml} RETURNING 1) SELECT count(*)::int FROM tsql_rc", RX)
            s = Regex.Replace(s, "(?<=(?:[-+(,=*/<>]|\b(?:select|then|else|when|values|and|or))\s*)n?char\s*\(\s*(\d+)\s*\)", "chr($1)", RX)
            s = TopToLimit(s)
            s = ReplaceCalls(s, "convert", AddressOf TConvert)
            s = ReplaceCalls(s, "dateadd", Function(a) $"(cast({D0(a(2))} as timestamp) + ({a(1)}) * interval '{DatePart(a(0), True)}')")
            s = ReplaceCalls(s, "datepart", Function(a) $"cast(extract({DatePart(a(0), False)} from cast({a(1)} as timestamp)) as int)" & If(DatePart(a(0), False) = "dow", " + 1", ""))
            s = ReplaceCalls(s, "datediff", AddressOf TDateDiff)
            s = TIf(MapTypes(s))
            Return Regex.Replace(s, ChrW(&HE000) & "(\d+)" & ChrW(&HE001), Function(m) lits(CInt(m.Groups(1).Value)))
        End Function

        Private Function MapTypes(s As String) As String
            s = Regex.Replace(s, "\b(n?varchar|n?char|varbinary)\s*\(\s*max\s*\)", Function(m) If(m.Value.ToLowerInvariant.StartsWith("varb"), "bytea", "citext"), RX)
            s = Regex.Replace(s, "\b(n?varchar|n?char)\s*\(\s*\d+\s*\)|\b(nvarchar|varchar|ntext|text|sysname)\b", "citext", RX)
            s = Regex.Replace(s, "\b(datetime2?|smalldatetime)\b(\s*\(\s*\d+\s*\))?", "timestamp", RX)
            s = Regex.Replace(s, "\b(small)?money\b", "numeric(19,4)", RX)
            s = Regex.Replace(s, "\b(bit|tinyint)\b", "smallint", RX)
            s = Regex.Replace(s, "\b(image|varbinary\s*\(\s*\d+\s*\))", "bytea", RX)
            s = Regex.Replace(s, "\buniqueidentifier\b", "uuid", RX)
            s = Regex.Replace(s, "\bnewid\s*\(\s*\)", "gen_random_uuid()", RX)
            s = Regex.Replace(s, "\bidentity\s*\(\s*\d+\s*,\s*\d+\s*\)", "GENERATED BY DEFAULT AS IDENTITY", RX)
            Return Regex.Replace(s, "\b(non)?clustered\b", "", RX)
        End Function

        ''' <summary>SELECT TOP n ... becomes SELECT ... LIMIT n at the end of the same query level.</summary>
        Private Function TopToLimit(s As String) As String
            Dim rxTop As New Regex("\bselect\s+(distinct\s+)?top\s*(\(\s*)?(?<n>\d+|@\w+)(\s*\))?(?<pct>\s+percent)?", RX Or RegexOptions.RightToLeft)
            Dim m As Match = rxTop.Match(s)
            While m.Success
                Dim e As Integer = ScopeEnd(s, m.Index + m.Length)
                Dim lim As String = If(m.Groups("pct").Success, "", " LIMIT " & m.Groups("n").Value & " ")
                s = s.Substring(0, m.Index) & "SELECT " & m.Groups(1).Value & s.Substring(m.Index + m.Length, e - m.Index - m.Length) & lim & s.Substring(e)
                m = rxTop.Match(s, m.Index)
            End While
            Return s
        End Function

        ''' <summary>Position of the ")" or ";" that closes the query level starting at i (or the end).</summary>
        Private Function ScopeEnd(s As String, i As Integer) As Integer
            Dim depth As Integer = 0
            For j As Integer = i To s.Length - 1
                Select Case s(j)
                    Case "("c : depth += 1
                    Case ")"c : If depth = 0 Then Return j Else depth -= 1
                    Case ";"c : If depth = 0 Then Return j
                End Select
            Next
            Return s.Length
        End Function

        ''' <summary>Rewrites each call name(args), innermost first; fn gets the top-level arguments.</summary>
        Private Function ReplaceCalls(s As String, name As String, fn As Func(Of List(Of String), String)) As String
            Dim rxCall As New Regex("\b" & name & "\s*\(", RX Or RegexOptions.RightToLeft)
            Dim m As Match = rxCall.Match(s)
            While m.Success
                Dim e As Integer = ScopeEnd(s, m.Index + m.Length)
                Dim args As New List(Of String), depth As Integer = 0, st As Integer = m.Index + m.Length
                For j As Integer = st To e
                    If j = e OrElse (s(j) = ","c AndAlso depth = 0) Then args.Add(s.Substring(st, j - st).Trim) : st = j + 1 : Continue For
                    If s(j) = "("c Then depth += 1 Else If s(j) = ")"c Then depth -= 1
                Next
                If e < s.Length Then s = s.Substring(0, m.Index) & fn(args) & s.Substring(e + 1)
                m = rxCall.Match(s, m.Index)
            End While
            Return s
        End Function

        ''' <summary>PostgreSQL unit for a T-SQL date part; asInterval gives the "1 unit" text.</summary>
        Private Function DatePart(part As String, asInterval As Boolean) As String
            Select Case part.Trim.ToLowerInvariant
                Case "year", "yy", "yyyy" : Return If(asInterval, "1 year", "year")
                Case "quarter", "qq", "q" : Return If(asInterval, "3 month", "quarter")
                Case "month", "mm", "m" : Return If(asInterval, "1 month", "month")
                Case "dayofyear", "dy", "y" : Return If(asInterval, "1 day", "doy")
                Case "week", "wk", "ww" : Return If(asInterval, "1 week", "week")
                Case "weekday", "dw", "w" : Return If(asInterval, "1 day", "dow")
                Case "hour", "hh" : Return If(asInterval, "1 hour", "hour")
                Case "minute", "mi", "n" : Return If(asInterval, "1 minute", "minute")
                Case "second", "ss", "s" : Return If(asInterval, "1 second", "second")
                Case "millisecond", "ms" : Return If(asInterval, "1 millisecond", "milliseconds")
                Case Else : Return If(asInterval, "1 day", "day")
            End Select
        End Function

        Private Function TDateDiff(a As List(Of String)) As String
            Dim u As String = DatePart(a(0), False), x As String = $"cast({D0(a(1))} as timestamp)", y As String = $"cast({D0(a(2))} as timestamp)"
            Select Case u
                Case "year" : Return $"cast(extract(year from {y}) - extract(year from {x}) as int)"
                Case "quarter" : Return $"cast((extract(year from {y}) - extract(year from {x})) * 4 + extract(quarter from {y}) - extract(quarter from {x}) as int)"
                Case "month" : Return $"cast((extract(year from {y}) - extract(year from {x})) * 12 + extract(month from {y}) - extract(month from {x}) as int)"
                Case "day", "doy", "dow" : Return $"(cast({y} as date) - cast({x} as date))"
                Case "week" : Return $"((cast({y} as date) - cast({x} as date)) / 7)"
                Case "hour" : Return $"cast(extract(epoch from date_trunc('hour', {y}) - date_trunc('hour', {x})) / 3600 as int)"
                Case "minute" : Return $"cast(extract(epoch from date_trunc('minute', {y}) - date_trunc('minute', {x})) / 60 as int)"
                Case Else : Return $"cast(extract(epoch from {y} - {x}) * {If(u = "second", "1", "1000")} as bigint)"
            End Select
        End Function

        ''' <summary>The date 0 of T-SQL is 1900-01-01.</summary>
        Private Function D0(x As String) As String
            Return If(x.Trim = "0", "'1900-01-01'", x)
        End Function

        ''' <summary>A script of IF [NOT] EXISTS (...) [BEGIN] stmt [END] [ELSE ...] units becomes a DO block (or a CASE when both branches select).</summary>
        Private Function TIf(s As String) As String
            If Not Regex.IsMatch(s, "^\s*if\b", RX) OrElse Regex.IsMatch(s, "\bdeclare\b", RX) Then Return s
            Dim sb As New Text.StringBuilder, i As Integer = 0, parts As New List(Of String)
            While i < s.Length
                Dim m As Match = Regex.Match(s.Substring(i), "^[\s;]*(if\b)?", RX)
                i += m.Length
                If i >= s.Length Then Exit While
                If Not m.Groups(1).Success Then sb.Append(s.Substring(i).Trim.TrimEnd(";"c) & "; ") : Exit While
                Dim c As Integer = StopAt(s, i, "\b(begin|select|insert|update|delete|alter|create|drop|exec|execute|set|print|return)\b")
                parts.Add(s.Substring(i, c - i).Trim) : i = c
                parts.Add(Branch(s, i))
                Dim e As Match = Regex.Match(s.Substring(i), "^[\s;]*else\b", RX)
                If e.Success Then i += e.Length : parts.Add(Branch(s, i)) Else parts.Add(Nothing)
                sb.Append($"IF {parts(parts.Count - 3)} THEN {parts(parts.Count - 2)}; {If(parts.Last Is Nothing, "", $"ELSE {parts.Last}; ")}END IF; ")
            End While
            Dim sel As New Regex("^\s*select\s+([^;]+?)\s*$", RX)
            If parts.Count = 3 AndAlso sb.ToString.EndsWith("END IF; ") AndAlso parts(2) IsNot Nothing AndAlso sel.IsMatch(parts(1)) AndAlso sel.IsMatch(parts(2)) Then
                Return $"SELECT CASE WHEN {parts(0)} THEN {sel.Match(parts(1)).Groups(1).Value} ELSE {sel.Match(parts(2)).Groups(1).Value} END"
            End If
            Return "DO $tsql$BEGIN " & sb.ToString & "END$tsql$"
        End Function

        ''' <summary>One branch of an IF: a BEGIN ... END block or one statement.</summary>
        Private Function Branch(s As String, ByRef i As Integer) As String
            Dim b As Match = Regex.Match(s.Substring(i), "^\s*begin\b", RX)
            If Not b.Success Then
                Dim e As Integer = StopAt(s, i, "\b(else|if)\b|;"), st0 As Integer = i
                i = e
                Return s.Substring(st0, e - st0).Trim
            End If
            Dim st As Integer = i + b.Length, depth As Integer = 1
            For Each m As Match In New Regex("\b(begin|case|end)\b", RX).Matches(s, st)
                depth += If(m.Value.ToLowerInvariant = "end", -1, 1)
                If depth = 0 Then i = m.Index + m.Length : Return s.Substring(st, m.Index - st).Trim.TrimEnd(";"c)
            Next
            i = s.Length
            Return s.Substring(st).Trim
        End Function

        ''' <summary>Index of the first match of pattern at parenthesis and CASE depth 0 (or the end).</summary>
        Private Function StopAt(s As String, i As Integer, pattern As String) As Integer
            Dim depth As Integer = 0
            For Each m As Match In New Regex("\(|\)|\bcase\b|\bend\b|" & pattern, RX).Matches(s, i)
                Select Case m.Value.ToLowerInvariant
                    Case "(", "case" : depth += 1
                    Case ")", "end" : depth -= 1
                    Case Else : If depth = 0 Then Return m.Index
                End Select
            Next
            Return s.Length
        End Function

        ''' <summary>convert(type, x[, style]): a date style becomes to_char/to_timestamp, the rest a cast.</summary>
        Private Function TConvert(a As List(Of String)) As String
            Dim fmt As String = Nothing
            If a.Count > 2 Then
                Select Case a(2).Trim
                    Case "101" : fmt = "MM/DD/YYYY"
                    Case "103" : fmt = "DD/MM/YYYY"
                    Case "104" : fmt = "DD.MM.YYYY"
                    Case "105" : fmt = "DD-MM-YYYY"
                    Case "108" : fmt = "HH24:MI:SS"
                    Case "111" : fmt = "YYYY/MM/DD"
                    Case "112" : fmt = "YYYYMMDD"
                    Case "23" : fmt = "YYYY-MM-DD"
                    Case "120", "20" : fmt = "YYYY-MM-DD HH24:MI:SS"
                    Case "121", "21" : fmt = "YYYY-MM-DD HH24:MI:SS.MS"
                    Case "126", "127" : fmt = "YYYY-MM-DD""T""HH24:MI:SS.MS"
                End Select
            End If
            If fmt Is Nothing Then Return $"cast({a(1)} as {a(0)})"
            If Regex.IsMatch(a(0), "date|time", RX) Then Return $"cast(to_timestamp({a(1)}, '{fmt}') as {a(0)})"
            Dim n As Match = Regex.Match(a(0), "\(\s*(\d+)\s*\)")
            Dim r As String = $"to_char(cast({a(1)} as timestamp), '{fmt}')"
            Return If(n.Success, $"left({r}, {n.Groups(1).Value})", r)
        End Function

    End Module

    ''' <summary>A connection OpenConnection lends: its own, closed on Dispose, or the install's, left open with the work done under a
    ''' savepoint that a failed statement rolls back (as a SQL Server transaction stays usable after a failed statement).</summary>
    Public NotInheritable Class PgConnection
        Implements IDisposable
        Private Shared mCount As Integer
        Private ReadOnly mSavepoint As String
        Public ReadOnly Property Connection As NpgsqlConnection
        ''' <summary>The install's transaction when the connection is shared, else Nothing.</summary>
        Public ReadOnly Property Transaction As NpgsqlTransaction

        Friend Sub New(cn As NpgsqlConnection, tr As NpgsqlTransaction)
            Connection = cn : Transaction = tr
            If tr IsNot Nothing Then mSavepoint = "sp" & Threading.Interlocked.Increment(mCount) : tr.Save(mSavepoint)
        End Sub

        Public ReadOnly Property ConnectionString As String
            Get
                Return Connection.ConnectionString
            End Get
        End Property

        Public Function BeginTransaction() As NpgsqlTransaction
            Return Connection.BeginTransaction()
        End Function

        Public Shared Widening Operator CType(c As PgConnection) As NpgsqlConnection
            Return c.Connection
        End Operator

        Public Sub Dispose() Implements IDisposable.Dispose
            If Transaction Is Nothing Then Connection.Dispose() : Return
            Try
                Transaction.Release(mSavepoint)
            Catch ex As PostgresException
                Transaction.Rollback(mSavepoint)
            End Try
        End Sub
    End Class

End Namespace
