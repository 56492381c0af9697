' Reads and writes records of the "VisorIngresoPortalSAT" book. Inserts and updates go through the
' eBOOK book functions as a list of column/value pairs. Lookups, searches and deletes run SQL
' directly against the header table resolved from the book name. Rows come back as DataRow and are
' mapped to CLS_VisorPortalSATInfo by one mapper that the lookup and search share. Deleting
' negates NUM_DOC instead of removing the row, and the help table and search filter on NUM_DOC > 0
' so negated rows drop out. A separate group of methods keeps a date in the project variable
' LAST_UPDATE_VISOR_GENERAL.
Imports Ionic.Zip
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Namespace DataLayer
''' <summary>
''' The SQL methods run on ConnectionString, so it must be set by the constructor or the caller
''' before GetEntityObject(Id), GetSimpleHelpTable, FindBy or Delete; Insert and Update do not pass
''' it.
''' </summary>
Public Class CLS_VisorPortalSATDAL
    ''' <summary>
    ''' Book key used by Insert and Update and, through GetTableName, to find the table that every
    ''' SQL statement here reads or changes.
    ''' </summary>
    Public Const BookName As String = "VisorIngresoPortalSAT"
    ''' <summary>
    ''' Stays Nothing when the global configuration is absent or its connection string is empty.
    ''' </summary>
    Private _ConnectionString As String
    Public Property ConnectionString() As String
        Get
            Return _ConnectionString
        End Get
        Set(ByVal value As String)
            _ConnectionString = value
        End Set
    End Property

#Region "Métodos Constructor"

    ''' <summary>
    ''' Copies the system connection string only when the global configuration exists and holds a
    ''' non-empty value; otherwise a new instance keeps ConnectionString as Nothing.
    ''' </summary>
    Public Sub New()
        If Not PROCNASA.GLOBAL.CONFIG Is Nothing Then
            If Not String.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
                ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
            End If
        End If
    End Sub

#End Region
#Region "Métodos de Acceso a Datos"

    ''' <summary>
    ''' Returns the integer produced by InsertinBook; the fields come from FieldValuesHeader, so
    ''' NUM_DOC is never among them.
    ''' </summary>
    Public Function Insert(ByVal EntityInfo As EntityObjects.CLS_VisorPortalSATInfo) As Integer
        Try
            Return eBOOK.DataLayer.Functions.InsertinBook(BookName, FieldValuesHeader(EntityInfo), Nothing)
        Catch ex As Exception
            ' Only the failing method name and message are kept; the caught exception is not
            ' attached as inner exception, so its type and stack trace do not reach the caller.
            Throw New Exception(String.Format("Error en {0}: {1}", ex.TargetSite.Name, ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Each value goes through ToString before CInt or CDbl, so a DBNull numeric column becomes an
    ''' empty string, fails conversion, and the whole call throws the wrapped error.
    ''' </summary>
    Public Function GetEntityObject(ByVal Row As DataRow) As EntityObjects.CLS_VisorPortalSATInfo
        Try
            If Row Is Nothing Then
                Throw New Exception("Sin datos para llenar el objeto entidad")
            End If

            Dim EntityInfo As New EntityObjects.CLS_VisorPortalSATInfo

            With EntityInfo
                ' A row removed by Delete has a negative NUM_DOC, so a mapped entity may carry a
                ' negative Id.
                .Id = CInt(Row.Item("NUM_DOC").ToString)
                .Ejercicio = CInt(Row.Item("EJERCICIO").ToString)
                .Periodo = Row.Item("PERIODO").ToString.Trim
                .Vigentes = CInt(Row.Item("VIGENTES").ToString)
                .Cancelados = CInt(Row.Item("CANCELADOS").ToString)
                .Total = CInt(Row.Item("TOTAL").ToString)
                .Subtotal = CDbl(Row.Item("SUBTOTAL").ToString)
                .Descuento = CDbl(Row.Item("DESCUENTO").ToString)
                .Total_Monetario = CDbl(Row.Item("TOTAL_MONETARIO").ToString)
                .Retenido_ISR = CDbl(Row.Item("RET_ISR").ToString)
                .Retenido_IVA = CDbl(Row.Item("RET_IVA").ToString)
                .Retenido_IEPS = CDbl(Row.Item("RET_IEPS").ToString)
                .Retenido_Total = CDbl(Row.Item("RET_TOTAL").ToString)
                .Traslado_IVA = CDbl(Row.Item("TRAS_IVA").ToString)
                .Traslado_IEPS = CDbl(Row.Item("TRAS_IEPS").ToString)
                .Traslado_Total = CDbl(Row.Item("TRAS_TOTAL").ToString)

            End With

            Return EntityInfo
        Catch ex As Exception
            Throw New Exception(String.Format("Error en {0}: {1}", ex.TargetSite.Name, ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Returns the first row whose NUM_DOC equals Id, or Nothing. After Delete(12) a call with 12
    ''' returns Nothing, while a call with -12 finds the row.
    ''' </summary>
    Public Function GetEntityObject(ByVal Id As Integer) As EntityObjects.CLS_VisorPortalSATInfo
        Try
            ' Id is an Integer, so formatting it into the SQL yields only digits and an optional
            ' minus sign.
            Dim Table As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC = {1}", GetTableName(), Id), ConnectionString)
            If Not Table Is Nothing AndAlso Table.Rows.Count > 0 Then
                Return GetEntityObject(Table.Rows(0))
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("Error en {0}: {1}", ex.TargetSite.Name, ex.Message))
        End Try
        ' Reached only when the table is Nothing or empty; errors never get here because the catch
        ' rethrows.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the raw table without mapping it to entities, limited to rows with a positive
    ''' NUM_DOC.
    ''' </summary>
    Public Function GetSimpleHelpTable() As DataTable

        Try
            ' Placeholders are not in argument order: {16}, TOTAL_MONETARIO, sits after {8},
            ' DESCUENTO, so the columns come out as NUM_DOC through DESCUENTO, then
            ' TOTAL_MONETARIO, then the RET_ and TRAS_ columns.
            Return PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT {1}, {2}, {3}, {4}, {5}, {6}, {7}, {8}, {16}, {9}, {10}, {11}, {12}, {13}, {14}, {15} FROM {0} WHERE NUM_DOC > 0", GetTableName(), "NUM_DOC", "EJERCICIO", "PERIODO", "VIGENTES", "CANCELADOS", "TOTAL", "SUBTOTAL", "DESCUENTO", "RET_ISR",
                                                                  "RET_IVA", "RET_IEPS", "RET_TOTAL", "TRAS_IVA", "TRAS_IEPS", "TRAS_TOTAL", "TOTAL_MONETARIO"), ConnectionString)

        Catch ex As Exception
            Throw New Exception(String.Format("Error en {0}: {1}", ex.TargetSite.Name, ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Builds an AND-chained WHERE clause from DataInfo and maps every matching row; it returns an
    ''' empty list, not Nothing, when nothing matches.
    ''' </summary>
    Public Function FindBy(ByVal DataInfo As EntityObjects.CLS_VisorPortalSATInfo) As List(Of EntityObjects.CLS_VisorPortalSATInfo)
        Try
            If DataInfo Is Nothing Then
                Throw New Exception("Sin objeto para buscar")
            End If

            ' Starting with NUM_DOC > 0 excludes deleted rows and lets every later condition begin
            ' with AND; each condition ends with a space so the next AND stays apart.
            Dim Filter As String = "WHERE NUM_DOC > 0 "

            ' Ejercicio is skipped at zero or below, unlike the counts and amounts checked below.
            If DataInfo.Ejercicio > 0 Then
                Filter &= String.Format("AND {0} = {1} ", "EJERCICIO", DataInfo.Ejercicio)
            End If
            ' Single quotes are doubled, so a value such as O'X becomes 'O''X' inside the literal.
            If Not String.IsNullOrEmpty(DataInfo.Periodo) Then
                Filter &= String.Format("AND {0} = '{1}' ", "PERIODO", DataInfo.Periodo.Replace("'", "''"))
            End If
            ' From here on a field filters at zero too: 0 adds AND VIGENTES = 0, so a field is
            ' ignored only when the caller sets it below zero.
            If DataInfo.Vigentes >= 0 Then
                Filter &= String.Format("AND {0} = {1} ", "VIGENTES", DataInfo.Vigentes)
            End If
            If DataInfo.Cancelados >= 0 Then
                Filter &= String.Format("AND {0} = {1} ", "CANCELADOS", DataInfo.Cancelados)
            End If
            If DataInfo.Total >= 0 Then
                Filter &= String.Format("AND {0} = {1} ", "TOTAL", DataInfo.Total)
            End If
            If DataInfo.Subtotal >= 0 Then
                Filter &= String.Format("AND {0} = {1} ", "SUBTOTAL", DataInfo.Subtotal)
            End If

            If DataInfo.Descuento >= 0 Then
                Filter &= String.Format("AND {0} = {1} ", "DESCUENTO", DataInfo.Descuento)
            End If

            If DataInfo.Total_Monetario >= 0 Then
                Filter &= String.Format("AND {0} = {1} ", "TOTAL_MONETARIO", DataInfo.Total_Monetario)
            End If

            If DataInfo.Retenido_ISR >= 0 Then
                Filter &= String.Format("AND {0} = {1} ", "RET_ISR", DataInfo.Retenido_ISR)
            End If

            If DataInfo.Retenido_IVA >= 0 Then
                Filter &= String.Format("AND {0} = {1} ", "RET_IVA", DataInfo.Retenido_IVA)
            End If

            If DataInfo.Retenido_IEPS >= 0 Then
                Filter &= String.Format("AND {0} = {1} ", "RET_IEPS", DataInfo.Retenido_IEPS)
            End If

            If DataInfo.Retenido_Total >= 0 Then
                Filter &= String.Format("AND {0} = {1} ", "RET_TOTAL", DataInfo.Retenido_Total)
            End If

            If DataInfo.Traslado_IVA >= 0 Then
                Filter &= String.Format("AND {0} = {1} ", "TRAS_IVA", DataInfo.Traslado_IVA)
            End If

            If DataInfo.Traslado_IEPS >= 0 Then
                Filter &= String.Format("AND {0} = {1} ", "TRAS_IEPS", DataInfo.Traslado_IEPS)
            End If

            If DataInfo.Traslado_Total >= 0 Then
                Filter &= String.Format("AND {0} = {1} ", "TRAS_TOTAL", DataInfo.Traslado_Total)
            End If


            Dim Table As DataTable = PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} {1}", GetTableName(), Filter), ConnectionString)
            Dim ReturnList As New List(Of EntityObjects.CLS_VisorPortalSATInfo)

            ' Each row goes through GetEntityObject(DataRow), so one row with a null numeric
            ' column fails the whole search.
            If Not Table Is Nothing AndAlso Table.Rows.Count > 0 Then
                For Each Item As DataRow In Table.Rows
                    ReturnList.Add(GetEntityObject(Item))
                Next
            End If

            Return ReturnList
        Catch ex As Exception
            Throw New Exception(String.Format("Error en {0}: {1}", ex.TargetSite.Name, ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Updates the record keyed by EntityInfo.Id with the same field list Insert uses and returns
    ''' UpdateinBook's string as is.
    ''' </summary>
    Public Function Update(ByVal EntityInfo As EntityObjects.CLS_VisorPortalSATInfo) As String
        Try
            Return eBOOK.DataLayer.Functions.UpdateinBook(BookName, FieldValuesHeader(EntityInfo), Nothing, EntityInfo.Id)
        Catch ex As Exception
            Throw New Exception(String.Format("Error en {0}: {1}", ex.TargetSite.Name, ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Soft delete: NUM_DOC 12 becomes -12, and the result is True only when a row changed. Calling
    ''' again with 12 returns False, and calling with -12 flips the row back to 12.
    ''' </summary>
    Public Function Delete(ByVal Id As Integer) As Boolean
        Try
            Return PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} SET NUM_DOC = NUM_DOC * (-1) WHERE NUM_DOC = {1}", GetTableName, Id), ConnectionString) > 0
        Catch ex As Exception
            Throw New Exception(String.Format("Error en {0}: {1}", ex.TargetSite.Name, ex.Message))
        End Try
    End Function

#End Region
#Region "Métodos privados"

    ''' <summary>
    ''' Asks a new CLS_MAESTRA for the header table of BookName on each call.
    ''' </summary>
    Private Function GetTableName() As String
        Return New CLS_MAESTRA().GetHeaderTableName(BookName)
    End Function

    ''' <summary>
    ''' Builds the column/value list shared by Insert and Update; NUM_DOC is left out because Update
    ''' passes the key separately. A column added to the book also needs an entry in the DataRow
    ''' mapper, GetSimpleHelpTable and FindBy.
    ''' </summary>
    Private Function FieldValuesHeader(ByVal DataInfo As EntityObjects.CLS_VisorPortalSATInfo) As List(Of CLS_FieldValues)
        Dim ReturnList As New List(Of CLS_FieldValues)

        ' A field is left out of the write only when its text form is Nothing or empty; Periodo is
        ' sent as Texto and every other field as Numerico.
        If Not String.IsNullOrEmpty(DataInfo.Ejercicio) Then
            ReturnList.Add(New CLS_FieldValues("EJERCICIO", DataInfo.Ejercicio, ModEnums.FieldType.Numerico))
        End If
        If Not String.IsNullOrEmpty(DataInfo.Periodo) Then
            ReturnList.Add(New CLS_FieldValues("PERIODO", DataInfo.Periodo, ModEnums.FieldType.Texto))
        End If
        If Not String.IsNullOrEmpty(DataInfo.Vigentes) Then
            ReturnList.Add(New CLS_FieldValues("VIGENTES", DataInfo.Vigentes, ModEnums.FieldType.Numerico))
        End If
        If Not String.IsNullOrEmpty(DataInfo.Cancelados) Then
            ReturnList.Add(New CLS_FieldValues("CANCELADOS", DataInfo.Cancelados, ModEnums.FieldType.Numerico))
        End If
        If Not String.IsNullOrEmpty(DataInfo.Total) Then
            ReturnList.Add(New CLS_FieldValues("TOTAL", DataInfo.Total, ModEnums.FieldType.Numerico))
        End If
        If Not String.IsNullOrEmpty(DataInfo.Subtotal) Then
            ReturnList.Add(New CLS_FieldValues("SUBTOTAL", DataInfo.Subtotal, ModEnums.FieldType.Numerico))
        End If
        If Not String.IsNullOrEmpty(DataInfo.Descuento) Then
            ReturnList.Add(New CLS_FieldValues("DESCUENTO", DataInfo.Descuento, ModEnums.FieldType.Numerico))
        End If
        If Not String.IsNullOrEmpty(DataInfo.Total_Monetario) Then
            ReturnList.Add(New CLS_FieldValues("TOTAL_MONETARIO", DataInfo.Total_Monetario, ModEnums.FieldType.Numerico))
        End If
        If Not String.IsNullOrEmpty(DataInfo.Retenido_ISR) Then
            ReturnList.Add(New CLS_FieldValues("RET_ISR", DataInfo.Retenido_ISR, ModEnums.FieldType.Numerico))
        End If
        If Not String.IsNullOrEmpty(DataInfo.Retenido_IVA) Then
            ReturnList.Add(New CLS_FieldValues("RET_IVA", DataInfo.Retenido_IVA, ModEnums.FieldType.Numerico))
        End If
        If Not String.IsNullOrEmpty(DataInfo.Retenido_IEPS) Then
            ReturnList.Add(New CLS_FieldValues("RET_IEPS", DataInfo.Retenido_IEPS, ModEnums.FieldType.Numerico))
        End If
        If Not String.IsNullOrEmpty(DataInfo.Retenido_Total) Then
            ReturnList.Add(New CLS_FieldValues("RET_TOTAL", DataInfo.Retenido_Total, ModEnums.FieldType.Numerico))
        End If
        If Not String.IsNullOrEmpty(DataInfo.Traslado_IVA) Then
            ReturnList.Add(New CLS_FieldValues("TRAS_IVA", DataInfo.Traslado_IVA, ModEnums.FieldType.Numerico))
        End If
        If Not String.IsNullOrEmpty(DataInfo.Traslado_IEPS) Then
            ReturnList.Add(New CLS_FieldValues("TRAS_IEPS", DataInfo.Traslado_IEPS, ModEnums.FieldType.Numerico))
        End If
        If Not String.IsNullOrEmpty(DataInfo.Traslado_Total) Then
            ReturnList.Add(New CLS_FieldValues("TRAS_TOTAL", DataInfo.Traslado_Total, ModEnums.FieldType.Numerico))
        End If

        Return ReturnList
    End Function

    ''' <summary>
    ''' Sets LAST_UPDATE_VISOR_GENERAL to Date.MinValue, reusing the found record's Id or 0 when
    ''' none is found, and returns Save's result.
    ''' </summary>
    Public Function CreateVarEnvLastUpdate() As Integer
        Try
            Dim ProjectVariableBAL As New eBook.BusinessLayer.InternalBooks.CLS_ProjectVariableBAL
            Dim ProjectVariableInfo As eBook.EntityObjects.InternalBooks.CLS_ProjectVariableInfo
            ProjectVariableInfo = ProjectVariableBAL.GetProjectVariable("Common", "Common", "LAST_UPDATE_VISOR_GENERAL")

            Dim Id As Integer = 0
            If Not ProjectVariableInfo Is Nothing Then
                Id = ProjectVariableInfo.Id
            End If

            ' A negative Id is made positive before saving, so -7 becomes 7.
            If Id <= -1 Then
                Id *= -1
            End If

            Return ProjectVariableBAL.Save(New eBook.EntityObjects.InternalBooks.CLS_ProjectVariableInfo With {.Id = Id, .ProgramName = "Common", .SectionName = "Common", .ClaveValue = "LAST_UPDATE_VISOR_GENERAL", .VariableName = "LAST_UPDATE_VISOR_GENERAL", .ValueType = "FECHA", .VariableType = "FECHA", .FechaValue = Date.MinValue})

        Catch ex As Exception
            ' These three methods rethrow as TypeName.MethodName: message plus a newline, a
            ' different format from the data methods.
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    ''' <summary>
    ''' Returns Date.MinValue when the variable is missing; CreateVarEnvLastUpdate also stores
    ''' Date.MinValue, so a reset variable and a missing one read the same.
    ''' </summary>
    Public Function GetVarEnvLastUpdate() As Date
        Try
            Dim ProjectVariableInfo As eBook.EntityObjects.InternalBooks.CLS_ProjectVariableInfo = New eBook.BusinessLayer.InternalBooks.CLS_ProjectVariableBAL().GetProjectVariable("Common", "Common", "LAST_UPDATE_VISOR_GENERAL")
            If Not ProjectVariableInfo Is Nothing Then
                Return ProjectVariableInfo.FechaValue
            Else
                Return Date.MinValue
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

    ''' <summary>
    ''' Uses the same lookup and Id handling as CreateVarEnvLastUpdate, but stores LastUpdate
    ''' instead of Date.MinValue.
    ''' </summary>
    Public Function SetVarEnvLastUpdate(ByVal LastUpdate As Date) As Integer
        Try
            Dim ProjectVariableBAL As New eBook.BusinessLayer.InternalBooks.CLS_ProjectVariableBAL
            Dim ProjectVariableInfo As eBook.EntityObjects.InternalBooks.CLS_ProjectVariableInfo
            ProjectVariableInfo = ProjectVariableBAL.GetProjectVariable("Common", "Common", "LAST_UPDATE_VISOR_GENERAL")

            Dim Id As Integer = 0
            If Not ProjectVariableInfo Is Nothing Then
                Id = ProjectVariableInfo.Id
            End If

            If Id <= -1 Then
                Id *= -1
            End If

            Return ProjectVariableBAL.Save(New eBook.EntityObjects.InternalBooks.CLS_ProjectVariableInfo With {.Id = Id, .ProgramName = "Common", .SectionName = "Common", .ClaveValue = "LAST_UPDATE_VISOR_GENERAL", .VariableName = "LAST_UPDATE_VISOR_GENERAL", .ValueType = "FECHA", .VariableType = "FECHA", .FechaValue = LastUpdate})

        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function

#End Region


End Class

End Namespace
