' Stands in for the host's registered reports (eBook CLS_ReportBAL, CLS_ReportInfo, CLS_ReportQuestionInfo): rows of host_reports and host_report_questions.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects

    ''' <summary>A registered report: its SQL and the procedure it runs as.</summary>
    Public Class CLS_ReportInfo
        Public Enum eReportType
            SQL = 0 : SQLStatement = 1 : Report = 2 : eScript = 3 : DataDynText = 4 : Consulta = 5 : Consult = 5 : Usuario = 6 : Guardata = 7
        End Enum

        Public Property Id As Integer
        Public Property Name As String
        Public Property Description As String
        Public Property ReportType As eReportType
        Public Property SQLStatement As String
        Public Property StoredProcedure As String
        ''' <summary>False keeps a stored report from being saved again by the module's checks.</summary>
        Public Property ActualizarPorChk As Boolean = True
    End Class

    ''' <summary>A prompt of a report, bound to its @FilterName.</summary>
    Public Class CLS_ReportQuestionInfo
        Public Property FilterName As String
        Public Property FilterPrompt As String
        Public Property FieldType As String
        Public Property CompareOperator As String
        Public Property DefaultValue As String
        Public Property Obligatorio As Boolean
        Public Property HelpId As Integer
    End Class

End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer

    Public Class CLS_ReportBAL
        ''' <summary>Empty means CONFIG.SystemConnectionString.</summary>
        Public Property ConnectionString As String

        ''' <summary>Stores the report (by its Id) and replaces its questions; returns its Id. A named StoredProcedure is kept (one copy)
        ''' as a T-SQL procedure whose body is the report's SQL and whose parameters are the questions, in order.</summary>
        Public Function Save(Info As CLS_ReportInfo, Questions As List(Of CLS_ReportQuestionInfo)) As Integer
            Store(ConnectionString, Info)
            StoreChildren(ConnectionString, Info.Id, Questions)
            If Not String.IsNullOrEmpty(Info.StoredProcedure) Then Run(ConnectionString, "INSERT INTO tsql_procs (name, definition, body, params) VALUES (@n, @s, @s, @p) " &
                "ON CONFLICT (name) DO UPDATE SET definition = excluded.definition, body = excluded.body, params = excluded.params",
                "@n", Info.StoredProcedure, "@s", Info.SQLStatement, "@p", String.Join(",", If(Questions, New List(Of CLS_ReportQuestionInfo)).Select(Function(q) q.FilterName.TrimStart("@"c))))
            Return Info.Id
        End Function

        ''' <summary>The report of this name (any case), or Nothing.</summary>
        Public Function GetReport(Name As String) As CLS_ReportInfo
            Return Rows(Of CLS_ReportInfo)(ConnectionString, "name = @n", "@n", Name).FirstOrDefault
        End Function

        ''' <summary>The id of the report of this name (any case); 0 when there is none.</summary>
        Public Function GetId(Name As String) As Integer
            Return If(GetReport(Name)?.Id, 0)
        End Function

        ''' <summary>Runs the report's procedure when the database has it, else its SQL, with Params (name, value) bound.</summary>
        Public Function GetReportTableFromStoredProcedure(Info As CLS_ReportInfo, Params As Hashtable) As DataTable
            Dim cs As String = If(String.IsNullOrEmpty(ConnectionString), PROCNASA.GLOBAL.CONFIG.SystemConnectionString, ConnectionString)
            If Not String.IsNullOrEmpty(Info.StoredProcedure) AndAlso CInt(Run(cs, "SELECT count(*) FROM sysobjects WHERE name = @n", "@n", Info.StoredProcedure).Rows(0)(0)) > 0 Then
                Return SqlHelper.GetTableFromStoredProcedure(Info.StoredProcedure, Params, cs)
            End If
            Dim names As String() = Params.Keys.Cast(Of String).ToArray
            Using cn = OpenConnection(cs), cmd = NewCommand(Info.SQLStatement, cn, Nothing, names, names.Select(Function(n) Params(n)))
                Return Fill(cmd)
            End Using
        End Function
    End Class

End Namespace
