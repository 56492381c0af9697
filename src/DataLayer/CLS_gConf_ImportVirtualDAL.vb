' Stores import configurations and runs them: a header names an origin book, a destination book
' and a procedure, and detail rows map origin fields to destination fields. Reads go through
' SqlHelper against header and detail tables whose names the constructor resolves. Writes go
' through the eBOOK InsertinBook and UpdateinBook helpers. Deletes negate NUM_DOC, so the NUM_DOC
' > 0 filters and lookups by a positive document number stop finding those rows.
' InsertUpdategMaestra drives an import by assembling one T-SQL batch from
' GetCamposOrigenInsertUpdate, GetUpdateCamposDetino, GetCamposDetino,
' GetCamposOrigenInsertUpdate2 and GetErroresFenreVik. Each of those re-reads the detail mapping
' and emits fragments that only work inside that batch, because they reference the #IMP_V_GM temp
' table and its declared variables.
Option Explicit On

Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects

Namespace DataLayer

    ''' <summary>
    ''' Instances keep no state beyond the table names and connection string set at construction, so
    ''' one instance can serve many calls. Several methods ignore ConnectionString and read
    ''' GLOBAL.CONFIG.SystemConnectionString directly, so they need that global even when
    ''' ConnectionString was assigned by hand.
    ''' </summary>
    Public Class CLS_gConf_ImportVirtualDAL

        ''' <summary>
        ''' Logical book key passed to the eBOOK helpers (header and detail name lookups,
        ''' InsertinBook, UpdateinBook); the physical table names are derived from it and may differ
        ''' from it once the constructor has run.
        ''' </summary>
        Public Const BookName As String = "gConf_ImportVirtual"
        ''' <summary>
        ''' Defaults to the book key; the constructor replaces it with the resolved header table
        ''' name when global config exists, and every header query formats it into SQL unbracketed.
        ''' </summary>
        Public HeaderTableName As String = BookName
        ''' <summary>
        ''' Detail table holding one row per origin-to-destination field mapping, keyed by the
        ''' owning header's NUM_DOC; resolved by the constructor like the header name.
        ''' </summary>
        Public DetailTableName As String = "gConf_ImportVirtualDET"
        ''' <summary>
        ''' Destination name that marks a detail row as the status column: GetCamposDetino and
        ''' GetUpdateCamposDetino skip it, and GetErroresFenreVik uses its origin column to decide
        ''' which imported rows are logged as observations.
        ''' </summary>
        Public CampoErrores As String = "Errores"
        ''' <summary>
        ''' Used by the CRUD methods and the entity reads; stays Nothing when the constructor finds
        ''' no global config.
        ''' </summary>
        Public Property ConnectionString() As String
#Region "   Constructors"
        ''' <summary>
        ''' Resolution is all-or-nothing: with GLOBAL.CONFIG missing or its connection string empty,
        ''' nothing is set, ConnectionString stays Nothing and the table-name fields keep their
        ''' literal defaults, so later queries address those literal names.
        ''' </summary>
        Public Sub New()
            If Not LORVAVEX.PROCNASA.GLOBAL.CONFIG Is Nothing AndAlso
                        Not String.IsNullOrEmpty(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
                Me.ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString
                Dim bkMaestra As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
                Me.HeaderTableName = bkMaestra.GetHeaderTableName(BookName)
                Me.DetailTableName = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.GetDetailTableName(BookName)
            End If
        End Sub

#End Region

#Region "   Instance Methods"

        ''' <summary>
        ''' Prepares a value for a single-quoted T-SQL literal by doubling each quote, and turns
        ''' Nothing into an empty string. Example: it's becomes it''s, so '{0}' formats to 'it''s'.
        ''' The caller still supplies the surrounding quotes.
        ''' </summary>
        Private Shared Function SqlText(ByVal value As String) As String
            Return If(value, String.Empty).Replace("'", "''")
        End Function

        ''' <summary>
        ''' Prepares a value for a bracketed identifier by doubling each closing bracket, e.g. a]b
        ''' becomes a]]b so [a]]b] names the column a]b. It takes Object so DataRow cells can be
        ''' passed straight in; Convert.ToString turns Nothing and DBNull into an empty string,
        ''' which renders as [] and fails when the SQL runs.
        ''' </summary>
        Private Shared Function SqlIdent(ByVal value As Object) As String
            Return Convert.ToString(value).Replace("]", "]]")
        End Function

        ''' <summary>
        ''' Returns every live header row; NUM_DOC &gt; 0 excludes rows soft-deleted by Delete. An
        ''' empty result comes back as Nothing rather than an empty table, so callers must
        ''' null-check. Failures are written to the console and rethrown as a plain Exception with
        ''' the method prefix; only the message survives, not the original type or stack.
        ''' </summary>
        Public Function GetEntityObject() As DataTable
            Try
                Dim sSQL As String = String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0", Me.HeaderTableName)
                Dim dt As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sSQL, Me.ConnectionString)
                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    Return dt
                Else
                    Return Nothing
                End If

            Catch ex As System.Exception
                Dim sMsg As String = String.Format("CLS_gConf_ImportVirtualDAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(sMsg)
                Throw New System.Exception(sMsg)
            End Try

        End Function
        ''' <summary>
        ''' Maps one header row onto a new entity; DBNull columns leave the entity's defaults
        ''' untouched. Num_Doc becomes Id, and the two book ids go through CDbl, so a non-numeric
        ''' value raises InvalidCastException, which the Catch rewraps. A Nothing row is rejected
        ''' before anything is read, so the later Is Nothing test is then always true.
        ''' </summary>
        Public Function GetEntityObject(ByVal Row As DataRow) As CLS_gConf_ImportVirtualInfo
            Try
                If Row Is Nothing Then Throw New System.Exception("No recibí los datos para llenar el objeto entidad.")

                Dim infoResult = New CLS_gConf_ImportVirtualInfo()
                If Not Row Is Nothing Then
                    With infoResult
                        If Not IsDBNull(Row("Num_Doc")) Then .Id = CInt(Row("Num_Doc"))
                        If Not IsDBNull(Row("Destination_Book")) Then .Destination_Book = CStr(Row("Destination_Book"))
                        If Not IsDBNull(Row("Book_ID_Destino")) Then .Book_ID_Destino = CDbl(Row("Book_ID_Destino"))

                        If Not IsDBNull(Row("Origin_Book")) Then .Origin_Book = CStr(Row("Origin_Book"))
                        If Not IsDBNull(Row("Book_ID_Origin")) Then .Book_ID_Origin = CDbl(Row("Book_ID_Origin"))
                        If Not IsDBNull(Row("Procedure_Name")) Then .Procedure_Name = CStr(Row("Procedure_Name"))
                    End With
                End If
                Return infoResult
            Catch ex As System.Exception
                Dim sMsg As String = String.Format("CLS_gConf_ImportVirtualDAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(sMsg)
                Throw New System.Exception(sMsg)
            End Try

        End Function


        ''' <summary>
        ''' Loads a header plus its detail mapping. If no live header matches, a blank entity is
        ''' still returned, with Id left at its default and Detalle filled from the detail table, so
        ''' absence is not signalled by Nothing. Example: Id 7 with three detail rows gives the
        ''' header fields plus a three-item Detalle; Id -7 matches nothing because of NUM_DOC &gt;
        ''' 0.
        ''' </summary>
        Public Function GetEntityObject(ByVal Id As Integer) As CLS_gConf_ImportVirtualInfo

            Try
                Dim sSQL As String = String.Format("SELECT * FROM {0} WHERE NUM_DOC = {1} AND NUM_DOC > 0", Me.HeaderTableName, Id)
                Dim dt As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sSQL, Me.ConnectionString)

                Dim infoResult As New CLS_gConf_ImportVirtualInfo()

                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    infoResult = GetEntityObject(dt.Rows(0))
                End If
                ' Detalle ends up holding the list returned by GetEntityObjectDET, which is empty,
                ' never Nothing, when no detail rows exist.
                infoResult.Detalle = New List(Of CLS_gConf_ImportVirtualDETInfo)
                infoResult.Detalle = GetEntityObjectDET(Id)
                Return infoResult
            Catch ex As System.Exception
                Dim sMsg As String = String.Format("CLS_gConf_ImportVirtualDAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(sMsg)
                Throw New System.Exception(sMsg)
            End Try

        End Function

        ''' <summary>
        ''' Maps a detail row. Its Id is taken from NUM_DOC, the owning header's document number, so
        ''' every detail of one configuration carries the same Id; the row's own idDet, which
        ''' DeleteDET needs, is not read.
        ''' </summary>
        Public Function GetEntityObjectDET(ByVal Row As DataRow) As CLS_gConf_ImportVirtualDETInfo
            Try
                If Row Is Nothing Then Throw New System.Exception("No recibí los datos para llenar el objeto entidad.")

                Dim infoResult = New CLS_gConf_ImportVirtualDETInfo()
                If Not Row Is Nothing Then
                    With infoResult
                        If Not IsDBNull(Row("NUM_DOC")) Then .Id = CInt(Row("NUM_DOC"))
                        If Not IsDBNull(Row("Destination_Field")) Then .Destination_Field = CStr(Row("Destination_Field"))
                        If Not IsDBNull(Row("Origin_Field")) Then .Origin_Field = CStr(Row("Origin_Field"))
                    End With
                End If
                Return infoResult
            Catch ex As System.Exception
                Dim sMsg As String = String.Format("CLS_gConf_ImportVirtualDAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(sMsg)
                Throw New System.Exception(sMsg)
            End Try

        End Function

        ''' <summary>
        ''' Returns all live detail rows of configuration Id in the order the query yields them, as
        ''' a list that is empty rather than Nothing when none match.
        ''' </summary>
        Public Function GetEntityObjectDET(ByVal Id As Integer) As List(Of CLS_gConf_ImportVirtualDETInfo)

            Try
                Dim sSQL As String = String.Format("SELECT * FROM {0} WHERE NUM_DOC = {1} AND NUM_DOC > 0", Me.DetailTableName, Id)
                Dim dt As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sSQL, Me.ConnectionString)

                Dim infoResult As New CLS_gConf_ImportVirtualDETInfo()
                Dim lst As New List(Of CLS_gConf_ImportVirtualDETInfo)
                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    For Each row As DataRow In dt.Rows
                        infoResult = GetEntityObjectDET(row)
                        lst.Add(infoResult)
                    Next
                End If
                Return lst
            Catch ex As System.Exception
                Dim sMsg As String = String.Format("CLS_gConf_ImportVirtualDAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(sMsg)
                Throw New System.Exception(sMsg)
            End Try

        End Function
        ''' <summary>
        ''' Same rows as the list overload but as a raw DataTable, and here an empty result is
        ''' returned as Nothing.
        ''' </summary>
        Public Function GetEntityObjectDETTable(ByVal Id As Integer) As DataTable

            Try
                Dim sSQL As String = String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0 and NUM_DOC={1}", Me.DetailTableName, Id)
                Dim dt As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sSQL, Me.ConnectionString)

                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    Return dt
                Else
                    Return Nothing
                End If

            Catch ex As System.Exception
                Dim sMsg As String = String.Format("CLS_gConf_ImportVirtualDAL.GetEntityObjectDET: {0}", ex.Message)
                Console.WriteLine(sMsg)
                Throw New System.Exception(sMsg)
            End Try

        End Function

#Region "Table: gConf_ImportVirtual"
        ''' <summary>
        ''' Returns True when the name is free, meaning no live header uses it, and False when at
        ''' least one does, so the result reads as valid rather than exists. Example: with a live
        ''' row whose Procedure_name is sp_x, passing sp_x gives False. Matching follows the
        ''' column's collation, and soft-deleted rows never block a name.
        ''' </summary>
        Public Function ValidarNombreExistente(ByVal ProcedureName As String) As Boolean
            Try
                Dim sSQL As String = String.Format("SELECT * FROM {0} WHERE Procedure_name = '{1}' AND NUM_DOC > 0", Me.HeaderTableName, SqlText(ProcedureName))
                Dim dt As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sSQL, Me.ConnectionString)

                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    Return False
                Else
                    Return True
                End If

            Catch ex As Exception
                Dim sMsg As String = String.Format("CLS_gConf_ImportVirtualDAL.ValidarNombreExistente: {0}", ex.Message)
                Console.WriteLine(sMsg)
                Throw New System.Exception(sMsg)
            End Try
        End Function

        ''' <summary>
        ''' Turns the entity into the field/value lists InsertinBook expects, one list for the
        ''' header and one inner list per Detalle item, and returns whatever InsertinBook returns.
        ''' Detalle must be a list, possibly empty; Nothing makes the For Each throw, which surfaces
        ''' as the wrapped Insert exception. A Nothing entity is rejected with its own message, also
        ''' wrapped.
        ''' </summary>
        Public Function Insert(ByVal gConf_ImportVirtualInfo As CLS_gConf_ImportVirtualInfo) As Integer
            Try
                If Not gConf_ImportVirtualInfo Is Nothing Then
                    Dim lister As New List(Of CLS_FieldValues)

                    With gConf_ImportVirtualInfo
                        'Llenar campos del libro de transacciones virtuales
                        lister.Add(New CLS_FieldValues(CLS_gConf_ImportVirtualInfo.FieldNames.Destination_Book, .Destination_Book, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.eString))
                        ' Book ids are Double on the entity but tagged eInteger here, so they
                        ' travel as their string form; e.g. 12.0 becomes "12".
                        lister.Add(New CLS_FieldValues(CLS_gConf_ImportVirtualInfo.FieldNames.Book_ID_Destino, CStr(.Book_ID_Destino), LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.eInteger))

                        lister.Add(New CLS_FieldValues(CLS_gConf_ImportVirtualInfo.FieldNames.Origin_Book, .Origin_Book, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.eString))
                        lister.Add(New CLS_FieldValues(CLS_gConf_ImportVirtualInfo.FieldNames.Book_ID_Origin, CStr(.Book_ID_Origin), LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.eInteger))

                        lister.Add(New CLS_FieldValues(CLS_gConf_ImportVirtualInfo.FieldNames.Procedure_Name, .Procedure_Name, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.eString))
                    End With

                    'Llenar detalle el vector de detalle los field values del detalle
                    Dim lsDet As New List(Of List(Of CLS_FieldValues))

                    Dim DetalleField As List(Of CLS_FieldValues)
                    ' Each detail becomes its own two-entry list, destination then origin, so
                    ' lsDet holds one inner list per Detalle item, in Detalle order.
                    For Each oitem As CLS_gConf_ImportVirtualDETInfo In gConf_ImportVirtualInfo.Detalle
                        DetalleField = New List(Of CLS_FieldValues)
                        With oitem
                            DetalleField.Add(New CLS_FieldValues(CLS_gConf_ImportVirtualDETInfo.FieldNames.Destination_Field, .Destination_Field, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.eString))
                            DetalleField.Add(New CLS_FieldValues(CLS_gConf_ImportVirtualDETInfo.FieldNames.Origin_Field, .Origin_Field, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.eString))
                        End With
                        lsDet.Add(DetalleField)

                    Next

                    'Ejecutar la inserción a tabla maestra

                    Return LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(BookName, lister, lsDet, Me.ConnectionString)

                Else
                    Throw New System.Exception("No recibí el parámetro correcto.")
                End If
            Catch ex As System.Exception
                Dim sMsg As String = String.Format("CLS_gConf_ImportVirtualDAL.Insert: {0}", ex.Message)
                Console.WriteLine(sMsg)
                Throw New System.Exception(sMsg)
            End Try
        End Function

        ''' <summary>
        ''' Builds the same header and detail lists as Insert and hands them, with the entity's Id,
        ''' to UpdateinBook, returning its result. The Id sent is the one GetEntityObject set from
        ''' Num_Doc; a blank entity from an unmatched load carries the default Id. The same Detalle
        ''' requirement as in Insert applies.
        ''' </summary>
        Public Function Update(ByVal gConf_ImportVirtualInfo As CLS_gConf_ImportVirtualInfo) As Integer
            Try
                If Not gConf_ImportVirtualInfo Is Nothing Then
                    Dim lister As New List(Of CLS_FieldValues)

                    With gConf_ImportVirtualInfo
                        'Llenar campos del libro de transacciones virtuales
                        lister.Add(New CLS_FieldValues(CLS_gConf_ImportVirtualInfo.FieldNames.Destination_Book, .Destination_Book, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.eString))
                        lister.Add(New CLS_FieldValues(CLS_gConf_ImportVirtualInfo.FieldNames.Book_ID_Destino, CStr(.Book_ID_Destino), LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.eInteger))

                        lister.Add(New CLS_FieldValues(CLS_gConf_ImportVirtualInfo.FieldNames.Origin_Book, .Origin_Book, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.eString))
                        lister.Add(New CLS_FieldValues(CLS_gConf_ImportVirtualInfo.FieldNames.Book_ID_Origin, CStr(.Book_ID_Origin), LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.eInteger))

                        lister.Add(New CLS_FieldValues(CLS_gConf_ImportVirtualInfo.FieldNames.Procedure_Name, .Procedure_Name, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.eString))
                    End With

                    'Llenar detalle el vector de detalle los field values del detalle
                    Dim lsDet As New List(Of List(Of CLS_FieldValues))

                    Dim DetalleField As List(Of CLS_FieldValues)
                    For Each oitem As CLS_gConf_ImportVirtualDETInfo In gConf_ImportVirtualInfo.Detalle
                        DetalleField = New List(Of CLS_FieldValues)
                        With oitem
                            DetalleField.Add(New CLS_FieldValues(CLS_gConf_ImportVirtualDETInfo.FieldNames.Destination_Field, .Destination_Field, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.eString))
                            DetalleField.Add(New CLS_FieldValues(CLS_gConf_ImportVirtualDETInfo.FieldNames.Origin_Field, .Origin_Field, LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.eString))
                        End With
                        lsDet.Add(DetalleField)

                    Next

                    'Ejecutar la actualización a tabla maestra

                    Return LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(BookName, lister, lsDet, gConf_ImportVirtualInfo.Id, Me.ConnectionString)

                Else
                    Throw New System.Exception("No recibí el parámetro correcto.")
                End If
            Catch ex As System.Exception
                Dim sMsg As String = String.Format("CLS_gConf_ImportVirtualDAL.Update: {0}", ex.Message)
                Console.WriteLine(sMsg)
                Throw New System.Exception(sMsg)
            End Try
        End Function
        Public Function Delete(ByVal Id As Integer) As Integer
            Dim Filas As Integer = 0
            Dim lSql As String = String.Format("UPDATE {0} SET NUM_DOC = NUM_DOC * -1 WHERE NUM_DOC = {1}; SELECT @@RowCount ", Me.HeaderTableName, Id)
            Filas = CInt(LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar(lSql, Me.ConnectionString))
            Return Filas
        End Function

#End Region

#Region "Table: gMaestra"

        ''' <summary>
        ''' Two-column id and name list of live configurations for pick lists. It uses the global
        ''' system connection directly, not ConnectionString, and returns whatever SqlHelper gives,
        ''' empty table included, unlike GetEntityObject.
        ''' </summary>
        Public Function GetSimpleHelpTable() As DataTable
            Try
                Dim sSQL As String = String.Format("SELECT NUM_DOC, PROCEDURE_NAME FROM {0} where num_doc>0", Me.HeaderTableName)
                Return LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sSQL, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            Catch ex As System.Exception
                Dim sMsg As String = String.Format("CLS_gConf_ImportVirtualDAL.GetSimpleHelpTable: {0}", ex.Message)
                Console.WriteLine(sMsg)
                Throw New System.Exception(sMsg)
            End Try
        End Function
        ''' <summary>
        ''' Previews a configuration's origin data: it reads the connection rows registered in
        ''' dbCONF_TRANSFVIRTUAL for the origin book, builds one SELECT of the mapped columns
        ''' aliased to destination names by GetCamposOrigen, and runs it on the system connection.
        ''' Returns Nothing when no connection row exists. sSQL is rebuilt on each pass, so with
        ''' several rows the last row's query is the one executed.
        ''' </summary>
        Public Function GetBookOrigenDB(ByVal BookID_Origen As Integer, ID_Conf As Integer) As DataTable
            Try

                Dim sSQL As String = String.Format("SELECT * FROM dbCONF_TRANSFVIRTUAL where UCVE_BLOQ={0}", BookID_Origen)
                Dim dtB As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sSQL, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                Dim CamposText As String = String.Empty
                If dtB.Rows.Count > 0 Then
                    CamposText = GetCamposOrigen(ID_Conf)

                    For Each item As DataRow In dtB.Rows

                        ' PROVEEDORBD comes from the row as Object and is compared with the enum
                        ' under late binding. The SQL Server branch reads the origin through a
                        ' four-part name with each part bracket-escaped, e.g.
                        ' [srv].[db].[dbo].[T].
                        If item("PROVEEDORBD") = CLS_Conf_TransfVirtual.ProveedorBDV.SQLServer Then

                            Dim userServidor As String = item("USERVIDOR").ToString().Trim()
                            Dim userDatabase As String = item("UDATABASE").ToString().Trim()
                            Dim uTableSchema As String = item("UTABLESCHEMA").ToString().Trim()
                            Dim uTable As String = item("UTABLE").ToString().Trim()

                            sSQL = "SELECT " & CamposText & "  FROM [" & SqlIdent(userServidor) & "].[" & SqlIdent(userDatabase) & "].[" & SqlIdent(uTableSchema) & "].[" & SqlIdent(uTable) & "]"


                        Else

                            Dim userServidor As String = item("USERVIDOR").ToString().Trim()
                            Dim userDatabase As String = item("UDATABASE").ToString().Trim()
                            Dim uTable As String = item("UTABLE").ToString().Trim()
                            Dim serviceName As String = item("SERVICE_NAME").ToString()
                            Dim uProtocolo As String = item("PROTOCOLO").ToString().Trim()
                            Dim uPuerto As String = item("PUERTO").ToString().Trim()
                            Dim uUsuario As String = item("UUSUARIO").ToString().Trim()


                            ' Other providers go through OPENQUERY on a linked server named
                            ' server-database. The inner query is itself a quoted string, so
                            ' brackets are stripped from the column list and quotes doubled; e.g.
                            ' "[A] as [B]" becomes A as B inside 'SELECT A as B FROM owner.TABLE'.
                            ' The table is qualified by UUSUARIO, not by schema.
                            sSQL = "SELECT * FROM OPENQUERY([" & SqlIdent(userServidor & "-" & userDatabase) & "],'SELECT " & SqlText(CamposText.Replace("[", "").Replace("]", "")) & " FROM " & SqlText(uUsuario & "." & uTable) & "')"

                        End If

                    Next

                    Return LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sSQL, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                End If
                Return Nothing
            Catch ex As System.Exception
                Dim sMsg As String = String.Format("CLS_gConf_ImportVirtualDAL.GetSimpleHelpTable: {0}", ex.Message)
                Console.WriteLine(sMsg)
                Throw New System.Exception(sMsg)
            End Try
        End Function

        ''' <summary>
        ''' Builds the aliased column list for GetBookOrigenDB, one "[origin] as [destination]," per
        ''' detail row in query order, then drops the trailing comma. Example: rows (RFC, RFCEmisor)
        ''' and (Id, uuid) give "[RFC] as [RFCEmisor],[Id] as [uuid]". With no detail rows the
        ''' length is -1, Mid throws, and the Catch rewraps it with the method prefix.
        ''' </summary>
        Public Function GetCamposOrigen(ID As Integer) As String
            Try
                Dim Campos As String = String.Empty
                Dim dt As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} where num_doc={1}", Me.DetailTableName, ID), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                For Each r As DataRow In dt.Rows
                    Campos = Campos & "[" & SqlIdent(r("Origin_Field")) & "] as [" & SqlIdent(r("Destination_Field")) & "],"
                Next
                Campos = Mid(Campos, 1, (Campos.Length - 1))
                Return Campos
            Catch ex As System.Exception
                Dim sMsg As String = String.Format("CLS_gConf_ImportVirtualDAL.GetCamposOrigen: {0}", ex.Message)
                Console.WriteLine(sMsg)
                Throw New System.Exception(sMsg)
            End Try
        End Function
        ''' <summary>
        ''' Runs the import for configuration ID_Conf, copying origin rows into destination book
        ''' BookidDestino keyed on UUID: existing UUIDs are updated, new ones inserted, and rejected
        ''' rows logged through GetErroresFenreVik. Everything goes to the server as one batch so
        ''' the #IMP_V_GM temp table and the declared counters are visible to every fragment.
        ''' Returns False without touching data when the origin book has no connection row, True
        ''' after the batch ran; failures are rethrown with the method prefix but not written to the
        ''' console.
        ''' </summary>
        Public Function InsertUpdategMaestra(ByVal BookID_Origen As Integer, ID_Conf As Integer, BookidDestino As Integer) As Boolean

            Try

                Dim lSql As String = String.Empty
                Dim CamposText As String = String.Empty
                Dim dtB As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM dbCONF_TRANSFVIRTUAL where UCVE_BLOQ={0}", BookID_Origen), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                Dim userServidor As String = String.Empty
                Dim userDatabase As String = String.Empty
                Dim uTableSchema As String = String.Empty
                Dim uTable As String = String.Empty
                Dim serviceName As String = String.Empty
                Dim uProtocolo As String = String.Empty
                Dim uPuerto As String = String.Empty
                Dim uUsuario As String = String.Empty
                Dim TipoBDV As Integer
                Dim bk As New LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA()
                Dim DestinoH As String = bk.GetHeaderTableName(BookidDestino)
                Dim gMaestraObservaciones As String = bk.GetHeaderTableName("gMaestraObservaciones")
                If dtB.Rows.Count > 0 Then
                    ' The loop keeps the values of the last connection row, overwriting earlier
                    ' ones, and TipoBDV records which provider filled them.
                    For Each item As DataRow In dtB.Rows
                        If item("PROVEEDORBD") = CLS_Conf_TransfVirtual.ProveedorBDV.SQLServer Then
                            userServidor = item("USERVIDOR").ToString().Trim()
                            userDatabase = item("UDATABASE").ToString().Trim()
                            uTableSchema = item("UTABLESCHEMA").ToString().Trim()
                            uTable = item("UTABLE").ToString().Trim()
                            TipoBDV = item("PROVEEDORBD")
                        Else
                            userServidor = item("USERVIDOR").ToString().Trim()
                            userDatabase = item("UDATABASE").ToString().Trim()
                            uTable = item("UTABLE").ToString().Trim()
                            serviceName = item("SERVICE_NAME").ToString()
                            uProtocolo = item("PROTOCOLO").ToString().Trim()
                            uPuerto = item("PUERTO").ToString().Trim()
                            uUsuario = item("UUSUARIO").ToString().Trim()
                            TipoBDV = item("PROVEEDORBD")
                        End If
                    Next
                    'Obtener campos
                    CamposText = GetCamposOrigenInsertUpdate(ID_Conf)
                    ' #IMP_V_GM keeps the origin column names, so the UUID filters below use the
                    ' origin column mapped to UUID.
                    Dim UUIDOrigen As String = SqlIdent(GetEntityObjectDET(ID_Conf, New CLS_gMaestraInfo.FieldNames().uuid).Origin_Field)
                    'Insertar
                    lSql = "DECLARE @primeraAct int" & vbNewLine &
                           "DECLARE @Actualizados int" & vbNewLine &
                           "Declare @SegActualizados int" & vbNewLine &
                           String.Format("SELECT @primeraAct = COUNT(UUID) FROM dbENC{0}", BookidDestino) & vbNewLine &
                           String.Format("SELECT {0} into #IMP_V_GM from dbENCV{1} where 1>2", CamposText, BookID_Origen) & vbNewLine &
                           "INSERT #IMP_V_GM " & vbNewLine
                    ' By this point the batch has counted the destination's UUIDs into @primeraAct
                    ' and created #IMP_V_GM with SELECT INTO ... where 1>2; that condition is
                    ' never true, so the temp table gets the origin view's column names and types
                    ' but no rows. CamposText lists origin names, so later fragments address temp
                    ' columns as V.[origin] or BV.[origin]. Building UUIDOrigen throws when no
                    ' detail maps to uuid, because the lookup then returns Nothing. TipoBDV 1
                    ' fills the table through OPENQUERY, quoted the same way as in
                    ' GetBookOrigenDB.
                    If TipoBDV = 1 Then
                        lSql += "SELECT * FROM OPENQUERY([" & SqlIdent(userServidor & "-" & userDatabase) & "],'SELECT " & SqlText(CamposText.Replace("[", "").Replace("]", "")) & " FROM " & SqlText(uUsuario & "." & uTable) & "')" & vbNewLine
                    Else
                        ' Any other provider value reads the four-part name; the SELECT order
                        ' equals the temp table's column order because both come from CamposText.
                        lSql += "SELECT " & CamposText & " FROM [" & SqlIdent(userServidor) & "].[" & SqlIdent(userDatabase) & "].[" & SqlIdent(uTableSchema) & "].[" & SqlIdent(uTable) & "]" & vbNewLine
                    End If
                    ' @primeraAct > 0 means the destination already holds rows, so existing UUIDs
                    ' are updated in place before new ones are inserted; otherwise only inserts
                    ' run.
                    lSql += "IF (@primeraAct>0) BEGIN" & vbNewLine
                    lSql += String.Format("    UPDATE {0} ", DestinoH) & vbNewLine
                    ' GetUpdateCamposDetino supplies the SET list plus the FROM ... INNER JOIN
                    ' #IMP_V_GM on the UUID pair, completing this UPDATE statement.
                    lSql += String.Format("    {0} ", GetUpdateCamposDetino(ID_Conf, DestinoH)) & vbNewLine
                    ' The INSERT column list from GetCamposDetino and the SELECT list from
                    ' GetCamposOrigenInsertUpdate2 pair up by position, and both append Año, Mes,
                    ' AgrupacionId and Cancelado when unmapped.
                    lSql += String.Format("    INSERT {0} ({1})  ", DestinoH, GetCamposDetino(ID_Conf)) & vbNewLine
                    ' NOT IN skips UUIDs already in the destination, so rows just updated are not
                    ' inserted again. If the destination's UUID column holds any NULL, NOT IN
                    ' matches nothing and no row is inserted.
                    lSql += String.Format("    SELECT {0} FROM #IMP_V_GM V where V.[{2}] not in  (select UUID from {1})", GetCamposOrigenInsertUpdate2(ID_Conf), DestinoH, UUIDOrigen) & vbNewLine
                    ' @@RowCount is read right after the INSERT, so @Actualizados counts only
                    ' inserted rows, not updated ones.
                    lSql += "    SET @Actualizados = @@RowCount" & vbNewLine
                    ' New rows are recognised by a NULL or zero NUM_DOC; each gets NUM_DOC copied
                    ' from CVE_ENC, the destination book number and the current login. The WHERE
                    ' matches any row in that state, not only the rows just inserted.
                    lSql += String.Format("    UPDATE {0} Set NUM_DOC = CVE_ENC, CVE_BLOQ ={1},USUARIO ='{2}' WHERE ISNULL(NUM_DOC, 0) = 0", DestinoH, BookidDestino, SqlText(LORVAVEX.PROCNASA.GLOBAL.gUsuario.Login)) & vbNewLine
                    ' The book's folio counter grows by the insert count; e.g. FOL_ACT 100 plus 25
                    ' new rows becomes 125.
                    lSql += String.Format("    UPDATE dbCONF_BLOQ SET FOL_ACT = (FOL_ACT+ @Actualizados) WHERE CVE_BLOQ = {0}", BookidDestino) & vbNewLine
                    lSql = If(lSql, "")
                    ' Error logging is appended inside the same IF block; the fragment is an empty
                    ' string when no detail maps to Errores.
                    lSql += GetErroresFenreVik(ID_Conf)
                    lSql = If(lSql, "")
                    ' Empty destination: every temp row whose UUID is not yet in
                    ' dbENC{BookidDestino} is inserted. Here the NOT IN subquery addresses the
                    ' destination by the dbENC prefix rather than by DestinoH.
                    lSql += "END ELSE BEGIN" & vbNewLine
                    lSql += String.Format("    INSERT {0} ({1})  ", DestinoH, GetCamposDetino(ID_Conf)) & vbNewLine
                    lSql += String.Format("    SELECT {0} FROM #IMP_V_GM V where V.[{2}] not in  (select UUID from dbENC{1})", GetCamposOrigenInsertUpdate2(ID_Conf), BookidDestino, UUIDOrigen) & vbNewLine
                    lSql += "    SET @Actualizados = @@RowCount" & vbNewLine
                    lSql += String.Format("    UPDATE {0} Set NUM_DOC = CVE_ENC, CVE_BLOQ ={1},USUARIO ='{2}' WHERE ISNULL(NUM_DOC, 0) = 0", DestinoH, BookidDestino, SqlText(LORVAVEX.PROCNASA.GLOBAL.gUsuario.Login)) & vbNewLine
                    ' Here FOL_ACT is set to the insert count rather than incremented; e.g. 25
                    ' inserted rows leave it at 25 whatever it held before.
                    lSql += String.Format("    UPDATE dbCONF_BLOQ SET FOL_ACT =  @Actualizados WHERE CVE_BLOQ = {0}", BookidDestino) & vbNewLine
                    lSql = If(lSql, "")
                    lSql += GetErroresFenreVik(ID_Conf)
                    lSql = If(lSql, "")
                    lSql += "END" & vbNewLine
                    ' Dropping #IMP_V_GM matters because the SELECT INTO at the start of the batch
                    ' fails if a table of that name still exists in the session.
                    lSql += "DROP TABLE #IMP_V_GM" & vbNewLine
                    ' The affected-row count from ExecuteNonQuery is discarded; success is
                    ' reported only as True.
                    LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(lSql, LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                    Return True
                Else
                    Return False
                End If
            Catch ex As System.Exception
                Throw New System.Exception(String.Format("CLS_gConf_ImportVirtualDAL.InsertUpdategMaestra: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Comma list of bracketed origin column names, one per detail row including the uuid and
        ''' Errores rows, e.g. " [RFC], [Id]". It shapes #IMP_V_GM, so any origin column a later
        ''' fragment references must be mapped here. No detail rows gives Mid a length of -1, and it
        ''' throws.
        ''' </summary>
        Public Function GetCamposOrigenInsertUpdate(ID As Integer) As String
            Try
                Dim Campos As String = String.Empty
                Dim FN As New CLS_gMaestraInfo.FieldNames

                Dim dt As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} where num_doc={1}", Me.DetailTableName, ID), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)

                For Each r As DataRow In dt.Rows
                    Campos = Campos & " [" & SqlIdent(r("Origin_Field")) & "],"
                Next
                Campos = Mid(Campos, 1, (Campos.Length - 1))
                Return Campos
            Catch ex As System.Exception
                Dim sMsg As String = String.Format("CLS_gConf_ImportVirtualDAL.GetCamposOrigenInsertUpdate: {0}", ex.Message)
                Console.WriteLine(sMsg)
                Throw New System.Exception(sMsg)
            End Try
        End Function
        ''' <summary>
        ''' Builds the SELECT list for the INSERT from #IMP_V_GM (alias V), converting each mapped
        ''' origin value into the destination's form. Output is positional and must line up with
        ''' GetCamposDetino, which lists every non-Errores destination in detail order and appends
        ''' Año, Mes, AgrupacionId and Cancelado in the same order as here. A destination that
        ''' matches no branch below emits nothing here but is still listed there. Both methods rerun
        ''' the same detail query and rely on it returning rows in the same order.
        ''' </summary>
        Public Function GetCamposOrigenInsertUpdate2(ID As Integer) As String
            Try
                Dim Campos As String = String.Empty
                Dim Info As New CLS_GeneralConfigInfo
                Dim BalG As New CLS_GeneralConfigBAL
                Dim FN As New CLS_gMaestraInfo.FieldNames
                Dim FechatoAnalizar As String = String.Empty
                ' The general config decides which date column drives Año and Mes; see
                ' FechatoAnalizar.
                Info = BalG.GetGeneralConfig()
                Dim Aux As String = String.Empty
                Dim TablaAgrupacion = New CLS_MAESTRA().GetHeaderTableName("gAgrupaciones")
                Dim dt As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} where num_doc={1}", Me.DetailTableName, ID), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                Dim dr As DataRow()
                dr = dt.Select(String.Format("Destination_Field='{0}'", FN.Año))
                If dr.Length > 0 Then
                    Aux = dr(0)("Origin_Field")
                Else
                    Aux = String.Empty
                End If
                dr = dt.Select(String.Format("Destination_Field='{0}'", FN.Mes))
                If dr.Length > 0 Then
                    Aux = dr(0)("Origin_Field")
                Else
                    Aux = String.Empty
                End If
                ' Fecha de Timbrado selects the origin column mapped to FechaTimbrado, any other
                ' value the one mapped to FechaFacturacion. The chosen mapping must exist: dr(0)
                ' on an empty result throws IndexOutOfRangeException, which the Catch rewraps.
                If Info.TipoFecha = "Fecha de Timbrado" Then
                    dr = dt.Select(String.Format("Destination_Field='{0}'", FN.FechaTimbrado))
                    FechatoAnalizar = SqlIdent(dr(0)("Origin_Field"))
                Else
                    dr = dt.Select(String.Format("Destination_Field='{0}'", FN.FechaFacturacion))
                    FechatoAnalizar = SqlIdent(dr(0)("Origin_Field"))
                End If

                For Each r As DataRow In dt.Rows
                    If r("Destination_Field").ToString = FN.Origen Then
                        ' Origin values PROVEEDOR and ACREEDOR both become Proveedores, CLIENTE
                        ' becomes Clientes, and anything else passes through unchanged; matching
                        ' follows the server collation.
                        Campos = Campos & "CASE " &
                                        "WHEN V.[" & SqlIdent(r("Origin_Field")) & "]='PROVEEDOR' THEN  'Proveedores' " &
                                        "WHEN V.[" & SqlIdent(r("Origin_Field")) & "] ='CLIENTE' THEN 'Clientes' " &
                                        "WHEN V.[" & SqlIdent(r("Origin_Field")) & "] ='ACREEDOR' THEN 'Proveedores' " &
                                        "ELSE V.[" & SqlIdent(r("Origin_Field")) & "] END,"

                    ElseIf r("Destination_Field").ToString = FN.TipoComprobante Then
                        ' Codes I, E, P and T become ingreso, egreso, pago and traslado; the CASE
                        ' has no ELSE, so any other code inserts NULL.
                        Campos = Campos & "CASE " &
                                        "WHEN V.[" & SqlIdent(r("Origin_Field")) & "]='I' THEN  'ingreso' " &
                                        "WHEN V.[" & SqlIdent(r("Origin_Field")) & "] ='E' THEN 'egreso' " &
                                        "WHEN V.[" & SqlIdent(r("Origin_Field")) & "] ='P' THEN 'pago' " &
                                        "WHEN V.[" & SqlIdent(r("Origin_Field")) & "]='T' then 'traslado' END,"

                    ElseIf r("Destination_Field").ToString = FN.FechaCambioEstatus Or
                        r("Destination_Field").ToString = FN.FechaCancelacion Or
                        r("Destination_Field").ToString = FN.FechaUltSAT Or
                         r("Destination_Field").ToString = FN.FechaFacturacion Or
                        r("Destination_Field").ToString = FN.FechaGeneracionPoliza Or
                        r("Destination_Field").ToString = FN.FechaIniSAT Or
                         r("Destination_Field").ToString = FN.FechaPago Or
                          r("Destination_Field").ToString = FN.FechaTimbrado Then
                        ' Dates are written as text in style 120, the 19-character yyyy-mm-dd
                        ' hh:mi:ss form, which is why VARCHAR(19) fits exactly.
                        Campos = Campos & "CONVERT(VARCHAR(19), V.[" & SqlIdent(r("Origin_Field")) & "], 120),"
                    ElseIf r("Destination_Field").ToString = FN.Iva Or
                             r("Destination_Field").ToString = FN.Subtotal Or
                              r("Destination_Field").ToString = FN.Total Or
                               r("Destination_Field").ToString = FN.TipoDeCambio Or
                                r("Destination_Field").ToString = FN.Descuento Or
                                r("Destination_Field").ToString = FN.ISHImporte Or
                                r("Destination_Field").ToString = FN.ISHPorcentaje Or
                                r("Destination_Field").ToString = FN.MontoPago Or
                                r("Destination_Field").ToString = FN.PolizaGenerada Or
                               r("Destination_Field").ToString = FN.IdPDF Or
                                r("Destination_Field").ToString = FN.IsValid Or
                              r("Destination_Field").ToString = FN.CanceladoContabilizado Or
                             r("Destination_Field").ToString = FN.Sucursal Then
                        ' Numeric and flag destinations turn NULL into 0.
                        Campos = Campos & "ISNULL(V.[" & SqlIdent(r("Origin_Field")) & "],0),"
                    ElseIf r("Destination_Field").ToString = FN.Folio Or
                             r("Destination_Field").ToString = FN.RFCEmisor Or
                              r("Destination_Field").ToString = FN.RazonSocialEmisor Or
                                r("Destination_Field").ToString = FN.RFCReceptor Or
                                r("Destination_Field").ToString = FN.RazonSocialReceptor Or
                               r("Destination_Field").ToString = FN.Serie Or
                             r("Destination_Field").ToString = FN.uuid Or
                            r("Destination_Field").ToString = FN.XML Or
                          r("Destination_Field").ToString = FN.Moneda Or
                         r("Destination_Field").ToString = FN.Informacion Or
                         r("Destination_Field").ToString = FN.ClaveNomina Or
                        r("Destination_Field").ToString = FN.TipoNomina Or
                         r("Destination_Field").ToString = FN.PeriodicidadPago Or
                         r("Destination_Field").ToString = FN.AcuseCancelado Or
                        r("Destination_Field").ToString = FN.Version Or
                        r("Destination_Field").ToString = FN.FormaDePago Or
                        r("Destination_Field").ToString = FN.MetodoDePago Or
                        r("Destination_Field").ToString = FN.TipoNomina Or
                        r("Destination_Field").ToString = FN.EstatusSAT Or
                         r("Destination_Field").ToString = FN.LugarExpedicion Then
                        ' Text destinations, uuid included, are copied unchanged, NULLs kept.
                        Campos = Campos & "V.[" & SqlIdent(r("Origin_Field")) & "],"

                    ElseIf r("Destination_Field").ToString = FN.Año Then
                        ' Año is derived from the chosen date column, never copied from the origin
                        ' column mapped to Año, so a mapping for Año only fixes its position in
                        ' the list.
                        Campos = Campos & String.Format(" YEAR(CONVERT(VARCHAR(19), V.[{0}], 120)),", FechatoAnalizar)
                    ElseIf r("Destination_Field").ToString = FN.Mes Then
                        ' Mes yields the Spanish month name of the chosen date; e.g. month 5 gives
                        ' Mayo. The first WHEN tests MONTH on the raw column and the rest test it
                        ' on the style-120 text, which gives the same month number. As with Año,
                        ' the origin column mapped to Mes is not read.
                        Campos = Campos & String.Format(" CASE WHEN MONTH (V.[{1}])=1 THEN 'Enero' ", FN.Mes, FechatoAnalizar)
                        Campos = Campos & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),V.[{0}], 120))=2 THEN 'Febrero' ", FechatoAnalizar)
                        Campos = Campos & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),V.[{0}], 120))=3 THEN 'Marzo' ", FechatoAnalizar)
                        Campos = Campos & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),V.[{0}], 120))=4 THEN 'Abril' ", FechatoAnalizar)
                        Campos = Campos & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),V.[{0}], 120))=5 THEN 'Mayo' ", FechatoAnalizar)
                        Campos = Campos & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),V.[{0}], 120))=6 THEN 'Junio' ", FechatoAnalizar)
                        Campos = Campos & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),V.[{0}], 120))=7 THEN 'Julio' ", FechatoAnalizar)
                        Campos = Campos & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),V.[{0}], 120))=8 THEN 'Agosto' ", FechatoAnalizar)
                        Campos = Campos & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),V.[{0}], 120))=9 THEN 'Septiembre' ", FechatoAnalizar)
                        Campos = Campos & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),V.[{0}], 120))=10 THEN 'Octubre' ", FechatoAnalizar)
                        Campos = Campos & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),V.[{0}], 120))=11 THEN 'Noviembre' ", FechatoAnalizar)
                        Campos = Campos & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),V.[{0}], 120))=12 THEN 'Diciembre' ", FechatoAnalizar)
                        Campos = Campos & " END,"
                    ElseIf r("Destination_Field").ToString = FN.AgrupacionId Then
                        ' The grouping id is looked up per row as the TOP 1 NUM_DOC of the
                        ' gAgrupaciones header table whose ORIGEN and TipoComprobante match this
                        ' row's mapped values and whose Nombre is Sin clasificar. It reads the
                        ' Origen and TipoComprobante mappings, and dr(0) throws when either is
                        ' missing. When no grouping row matches, the subquery yields NULL; without
                        ' ORDER BY, TOP 1 takes whichever match the server returns first.
                        dr = dt.Select(String.Format("Destination_Field='{0}'", FN.Origen))
                        Campos = Campos & String.Format(" (SELECT TOP 1 NUM_DOC from {1} WHERE ORIGEN=CASE ", FN.AgrupacionId, TablaAgrupacion)
                        Campos = Campos & String.Format("	WHEN V.[{0}] = 'PROVEEDOR' THEN 'Proveedores' ", SqlIdent(dr(0)("Origin_Field")))
                        Campos = Campos & String.Format("	WHEN V.[{0}] = 'CLIENTE'   THEN 'Clientes' ", SqlIdent(dr(0)("Origin_Field")))
                        Campos = Campos & String.Format("	WHEN V.[{0}] = 'ACREEDOR'  THEN 'Proveedores' ", SqlIdent(dr(0)("Origin_Field")))
                        Campos = Campos & String.Format(" END {0}", vbNewLine)
                        Campos = Campos & String.Format(" AND TipoComprobante=CASE ")

                        dr = dt.Select(String.Format("Destination_Field='{0}'", FN.TipoComprobante))
                        Campos = Campos & String.Format("	WHEN V.[{0}] = 'I' THEN 'ingreso' ", SqlIdent(dr(0)("Origin_Field")))
                        Campos = Campos & String.Format("	WHEN V.[{0}] = 'E' THEN 'egreso' ", SqlIdent(dr(0)("Origin_Field")))
                        Campos = Campos & String.Format("	WHEN V.[{0}] = 'P' THEN 'pago' ", SqlIdent(dr(0)("Origin_Field")))
                        Campos = Campos & String.Format("	WHEN V.[{0}] = 'T' THEN 'traslado' ", SqlIdent(dr(0)("Origin_Field")))

                        Campos = Campos & String.Format(" END AND Nombre ='Sin clasificar'),")
                    ElseIf r("Destination_Field").ToString = FN.Cancelado Then
                        ' VIGENTE gives 0, CANCELADO gives 1, and anything else, NULL included,
                        ' gives 0.
                        Campos = Campos & String.Format(" CASE WHEN V.[{0}]='VIGENTE' THEN 0 WHEN V.[{0}]='CANCELADO' THEN 1 ELSE 0 END,", SqlIdent(r("Origin_Field")))
                    End If
                Next
                ' Unmapped Año, Mes and AgrupacionId are appended after the mapped columns, in
                ' that order, with the same expressions; GetCamposDetino appends their column
                ' names in the same order.
                dr = dt.Select(String.Format("Destination_Field='{0}'", FN.Año))
                If dr.Length = 0 Then
                    Campos = Campos & String.Format(" YEAR(CONVERT(VARCHAR(19), V.[{0}], 120)),", FechatoAnalizar)
                End If
                dr = dt.Select(String.Format("Destination_Field='{0}'", FN.Mes))
                If dr.Length = 0 Then
                    Campos = Campos & String.Format(" CASE WHEN MONTH (V.[{1}])=1 THEN 'Enero' ", FN.Mes, FechatoAnalizar)
                    Campos = Campos & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),V.[{0}], 120))=2 THEN 'Febrero' ", FechatoAnalizar)
                    Campos = Campos & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),V.[{0}], 120))=3 THEN 'Marzo' ", FechatoAnalizar)
                    Campos = Campos & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),V.[{0}], 120))=4 THEN 'Abril' ", FechatoAnalizar)
                    Campos = Campos & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),V.[{0}], 120))=5 THEN 'Mayo' ", FechatoAnalizar)
                    Campos = Campos & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),V.[{0}], 120))=6 THEN 'Junio' ", FechatoAnalizar)
                    Campos = Campos & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),V.[{0}], 120))=7 THEN 'Julio' ", FechatoAnalizar)
                    Campos = Campos & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),V.[{0}], 120))=8 THEN 'Agosto' ", FechatoAnalizar)
                    Campos = Campos & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),V.[{0}], 120))=9 THEN 'Septiembre' ", FechatoAnalizar)
                    Campos = Campos & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),V.[{0}], 120))=10 THEN 'Octubre' ", FechatoAnalizar)
                    Campos = Campos & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),V.[{0}], 120))=11 THEN 'Noviembre' ", FechatoAnalizar)
                    Campos = Campos & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),V.[{0}], 120))=12 THEN 'Diciembre' ", FechatoAnalizar)
                    Campos = Campos & " END,"
                End If
                dr = dt.Select(String.Format("Destination_Field='{0}'", FN.AgrupacionId))
                If dr.Length = 0 Then
                    ' Even with AgrupacionId unmapped, this lookup still reads the Origen and
                    ' TipoComprobante mappings, so those two must exist for any import to build.
                    dr = dt.Select(String.Format("Destination_Field='{0}'", FN.Origen))
                    Campos = Campos & String.Format(" (SELECT TOP 1 NUM_DOC from {1} WHERE ORIGEN=CASE ", FN.AgrupacionId, TablaAgrupacion)

                    Campos = Campos & String.Format("	WHEN V.[{0}] = 'PROVEEDOR' THEN 'Proveedores' ", SqlIdent(dr(0)("Origin_Field")))
                    Campos = Campos & String.Format("	WHEN V.[{0}] = 'CLIENTE'   THEN 'Clientes' ", SqlIdent(dr(0)("Origin_Field")))
                    Campos = Campos & String.Format("	WHEN V.[{0}] = 'ACREEDOR'  THEN 'Proveedores' ", SqlIdent(dr(0)("Origin_Field")))

                    Campos = Campos & String.Format(" END")
                    Campos = Campos & String.Format(" AND TipoComprobante=CASE")

                    dr = dt.Select(String.Format("Destination_Field='{0}' ", FN.TipoComprobante))
                    Campos = Campos & String.Format("	WHEN V.[{0}] = 'I' THEN 'ingreso' ", SqlIdent(dr(0)("Origin_Field")))
                    Campos = Campos & String.Format("	WHEN V.[{0}] = 'E' THEN 'egreso' ", SqlIdent(dr(0)("Origin_Field")))
                    Campos = Campos & String.Format("	WHEN V.[{0}] = 'P' THEN 'pago' ", SqlIdent(dr(0)("Origin_Field")))
                    Campos = Campos & String.Format("	WHEN V.[{0}] = 'T' THEN 'traslado' ", SqlIdent(dr(0)("Origin_Field")))

                    Campos = Campos & String.Format(" END AND Nombre ='Sin clasificar'),")
                End If
                ' An unmapped Cancelado is inserted as the literal 0.
                dr = dt.Select(String.Format("Destination_Field='{0}'", FN.Cancelado))
                If dr.Length = 0 Then
                    Campos = Campos & String.Format("0,")
                End If
                ' Every fragment ends with a comma, so dropping the last character leaves a valid
                ' list; the fallbacks above keep it from being empty once execution gets this far.
                Campos = Mid(Campos, 1, (Campos.Length - 1))
                Return Campos
            Catch ex As System.Exception
                Dim sMsg As String = String.Format("CLS_gConf_ImportVirtualDAL.GetCamposOrigenInsertUpdate: {0}", ex.Message)
                Console.WriteLine(sMsg)
                Throw New System.Exception(sMsg)
            End Try
        End Function
        ''' <summary>
        ''' Builds the tail of the UPDATE on the destination: a SET list from #IMP_V_GM rows (alias
        ''' BV), then FROM BookDestino GM INNER JOIN #IMP_V_GM BV on the destination uuid column
        ''' equal to its mapped origin column. The conversions mirror GetCamposOrigenInsertUpdate2
        ''' but as [destination]=expression assignments. The uuid mapping serves only as the join
        ''' key and is never assigned, and Errores is skipped. The text only works inside the
        ''' InsertUpdategMaestra batch.
        ''' </summary>
        Public Function GetUpdateCamposDetino(ID As Integer, BookDestino As String) As String
            Try
                Dim FN As New CLS_gMaestraInfo.FieldNames
                Dim Update As String = String.Empty
                Dim dt As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} where num_doc={1}", Me.DetailTableName, ID), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                Dim Info As New CLS_GeneralConfigInfo
                Dim BalG As New CLS_GeneralConfigBAL
                Dim CampoKey As String = String.Empty
                Dim CampoKeyO As String = String.Empty
                Dim FechatoAnalizar As String = String.Empty
                Dim TablaAgrupacion = New CLS_MAESTRA().GetHeaderTableName("gAgrupaciones")
                Info = BalG.GetGeneralConfig()
                Dim dr As DataRow()

                ' Same date choice as the insert list, with the same requirement that the chosen
                ' date mapping exists.
                If Info.TipoFecha = "Fecha de Timbrado" Then
                    dr = dt.Select(String.Format("Destination_Field='{0}'", FN.FechaTimbrado))
                    FechatoAnalizar = SqlIdent(dr(0)("Origin_Field"))
                Else
                    dr = dt.Select(String.Format("Destination_Field='{0}'", FN.FechaFacturacion))
                    FechatoAnalizar = SqlIdent(dr(0)("Origin_Field"))
                End If
                Update = Update & "SET "
                For Each item As DataRow In dt.Rows
                    ' CampoKey ends up as the destination uuid name and CampoKeyO as its origin
                    ' column; without a uuid mapping both stay empty and the join renders as GM.[]
                    ' = BV.[].
                    If item("Destination_Field").ToString = FN.uuid Then
                        CampoKey = item("Destination_Field").ToString
                        CampoKeyO = item("Origin_Field").ToString
                    ElseIf item("Destination_Field").ToString = CampoErrores Then
                    ElseIf item("Destination_Field").ToString = FN.FechaCambioEstatus Or
                        item("Destination_Field").ToString = FN.FechaCancelacion Or
                        item("Destination_Field").ToString = FN.FechaUltSAT Or
                         item("Destination_Field").ToString = FN.FechaFacturacion Or
                        item("Destination_Field").ToString = FN.FechaGeneracionPoliza Or
                        item("Destination_Field").ToString = FN.FechaIniSAT Or
                         item("Destination_Field").ToString = FN.FechaPago Or
                          item("Destination_Field").ToString = FN.FechaTimbrado Then
                        Update = Update & String.Format(" [{0}]= CONVERT(VARCHAR(19),  BV.[{1}], 120),", SqlIdent(item("Destination_Field")), SqlIdent(item("Origin_Field")))
                    ElseIf item("Destination_Field").ToString = FN.Origen Then
                        ' Origin names are spliced into the format string itself, so { and } are
                        ' doubled to keep String.Format from reading them as placeholders; e.g. a
                        ' column a{1} becomes a{{1}} and prints as a{1}. The value mapping matches
                        ' the insert side.
                        Update = Update & String.Format("  [{0}]=" &
                                        "CASE " &
                                        "WHEN BV.[" & SqlIdent(item("Origin_Field")).Replace("{", "{{").Replace("}", "}}") & "]='PROVEEDOR' THEN  'Proveedores' " &
                                        "WHEN BV.[" & SqlIdent(item("Origin_Field")).Replace("{", "{{").Replace("}", "}}") & "] ='CLIENTE' THEN 'Clientes' " &
                                        "WHEN BV.[" & SqlIdent(item("Origin_Field")).Replace("{", "{{").Replace("}", "}}") & "] ='ACREEDOR' THEN 'Proveedores' " &
                                        "ELSE BV.[" & SqlIdent(item("Origin_Field")).Replace("{", "{{").Replace("}", "}}") & "] END," &
                                        "", SqlIdent(item("Destination_Field")))

                    ElseIf item("Destination_Field").ToString = FN.TipoComprobante Then
                        ' Same code mapping as the insert; with no ELSE, an unknown code sets the
                        ' column to NULL on update.
                        Update = Update & String.Format(" [{0}]=" &
                                        "CASE WHEN BV.[" & SqlIdent(item("Origin_Field")).Replace("{", "{{").Replace("}", "}}") & "]='I' THEN  'ingreso' " &
                                        "WHEN BV.[" & SqlIdent(item("Origin_Field")).Replace("{", "{{").Replace("}", "}}") & "] ='E' THEN 'egreso' " &
                                        "WHEN BV.[" & SqlIdent(item("Origin_Field")).Replace("{", "{{").Replace("}", "}}") & "] ='P' THEN 'pago' " &
                                        "WHEN BV.[" & SqlIdent(item("Origin_Field")).Replace("{", "{{").Replace("}", "}}") & "]='T' then 'traslado' " &
                                        "END," &
                                        "", SqlIdent(item("Destination_Field")))
                    ElseIf item("Destination_Field").ToString = FN.Año Then
                        ' As on insert, Año and Mes are recomputed from the chosen date column, so
                        ' every update overwrites the stored values.
                        Update = Update & String.Format(" [{0}]=YEAR(CONVERT(VARCHAR(19), BV.[{1}], 120)),", FN.Año, FechatoAnalizar)
                    ElseIf item("Destination_Field").ToString = FN.Mes Then
                        Update = Update & String.Format(" [{0}]=CASE WHEN MONTH (BV.[{1}])=1 THEN 'Enero' ", FN.Mes, FechatoAnalizar)
                        Update = Update & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),BV.[{0}], 120))=2 THEN 'Febrero' ", FechatoAnalizar)
                        Update = Update & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),BV.[{0}], 120))=3 THEN 'Marzo' ", FechatoAnalizar)
                        Update = Update & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),BV.[{0}], 120))=4 THEN 'Abril' ", FechatoAnalizar)
                        Update = Update & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),BV.[{0}], 120))=5 THEN 'Mayo' ", FechatoAnalizar)
                        Update = Update & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),BV.[{0}], 120))=6 THEN 'Junio' ", FechatoAnalizar)
                        Update = Update & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),BV.[{0}], 120))=7 THEN 'Julio' ", FechatoAnalizar)
                        Update = Update & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),BV.[{0}], 120))=8 THEN 'Agosto' ", FechatoAnalizar)
                        Update = Update & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),BV.[{0}], 120))=9 THEN 'Septiembre' ", FechatoAnalizar)
                        Update = Update & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),BV.[{0}], 120))=10 THEN 'Octubre' ", FechatoAnalizar)
                        Update = Update & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),BV.[{0}], 120))=11 THEN 'Noviembre' ", FechatoAnalizar)
                        Update = Update & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),BV.[{0}], 120))=12 THEN 'Diciembre' ", FechatoAnalizar)
                        Update = Update & " END,"

                    ElseIf item("Destination_Field").ToString = FN.AgrupacionId Then
                        dr = dt.Select(String.Format("Destination_Field='{0}'", FN.Origen))
                        ' Same grouping lookup as the insert list, evaluated again for each
                        ' updated row.
                        Update = Update & String.Format(" [{0}]=(SELECT TOP 1 NUM_DOC from {1} WHERE ORIGEN=CASE", FN.AgrupacionId, TablaAgrupacion)
                        Update = Update & String.Format("	WHEN BV.[{0}] = 'PROVEEDOR' THEN 'Proveedores' ", SqlIdent(dr(0)("Origin_Field")))
                        Update = Update & String.Format("	WHEN BV.[{0}] = 'CLIENTE'   THEN 'Clientes' ", SqlIdent(dr(0)("Origin_Field")))
                        Update = Update & String.Format("	WHEN BV.[{0}] = 'ACREEDOR'  THEN 'Proveedores' ", SqlIdent(dr(0)("Origin_Field")))
                        Update = Update & String.Format(" END") & vbNewLine
                        Update = Update & String.Format(" AND TipoComprobante=CASE")
                        dr = dt.Select(String.Format("Destination_Field='{0}'", FN.TipoComprobante))
                        Update = Update & String.Format("	WHEN BV.[{0}] = 'I' THEN 'ingreso' ", SqlIdent(dr(0)("Origin_Field")))
                        Update = Update & String.Format("	WHEN BV.[{0}] = 'E' THEN 'egreso' ", SqlIdent(dr(0)("Origin_Field")))
                        Update = Update & String.Format("	WHEN BV.[{0}] = 'P' THEN 'pago' ", SqlIdent(dr(0)("Origin_Field")))
                        Update = Update & String.Format("	WHEN BV.[{0}] = 'T' THEN 'traslado'", SqlIdent(dr(0)("Origin_Field")))

                        Update = Update & String.Format(" END AND Nombre ='Sin clasificar'),")
                    ElseIf item("Destination_Field").ToString = FN.Cancelado Then
                        ' An unmapped or unknown status still writes 0, since the CASE ends in
                        ' ELSE 0.
                        Update = Update & String.Format("[{0}] = CASE WHEN BV.[{1}]='VIGENTE' THEN 0 WHEN BV.[{1}]='CANCELADO' THEN 1 ELSE 0 END,", FN.Cancelado, SqlIdent(item("Origin_Field")))
                    Else
                        ' Every other mapping, numeric destinations included, is copied as is with
                        ' no ISNULL, so a NULL origin value writes NULL on update where the insert
                        ' list would write 0.
                        Update = Update & String.Format(" [{0}]=BV.[{1}],", SqlIdent(item("Destination_Field")), SqlIdent(item("Origin_Field")))
                    End If
                Next
                ' Unmapped Año, Mes and AgrupacionId get the same computed assignments as their
                ' mapped forms, so they are refreshed on each update.
                dr = dt.Select(String.Format("Destination_Field='{0}'", FN.Año))
                If dr.Length = 0 Then
                    Update = Update & String.Format(" [{0}]=YEAR(CONVERT(VARCHAR(19), BV.[{1}], 120)),", FN.Año, FechatoAnalizar)
                End If
                dr = dt.Select(String.Format("Destination_Field='{0}'", FN.Mes))
                If dr.Length = 0 Then
                    Update = Update & String.Format(" [{0}]=CASE WHEN MONTH (BV.[{1}])=1 THEN 'Enero' ", FN.Mes, FechatoAnalizar)
                    Update = Update & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),BV.[{0}], 120))=2 THEN 'Febrero' ", FechatoAnalizar)
                    Update = Update & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),BV.[{0}], 120))=3 THEN 'Marzo' ", FechatoAnalizar)
                    Update = Update & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),BV.[{0}], 120))=4 THEN 'Abril' ", FechatoAnalizar)
                    Update = Update & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),BV.[{0}], 120))=5 THEN 'Mayo' ", FechatoAnalizar)
                    Update = Update & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),BV.[{0}], 120))=6 THEN 'Junio' ", FechatoAnalizar)
                    Update = Update & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),BV.[{0}], 120))=7 THEN 'Julio' ", FechatoAnalizar)
                    Update = Update & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),BV.[{0}], 120))=8 THEN 'Agosto' ", FechatoAnalizar)
                    Update = Update & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),BV.[{0}], 120))=9 THEN 'Septiembre' ", FechatoAnalizar)
                    Update = Update & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),BV.[{0}], 120))=10 THEN 'Octubre' ", FechatoAnalizar)
                    Update = Update & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),BV.[{0}], 120))=11 THEN 'Noviembre' ", FechatoAnalizar)
                    Update = Update & String.Format(" WHEN MONTH (CONVERT(VARCHAR(19),BV.[{0}], 120))=12 THEN 'Diciembre' ", FechatoAnalizar)
                    Update = Update & " END,"
                End If
                dr = dt.Select(String.Format("Destination_Field='{0}'", FN.AgrupacionId))


                If dr.Length = 0 Then
                    dr = dt.Select(String.Format("Destination_Field='{0}'", FN.Origen))
                    Update = Update & String.Format(" [{0}]=(SELECT TOP 1 NUM_DOC from {1} WHERE ORIGEN=CASE", FN.AgrupacionId, TablaAgrupacion) & vbNewLine

                    Update = Update & String.Format("	WHEN BV.[{0}] = 'PROVEEDOR' THEN 'Proveedores' ", SqlIdent(dr(0)("Origin_Field")))
                    Update = Update & String.Format("	WHEN BV.[{0}] = 'CLIENTE'   THEN 'Clientes' ", SqlIdent(dr(0)("Origin_Field")))
                    Update = Update & String.Format("	WHEN BV.[{0}] = 'ACREEDOR'  THEN 'Proveedores' ", SqlIdent(dr(0)("Origin_Field")))
                    Update = Update & String.Format(" END") & vbNewLine
                    Update = Update & String.Format(" AND TipoComprobante=CASE") & vbNewLine
                    dr = dt.Select(String.Format("Destination_Field='{0}'", FN.TipoComprobante))
                    Update = Update & String.Format("	WHEN BV.[{0}] = 'I' THEN 'ingreso' ", SqlIdent(dr(0)("Origin_Field")))
                    Update = Update & String.Format("	WHEN BV.[{0}] = 'E' THEN 'egreso' ", SqlIdent(dr(0)("Origin_Field")))
                    Update = Update & String.Format("	WHEN BV.[{0}] = 'P' THEN 'pago' ", SqlIdent(dr(0)("Origin_Field")))
                    Update = Update & String.Format("	WHEN BV.[{0}] = 'T' THEN 'traslado'", SqlIdent(dr(0)("Origin_Field")))
                    Update = Update & String.Format(" END AND Nombre ='Sin clasificar'),")
                End If
                dr = dt.Select(String.Format("Destination_Field='{0}'", FN.Cancelado))
                If dr.Length = 0 Then
                    ' An unmapped Cancelado is written as 0 on every update, overwriting whatever
                    ' the destination row held.
                    Update = Update & String.Format("[{0}] = 0,", FN.Cancelado)
                End If
                ' The audit columns always come last, which is why each earlier assignment ends
                ' with a comma and no trim is needed.
                Update = Update & String.Format("FHA_CAMBIO =getdate(), ULTIMOUSR ='{0}'", SqlText(LORVAVEX.PROCNASA.GLOBAL.gUsuario.Login)) & vbNewLine
                ' The WHERE repeats the join condition and adds no further filter.
                Update = Update & String.Format("    FROM {0} GM INNER JOIN #IMP_V_GM BV ON GM.[{1}] = BV.[{2}] WHERE GM.[{1}] = BV.[{2}]", BookDestino, SqlIdent(CampoKey), SqlIdent(CampoKeyO))
                Return Update
            Catch ex As System.Exception
                Dim sMsg As String = String.Format("CLS_gConf_ImportVirtualDAL.GetCamposOrigen: {0}", ex.Message)
                Console.WriteLine(sMsg)
                Throw New System.Exception(sMsg)
            End Try
        End Function
        ''' <summary>
        ''' Builds the INSERT column list: every mapped destination except Errores, in detail order,
        ''' then Año, Mes, AgrupacionId and Cancelado when absent, matching the order in which
        ''' GetCamposOrigenInsertUpdate2 appends their values.
        ''' </summary>
        Public Function GetCamposDetino(ID As Integer) As String
            Try
                Dim FN As New CLS_gMaestraInfo.FieldNames
                Dim Campos As String = String.Empty
                Dim dt As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} where num_doc={1}", Me.DetailTableName, ID), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                'Validar Año, Mes, Agrupación Cancelado
                For Each item As DataRow In dt.Rows
                    If item("Destination_Field") <> CampoErrores Then
                        Campos = Campos & "[" & SqlIdent(item("Destination_Field")) & "],"
                    End If
                Next
                ' These three tests search the whole list text, so a mapped destination whose name
                ' merely contains the Año, Mes or AgrupacionId text also counts as present; only
                ' Cancelado is checked with its brackets, so it must match as a whole name.
                If Campos.Contains(FN.Año) = False Then
                    Campos = Campos & "[" & FN.Año & "],"
                End If
                If Campos.Contains(FN.Mes) = False Then
                    Campos = Campos & "[" & FN.Mes & "],"
                End If
                If Campos.Contains(FN.AgrupacionId) = False Then
                    Campos = Campos & "[" & FN.AgrupacionId & "],"
                End If
                If Campos.Contains("[" & FN.Cancelado & "]") = False Then
                    Campos = Campos & "[" & FN.Cancelado & "],"
                End If
                ' The list is never empty here, so trimming the trailing comma cannot hit a
                ' negative length.
                Campos = Mid(Campos, 1, (Campos.Length - 1))
                Return Campos
            Catch ex As System.Exception
                Dim sMsg As String = String.Format("CLS_gConf_ImportVirtualDAL.GetCamposOrigen: {0}", ex.Message)
                Console.WriteLine(sMsg)
                Throw New System.Exception(sMsg)
            End Try
        End Function

        Public Function DeleteDET(ByVal Id As Integer, IdDET As Integer) As Integer
            Dim Filas As Integer = 0
            Dim lSql As String = String.Format("UPDATE {0} SET NUM_DOC = NUM_DOC * -1 WHERE NUM_DOC = {1} and idDet={2}; SELECT @@RowCount ", Me.DetailTableName, Id, IdDET)
            Filas = CInt(LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteScalar(lSql, Me.ConnectionString))
            Return Filas
        End Function

        ''' <summary>
        ''' Despite the parameter name, the filter is on Destination_Field, so pass a destination
        ''' column name; InsertUpdategMaestra passes the uuid field name to learn which origin
        ''' column carries the UUID. With several matches the last row in query order wins. With
        ''' none, Nothing is returned, and a caller that dereferences the result throws.
        ''' </summary>
        Public Function GetEntityObjectDET(ByVal Id As Integer, CampoOrigen As String) As CLS_gConf_ImportVirtualDETInfo

            Try
                Dim sSQL As String = String.Format("SELECT * FROM {0} WHERE NUM_DOC = {1} AND NUM_DOC > 0 and Destination_Field='{2}'", Me.DetailTableName, Id, SqlText(CampoOrigen))
                Dim dt As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(sSQL, Me.ConnectionString)

                Dim infoResult As New CLS_gConf_ImportVirtualDETInfo()
                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    For Each row As DataRow In dt.Rows
                        infoResult = GetEntityObjectDET(row)

                    Next
                    Return infoResult
                Else
                    Return Nothing
                End If
            Catch ex As System.Exception
                Dim sMsg As String = String.Format("CLS_gConf_ImportVirtualDAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(sMsg)
                Throw New System.Exception(sMsg)
            End Try

        End Function

        Public Function GetErroresFenreVik(ID As Integer) As String
            Try
                Dim FN As New CLS_gMaestraInfo.FieldNames
                Dim gMaestraObservaciones = New CLS_MAESTRA().GetHeaderTableName("gMaestraObservaciones")
                Dim infBook As New CLS_BookInfo
                Dim BO As New CLS_Book
                ' MO is the observations book's id, used as CVE_BLOQ on its new rows and to select
                ' its dbCONF_BLOQ counter.
                Dim MO As Integer = BO.GetBook("gMaestraObservaciones").Id
                Dim dt As DataTable = LORVAVEX.PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} where num_doc={1}", Me.DetailTableName, ID), LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
                Dim Lsql As String = String.Empty
                Dim dr As DataRow()
                For Each item As DataRow In dt.Rows
                    If item("Destination_Field") = CampoErrores Then
                        ' The UUID's origin column must be mapped, or dr(0) throws.
                        dr = dt.Select(String.Format("Destination_Field='{0}'", FN.uuid))
                        Lsql = Lsql & String.Format("INSERT {0} ([UUID],[Observaciones1])  ", gMaestraObservaciones) & vbNewLine
                        ' Under the default ANSI_NULLS setting a NULL status fails both <> tests,
                        ' so rows with no status are not logged.
                        Lsql = Lsql & String.Format("SELECT V.[{0}],V.[{1}] FROM #IMP_V_GM  V where  V.[{1}]<>'ACEPTADA' and  V.[{1}]<>'VIGENTE'", SqlIdent(dr(0)("Origin_Field")), SqlIdent(item("Origin_Field")), gMaestraObservaciones) & vbNewLine
                        Lsql = Lsql & "SET @SegActualizados = @@RowCount" & vbNewLine
                        Lsql = Lsql & String.Format("UPDATE {0} Set NUM_DOC = CVE_ENC, CVE_BLOQ ={1},USUARIO ='{2}' WHERE ISNULL(NUM_DOC, 0) = 0", gMaestraObservaciones, MO, SqlText(LORVAVEX.PROCNASA.GLOBAL.gUsuario.Login)) & vbNewLine
                        ' FOL_ACT is overwritten with this run's count, not incremented; e.g. 3
                        ' logged rows leave it at 3.
                        Lsql = Lsql & String.Format("UPDATE dbCONF_BLOQ SET FOL_ACT =  @SegActualizados WHERE CVE_BLOQ = {0}", MO) & vbNewLine
                    End If
                Next


                Return Lsql
            Catch ex As System.Exception
                Dim sMsg As String = String.Format("CLS_gConf_ImportVirtualDAL.GetErroresFenreVik: {0}", ex.Message)
                Console.WriteLine(sMsg)
                Throw New System.Exception(sMsg)
            End Try
        End Function
#End Region


#End Region

    End Class

End Namespace
