' Stores and queries rows that link records of the gMaestra book to named groups (gGruposNombre)
' for a given month and year, on top of the eBOOK storage layer. Every data method first resolves
' the physical header table for the book through GetHeaderTableName and stops, returning 0 or
' Nothing, when no table name comes back. Reads build SQL text and map rows into
' CLS_GruposComprobantesInfo or return raw DataTables, while inserts and updates pass typed
' field/value lists to InsertinBook and UpdateinBook. Deletes are soft: they negate NUM_DOC, and
' most reads keep only rows with NUM_DOC > 0. Every data method rethrows any failure as a plain
' Exception that carries only the original message.
Imports System.Text
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL

Namespace DataLayer
    Public Class CLS_GruposComprobantesDAL
        ''' <summary>
        ''' Book key passed to the table-name lookups and to InsertinBook/UpdateinBook. Every method
        ''' reads it through the overridable BookName property, so a subclass that overrides
        ''' BookName redirects all of them.
        ''' </summary>
        Public Const m_BookName As String = "gGruposComprobantes"

        ''' <summary>
        ''' Reassigned at the start of each method from the table-name lookup and read only later in
        ''' that same call. GetGruposInfoDt and GetGruposInfoBySatellite use locals instead.
        ''' </summary>
        Private HeaderTableName As String = String.Empty
        ''' <summary>
        ''' Supplies most column names used in the SQL text and field lists. NUM_DOC is written
        ''' literally, and so are the join columns in the GetGrupos queries.
        ''' </summary>
        Private m_fieldName = New CLS_GruposComprobantesInfo.FieldNames
        Private m_ConnectionString As String

        ''' <summary>
        ''' Takes the system connection string only when it is not blank. Otherwise ConnectionString
        ''' stays Nothing until a caller sets it, and the methods without a conn argument depend on
        ''' it being set.
        ''' </summary>
        Public Sub New()
            If Not String.IsNullOrWhiteSpace(CONFIG.SystemConnectionString) Then
                Me.ConnectionString = CONFIG.SystemConnectionString
            End If
        End Sub

        Public Property ConnectionString() As String
            Get
                Return m_ConnectionString
            End Get
            Set(ByVal Value As String)
                m_ConnectionString = Value
            End Set
        End Property

        ''' <summary>
        ''' Overridable, so derived classes can point every lookup and write at another book without
        ''' changing the methods.
        ''' </summary>
        Public Overridable ReadOnly Property BookName() As String
            Get
                Return m_BookName
            End Get
        End Property

        ''' <summary>
        ''' Overridable source of column names. Overriding it changes the columns used in WHERE
        ''' clauses, in row mapping and in the field lists built by Insert and Update.
        ''' </summary>
        Public Overridable ReadOnly Property FieldName() As CLS_GruposComprobantesInfo.FieldNames
            Get
                Return m_fieldName
            End Get
        End Property

        ''' <summary>
        ''' Reports whether an active row (NUM_DOC &gt; 0) links the given UUID to the given group.
        ''' A Nothing UUID is treated as an empty string, and single quotes are doubled before the
        ''' value is placed in the literal.
        ''' </summary>
        Public Function ExistInGroup(UUID As String, GroupNameId As Integer) As Boolean
            Try
                Dim oCLS_MAESTRA As New CLS_MAESTRA With {.ConnectionString = m_ConnectionString}
                HeaderTableName = oCLS_MAESTRA.GetHeaderTableName(BookName)

                If Not String.IsNullOrEmpty(HeaderTableName) Then
                    ' Only the first column of the first row is read. Any matching row therefore
                    ' yields a non-empty NUM_DOC, and no match yields Nothing.
                    Dim Total = SqlHelper.ExecuteScalar(String.Format("SELECT NUM_DOC FROM {0} WHERE NUM_DOC > 0 AND {3} = '{1}' AND {4} = {2}", HeaderTableName, If(UUID, String.Empty).Replace("'", "''"), GroupNameId, FieldName.UUID, FieldName.GruposNombreId), Me.ConnectionString)

                    ' For example, UUID "ABC" linked to group 5 in an active row gives a NUM_DOC
                    ' such as 17, so the result is True. After a soft delete that row's NUM_DOC is
                    ' -17, it no longer matches, and the result is False.
                    If Not String.IsNullOrEmpty(Total) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            ' Reached only when the header table name is empty, so an unregistered book reads as
            ' "not in group".
            Return False
        End Function

        ''' <summary>
        ''' Returns the group ids that occur in more than one row of the table. For example, rows
        ''' with group ids 7, 7 and 9 return [7]. This query does not filter on NUM_DOC, so
        ''' soft-deleted rows count toward the total as well.
        ''' </summary>
        Public Function GetDistinctGroup() As List(Of Integer)
            Try
                Dim oCLS_MAESTRA As New CLS_MAESTRA With {.ConnectionString = m_ConnectionString}
                HeaderTableName = oCLS_MAESTRA.GetHeaderTableName(BookName)

                If Not String.IsNullOrEmpty(HeaderTableName) Then
                    Dim oSStringbuilder As New StringBuilder
                    oSStringbuilder.AppendLine(String.Format("SELECT {0}", FieldName.GruposNombreId))
                    With oSStringbuilder
                        .AppendLine("FROM " & HeaderTableName & "")
                        .AppendLine(String.Format("GROUP BY {0}", FieldName.GruposNombreId))
                        ' The HAVING clause drops groups that have a single row.
                        .AppendLine("HAVING count(*) > 1")
                    End With
                    Dim oDatatable As DataTable = SqlHelper.ExecuteDatatable(oSStringbuilder.ToString(), ConnectionString)

                    ' An empty result gives Nothing rather than an empty list. If every returned
                    ' id is DBNull, the list comes back empty.
                    If oDatatable IsNot Nothing AndAlso Not oDatatable.Rows.Count <= 0 Then
                        Dim oList As New List(Of Integer)
                        For Each row As DataRow In oDatatable.Rows
                            If Not IsDBNull(row.Item(0)) Then
                                oList.Add(row.Item(0))
                            End If
                        Next
                        Return oList
                    End If
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            ' Also returned when the header table name cannot be resolved.
            Return Nothing
        End Function

        ''' <summary>
        ''' Maps one row into an entity. A column holding DBNull leaves that property at its default
        ''' value. Only Id, gMaestraId, UUID, GruposNombreId, Mes and Año are copied; RFC and Monto,
        ''' which Insert and Update write, are not read back here.
        ''' </summary>
        Private Function GetEntityObjects(ByVal Row As DataRow) As CLS_GruposComprobantesInfo
            Try
                Dim entity As New CLS_GruposComprobantesInfo
                With entity
                    ' Each column is looked up by its FieldName name, so the row must contain all
                    ' six columns. The SELECT * queries in this class meet that need.
                    If Not IsDBNull(Row.Item(FieldName.Id)) Then
                        .Id = Row.Item(FieldName.Id)
                    End If
                    If Not IsDBNull(Row.Item(FieldName.gMaestraId)) Then
                        .gMaestraId = Row.Item(FieldName.gMaestraId)
                    End If
                    If Not IsDBNull(Row.Item(FieldName.UUID)) Then
                        .UUID = Row.Item(FieldName.UUID)
                    End If
                    If Not IsDBNull(Row.Item(FieldName.GruposNombreId)) Then
                        .GruposNombreId = Row.Item(FieldName.GruposNombreId)
                    End If
                    If Not IsDBNull(Row.Item(FieldName.Mes)) Then
                        .Mes = Row.Item(FieldName.Mes)
                    End If
                    If Not IsDBNull(Row.Item(FieldName.Año)) Then
                        .Año = Row.Item(FieldName.Año)
                    End If
                End With
                Return entity
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Returns the active rows for one year and month. Anio is written inside quotes and
        ''' compared as text, and Mes has its single quotes doubled. For example, Anio 2023 with Mes
        ''' "01" produces Año = '2023' AND Mes = '01'.
        ''' </summary>
        Public Function GetEntityObjectsByMonthYear(Anio As Integer, Mes As String) As List(Of CLS_GruposComprobantesInfo)
            Try
                Dim oCLS_MAESTRA As New CLS_MAESTRA With {.ConnectionString = m_ConnectionString}
                HeaderTableName = oCLS_MAESTRA.GetHeaderTableName(BookName)

                If Not String.IsNullOrEmpty(HeaderTableName) Then
                    ' Mes must match the stored text exactly. "1" and "01" are different values
                    ' here.
                    Dim oDatatable As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0 AND {1} = '{2}' AND {3} = '{4}'", HeaderTableName, FieldName.Año, Anio, FieldName.Mes, If(Mes, String.Empty).Replace("'", "''")), Me.ConnectionString)
                    ' No matching rows gives Nothing, never an empty list. Callers must check for
                    ' Nothing.
                    If oDatatable IsNot Nothing AndAlso oDatatable.Rows.Count > 0 Then
                        Dim oList As New List(Of CLS_GruposComprobantesInfo)
                        For Each row As DataRow In oDatatable.Rows
                            oList.Add(GetEntityObjects(row))
                        Next
                        Return oList
                    Else
                        Return Nothing
                    End If
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns every active row (NUM_DOC &gt; 0) as entities, or Nothing when the table is
        ''' empty or cannot be resolved.
        ''' </summary>
        Public Function GetEntityObjects() As List(Of CLS_GruposComprobantesInfo)
            Try
                Dim oCLS_MAESTRA As New CLS_MAESTRA With {.ConnectionString = m_ConnectionString}
                HeaderTableName = oCLS_MAESTRA.GetHeaderTableName(BookName)

                If Not String.IsNullOrEmpty(HeaderTableName) Then
                    ' Soft-deleted rows carry a negative NUM_DOC and are excluded by this filter.
                    Dim oDatatable As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0 ", HeaderTableName), Me.ConnectionString)
                    If oDatatable IsNot Nothing AndAlso oDatatable.Rows.Count > 0 Then
                        Dim oList As New List(Of CLS_GruposComprobantesInfo)
                        For Each row As DataRow In oDatatable.Rows
                            oList.Add(GetEntityObjects(row))
                        Next
                        Return oList
                    Else
                        Return Nothing
                    End If
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the active rows of one group. GroupId is an Integer, so it is written into the
        ''' SQL unquoted.
        ''' </summary>
        Public Function GetEntityObjectByGroupId(GroupId As Integer) As List(Of CLS_GruposComprobantesInfo)
            Try
                Dim oCLS_MAESTRA As New CLS_MAESTRA With {.ConnectionString = m_ConnectionString}
                HeaderTableName = oCLS_MAESTRA.GetHeaderTableName(BookName)

                If Not String.IsNullOrEmpty(HeaderTableName) Then
                    ' Nothing is returned both when the group has no active rows and when the
                    ' table cannot be resolved.
                    Dim oDatatable As DataTable = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0 AND {1} = {2}", HeaderTableName, FieldName.GruposNombreId, GroupId), Me.ConnectionString)
                    If oDatatable IsNot Nothing AndAlso oDatatable.Rows.Count > 0 Then
                        Dim oList As New List(Of CLS_GruposComprobantesInfo)
                        For Each row As DataRow In oDatatable.Rows
                            oList.Add(GetEntityObjects(row))
                        Next
                        Return oList
                    Else
                        Return Nothing
                    End If
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Writes a new row through InsertinBook, using this instance's ConnectionString, and
        ''' returns that call's result. It returns 0 when the entity is Nothing or the book's header
        ''' table is blank.
        ''' </summary>
        Public Function Insert(ByVal GruposComprobantesInfo As CLS_GruposComprobantesInfo) As Integer
            Try
                If GruposComprobantesInfo IsNot Nothing Then

                    With GruposComprobantesInfo
                        Dim oFieldsValues As New List(Of Common.DataLayer.CLS_FieldValues)

                        ' The field order and declared types here match the Update methods. Mes,
                        ' UUID and RFC go as strings; gMaestraId, GruposNombreId, Año and Monto go
                        ' as long.
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues(FieldName.gMaestraId, .gMaestraId, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeLong))
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues(FieldName.UUID, .UUID, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeString))
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues(FieldName.GruposNombreId, .GruposNombreId, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeLong))
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues(FieldName.Mes, .Mes, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeString))
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues(FieldName.Año, .Año, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeLong))
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues(FieldName.RFC, .RFC, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeString))
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues(FieldName.Monto, .Monto, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeLong))

                        Dim oCLS_MAESTRA As New CLS_MAESTRA With {.ConnectionString = m_ConnectionString}
                        HeaderTableName = oCLS_MAESTRA.GetHeaderTableName(BookName)

                        ' The resolved table name serves only as a guard. InsertinBook receives
                        ' the book name, not the table name.
                        If Not String.IsNullOrWhiteSpace(HeaderTableName) Then
                            Return CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(BookName, oFieldsValues, Nothing, Me.ConnectionString)
                        End If
                    End With

                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            ' A return value of 0 means nothing was inserted: the entity was Nothing or the book
            ' did not resolve to a table.
            Return 0
        End Function

        ''' <summary>
        ''' Same as Insert, but every lookup and the write use the conn argument. The instance's
        ''' ConnectionString is left untouched, which lets a caller insert into another database.
        ''' </summary>
        Public Function Insert(ByVal GruposComprobantesInfo As CLS_GruposComprobantesInfo, ByVal conn As String) As Integer
            Try
                If GruposComprobantesInfo IsNot Nothing Then
                    With GruposComprobantesInfo
                        Dim oFieldsValues As New List(Of Common.DataLayer.CLS_FieldValues)

                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues(FieldName.gMaestraId, .gMaestraId, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeLong))
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues(FieldName.UUID, .UUID, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeString))
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues(FieldName.GruposNombreId, .GruposNombreId, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeLong))
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues(FieldName.Mes, .Mes, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeString))
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues(FieldName.Año, .Año, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeLong))
                        ' RFC and Monto use literal column names in this overload, not FieldName,
                        ' so overriding FieldName does not rename them here.
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues("RFC", .RFC, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeString))
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues("Monto", .Monto, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeLong))

                        Dim oCLS_MAESTRA As New CLS_MAESTRA With {.ConnectionString = conn}
                        ' The table name is resolved through the shared eBOOK function with conn,
                        ' not through CLS_MAESTRA with the instance connection.
                        HeaderTableName = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, conn)

                        If Not String.IsNullOrWhiteSpace(HeaderTableName) Then
                            Return CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(BookName, oFieldsValues, Nothing, conn)
                        End If
                    End With

                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Rewrites all seven fields of the row whose key is the entity's Id, through UpdateinBook.
        ''' It returns that call's result, or 0 when the entity is Nothing or the table is blank.
        ''' </summary>
        Public Function Update(ByVal GruposComprobantesInfo As CLS_GruposComprobantesInfo) As Integer
            Try
                If GruposComprobantesInfo IsNot Nothing Then

                    With GruposComprobantesInfo
                        Dim oFieldsValues As New List(Of Common.DataLayer.CLS_FieldValues)

                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues(FieldName.gMaestraId, .gMaestraId, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeLong))
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues(FieldName.UUID, .UUID, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeString))
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues(FieldName.GruposNombreId, .GruposNombreId, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeLong))
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues(FieldName.Mes, .Mes, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeString))
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues(FieldName.Año, .Año, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeLong))
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues(FieldName.RFC, .RFC, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeString))
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues(FieldName.Monto, .Monto, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeLong))

                        Dim oCLS_MAESTRA As New CLS_MAESTRA With {.ConnectionString = m_ConnectionString}
                        HeaderTableName = oCLS_MAESTRA.GetHeaderTableName(BookName)

                        If Not String.IsNullOrWhiteSpace(HeaderTableName) Then
                            ' The entity's Id selects the row to change. An entity without a
                            ' loaded Id does not point at the intended row.
                            Return CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(BookName, oFieldsValues, Nothing, .Id, m_ConnectionString)
                        End If
                    End With

                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return 0
        End Function

        ''' <summary>
        ''' The overload with an explicit connection: both the table lookup and UpdateinBook use
        ''' conn. As in the conn Insert, RFC and Monto use literal column names.
        ''' </summary>
        Public Function Update(ByVal GruposComprobantesInfo As CLS_GruposComprobantesInfo, ByVal conn As String) As Integer
            Try
                If GruposComprobantesInfo IsNot Nothing Then
                    With GruposComprobantesInfo
                        Dim oFieldsValues As New List(Of Common.DataLayer.CLS_FieldValues)

                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues(FieldName.gMaestraId, .gMaestraId, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeLong))
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues(FieldName.UUID, .UUID, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeString))
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues(FieldName.GruposNombreId, .GruposNombreId, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeLong))
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues(FieldName.Mes, .Mes, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeString))
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues(FieldName.Año, .Año, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeLong))
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues("RFC", .RFC, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeString))
                        oFieldsValues.Add(New Common.DataLayer.CLS_FieldValues("Monto", .Monto, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.FldTypeLong))

                        Dim oCLS_MAESTRA As New CLS_MAESTRA With {.ConnectionString = conn}
                        HeaderTableName = CoreFoundation.eBOOK.DataLayer.Functions.GetHeaderTableName(BookName, conn)

                        If Not String.IsNullOrWhiteSpace(HeaderTableName) Then
                            ' Id is taken from the entity, so callers must load it first, for
                            ' example through GetEntityObjectByGroupId.
                            Return CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(BookName, oFieldsValues, Nothing, .Id, conn)
                        End If
                    End With

                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return 0
        End Function

        Public Function Delete(ByVal Id As Integer) As Integer
            Try
                Dim oCLS_MAESTRA As New CLS_MAESTRA With {.ConnectionString = m_ConnectionString}
                HeaderTableName = oCLS_MAESTRA.GetHeaderTableName(BookName)

                If Not String.IsNullOrEmpty(HeaderTableName) Then
                    ' The UPDATE and SELECT @@RowCount run in one batch, so the scalar is the
                    ' number of rows the UPDATE changed.
                    Return SqlHelper.ExecuteScalar(String.Format("UPDATE {0} SET NUM_DOC = (NUM_DOC * -1) WHERE NUM_DOC = {1}; SELECT @@RowCount ", HeaderTableName, Id), Me.ConnectionString, 0)
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Soft-deletes the active links between one gMaestra record and one group and returns how
        ''' many rows were negated. Only rows with NUM_DOC &gt; 0 match, so repeating the call
        ''' returns 0 and leaves the rows negative.
        ''' </summary>
        Public Function Delete(ByVal gMaestraId As Integer, GroupNameId As Integer) As Integer
            Try
                Dim oCLS_MAESTRA As New CLS_MAESTRA With {.ConnectionString = m_ConnectionString}
                HeaderTableName = oCLS_MAESTRA.GetHeaderTableName(BookName)

                If Not String.IsNullOrEmpty(HeaderTableName) Then
                    ' Placeholders {3} and {4} are the column names and {1} and {2} are their
                    ' values. Both values are Integers and are written unquoted.
                    Return SqlHelper.ExecuteScalar(String.Format("UPDATE {0} SET NUM_DOC = (NUM_DOC * -1) WHERE NUM_DOC>0 AND {3} = {1} AND {4} = {2} SELECT @@RowCount ", HeaderTableName, gMaestraId, GroupNameId, FieldName.gMaestraId, FieldName.GruposNombreId), Me.ConnectionString, 0)
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)

            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Soft-deletes every active row of a group through the given connection, which is used for
        ''' both the table lookup and the update. It returns the number of rows negated.
        ''' </summary>
        Public Function Delete(ByVal GroupNameId As Integer, conn As String) As Integer
            Try
                Dim oCLS_MAESTRA As New CLS_MAESTRA With {.ConnectionString = conn}
                HeaderTableName = oCLS_MAESTRA.GetHeaderTableName(BookName)

                If Not String.IsNullOrEmpty(HeaderTableName) Then
                    ' Unlike the other Delete overloads, this one does not filter on gMaestraId,
                    ' so each active link to the group is negated.
                    Return SqlHelper.ExecuteScalar(String.Format("UPDATE {0} SET NUM_DOC = (NUM_DOC * -1) WHERE NUM_DOC>0 AND {1} = {2} SELECT @@RowCount ", HeaderTableName, FieldName.GruposNombreId, GroupNameId), conn, 0)
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)

            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Returns one flat table per grouped voucher for a month and year, combining the master
        ''' record, its link row and the group's name. It returns Nothing when any of the three
        ''' books is unresolved or no rows match.
        ''' </summary>
        Public Function GetGruposInfoDt(Mes As String, Año As Integer) As DataTable
            Try
                Dim oCLS_MAESTRA As New CLS_MAESTRA With {.ConnectionString = m_ConnectionString}
                Dim gGruposComprobantesHT As String = oCLS_MAESTRA.GetHeaderTableName(BookName)
                ' All three books must resolve, or the query is never built.
                Dim gGruposNombreHT As String = oCLS_MAESTRA.GetHeaderTableName("gGruposNombre")
                Dim gMaestraHT As String = oCLS_MAESTRA.GetHeaderTableName("gMaestra")

                If Not String.IsNullOrEmpty(gGruposComprobantesHT) AndAlso Not String.IsNullOrEmpty(gGruposNombreHT) AndAlso Not String.IsNullOrEmpty(gMaestraHT) Then
                    Dim sb As New StringBuilder
                    ' Nombre is built as name, " - #", id, " - ", description. For example, name
                    ' "Viajes", id 12 and description "Gastos" give "Viajes - #12 - Gastos". ltrim
                    ' is needed because T-SQL str pads the number with leading spaces.
                    sb.AppendLine("SELECT  gM.Num_Doc as gMaestraID, gN.NUM_DOC as idGrupo, gN.Nombre + ' - #' + ltrim(str(gN.NUM_DOC)) + ' - ' + gN.Descripcion as Nombre,")
                    sb.AppendLine("gM.Origen, gM.RazonSocialEmisor, gM.RazonSocialReceptor, gM.UUID,")
                    sb.AppendLine("gM.Total, gM.TipoComprobante, gM.Serie + gM.Folio AS SerieFolio, gI.Mes, gI.Año")
                    sb.AppendLine(String.Format("FROM         {0} gM LEFT OUTER JOIN", gMaestraHT))
                    sb.AppendLine(String.Format("{0} gI ON gM.NUM_DOC = gI.gMaestraId LEFT OUTER JOIN", gGruposComprobantesHT))
                    sb.AppendLine(String.Format("{0} gN ON gI.GruposNombreId = gN.NUM_DOC", gGruposNombreHT))
                    ' Although the joins are LEFT OUTER, these conditions on gI discard master
                    ' rows that have no active link, so only grouped records are returned.
                    sb.AppendLine(String.Format("WHERE  gI.MES = '{0}' and gI.Año = {1} and gI.Num_Doc >0 ", If(Mes, String.Empty).Replace("'", "''"), Año))
                    sb.AppendLine(" ORDER BY idGrupo")

                    Dim dt As DataTable = SqlHelper.ExecuteDatatable(sb.ToString, Me.ConnectionString)
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        Return dt
                    End If
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Does the same as GetGruposInfoDt, but Satellite = 1 switches to the SAT variants of the
        ''' books and columns. Any other value keeps the plain names. The bracketed aliases keep the
        ''' output column names identical in both modes, so callers can read the result the same way
        ''' either way.
        ''' </summary>
        Public Overridable Function GetGruposInfoBySatellite(Mes As String, Año As Integer, Satellite As Integer) As DataTable
            Try
                Dim oMaestra As New CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}

                ' With Satellite 1, "SAT" is appended to the gGruposNombre and gMaestra book names
                ' and to most column names. For example, Total becomes TotalSAT and gI.gMaestraId
                ' becomes gI.gMaestraIdSAT, while NUM_DOC never changes.
                Dim Sat = If(Satellite = 1, "SAT", String.Empty)
                Dim gGruposComprobantesHT As String = oMaestra.GetHeaderTableName(BookName)
                Dim gGruposNombreHT As String = oMaestra.GetHeaderTableName("gGruposNombre" & Sat)
                Dim gMaestraHT As String = oMaestra.GetHeaderTableName("gMaestra" & Sat)

                If Not String.IsNullOrEmpty(gGruposComprobantesHT) _
                                    AndAlso Not String.IsNullOrEmpty(gGruposNombreHT) _
                                    AndAlso Not String.IsNullOrEmpty(gMaestraHT) Then
                    Dim sb As New StringBuilder
                    ' {0} is the suffix. With Satellite 1, gN.Nombre becomes gN.NombreSAT, and the
                    ' result still lands in the [Nombre] column.
                    sb.AppendLine(String.Format("SELECT gM.Num_Doc as [gMaestraID], gN.NUM_DOC as [idGrupo], gN.Nombre{0} + ' - #' + ltrim(str(gN.NUM_DOC)) + ' - ' + gN.Descripcion{0} as [Nombre], ", Sat))
                    sb.AppendLine(String.Format("gM.Origen{0} as [Origen], gM.RazonSocialEmisor{0} as [RazonSocialEmisor], gM.RazonSocialReceptor{0} as [RazonSocialReceptor], gM.UUID{0} as [UUID], ", Sat))
                    sb.AppendLine(String.Format("gM.Total{0} as [Total], gM.TipoComprobante{0} as [TipoComprobante], gM.Serie{0} + gM.Folio{0} AS [SerieFolio], gI.Mes{0} as [Mes], gI.Año{0} as [Año] ", Sat))
                    sb.AppendLine(String.Format("FROM {0} gM LEFT OUTER JOIN ", gMaestraHT))
                    ' The link book is resolved with the unsuffixed BookName, but its join column
                    ' still receives the suffix.
                    sb.AppendLine(String.Format("{0} gI ON gM.NUM_DOC = gI.gMaestraId{1} LEFT OUTER JOIN ", gGruposComprobantesHT, Sat))
                    sb.AppendLine(String.Format("{0} gN ON gI.GruposNombreId{1} = gN.NUM_DOC ", gGruposNombreHT, Sat))
                    ' {2} suffixes Mes and Año but not Num_Doc, so the soft-delete filter always
                    ' reads the plain column.
                    sb.AppendLine(String.Format("WHERE  gI.MES{2} = '{0}' and gI.Año{2} = {1} and gI.Num_Doc >0 ", If(Mes, String.Empty).Replace("'", "''"), Año, Sat))
                    sb.AppendLine(" ORDER BY idGrupo")

                    Dim dt As DataTable = SqlHelper.ExecuteDatatable(sb.ToString(), Me.ConnectionString)
                    ' An empty result is returned as Nothing, not as an empty DataTable, so
                    ' callers must check for Nothing before reading rows.
                    If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                        Return dt
                    End If
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return Nothing
        End Function

    End Class
End Namespace
