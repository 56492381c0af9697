' Reads, writes and soft-deletes one general-configuration record in a table whose physical name
' is looked up at run time from the book name through CLS_MAESTRA. Every public operation resolves
' that table name first and does nothing when the lookup returns an empty name, returning Nothing,
' 0 or False instead. Reads select rows with NUM_DOC > 0 and turn the first one into an entity
' through the DataRow overload of GetEntityObjects. Insert and Update build the same column/value
' list and pass it to InsertinBook or UpdateinBook. Delete negates NUM_DOC, which is why every
' read filters on positive values.
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.PROCNASA.Utilitarios
Imports System.Data.SqlClient
Imports LORVAVEX.GLOBAL
Imports LORVAVEX.MINETRA.CoreFoundation.Common
Imports ThoughtWorks.QRCode.Codec
Namespace DataLayer
    Public Class CLS_GeneralConfigDAL
        ''' <summary>
        ''' Key passed to GetHeaderTableName to find the table that holds this record; InsertinBook
        ''' and UpdateinBook receive this key rather than the resolved table name.
        ''' </summary>
        Public Const m_BookName As String = "gGeneralConfig"
        ''' <summary>
        ''' Holds the last table name resolved by Insert, Update, Delete, IsGeneralConfigEmpty or
        ''' the transaction read; the parameterless GetEntityObjects declares a local of the same
        ''' name, so it leaves this field unchanged.
        ''' </summary>
        Private HeaderTableName As String = String.Empty
        ''' <summary>
        ''' Stays Nothing when the global system connection string is blank and no caller sets the
        ''' property.
        ''' </summary>
        Private m_ConnectionString As String

#Region "Constructor "

        Public Sub New()
            ' Copies the global setting only when it is not blank, so callers can still assign
            ' ConnectionString afterwards.
            If Not String.IsNullOrWhiteSpace(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString
        End Sub

#End Region

#Region "Propiedades"

        Public Property ConnectionString() As String
            Get
                Return m_ConnectionString
            End Get
            Set(ByVal Value As String)
                m_ConnectionString = Value
            End Set
        End Property

#End Region

#Region "Metodos"

        ''' <summary>
        ''' Maps one result row onto a new entity. Most columns are guarded with IsDBNull, so a NULL
        ''' leaves the entity's default value in place. Every column read here must exist in the row
        ''' except EstadoDeCuentaCombustible; a missing column raises an exception that is rethrown
        ''' below.
        ''' </summary>
        Public Function GetEntityObjects(Row As DataRow) As CLS_GeneralConfigInfo
            Try
                Dim GeneralConfigInfo As New CLS_GeneralConfigInfo
                With GeneralConfigInfo
                    If Not IsDBNull(Row("Num_Doc")) Then .Id = Row("Num_Doc")
                    If Not IsDBNull(Row("ImportErrorPath")) Then .ImportErrorPath = Row("ImportErrorPath")
                    If Not IsDBNull(Row("ProcesedPath")) Then .ImportProcesedPath = Row("ProcesedPath")
                    If Not IsDBNull(Row("ImportXmlPath")) Then .ImportXmlPath = Row("ImportXmlPath")
                    ' The two account columns have no NULL guard: DBNull.ToString returns an empty
                    ' string, so NULL becomes "", and a value such as " 2105 " is stored as
                    ' "2105".
                    .CtaIvaXCobrar = Row("CtaIvaXCobrar").ToString.Trim
                    .CtaIvaXPagar = Row("CtaIvaXPagar").ToString.Trim
                    If Not IsDBNull(Row("TipoFecha")) Then .TipoFecha = Row("TipoFecha")
                    If Not IsDBNull(Row("MostrarImpuestos")) Then .MostrarImpuestos = Row("MostrarImpuestos")
                    If Not IsDBNull(Row("MostrarImpuestosSum")) Then .MostrarImpuestosSum = Row("MostrarImpuestosSum")
                    If Not IsDBNull(Row("MostrarImpuestosDet")) Then .MostrarImpuestosDet = Row("MostrarImpuestosDet")
                    If Not IsDBNull(Row("ImportSource")) Then .ImportSource = Row("ImportSource")
                    If Not IsDBNull(Row("importClient")) Then .AutoImportClient = Row("importClient")
                    If Not IsDBNull(Row("importSupplier")) Then .AutoImportSupplier = Row("importSupplier")
                    If Not IsDBNull(Row("importTrabajador")) Then .AutoImportTrabajador = Row("importTrabajador")
                    If Not IsDBNull(Row("importProduct")) Then .AutoImportProducts = Row("importProduct")
                    If Not IsDBNull(Row("importSupplierProduct")) Then .AutoImportSupplierProducts = Row("importSupplierProduct")
                    If Not IsDBNull(Row("importTrabajadorProduct")) Then .AutoImportTrabajadorProducts = Row("importTrabajadorProduct")
                    If Not IsDBNull(Row("ImportarEspirit")) Then .ImportarEspirit = Row("ImportarEspirit")
                    If Not IsDBNull(Row("IDProyEspirit")) Then .IDProyEspirit = Row("IDProyEspirit")
                    If Not IsDBNull(Row("ExportNameFormat")) Then .ExportNameFormat = Row("ExportNameFormat")
                    If Not IsDBNull(Row("ValidarEstatusSAT")) Then .ValidarEstatusSAT = Row("ValidarEstatusSAT")
                    If Not IsDBNull(Row("LayoutToUse")) Then .LayoutToUse = Row("LayoutToUse")
                    If Not IsDBNull(Row("TipoMigracion")) Then .TipoMigracion = Row("TipoMigracion")
                    ' This optional column is checked with Columns.Contains, so tables without it
                    ' still map and the property keeps its default.
                    If Row.Table.Columns.Contains("EstadoDeCuentaCombustible") Then
                        If Not IsDBNull(Row("EstadoDeCuentaCombustible")) Then .EstadoDeCuentaCombustible = Row("EstadoDeCuentaCombustible")
                    End If
                End With 'GeneralConfigInfo
                Return GeneralConfigInfo
            Catch ex As Exception
                ' Callers receive a plain Exception that carries only the original message; the
                ' original exception type is not kept as an inner exception.
                Throw New Exception(ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Loads the configuration with this object's own connection string. It returns Nothing
        ''' when the table name is empty or when no row has a positive NUM_DOC. If several rows
        ''' qualify, only the first returned row is used, and the query has no ORDER BY.
        ''' </summary>
        Public Function GetEntityObjects() As CLS_GeneralConfigInfo
            Try
                Dim HeaderTableName = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(m_BookName)
                If Not String.IsNullOrEmpty(HeaderTableName) Then
                    ' The NUM_DOC > 0 filter skips rows that Delete has negated.
                    Dim Data = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0", HeaderTableName), ConnectionString)
                    If Data IsNot Nothing AndAlso Data.Rows.Count > 0 Then
                        Return GetEntityObjects(Data.Rows(0))
                    End If
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Performs the same read as the parameterless overload, but both the table-name lookup and
        ''' the SELECT run through the supplied transaction object instead of a connection string.
        ''' For that reason CLS_MAESTRA is created here without a connection string.
        ''' </summary>
        Public Function GetEntityObjects(Transaction As CLS_SqlCommandWithTransaction) As CLS_GeneralConfigInfo
            Try
                Dim tMaestra As New CLS_MAESTRA
                HeaderTableName = tMaestra.GetHeaderTableName(m_BookName, Transaction)
                If Not String.IsNullOrEmpty(HeaderTableName) Then
                    Dim Sql = String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0", HeaderTableName)
                    Dim Data = Transaction.ExecuteDatable(Sql)
                    If Data IsNot Nothing AndAlso Data.Rows.Count > 0 Then
                        Return GetEntityObjects(Data.Rows(0))
                    End If
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Builds the full column list from the entity and returns the result of InsertinBook. It
        ''' returns 0 when the entity is Nothing or the table name cannot be resolved. No Num_Doc
        ''' value is supplied, so the entity's Id plays no part in the insert.
        ''' </summary>
        Public Function Insert(GeneralConfigInfo As CLS_GeneralConfigInfo) As Integer
            Try
                If GeneralConfigInfo IsNot Nothing Then
                    With GeneralConfigInfo
                        Dim FieldValuesHeader As New List(Of CLS_FieldValues)
                        FieldValuesHeader.Add(New CLS_FieldValues("ImportErrorPath", .ImportErrorPath))
                        FieldValuesHeader.Add(New CLS_FieldValues("ProcesedPath", .ImportProcesedPath))
                        FieldValuesHeader.Add(New CLS_FieldValues("ImportXmlPath", .ImportXmlPath))
                        ' The account columns are sent with the char field type; the other text
                        ' columns use the constructor's default type.
                        FieldValuesHeader.Add(New CLS_FieldValues("CtaIvaXPagar", .CtaIvaXPagar, ModEnums.FieldType.TipoChar))
                        FieldValuesHeader.Add(New CLS_FieldValues("CtaIvaXCobrar", .CtaIvaXCobrar, ModEnums.FieldType.TipoChar))
                        FieldValuesHeader.Add(New CLS_FieldValues("TipoFecha", .TipoFecha))
                        ' Flags are converted to 1 or 0 before being passed with the boolean field
                        ' type; for example, MostrarImpuestos = True is written as 1.
                        FieldValuesHeader.Add(New CLS_FieldValues("MostrarImpuestos", IIf(.MostrarImpuestos, 1, 0), ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("MostrarImpuestosSum", IIf(.MostrarImpuestosSum, 1, 0), ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("MostrarImpuestosDet", IIf(.MostrarImpuestosDet, 1, 0), ModEnums.FieldType.TipoBoolean))
                        ' ImportSource, LayoutToUse and TipoMigracion are passed without the 1/0
                        ' conversion, so the property's own value is handed over with the boolean
                        ' field type.
                        FieldValuesHeader.Add(New CLS_FieldValues("ImportSource", .ImportSource, ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("importClient", IIf(.AutoImportClient, 1, 0), ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("importSupplier", IIf(.AutoImportSupplier, 1, 0), ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("importTrabajador", IIf(.AutoImportTrabajador, 1, 0), ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("importProduct", IIf(.AutoImportProducts, 1, 0), ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("importSupplierProduct", IIf(.AutoImportSupplierProducts, 1, 0), ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("importTrabajadorProduct", IIf(.AutoImportTrabajadorProducts, 1, 0), ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("ImportarEspirit", IIf(.ImportarEspirit, 1, 0), ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("IDProyEspirit", .IDProyEspirit))
                        FieldValuesHeader.Add(New CLS_FieldValues("ExportNameFormat", .ExportNameFormat))
                        FieldValuesHeader.Add(New CLS_FieldValues("ValidarEstatusSAT", IIf(.ValidarEstatusSAT, 1, 0), ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("LayoutToUse", .LayoutToUse, ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("TipoMigracion", .TipoMigracion, ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("EstadoDeCuentaCombustible", IIf(.EstadoDeCuentaCombustible, 1, 0), ModEnums.FieldType.TipoBoolean))
                        ' The table name is resolved only to confirm that the book maps to a
                        ' table; the insert itself is addressed by m_BookName.
                        Dim tMaestra As New CLS_MAESTRA With {.ConnectionString = m_ConnectionString}
                        HeaderTableName = tMaestra.GetHeaderTableName(m_BookName)
                        If Not String.IsNullOrWhiteSpace(HeaderTableName) Then
                            ' Nothing is passed as the third argument of InsertinBook.
                            Return InsertinBook(m_BookName, FieldValuesHeader, Nothing, ConnectionString)
                        End If
                    End With 'GeneralConfigInfo
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Writes the same column list as Insert to the row identified by the entity's Id, which
        ''' GetEntityObjects fills from Num_Doc. When a column is added, Insert, Update and the
        ''' DataRow mapping must all be changed together. It returns UpdateinBook's result, or 0
        ''' when the entity is Nothing or the table name is blank.
        ''' </summary>
        Public Function Update(GeneralConfigInfo As CLS_GeneralConfigInfo) As Integer
            Try
                If GeneralConfigInfo IsNot Nothing Then
                    With GeneralConfigInfo
                        Dim FieldValuesHeader As New List(Of CLS_FieldValues)
                        FieldValuesHeader.Add(New CLS_FieldValues("ImportErrorPath", .ImportErrorPath))
                        FieldValuesHeader.Add(New CLS_FieldValues("ProcesedPath", .ImportProcesedPath))
                        FieldValuesHeader.Add(New CLS_FieldValues("ImportXmlPath", .ImportXmlPath))
                        FieldValuesHeader.Add(New CLS_FieldValues("CtaIvaXPagar", .CtaIvaXPagar, ModEnums.FieldType.TipoChar))
                        FieldValuesHeader.Add(New CLS_FieldValues("CtaIvaXCobrar", .CtaIvaXCobrar, ModEnums.FieldType.TipoChar))
                        FieldValuesHeader.Add(New CLS_FieldValues("TipoFecha", .TipoFecha))
                        ' Reads the entity's m_ members for the three tax-display flags, whereas
                        ' Insert reads the MostrarImpuestos properties.
                        FieldValuesHeader.Add(New CLS_FieldValues("MostrarImpuestos", IIf(.m_MostrarImpuestos, 1, 0), ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("MostrarImpuestosSum", IIf(.m_MostrarImpuestosSum, 1, 0), ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("MostrarImpuestosDet", IIf(.m_MostrarImpuestosDet, 1, 0), ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("ImportSource", .ImportSource, ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("importClient", IIf(.AutoImportClient, 1, 0), ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("importSupplier", IIf(.AutoImportSupplier, 1, 0), ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("importTrabajador", IIf(.AutoImportTrabajador, 1, 0), ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("importProduct", IIf(.AutoImportProducts, 1, 0), ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("importSupplierProduct", IIf(.AutoImportSupplierProducts, 1, 0), ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("importTrabajadorProduct", IIf(.AutoImportTrabajadorProducts, 1, 0), ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("ImportarEspirit", IIf(.ImportarEspirit, 1, 0), ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("IDProyEspirit", .IDProyEspirit))
                        FieldValuesHeader.Add(New CLS_FieldValues("ExportNameFormat", .ExportNameFormat))
                        FieldValuesHeader.Add(New CLS_FieldValues("ValidarEstatusSAT", IIf(.ValidarEstatusSAT, 1, 0), ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("LayoutToUse", .LayoutToUse, ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("TipoMigracion", .TipoMigracion, ModEnums.FieldType.TipoBoolean))
                        FieldValuesHeader.Add(New CLS_FieldValues("EstadoDeCuentaCombustible", IIf(.EstadoDeCuentaCombustible, 1, 0), ModEnums.FieldType.TipoBoolean))
                        Dim tMaestra As New CLS_MAESTRA With {.ConnectionString = m_ConnectionString}
                        HeaderTableName = tMaestra.GetHeaderTableName(m_BookName)
                        If Not String.IsNullOrWhiteSpace(HeaderTableName) Then
                            ' m_ConnectionString is the same value that the ConnectionString
                            ' property returns.
                            Return UpdateinBook(m_BookName, FieldValuesHeader, Nothing, .Id, m_ConnectionString)
                        End If
                    End With 'GeneralConfigInfo
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return 0
        End Function

        Public Function Delete(Id As Integer) As Integer
            Try
                Dim oMaestraBLL As New CLS_MAESTRA() With {.ConnectionString = m_ConnectionString}
                HeaderTableName = oMaestraBLL.GetHeaderTableName(m_BookName)
                If Not String.IsNullOrEmpty(HeaderTableName) Then
                    ' Id is an Integer formatted into the SQL text, so only digits and a sign can
                    ' appear in that part of the statement.
                    Return SqlHelper.ExecuteScalar(String.Format("UPDATE {0} SET NUM_DOC = (NUM_DOC * -1) WHERE NUM_DOC = {1}; SELECT @@RowCount ", HeaderTableName, Id), ConnectionString, 0)
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            Return 0
        End Function

        ''' <summary>
        ''' Returns True only when the table name resolves and no row has a positive NUM_DOC. When
        ''' the table name lookup comes back empty, the method returns False, which reports "not
        ''' empty".
        ''' </summary>
        Public Function IsGeneralConfigEmpty() As Boolean
            Try
                Dim tMaestra As New CLS_MAESTRA With {.ConnectionString = m_ConnectionString}
                HeaderTableName = tMaestra.GetHeaderTableName(m_BookName)
                If Not String.IsNullOrEmpty(HeaderTableName) Then
                    Dim Data = SqlHelper.ExecuteDatatable(String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0", HeaderTableName), ConnectionString)
                    If Data IsNot Nothing AndAlso Data.Rows.Count > 0 Then
                        Return False
                    Else
                        ' Reached when every row has been soft-deleted or the table has no rows.
                        Return True
                    End If
                End If
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try
            ' Reached only when the table name is empty.
            Return False
        End Function

#End Region

    End Class
End Namespace
