' Reads and writes vouchers made of one header and a list of detail lines, stored in a book whose
' header and detail table names are looked up by BookName when the object is built. The
' constructor must find a global configuration with a connection string, or every later query runs
' with an empty connection string and empty table names. Reading by Id goes from
' GetEntityObject(Id) to GetEntityObject(Row), which calls GetDetalle, which maps each detail row
' through GetDetailEntityObject. Insert and Update turn the header and each detail line into lists
' of column name, value and field type, then hand them to the book functions. Delete is soft: it
' negates NUM_DOC, and every header read keeps only NUM_DOC > 0, so deleted vouchers no longer
' appear.
Imports System.Data.SqlClient
Imports LORVAVEX.PROCNASA.DataAccess.SqlHelper
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Complementos
Namespace DataLayer.Complementos

    Public Class CLS_ValesDeDespensa_DAL
        ''' <summary>
        ''' Key used both to look up the two table names and to name the book passed to InsertinBook
        ''' and UpdateinBook.
        ''' </summary>
        Public Const BookName = "ValesDeDespensa"
        ''' <summary>
        ''' Starts as an empty string and stays empty when no configuration is found; it is written
        ''' straight into the SQL text of every header query.
        ''' </summary>
        Public HeaderTableName As String
        Public DetailTableName As String

        ''' <summary>
        ''' Set only when the global configuration has a non-empty system connection string;
        ''' otherwise it keeps its default of Nothing.
        ''' </summary>
        Property ConnectionString As String

        ''' <summary>
        ''' Both table names are set to empty strings first, so they are never Nothing even if the
        ''' configuration lookup is skipped.
        ''' </summary>
        Sub New()
            HeaderTableName = String.Empty
            DetailTableName = String.Empty
            If PROCNASA.GLOBAL.CONFIG IsNot Nothing Then
                If (Not String.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString)) Then
                    ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
                    ' One lookup object supplies both names for the same BookName and is dropped
                    ' once the With block ends.
                    With New CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
                        HeaderTableName = .GetHeaderTableName(BookName)
                        DetailTableName = .GetDetailTableName(BookName)
                    End With
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns every header row not soft-deleted, as a raw table without detail lines; when no
        ''' rows match it returns Nothing rather than an empty table, so callers must test for
        ''' Nothing.
        ''' </summary>
        Public Function GetEntityObject() As DataTable
            Try
                ' The NUM_DOC > 0 filter hides rows that Delete has negated.
                Dim DataTable As DataTable = ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0", HeaderTableName), ConnectionString)
                If DataTable IsNot Nothing Then
                    If DataTable.Rows.Count > 0 Then
                        Return DataTable
                    End If
                End If
                Return Nothing
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_ValesDeDespensa_DAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(msg)
                ' The caller receives a plain Exception whose message carries this method's prefix
                ' and the inner message.
                Throw New Exception(msg)
            End Try
        End Function
        ''' <summary>
        ''' Copies the header columns of one row into a new entity; a column holding DBNull leaves
        ''' that property at its default, and a column missing from the row makes Row.Item throw,
        ''' which the Catch rewraps.
        ''' </summary>
        Public Function GetEntityObject(ByVal Row As DataRow) As CLS_ValesDeDespensa_Info
            Try
                If Row Is Nothing Then Throw New Exception("No recibí los datos para llenar el objeto entidad.")
                Dim oValesDeDespensaInfo As New CLS_ValesDeDespensa_Info
                If Row IsNot Nothing Then
                    With oValesDeDespensaInfo
                        ' NUM_DOC becomes the entity's Id, so a row read directly from a negated
                        ' record would yield a negative Id.
                        If Not IsDBNull(Row.Item("Num_Doc")) Then .Id = Row.Item("Num_Doc")
                        If Not IsDBNull(Row.Item("version")) Then .version = Row.Item("version")
                        If Not IsDBNull(Row.Item("tipoOperacion")) Then .tipoOperacion = Row.Item("tipoOperacion")
                        If Not IsDBNull(Row.Item("registroPatronal")) Then .registroPatronal = Row.Item("registroPatronal")
                        If Not IsDBNull(Row.Item("numeroDeCuenta")) Then .numeroDeCuenta = Row.Item("numeroDeCuenta")
                        If Not IsDBNull(Row.Item("total")) Then .total = Row.Item("total")
                        If Not IsDBNull(Row.Item("UUID")) Then .UUID = Row.Item("UUID")
                        ' Detail lines load only for a positive Id; for a header with NUM_DOC 12
                        ' this queries the detail table for NUM_DOC=12, and Detalle stays Nothing
                        ' when that query returns no rows.
                        If .Id > 0 Then .Detalle = GetDetalle(.Id)
                    End With
                End If
                Return oValesDeDespensaInfo
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_ValesDeDespensa_DAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function
        ''' <summary>
        ''' Returns a new, empty entity rather than Nothing when no row matches; for example, after
        ''' Delete(5) the row holds -5, fails both conditions, and the caller gets an entity with a
        ''' default Id.
        ''' </summary>
        Public Function GetEntityObject(ByVal Id As Integer) As CLS_ValesDeDespensa_Info
            Try
                ' Because of NUM_DOC > 0, an Id of zero or below never matches any row.
                Dim DataTable As DataTable = ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC = {1} AND NUM_DOC > 0", HeaderTableName, Id), ConnectionString)
                Dim oValesDeDespensa_Info As New CLS_ValesDeDespensa_Info
                If Not DataTable Is Nothing Then
                    If DataTable.Rows.Count > 0 Then
                        oValesDeDespensa_Info = GetEntityObject(DataTable.Rows(0))
                    End If
                End If
                Return oValesDeDespensa_Info
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_ValesDeDespensa_DAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' Builds the header field list in a fixed order, each value tagged Number, Text or
        ''' DateTime, plus one inner list per detail line, and returns whatever InsertinBook
        ''' returns; the header's Id is not among the fields sent.
        ''' </summary>
        Public Function Insert(ByVal ValesDeDespensaInfo As CLS_ValesDeDespensa_Info) As Integer
            Try
                If Not ValesDeDespensaInfo Is Nothing Then
                    Dim oFieldValues As New List(Of Common.DataLayer.CLS_FieldValues)
                    'Aquí comienzan los datos para el encabezado
                    With ValesDeDespensaInfo
                        oFieldValues.Add(New Common.DataLayer.CLS_FieldValues("version", .version, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Number))
                        oFieldValues.Add(New Common.DataLayer.CLS_FieldValues("tipoOperacion", .tipoOperacion, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                        oFieldValues.Add(New Common.DataLayer.CLS_FieldValues("registroPatronal", .registroPatronal, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                        oFieldValues.Add(New Common.DataLayer.CLS_FieldValues("numeroDeCuenta", .numeroDeCuenta, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                        oFieldValues.Add(New Common.DataLayer.CLS_FieldValues("total", .total, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Number))
                        oFieldValues.Add(New Common.DataLayer.CLS_FieldValues("UUID", .UUID, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                    End With
                    'Aquí comienzan los datos para el detalle
                    Dim oFieldValueDetail As New List(Of List(Of Common.DataLayer.CLS_FieldValues))
                    ' Each detail line becomes one inner list, and the lists keep the order of
                    ' Detalle.
                    For Each item As CLS_ValesDeDespensaDET_Info In ValesDeDespensaInfo.Detalle
                        Dim oFieldValueList As New List(Of Common.DataLayer.CLS_FieldValues)
                        With item
                            oFieldValueList.Add(New Common.DataLayer.CLS_FieldValues("identificador", .identificador, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            ' fecha is the only field tagged DateTime; importe and the header's
                            ' version and total are tagged Number.
                            oFieldValueList.Add(New Common.DataLayer.CLS_FieldValues("fecha", .fecha, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.DateTime))
                            oFieldValueList.Add(New Common.DataLayer.CLS_FieldValues("rfc", .rfc, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            oFieldValueList.Add(New Common.DataLayer.CLS_FieldValues("curp", .curp, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            oFieldValueList.Add(New Common.DataLayer.CLS_FieldValues("nombre", .nombre, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            oFieldValueList.Add(New Common.DataLayer.CLS_FieldValues("numSeguridadSocial", .numSeguridadSocial, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            oFieldValueList.Add(New Common.DataLayer.CLS_FieldValues("importe", .importe, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Number))
                        End With
                        oFieldValueDetail.Add(oFieldValueList)
                    Next
                    ' The book name, header fields, detail lists and connection string go to
                    ' InsertinBook together in one call.
                    Return Functions.InsertinBook(BookName, oFieldValues, oFieldValueDetail, ConnectionString)
                Else
                    ' The Catch below rewraps this, so the caller sees
                    ' "CLS_ValesDeDespensa_DAL.Insert: No recibí el parámetro correcto.".
                    Throw New Exception("No recibí el parámetro correcto.")
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_ValesDeDespensa_DAL.Insert: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' Sends the same header and detail fields as Insert, in the same order and with the same
        ''' types, so a column added to one method must be added to the other.
        ''' </summary>
        Public Function Update(ByVal ValesDeDespensaInfo As CLS_ValesDeDespensa_Info) As Integer
            Try
                If Not ValesDeDespensaInfo Is Nothing Then
                    Dim oFieldValues As New List(Of Common.DataLayer.CLS_FieldValues)
                    'Aquí comienzan los datos para el encabezado
                    With ValesDeDespensaInfo
                        oFieldValues.Add(New Common.DataLayer.CLS_FieldValues("version", .version, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Number))
                        oFieldValues.Add(New Common.DataLayer.CLS_FieldValues("tipoOperacion", .tipoOperacion, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                        oFieldValues.Add(New Common.DataLayer.CLS_FieldValues("registroPatronal", .registroPatronal, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                        oFieldValues.Add(New Common.DataLayer.CLS_FieldValues("numeroDeCuenta", .numeroDeCuenta, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                        oFieldValues.Add(New Common.DataLayer.CLS_FieldValues("total", .total, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Number))
                        oFieldValues.Add(New Common.DataLayer.CLS_FieldValues("UUID", .UUID, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                    End With
                    'Aquí comienzan los datos para el detalle
                    Dim oFieldValueDetail As New List(Of List(Of Common.DataLayer.CLS_FieldValues))
                    ' A Detalle of Nothing is sent as no detail lines. The detail lines are sent again in
                    ' full with the header.
                    For Each item As CLS_ValesDeDespensaDET_Info In If(ValesDeDespensaInfo.Detalle, New List(Of CLS_ValesDeDespensaDET_Info))
                        Dim oFieldValueList As New List(Of Common.DataLayer.CLS_FieldValues)
                        With item
                            oFieldValueList.Add(New Common.DataLayer.CLS_FieldValues("identificador", .identificador, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            oFieldValueList.Add(New Common.DataLayer.CLS_FieldValues("fecha", .fecha, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.DateTime))
                            oFieldValueList.Add(New Common.DataLayer.CLS_FieldValues("rfc", .rfc, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            oFieldValueList.Add(New Common.DataLayer.CLS_FieldValues("curp", .curp, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            oFieldValueList.Add(New Common.DataLayer.CLS_FieldValues("nombre", .nombre, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            oFieldValueList.Add(New Common.DataLayer.CLS_FieldValues("numSeguridadSocial", .numSeguridadSocial, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text))
                            oFieldValueList.Add(New Common.DataLayer.CLS_FieldValues("importe", .importe, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Number))
                        End With
                        oFieldValueDetail.Add(oFieldValueList)
                    Next
                    ' The entity's Id tells UpdateinBook which voucher the header and the full set
                    ' of detail lines belong to.
                    Return Functions.UpdateinBook(BookName, oFieldValues, oFieldValueDetail, ValesDeDespensaInfo.Id, ConnectionString)
                Else
                    Throw New Exception("No recibí el parámetro correcto.")
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_ValesDeDespensa_DAL.Update: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        Public Function Delete(ByVal Id As Integer) As Integer
            Return ExecuteScalar(String.Format("UPDATE {0} SET NUM_DOC = NUM_DOC * -1 WHERE NUM_DOC = {1}; SELECT @@RowCount ", HeaderTableName, Id), ConnectionString)
        End Function

        Public Function GetDetalle(ByVal Id As Integer) As List(Of CLS_ValesDeDespensaDET_Info)
            ' sql starts empty so it has a value even when DetailTableName is empty and no query
            ' text is built.
            Dim sql As String = String.Empty

            Try
                ' The Id goes into the query as an integer, matching the header's NUM_DOC.
                If Not String.IsNullOrEmpty(DetailTableName) Then sql = String.Format("SELECT * FROM {0} WHERE NUM_DOC={1}", DetailTableName, Id)
                Dim DataTable As DataTable = ExecuteDatatable(sql, ConnectionString)
                If Not DataTable Is Nothing Then
                    If DataTable.Rows.Count > 0 Then
                        Dim oListDet As New List(Of CLS_ValesDeDespensaDET_Info)
                        ' Detail lines keep the order in which the query returns the rows.
                        For Each Row As DataRow In DataTable.Rows
                            ' A row that fails to map raises an error instead of being added to
                            ' the list.
                            oListDet.Add(GetDetailEntityObject(Row))
                        Next
                        Return oListDet
                    End If
                End If
            Catch ex As Exception
                ' Any failure here is passed on; an empty result below gives Nothing, so callers never
                ' get an empty list.
                Dim msg As String = String.Format("CLS_ValesDeDespensa_DAL.GetDetalle: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
            Return Nothing
        End Function
        ''' <summary>
        ''' Copies one detail row into a new detail entity, leaving defaults for DBNull columns; Id
        ''' receives the row's NUM_DOC, which GetDetalle has already filtered to equal the header's
        ''' Id, so all lines of voucher 12 come back with Id 12.
        ''' </summary>
        Public Function GetDetailEntityObject(ByVal Row As DataRow) As CLS_ValesDeDespensaDET_Info
            Try
                Dim oValesDeDespensaDetail As New CLS_ValesDeDespensaDET_Info
                With oValesDeDespensaDetail
                    If Not IsDBNull(Row.Item("Num_Doc")) Then .Id = Row.Item("Num_Doc")
                    If Not IsDBNull(Row.Item("identificador")) Then .identificador = Row.Item("identificador")
                    If Not IsDBNull(Row.Item("fecha")) Then .fecha = Row.Item("fecha")
                    If Not IsDBNull(Row.Item("rfc")) Then .rfc = Row.Item("rfc")
                    If Not IsDBNull(Row.Item("curp")) Then .curp = Row.Item("curp")
                    If Not IsDBNull(Row.Item("nombre")) Then .nombre = Row.Item("nombre")
                    If Not IsDBNull(Row.Item("numSeguridadSocial")) Then .numSeguridadSocial = Row.Item("numSeguridadSocial")
                    If Not IsDBNull(Row.Item("importe")) Then .importe = Row.Item("importe")
                End With
                ' A missing column makes Row.Item throw, so this return is reached only when all
                ' eight columns are present in the row.
                Return oValesDeDespensaDetail
            Catch ex As Exception
                ' Any failure, such as a missing column, is passed on as an exception.
                Dim msg As String = String.Format("CLS_ValesDeDespensa_DAL.GetDetailEntityObject: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

    End Class

End Namespace
