' Builds the SQL fragments used to read invoice rows from an external table, checks that table
' against stored configuration, and passes every query to one data-access object held in a private
' field. A binding-field list maps logical field names to real column names. GetComprobantes turns
' that list into an aliased select list. GetLayoutBindingFields and GetXmlBindingFields produce
' fixed lists that LayoutCheckConfig compares with a stored configuration before checking the live
' table's columns. ConfigExists and FindFirstConfigIdByKey read the configuration from a file, and
' the remaining instance methods wrap data-access calls, prefixing any error message with a method
' name.
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess

Namespace BusinessLayer
Public Class CLS_InterfazSql_BAL
    ''' <summary>
    ''' The only data-access instance, shared by every instance method of this object; the
    ''' ConnectionString property reads and writes its value directly, so set it before calling
    ''' methods that pass no connection string of their own.
    ''' </summary>
    Private m_InterfazSqlDal As New CLS_InterfazSql_DAL

    ''' <summary>
    ''' Pure pass-through to the data-access object; this class stores no connection string itself.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return m_InterfazSqlDal.ConnectionString
        End Get
        Set(ByVal value As String)
            m_InterfazSqlDal.ConnectionString = value
        End Set
    End Property

    ''' <summary>
    ''' Overload with no row limit: it passes -1, which the SqlTop &gt;= 0 test below treats as "no
    ''' TOP clause".
    ''' </summary>
    Public Function GetComprobantes(ByVal TableName As String, ByVal BindingFieldsInfo As CLS_ExternalTable_InfoBindingFields, ByVal Filter As String) As DataTable
        Return GetComprobantes(TableName, BindingFieldsInfo, Filter, -1)
    End Function

    ''' <summary>
    ''' Builds a select list from BindingFieldsInfo, one column per field aliased to its logical
    ''' FieldName, so result columns carry the logical names whatever the real columns are called.
    ''' Example: fields Folio→FolioExt and Serie→blank with SqlTop 10 give "Top 10 FolioExt As
    ''' [Folio], NULL As [Serie]", which goes to the data-access GetComprobantes with TableName and
    ''' Filter.
    ''' </summary>
    Public Function GetComprobantes(ByVal TableName As String, ByVal BindingFieldsInfo As CLS_ExternalTable_InfoBindingFields, ByVal Filter As String, ByVal SqlTop As Integer) As DataTable

        ' Every failure, including the validation throws below, is rethrown as a plain Exception
        ' whose message starts with "GetComprobantes: "; the original exception type is not kept.
        Try
            If BindingFieldsInfo Is Nothing Then
                Throw New Exception("No se recibieron los parámetros correctos <BindingFieldsInfo>.")
            End If

            ' Nothing is tested first with OrElse, so Count is never read on a missing list.
            If BindingFieldsInfo.Field Is Nothing OrElse BindingFieldsInfo.Field.Count <= 0 Then
                Throw New Exception("No hay campos configurados para cargar de la base de datos")
            End If

            Dim Columns As String = String.Empty

            For Each field In BindingFieldsInfo.Field
                ' The separator is added only once Columns already has text, so the list never
                ' starts with a comma.
                If Not String.IsNullOrWhiteSpace(Columns) Then
                    Columns &= ", "
                End If

                ' A field with no bound column still produces a column, filled with NULL, so the
                ' result keeps one column per configured field in list order.
                If String.IsNullOrWhiteSpace(field.BindingFieldName) Then
                    Columns &= String.Format("NULL As [{0}]", field.FieldName)
                Else
                    Select Case field.FieldName
                        ' The Xml field is cast to varchar(max) so it comes back as text
                        ' regardless of how the column is stored.
                        Case "Xml"
                            Columns &= String.Format("cast({0} as varchar(max)) As [{1}]", field.BindingFieldName, field.FieldName)
                        Case Else
                            ' BindingFieldName is inserted as written, without brackets, while the
                            ' alias is bracketed so logical names with spaces still work.
                            Columns &= String.Format("{0} As [{1}]", field.BindingFieldName, field.FieldName)
                    End Select

                End If
            Next

            ' Zero is accepted and gives "Top 0", an empty result that still has the column
            ' layout; any negative value leaves the clause out.
            If SqlTop >= 0 Then
                Columns = String.Format("Top {0} {1}", SqlTop, Columns)
            End If

            Return m_InterfazSqlDal.GetComprobantes(TableName, Columns, Filter)

        Catch ex As Exception
            Throw New Exception(String.Format("GetComprobantes: {0}", ex.Message))
        End Try

    End Function

    ''' <summary>
    ''' Returns a new list of 31 fields, each mapping a logical name to a column of the same name.
    ''' LayoutCheckConfig uses it as the required field set for the "GuardataLayoutImport" key. It
    ''' includes UUID and Observaciones3, the two names UpdateExternalImportationStatus looks up.
    ''' </summary>
    Public Shared Function GetLayoutBindingFields() As CLS_ExternalTable_InfoBindingFields
        Dim BindingFields As EntityObjects.CLS_ExternalTable_InfoBindingFields
        BindingFields = New EntityObjects.CLS_ExternalTable_InfoBindingFields

        BindingFields.Field = New List(Of EntityObjects.CLS_ExternalTable_InfoBindingFieldsField)

        Dim Field As EntityObjects.CLS_ExternalTable_InfoBindingFieldsField

        ' Entries are added in a fixed order, and that order becomes the column order if this list
        ' is passed to GetComprobantes.
        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "Version", .BindingFieldName = "Version"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "Origen", .BindingFieldName = "Origen"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "TipoComprobante", .BindingFieldName = "TipoComprobante"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "Folio", .BindingFieldName = "Folio"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "Serie", .BindingFieldName = "Serie"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "UUID", .BindingFieldName = "UUID"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "FechaTimbrado", .BindingFieldName = "FechaTimbrado"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "FechaFacturacion", .BindingFieldName = "FechaFacturacion"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "FechaPago", .BindingFieldName = "FechaPago"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "RazonSocialEmisor", .BindingFieldName = "RazonSocialEmisor"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "RazonSocialReceptor", .BindingFieldName = "RazonSocialReceptor"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "RFCEmisor", .BindingFieldName = "RFCEmisor"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "RFCReceptor", .BindingFieldName = "RFCReceptor"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "FormaDePago", .BindingFieldName = "FormaDePago"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "MetodoDePago", .BindingFieldName = "MetodoDePago"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "Moneda", .BindingFieldName = "Moneda"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "TipoCambio", .BindingFieldName = "TipoCambio"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "Subtotal", .BindingFieldName = "Subtotal"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "Iva", .BindingFieldName = "Iva"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "Total", .BindingFieldName = "Total"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "Cancelado", .BindingFieldName = "Cancelado"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "ClaveNomina", .BindingFieldName = "ClaveNomina"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "TipoNomina", .BindingFieldName = "TipoNomina"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "PeriodicidadPago", .BindingFieldName = "PeriodicidadPago"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "PolizaGenerada", .BindingFieldName = "PolizaGenerada"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "FechaGeneracionPoliza", .BindingFieldName = "FechaGeneracionPoliza"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "Observaciones1", .BindingFieldName = "Observaciones1"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "Observaciones2", .BindingFieldName = "Observaciones2"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "Observaciones3", .BindingFieldName = "Observaciones3"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "Observaciones4", .BindingFieldName = "Observaciones4"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "Observaciones5", .BindingFieldName = "Observaciones5"}
        BindingFields.Field.Add(Field)

        Return BindingFields
    End Function

    ''' <summary>
    ''' Returns the bound column name of the first entry whose FieldName equals FieldName. It throws
    ''' when no entry matches or when the match has a blank binding, so a caller never gets an empty
    ''' column name back.
    ''' </summary>
    Public Shared Function FindBindingField(ByVal BindingFieldsInfo As CLS_ExternalTable_InfoBindingFields, ByVal FieldName As String)
        Dim BindingField As CLS_ExternalTable_InfoBindingFieldsField = BindingFieldsInfo.Field.Find(Function(x) x.FieldName = FieldName)

        If BindingField Is Nothing Then
            Throw New Exception(String.Format("No se encontró el campo <{0}>", FieldName))
        End If

        If String.IsNullOrWhiteSpace(BindingField.BindingFieldName) Then
            Throw New Exception(String.Format("No se encontró el vínculo del campo <{0}>", FieldName))
        End If

        Return BindingField.BindingFieldName
    End Function

    ''' <summary>
    ''' Reports whether the configuration file holds a server entry matching both ConfigId and
    ''' ConfigKey.
    ''' </summary>
    Public Shared Function ConfigExists(ByVal FileConfigName As String, ByVal ConfigId As Integer, ByVal ConfigKey As String) As Boolean
        Dim ExternalTableInfo As CLS_ExternalTable_Info = New CLS_ExternalTable_Info

        If ExternalTableInfo Is Nothing Then
            ExternalTableInfo = New CLS_ExternalTable_Info
        End If

        ' The instance returned by LoadOrSaveFromFile replaces the empty one created above, so the
        ' search runs on the data read for FileConfigName.
        ExternalTableInfo = ExternalTableInfo.LoadOrSaveFromFile(FileConfigName)

        Dim ServerConfigFinded As CLS_ExternalTable_InfoServerConfig = Nothing

        ' A missing or empty ServerConfig list leaves the result Nothing, so the method returns
        ' False instead of throwing.
        If ExternalTableInfo.ServerConfig IsNot Nothing AndAlso ExternalTableInfo.ServerConfig.Count > 0 Then
            ServerConfigFinded = ExternalTableInfo.ServerConfig.Find(Function(x) x.Id = ConfigId AndAlso x.Key = ConfigKey)
        End If

        Return ServerConfigFinded IsNot Nothing
    End Function

    ''' <summary>
    ''' Thin wrapper: the optional connection string defaults to an empty string and is forwarded
    ''' unchanged, and errors are rewrapped with a "GetTableColumns: " prefix.
    ''' </summary>
    Public Function GetTableColumns(ByVal TableName As String, Optional vConnectionString As String = "") As List(Of String)
        Try
            Return m_InterfazSqlDal.GetTableColumns(TableName, vConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("GetTableColumns: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Checks that every bound column in BindingFields exists in TableName; it returns True or
    ''' throws and never returns False. GetTableColumns is called here with no connection string
    ''' argument.
    ''' </summary>
    Public Function CheckColumns(ByVal TableName As String, ByVal BindingFields As CLS_ExternalTable_InfoBindingFields) As Boolean
        Try
            Dim ServerTableColumns As List(Of String)
            ServerTableColumns = GetTableColumns(TableName)

            ' An empty column list is treated as a failure to read the table, not as "every column
            ' missing".
            If ServerTableColumns Is Nothing OrElse ServerTableColumns.Count <= 0 Then
                Throw New Exception(String.Format("No fue posible verificar las columnas de la tabla <{0}>", TableName))
            End If

            Dim ColumnsNotExistsInServerTable As String = String.Empty

            For Each field In BindingFields.Field
                ' Binding names are trimmed before the check, and List.Contains compares strings
                ' exactly. So a configured " Folio " matches a server column "Folio", but "folio"
                ' is reported as missing.
                If Not ServerTableColumns.Contains(field.BindingFieldName.Trim) Then
                    If Not String.IsNullOrWhiteSpace(ColumnsNotExistsInServerTable) Then
                        ColumnsNotExistsInServerTable &= ", "
                    End If
                    ColumnsNotExistsInServerTable &= field.BindingFieldName.Trim
                End If
            Next

            ' All missing names are collected first, so a single exception lists them together,
            ' e.g. "Serie, UUID".
            If Not String.IsNullOrWhiteSpace(ColumnsNotExistsInServerTable) Then
                Throw New Exception(String.Format("La tabla {0} no contiene las siguientes columnas: {1}.", TableName, ColumnsNotExistsInServerTable))
            End If

            Return True

        Catch ex As Exception
            Throw New Exception(String.Format("CheckColumns: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Validates one stored configuration end to end. The server entry and the field set for
    ''' ConfigId/ConfigKey must both exist, the field set must name every field of the built-in list
    ''' for that key, and each bound column must exist in the live table. It returns True or throws
    ''' with ConfigId in the message.
    ''' </summary>
    Public Function LayoutCheckConfig(ByVal ExternalTableInfo As CLS_ExternalTable_Info, ByVal ConfigId As Integer, ByVal ConfigKey As String) As Boolean
        Try
            Dim _ConfigId As Integer = ConfigId
            Dim _ConfigKey As String = ConfigKey

            If ExternalTableInfo Is Nothing Then
                Throw New Exception("No se recibió el parámetro <ExternalTableInfo>.")
            End If

            If ExternalTableInfo.ServerConfig Is Nothing OrElse ExternalTableInfo.ServerConfig.Count <= 0 Then
                Throw New Exception("No existe ninguna configuración de servidor.")
            End If

            ' BindingFields here is a list of field sets, one per configuration, told apart below
            ' by ConfigId and ConfigKey.
            If ExternalTableInfo.BindingFields Is Nothing OrElse ExternalTableInfo.BindingFields.Count <= 0 Then
                Throw New Exception("No existe ninguna configuración de campos.")
            End If

            Dim ServerConfig = ExternalTableInfo.ServerConfig.Find(Function(x) x.Id = _ConfigId AndAlso x.Key = _ConfigKey)

            If ServerConfig Is Nothing Then
                Throw New Exception("No existe la configuración del server.")
            End If

            Dim BindingFields = ExternalTableInfo.BindingFields.Find(Function(x) x.ConfigId = _ConfigId AndAlso x.ConfigKey = _ConfigKey)

            If BindingFields Is Nothing Then
                Throw New Exception("No existe la configuración de campos del layout.")
            End If

            ' The connection string is built from the matched server entry's own server, user,
            ' password and database, and is passed explicitly to GetTableColumns instead of the
            ' empty default.
            Dim ConnectionString As String = SqlHelper.BuildSQLConnectionString(ServerConfig.Server, ServerConfig.UserName, ServerConfig.Password, ServerConfig.DataBaseName)
            Dim ServerTableColumns As List(Of String)
            ServerTableColumns = GetTableColumns(ServerConfig.TableName, ConnectionString)

            If ServerTableColumns Is Nothing OrElse ServerTableColumns.Count <= 0 Then
                Throw New Exception(String.Format("No fue posible verificar las columnas de la tabla <{0}>.", ServerConfig.TableName))
            End If

            'Check all fields to layout
            Dim BindingFieldsLayout As EntityObjects.CLS_ExternalTable_InfoBindingFields

            ' The key picks the required field set: the full layout list, the Xml list, or, for
            ' any other key, an empty list. The empty list makes the next loop do nothing, so only
            ' the column check applies.
            Select Case _ConfigKey
                Case "GuardataLayoutImport"
                    BindingFieldsLayout = GetLayoutBindingFields()
                Case "GuardataDefaultImport"
                    BindingFieldsLayout = GetXmlBindingFields()
                Case Else
                    BindingFieldsLayout = New EntityObjects.CLS_ExternalTable_InfoBindingFields
                    BindingFieldsLayout.Field = New List(Of EntityObjects.CLS_ExternalTable_InfoBindingFieldsField)
            End Select

            Dim LayoutNotExistsInConfig As String = String.Empty

            For Each FieldLayout In BindingFieldsLayout.Field
                ' Only FieldName is compared here; whether each configured field has a usable
                ' binding is left to the column check further down.
                If BindingFields.Field.Find(Function(x) x.FieldName = FieldLayout.FieldName) Is Nothing Then
                    If Not String.IsNullOrWhiteSpace(LayoutNotExistsInConfig) Then
                        LayoutNotExistsInConfig &= ", "
                    End If
                    LayoutNotExistsInConfig &= FieldLayout.FieldName
                End If
            Next

            If Not String.IsNullOrWhiteSpace(LayoutNotExistsInConfig) Then
                ' Only the missing logical names are listed, e.g. "Moneda, Total", so the message
                ' shows what to add to the configuration.
                Throw New Exception(String.Format("La configuración no contiene todos los campos de layout: {1}.", ServerConfig.Id, LayoutNotExistsInConfig))
            End If

            'Check Server Table In Ddbb
            Dim ColumnsNotExistsInServerTable As String = String.Empty

            For Each Field In BindingFields.Field
                ' Origen is exempt from the column check unless the server entry's CustomField1,
                ' trimmed and upper-cased, equals "VARIADO". So " variado " causes Origen's column
                ' to be checked, while a blank or any other value skips it.
                If Field.FieldName = "Origen" AndAlso (String.IsNullOrWhiteSpace(ServerConfig.CustomField1) OrElse Not ServerConfig.CustomField1.Trim.ToUpper = "VARIADO") Then
                    Continue For
                End If

                ' The same trimmed, exact comparison as in CheckColumns: differences in letter
                ' case count as missing.
                If Not ServerTableColumns.Contains(Field.BindingFieldName.Trim) Then
                    If Not String.IsNullOrWhiteSpace(ColumnsNotExistsInServerTable) Then
                        ColumnsNotExistsInServerTable &= ", "
                    End If
                    ColumnsNotExistsInServerTable &= Field.BindingFieldName.Trim
                End If
            Next

            If Not String.IsNullOrWhiteSpace(ColumnsNotExistsInServerTable) Then
                Throw New Exception(String.Format("La tabla <{0}> no contiene las siguientes columnas: {1}.", ServerConfig.TableName, ColumnsNotExistsInServerTable))
            End If

            Return True

        Catch ex As Exception
            Throw New Exception(String.Format("LayoutCheckConfig({0}): {1}", ConfigId, ex.Message))
        End Try
    End Function


    ''' <summary>
    ''' Writes Status into the column bound to Observaciones3 for rows whose UUID-bound column
    ''' equals UUID, and returns the data-access call's integer unchanged. Both column names come
    ''' from FindBindingField, so a field set lacking either one throws before the database is
    ''' touched.
    ''' </summary>
    Public Function UpdateExternalImportationStatus(ByVal TableName As String, ByVal BindingFields As CLS_ExternalTable_InfoBindingFields, ByVal UUID As String, ByVal Status As String) As Integer
        Try
            If String.IsNullOrWhiteSpace(TableName) Then
                Throw New Exception("No se recibió el parámetro <TableName>")
            End If

            Dim FieldKey As String = FindBindingField(BindingFields, "UUID")
            Dim FieldStatus As String = FindBindingField(BindingFields, "Observaciones3")

            Return m_InterfazSqlDal.UpdateExternalImportationStatus(TableName, FieldKey, UUID, FieldStatus, Status)

        Catch ex As Exception
            Throw New Exception(String.Format("UpdateExternalImportationStatus: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Pass-through to the data-access object with the usual "DeleteProcessed: " error prefix.
    ''' </summary>
    Public Function DeleteProcessed(ByVal TableName As String, ByVal FieldStatus As String) As Integer
        Try
            Return m_InterfazSqlDal.DeleteProcessed(TableName, FieldStatus)
        Catch ex As Exception
            Throw New Exception(String.Format("DeleteProcessed: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Holds two entity objects side by side; it has no behavior of its own.
    ''' </summary>
    Public Class gMaestraExInfo
        Public Property gMaestraInfo As EntityObjects.CLS_gMaestraInfo
        Public Property gMaestraObservacionesInfo As EntityObjects.CLS_gMaestraObservaciones_Info
    End Class

    ''' <summary>
    ''' Returns a new fixed set of eight fields, used by LayoutCheckConfig for the
    ''' "GuardataDefaultImport" key. It holds Xml, the one name that GetComprobantes casts to
    ''' varchar(max).
    ''' </summary>
    Public Shared Function GetXmlBindingFields() As CLS_ExternalTable_InfoBindingFields
        Dim BindingFields As EntityObjects.CLS_ExternalTable_InfoBindingFields
        BindingFields = New EntityObjects.CLS_ExternalTable_InfoBindingFields

        BindingFields.Field = New List(Of EntityObjects.CLS_ExternalTable_InfoBindingFieldsField)

        Dim Field As EntityObjects.CLS_ExternalTable_InfoBindingFieldsField

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "Fecha", .BindingFieldName = "Fecha"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "RFC", .BindingFieldName = "RFC"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "Origen", .BindingFieldName = "Origen"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "TipoComprobante", .BindingFieldName = "TipoComprobante"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "Serie", .BindingFieldName = "Serie"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "Folio", .BindingFieldName = "Folio"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "UUID", .BindingFieldName = "UUID"}
        BindingFields.Field.Add(Field)

        Field = New EntityObjects.CLS_ExternalTable_InfoBindingFieldsField With {.FieldName = "Xml", .BindingFieldName = "Xml"}
        BindingFields.Field.Add(Field)

        Return BindingFields

    End Function

    ''' <summary>
    ''' Returns the Id of the first server entry whose Key equals ConfigKey, ignoring Id in the
    ''' match. It returns 0 when the list is missing, empty or has no match, so an entry whose Id is
    ''' 0 cannot be told apart from "not found".
    ''' </summary>
    Public Shared Function FindFirstConfigIdByKey(ByVal FileConfigName As String, ByVal ConfigKey As String) As Integer
        Dim ExternalTableInfo As CLS_ExternalTable_Info = New CLS_ExternalTable_Info

        If ExternalTableInfo Is Nothing Then
            ExternalTableInfo = New CLS_ExternalTable_Info
        End If

        ExternalTableInfo = ExternalTableInfo.LoadOrSaveFromFile(FileConfigName)

        Dim ServerConfigFinded As CLS_ExternalTable_InfoServerConfig = Nothing

        If ExternalTableInfo.ServerConfig IsNot Nothing AndAlso ExternalTableInfo.ServerConfig.Count > 0 Then
            ServerConfigFinded = ExternalTableInfo.ServerConfig.Find(Function(x) x.Key = ConfigKey)
        End If

        If ServerConfigFinded IsNot Nothing Then
            Return ServerConfigFinded.Id
        End If

        Return 0

    End Function


    ''' <summary>
    ''' Builds a condition on FieldDate from up to two bounds, each used only when it is not earlier
    ''' than the cut-off below, the lowest value SQL Server's datetime type accepts. A default
    ''' DateTime therefore drops that bound, and dropping both gives an empty string.
    ''' </summary>
    Public Shared Function GetFilterByDateRange(ByVal FieldDate As String, ByVal MinDate As DateTime, ByVal Maxdate As DateTime) As String
        Dim ValidDate As Date = New Date(1753, 1, 1)

        Dim FilterMindate As String = String.Empty

        If MinDate >= ValidDate Then
            ' The dateadd/datediff pair truncates the column to midnight, and the bound is written
            ' as yyyy-MM-dd. So the comparison works in whole days, both ends are inclusive, and
            ' any time part of MinDate or Maxdate is ignored.
            FilterMindate = String.Format("dateadd(DD,datediff(DD,0,cast({0} as date)),0) >= '{1}'", FieldDate, MinDate.ToString("yyyy-MM-dd"))
        End If

        Dim FilterMaxDate As String = String.Empty

        If Maxdate >= ValidDate Then
            FilterMaxDate = String.Format("dateadd(DD,datediff(DD,0,cast({0} as date)),0) <= '{1}'", FieldDate, Maxdate.ToString("yyyy-MM-dd"))
        End If

        Dim Filter As String = FilterMindate
        ' " and " is inserted only when both bounds produced text; with one bound, Filter is just
        ' that condition.
        If Not String.IsNullOrEmpty(Filter) AndAlso Not String.IsNullOrEmpty(FilterMaxDate) Then
            Filter &= " and "
        End If
        Filter &= FilterMaxDate

        Return Filter
    End Function

    ''' <summary>
    ''' Selects the minimum of the day-truncated date column over the whole table, with no filter.
    ''' On an empty table, or when every date is NULL, min yields one NULL row, so the method
    ''' returns Nothing, which is DateTime.MinValue. Passing that to GetFilterByDateRange drops the
    ''' bound.
    ''' </summary>
    Public Function GetCfdFirstDate(ByVal TableName As String, ByVal BindingFieldDate As String) As DateTime
        Try
            Dim Columns As String = String.Format("min(dateadd(DD,datediff(DD,0,cast({0} as date)),0)) as [FechaInicial]", BindingFieldDate)
            Dim vComprobantes As DataTable = m_InterfazSqlDal.GetComprobantes(TableName, Columns, Nothing)

            If vComprobantes IsNot Nothing AndAlso vComprobantes.Rows.Count > 0 AndAlso Not IsDBNull(vComprobantes.Rows(0).Item(0)) Then
                Return CDate(vComprobantes.Rows(0).Item(0))
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("GetCfdFirstDate: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Counts rows matching Filter through the same select path as GetComprobantes. Returning
    ''' Nothing from an Integer function gives 0, so "no row" and "zero rows" look the same.
    ''' </summary>
    Public Function GetTotalRegisters(ByVal TableName As String, ByVal Filter As String) As Integer
        Try
            Dim Columns As String = "count(*) as [Total]"
            Dim vComprobantes As DataTable = m_InterfazSqlDal.GetComprobantes(TableName, Columns, Filter)

            If vComprobantes IsNot Nothing AndAlso vComprobantes.Rows.Count > 0 Then
                Return CInt(vComprobantes.Rows(0).Item(0))
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("GetTotalRegisters: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Pass-through; the data-access call decides which server is listed.
    ''' </summary>
    Public Function GetDatabases() As DataTable
        Try
            Return m_InterfazSqlDal.GetDatabases
        Catch ex As Exception
            Throw New Exception(String.Format("GetDatabases: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Pass-through with a "GetTablesName: " error prefix.
    ''' </summary>
    Public Function GetTablesName() As DataTable
        Try
            Return m_InterfazSqlDal.GetTablesName
        Catch ex As Exception
            Throw New Exception(String.Format("GetTablesName: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Pass-through with the table name forwarded unchanged.
    ''' </summary>
    Public Function GetColumnsNameByExternalTable(ByVal TableName As String) As DataTable
        Try
            Return m_InterfazSqlDal.GetColumnsNameByExternalTable(TableName)
        Catch ex As Exception
            Throw New Exception(String.Format("GetColumnsNameByExternalTable: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Forwards table, filter and optional connection string unchanged and returns the data-access
    ''' count.
    ''' </summary>
    Public Function GetTotalCFDI(ByVal TableName As String, ByVal Filter As String, Optional _ConnectionString As String = "") As Integer
        Try
            Return m_InterfazSqlDal.GetTotalCFDI(TableName, Filter, _ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("GetCFDIByRange: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Forwards Offset, Top, Filter, ColumnOrder and the optional connection string unchanged; all
    ''' paging happens in the data-access call.
    ''' </summary>
    Public Function GetCFDIByRange(ByVal TableName As String, ByVal Offset As Integer, ByVal Top As Integer, ByVal Filter As String, ByVal ColumnOrder As String, Optional _ConnectionString As String = "") As DataTable
        Try
            Return m_InterfazSqlDal.GetCFDIByRange(TableName, Offset, Top, Filter, ColumnOrder, _ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("GetCFDIByRange: {0}", ex.Message))
        End Try
    End Function


    ''' <summary>
    ''' Like GetCFDIByRange, but the caller also supplies the select list in Columns, which is
    ''' forwarded as given.
    ''' </summary>
    Public Function GetXMLCFDIByRange(ByVal TableName As String, ByVal Offset As Integer, ByVal Top As Integer, ByVal Columns As String, ByVal Filter As String, ByVal ColumnOrder As String, Optional _ConnectionString As String = "") As DataTable
        Try
            Return m_InterfazSqlDal.GetXMLCFDIByRange(TableName, Offset, Top, Columns, Filter, ColumnOrder, _ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("GetCFDIByRange: {0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Builds a quoted, comma-separated key list and passes it to the data-access update. A Nothing
    ''' or empty List does nothing. Any ValueUpdate other than "0" is turned into "1", so this
    ''' method only ever writes 0 or 1.
    ''' </summary>
    Public Sub UpdateStatuImport(ByVal TableName As String, ByVal List As List(Of String), ByVal ColumnUpdate As String, ByVal ColumnKey As String, ByVal ValueUpdate As String, Optional _ConnectionString As String = "")
        Try
            If List IsNot Nothing AndAlso List.Count > 0 Then
                Dim Cadena As String = String.Empty
                For Each item In List
                    ' Nothing items become empty strings and single quotes are doubled. For
                    ' example, items A and B'C produce "'A','B''C',".
                    Cadena = Cadena & String.Format("'{0}',", If(item, String.Empty).Replace("'", "''"))
                Next
                If ValueUpdate <> "0" Then
                    ValueUpdate = "1"
                End If
                ' The list is non-empty at this point, so Cadena always ends in a comma, and this
                ' removes it; the example above becomes "'A','B''C'".
                Cadena = Cadena.Remove(Cadena.Length - 1, 1)
                m_InterfazSqlDal.UpdateStatuImport(TableName, Cadena, ColumnUpdate, ColumnKey, ValueUpdate, _ConnectionString)
            End If
        Catch ex As Exception
            Throw New Exception(String.Format("UpdateStatuImport: {0}", ex.Message))
        End Try
    End Sub
End Class
End Namespace
