' Saves and reads addenda records in the book eFact_Addendas, keyed by num_doc and looked up
' mostly by RFC and TipoComprobante. Insert and Update turn a CLS_AddendaInfo into a list of
' column/value pairs and hand it to Functions. The read methods ask CLS_MAESTRA for the book's
' header table name, build SQL text against that table and map each row back through
' GetEntityObject. Every read query keeps only rows with num_doc above zero.
' AlterTableFieldAddenda changes the AddendaXmlFile column type in place and does nothing once the
' column is no longer nvarchar.
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects


Namespace DataLayer
    ''' <summary>
    ''' Each method that reaches the database reads the inherited ConnectionString, so it must be
    ''' set first. Insert and Update pass it to Functions, and the read and schema methods pass it
    ''' to a new CLS_MAESTRA and to SqlHelper.
    ''' </summary>
    Public Class CLS_AddendaDAO
        Inherits CLS_BaseDataObject
        'LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer.CLS_AddendaDAO
        Public Const BookName As String = "eFact_Addendas"

        Public Function Insert(ByVal AddendaInfo As CLS_AddendaInfo) As Integer
            Try
                ' The column names here must match the header table's columns. Text fields use the
                ' CLS_FieldValues default type, while numeric and logical fields are tagged
                ' Numeric or LogType.
                Dim HeaderFields As New List(Of CLS_FieldValues)
                HeaderFields.Add(New CLS_FieldValues("RFC", AddendaInfo.Rfc))
                HeaderFields.Add(New CLS_FieldValues("NombreComercial", AddendaInfo.NombreComercial))
                HeaderFields.Add(New CLS_FieldValues("TipoComprobante", AddendaInfo.TipoComprobante, ModEnums.FieldType.Numeric))
                HeaderFields.Add(New CLS_FieldValues("AddendaXmlFile", AddendaInfo.AddendaXmlFile))
                HeaderFields.Add(New CLS_FieldValues("AddendaType", AddendaInfo.AddendaType))
                HeaderFields.Add(New CLS_FieldValues("AddendaBookId", AddendaInfo.AddendaBookId, ModEnums.FieldType.Numeric))
                HeaderFields.Add(New CLS_FieldValues("AddendaViewId", AddendaInfo.AdddendaViewId, ModEnums.FieldType.Numeric))
                HeaderFields.Add(New CLS_FieldValues("AddendaComplemento", AddendaInfo.AddendaComplemento, ModEnums.FieldType.Numeric))
                HeaderFields.Add(New CLS_FieldValues("IsAddendaGeneral", AddendaInfo.IsAddendaGeneral, ModEnums.FieldType.LogType))
                ' Nothing is passed as the second list argument, and whatever Integer InsertinBook
                ' gives back is returned unchanged.
                Return Functions.InsertinBook(BookName, HeaderFields, Nothing, ConnectionString)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Function Update(ByVal AddendaInfo As CLS_AddendaInfo) As Integer
            Try
                Dim HeaderFields As New List(Of CLS_FieldValues)
                ' Unlike Insert, the key num_doc goes into the field list and AddendaInfo.Id is
                ' also passed on its own to UpdateinBook, so the record to change is chosen by Id.
                HeaderFields.Add(New CLS_FieldValues("num_doc", AddendaInfo.Id, ModEnums.FieldType.Numeric))
                HeaderFields.Add(New CLS_FieldValues("RFC", AddendaInfo.Rfc))
                HeaderFields.Add(New CLS_FieldValues("NombreComercial", AddendaInfo.NombreComercial))
                HeaderFields.Add(New CLS_FieldValues("TipoComprobante", AddendaInfo.TipoComprobante, ModEnums.FieldType.Numeric))
                HeaderFields.Add(New CLS_FieldValues("AddendaXmlFile", AddendaInfo.AddendaXmlFile))
                HeaderFields.Add(New CLS_FieldValues("AddendaType", AddendaInfo.AddendaType))
                HeaderFields.Add(New CLS_FieldValues("AddendaBookId", AddendaInfo.AddendaBookId, ModEnums.FieldType.Numeric))
                HeaderFields.Add(New CLS_FieldValues("AddendaViewId", AddendaInfo.AdddendaViewId, ModEnums.FieldType.Numeric))
                HeaderFields.Add(New CLS_FieldValues("AddendaComplemento", AddendaInfo.AddendaComplemento, ModEnums.FieldType.Numeric))
                HeaderFields.Add(New CLS_FieldValues("IsAddendaGeneral", AddendaInfo.IsAddendaGeneral, ModEnums.FieldType.LogType))

                Return Functions.UpdateinBook(BookName, HeaderFields, Nothing, AddendaInfo.Id, ConnectionString)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Returns Nothing when no row matches the RFC and TipoComprobante of the given info;
        ''' otherwise returns exactly one mapped row.
        ''' </summary>
        Public Function GetAddenda(ByVal AddendaInfo As CLS_AddendaInfo) As CLS_AddendaInfo
            Try
                Dim ResultInfo As CLS_AddendaInfo = Nothing
                Dim ObjDao As New CLS_MAESTRA()
                ObjDao.ConnectionString = ConnectionString
                Dim dtTable As DataTable
                Dim dr As DataRow
                Dim HeaderTable As String = ObjDao.GetHeaderTableName(BookName)
                ' Single quotes in the values are doubled before they go into the text. For
                ' example, an RFC of O'Neil becomes RFC='O''Neil', so the literal stays closed.
                Dim Sql As String = String.Format("select * from {0} where (num_doc>0)and({1}='{2}') and ({3}='{4}');", HeaderTable, "RFC", Replace(AddendaInfo.Rfc, "'", "''"), _
                                                  "TipoComprobante", Replace(AddendaInfo.TipoComprobante.ToString, "'", "''"))
                dtTable = SqlHelper.ExecuteDatatable(Sql, ConnectionString)
                If Not dtTable Is Nothing AndAlso dtTable.Rows.Count > 0 Then
                    If dtTable.Rows.Count = 1 Then
                        dr = dtTable.Rows(0)
                    Else
                        ' When several rows match, the rows are filtered again in memory by
                        ' TipoComprobante and the first hit is used. If there is no hit, the first
                        ' row is used. Which row comes first depends on the order the query
                        ' returned them.
                        Dim drArray As DataRow() = dtTable.Select(String.Format("{0} = {1}", "TipoComprobante", AddendaInfo.TipoComprobante), "", DataViewRowState.CurrentRows)
                        If drArray.Length > 0 Then
                            dr = drArray(0)
                        Else
                            dr = dtTable.Rows(0)
                        End If
                    End If

                    ResultInfo = GetEntityObject(dr)
                End If
                Return ResultInfo
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Returns the raw rows without mapping, through the inherited ExecuteDatatable instead of
        ''' SqlHelper.
        ''' </summary>
        Public Function GetAddendasTable() As DataTable
            Try
                Dim Sql As String
                Dim ObjDao As New CLS_MAESTRA
                ObjDao.ConnectionString = ConnectionString
                Dim HeaderTable As String = ObjDao.GetHeaderTableName(BookName)
                Sql = String.Format("select * from {0} where (num_doc>0);", HeaderTable)
                Return Me.ExecuteDatatable(Sql)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Function GetAddendaTemplates() As List(Of CLS_AddendaInfo)
            Try
                Dim ObjDao As New CLS_MAESTRA
                ObjDao.ConnectionString = ConnectionString
                Dim HeaderTable As String = ObjDao.GetHeaderTableName(BookName)
                Dim Sql As String = String.Format("select * from {0} where (num_doc>0)", HeaderTable)
                Dim dtTable As DataTable
                dtTable = Me.ExecuteDatatable(Sql)
                ' The list is created before the query runs, so callers get an empty list rather
                ' than Nothing when the table has no rows.
                Dim List As New List(Of CLS_AddendaInfo)
                If Not dtTable Is Nothing AndAlso dtTable.Rows.Count > 0 Then
                    Dim Info As CLS_AddendaInfo
                    For Each dr As DataRow In dtTable.Rows
                        Info = GetEntityObject(dr)
                        List.Add(Info)
                    Next
                End If
                Return List
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Builds a query from the fields of AddendaInfo that differ from a new CLS_AddendaInfo.
        ''' Returns Nothing when AddendaInfo is Nothing or no row matches, and otherwise a list of
        ''' mapped rows.
        ''' </summary>
        Public Function FindBy(ByVal AddendaInfo As CLS_AddendaInfo) As List(Of CLS_AddendaInfo)
            Try
                Dim List As List(Of CLS_AddendaInfo) = Nothing
                If Not AddendaInfo Is Nothing Then
                    ' LoopInfo holds the default values to compare against. A field left at its
                    ' default adds no condition, so FindBy cannot search for a default value
                    ' itself. Later the same variable is reused for each mapped result row.
                    Dim LoopInfo As New CLS_AddendaInfo
                    ' Filtro starts with text in it, so the Trim check never sees it empty and
                    ' every added condition is joined with " and ".
                    Dim Filtro As String = "where (NUM_DOC>0)"
                    Dim Sql As String
                    Dim dtTable As DataTable
                    If LoopInfo.Id <> AddendaInfo.Id Then Filtro &= IIf(Filtro.Trim = String.Empty, "", " and ") & _
                        String.Format("(NUM_DOC={0})", AddendaInfo.Id)
                    If LoopInfo.Rfc <> AddendaInfo.Rfc Then Filtro &= IIf(Filtro.Trim = String.Empty, "", " and ") & _
                        String.Format("(RFC='{0}')", Replace(AddendaInfo.Rfc, "'", "''"))
                    If LoopInfo.NombreComercial <> AddendaInfo.NombreComercial Then Filtro &= IIf(Filtro.Trim = String.Empty, "", " and ") & _
                        String.Format("(NombreComercial='{0}')", Replace(AddendaInfo.NombreComercial, "'", "''"))
                    ' Numeric fields go into the SQL unquoted. Text fields such as RFC,
                    ' NombreComercial and AddendaXmlFile are quoted, with their single quotes
                    ' doubled.
                    If LoopInfo.TipoComprobante <> AddendaInfo.TipoComprobante Then Filtro &= IIf(Filtro.Trim = String.Empty, "", " and ") & _
                        String.Format("({0}={1})", "TipoComprobante", AddendaInfo.TipoComprobante)
                    If LoopInfo.AddendaXmlFile <> AddendaInfo.AddendaXmlFile Then Filtro &= IIf(Filtro.Trim = String.Empty, "", " and ") & _
                        String.Format("(AddendaXmlFile='{0}')", Replace(AddendaInfo.AddendaXmlFile, "'", "''"))
                    If LoopInfo.AddendaType <> AddendaInfo.AddendaType Then Filtro &= IIf(Filtro.Trim = String.Empty, "", " and ") & _
                        String.Format("({0}={1})", "AddendaType", AddendaInfo.AddendaType)
                    If LoopInfo.AddendaBookId <> AddendaInfo.AddendaBookId Then Filtro &= IIf(Filtro.Trim = String.Empty, "", " and ") & _
                        String.Format("({0}={1})", "AddendaBookId", AddendaInfo.AddendaBookId)
                    If LoopInfo.AdddendaViewId <> AddendaInfo.AdddendaViewId Then Filtro &= IIf(Filtro.Trim = String.Empty, "", " and ") & _
                        String.Format("({0}={1})", "AddendaViewId", AddendaInfo.AdddendaViewId)
                    If LoopInfo.AddendaComplemento <> AddendaInfo.AddendaComplemento Then Filtro &= IIf(Filtro.Trim = String.Empty, "", " and ") & _
                        String.Format("({0}={1})", "AddendaComplemento", AddendaInfo.AddendaComplemento)
                    ' The Boolean is written as 1 or 0 so it can be compared with the stored
                    ' column.
                    If LoopInfo.IsAddendaGeneral <> AddendaInfo.IsAddendaGeneral Then Filtro &= IIf(Filtro.Trim = String.Empty, "", " and ") & _
                        String.Format("({0}={1})", "IsAddendaGeneral", If(AddendaInfo.IsAddendaGeneral, 1, 0))
                    Dim objDao As New CLS_MAESTRA()
                    objDao.ConnectionString = ConnectionString
                    ' For example, an info with only Rfc set to ABC and TipoComprobante set to 2
                    ' gives select * from <header table> where (NUM_DOC>0) and (RFC='ABC') and
                    ' (TipoComprobante=2);. This assumes 2 differs from the default.
                    Sql = String.Format("select * from {0} {1};", objDao.GetHeaderTableName(BookName), Filtro)
                    dtTable = SqlHelper.ExecuteDatatable(Sql, ConnectionString)
                    If Not dtTable Is Nothing AndAlso dtTable.Rows.Count > 0 Then
                        List = New List(Of CLS_AddendaInfo)
                        For Each dr As DataRow In dtTable.Rows
                            LoopInfo = GetEntityObject(dr)
                            List.Add(LoopInfo)
                        Next
                    End If
                End If
                Return List
            Catch ex As Exception
                Throw ex
            End Try
        End Function


        ''' <summary>
        ''' Maps one header row to a new CLS_AddendaInfo. Every column read here must be in the row,
        ''' or the DataRow indexer throws. So any query feeding this method must select these
        ''' columns.
        ''' </summary>
        Private Function GetEntityObject(ByVal Row As DataRow) As CLS_AddendaInfo
            Try
                Dim Info As New CLS_AddendaInfo
                ' A DBNull in num_doc, RFC, NombreComercial, AddendaXmlFile, AddendaType,
                ' AddendaBookId or AddendaComplemento becomes 0 or an empty string. IIf evaluates
                ' both branches, but reading a DBNull cell does not throw.
                Info.Id = IIf(Not IsDBNull(Row("num_doc")), Row("num_doc"), 0)
                Info.Rfc = IIf(Not IsDBNull(Row("RFC")), Row("RFC"), "")
                Info.NombreComercial = IIf(Not IsDBNull(Row("NombreComercial")), Row("NombreComercial"), "")
                ' For TipoComprobante, AddendaViewId and IsAddendaGeneral, a DBNull leaves the
                ' property at whatever value a new CLS_AddendaInfo holds.
                If Not IsDBNull(Row("TipoComprobante")) Then Info.TipoComprobante = Row("TipoComprobante")
                Info.AddendaXmlFile = IIf(Not IsDBNull(Row("AddendaXmlFile")), Row("AddendaXmlFile"), "")
                Info.AddendaType = IIf(Not IsDBNull(Row("AddendaType")), Row("AddendaType"), 0)
                Info.AddendaBookId = IIf(Not IsDBNull(Row("AddendaBookId")), Row("AddendaBookId"), 0)
                If Not IsDBNull(Row("AddendaViewId")) Then Info.AdddendaViewId = Row("AddendaViewId")
                Info.AddendaComplemento = IIf(Not IsDBNull(Row("AddendaComplemento")), Row("AddendaComplemento"), 0)
                If Not IsDBNull(Row("IsAddendaGeneral")) Then Info.IsAddendaGeneral = Row("IsAddendaGeneral")

                Return Info
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Function GetAddendaDocumentId(ByVal BookId As Integer, ByVal OperationId As Integer, _
                                             ByVal OperationBookId As Integer) As Integer

        End Function

        Public Function GetAddendaDocumentIdTable(ByVal BookId As Integer, ByVal OperationId As Integer, _
                                             ByVal OperationBookId As Integer) As DataTable

        End Function

        ''' <summary>
        ''' Widens the AddendaXmlFile column so it can hold longer XML text.
        ''' </summary>
        Public Sub AlterTableFieldAddenda()
            Try
                Dim ObjDao As New CLS_MAESTRA()
                ObjDao.ConnectionString = ConnectionString
                Dim HeaderTable As String = ObjDao.GetHeaderTableName(BookName)
                ' The ALTER runs only when INFORMATION_SCHEMA reports the column as nvarchar.
                ' After the first change the type is text, the condition is false, and later calls
                ' leave the table alone. If the table or column is not found, the subquery yields
                ' NULL and nothing runs.
                Dim Sql As String = String.Format("if ((select top 1 data_type from INFORMATION_SCHEMA.COLUMNS where (table_name='{0}')and(column_name='{1}'))='nvarchar') begin " & _
                                                  "     ALTER TABLE {0} ALTER COLUMN {1} text" & _
                                                  " end", HeaderTable, "AddendaXmlFile")
                SqlHelper.ExecuteNonQuery(Sql, ConnectionString)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
    End Class
End Namespace
