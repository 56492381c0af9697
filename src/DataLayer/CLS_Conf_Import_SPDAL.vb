' Reads and writes the import-procedure configuration records kept in the header table of the book
' "Conf_Import_SP". The constructor resolves that table's name and the connection string from the
' global configuration, and every other method depends on both being set. Reads either return raw
' DataTables or map one row into a CLS_Conf_Import_SPInfo through GetEntityObject(Row). Insert and
' Update send the same list of column, value and type entries to the eBOOK book functions. A
' record counts as live only while NUM_DOC is positive: Delete negates it, and every read filters
' on NUM_DOC > 0.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.PROCNASA.DataAccess

Namespace DataLayer
    Public Class CLS_Conf_Import_SPDAL
        ''' <summary>
        ''' Book key used both to look up HeaderTableName and in InsertinBook/UpdateinBook, so reads
        ''' and writes reach the same book.
        ''' </summary>
        Public Const BookName As String = "Conf_Import_SP"
        ''' <summary>
        ''' Set by the constructor and inserted as raw text into every SELECT and UPDATE below; it
        ''' is public and writable, so a caller can point the queries at another table.
        ''' </summary>
        Public HeaderTableName As String = ""

        Private m_ConnectionString As String
        ''' <summary>
        ''' Property wrapper only; the methods in this class read m_ConnectionString directly.
        ''' </summary>
        Public Property ConnectionString() As String
            Get
                Return m_ConnectionString
            End Get
            Set(ByVal value As String)
                m_ConnectionString = value
            End Set
        End Property


        ''' <summary>
        ''' Both values are assigned only when the global configuration exists and has a non-empty
        ''' system connection string; otherwise ConnectionString stays Nothing and HeaderTableName
        ''' keeps its empty initial value.
        ''' </summary>
        Public Sub New()
            ' AndAlso short-circuits, so SystemConnectionString is never read when CONFIG is
            ' Nothing.
            If PROCNASA.[GLOBAL].CONFIG IsNot Nothing AndAlso Not String.IsNullOrEmpty(PROCNASA.[GLOBAL].CONFIG.SystemConnectionString) Then
                ConnectionString = PROCNASA.[GLOBAL].CONFIG.SystemConnectionString
                Dim DAL As New MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA
                ' Resolves the physical header table for BookName once, so later queries need no
                ' further lookup.
                HeaderTableName = DAL.GetHeaderTableName(BookName)
            End If
        End Sub

        ''' <summary>
        ''' Returns every live record, or Nothing instead of an empty table when none exist, so
        ''' callers must test for Nothing before using Rows.
        ''' </summary>
        Public Function GetEntityObject() As DataTable
            Try
                ' NUM_DOC > 0 hides rows that Delete has negated; for example, a record numbered 7
                ' becomes -7 after Delete and no longer appears here.
                Dim SQLString As String = String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0", HeaderTableName)
                Dim resutl As DataTable = SqlHelper.ExecuteDatatable(SQLString, Me.m_ConnectionString)
                If Not resutl Is Nothing AndAlso resutl.Rows.Count > 0 Then
                    Return resutl
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                ' Only the message text is carried into the new exception, prefixed with the class
                ' and method name; the original exception type is not kept.
                Dim msg As String = String.Format("CLS_Conf_Import_SPDAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' Maps one row into a new entity; every column read below must exist in the row, or
        ''' Row.Item throws, which surfaces as a wrapped exception from the catch block.
        ''' </summary>
        Public Function GetEntityObject(ByVal Row As DataRow) As Guardata.Core.EntityObjects.CLS_Conf_Import_SPInfo
            Try
                'Valido que no sean Nothing
                If (Row Is Nothing) Then
                    ' A Nothing row is rejected up front; the catch below adds the method prefix
                    ' to this message.
                    Throw New Exception("No recibí los datos para llenar el objeto entidad.")
                End If
                'Retorno el valor
                Dim _ReturnValue As Guardata.Core.EntityObjects.CLS_Conf_Import_SPInfo
                _ReturnValue = New Guardata.Core.EntityObjects.CLS_Conf_Import_SPInfo
                If (Not Row Is Nothing) Then
                    With _ReturnValue
                        ' Each DBNull column is skipped, so the matching property keeps the value
                        ' it had when the entity was constructed. Num_Doc becomes Id, the value
                        ' Update later uses to pick the row.
                        If Not IsDBNull(Row.Item("Num_Doc")) Then .Id = Row.Item("Num_Doc")
                        If Not IsDBNull(Row.Item("Servidor")) Then .Servidor = Row.Item("Servidor")
                        If Not IsDBNull(Row.Item("USR")) Then .USR = Row.Item("USR")
                        If Not IsDBNull(Row.Item("Password")) Then .Password = Row.Item("Password")
                        If Not IsDBNull(Row.Item("DataBase")) Then .DataBase = Row.Item("DataBase")
                        If Not IsDBNull(Row.Item("Service_Name")) Then .Service_Name = Row.Item("Service_Name")
                        If Not IsDBNull(Row.Item("Puerto")) Then .Puerto = Row.Item("Puerto")
                        If Not IsDBNull(Row.Item("Protocolo")) Then .Protocolo = Row.Item("Protocolo")
                        If Not IsDBNull(Row.Item("Origen")) Then .Origen = Row.Item("Origen")
                        If Not IsDBNull(Row.Item("Paquete")) Then .Paquete = Row.Item("Paquete")
                        If Not IsDBNull(Row.Item("Funcion")) Then .Funcion = Row.Item("Funcion")
                        If Not IsDBNull(Row.Item("Procedimiento")) Then .Procedimiento = Row.Item("Procedimiento")

                        ' The stored value is assigned as it is; Insert and Update write this
                        ' field as 1 or 0.
                        If Not IsDBNull(Row.Item("MultiEmpresa")) Then .MultiEmpresa = Row.Item("MultiEmpresa")
                        If Not IsDBNull(Row.Item("Id_Proyecto")) Then .Id_Proyecto = Row.Item("Id_Proyecto")

                        If Not IsDBNull(Row.Item("LicenciaM")) Then .LicenciaM = Row.Item("LicenciaM")
                        ' The TipoAccion column goes into the property spelled TipoAcccion; keep
                        ' both names as they stand when changing either side.
                        If Not IsDBNull(Row.Item("TipoAccion")) Then .TipoAcccion = Row.Item("TipoAccion")
                        If Not IsDBNull(Row.Item("TablaCancelaciones")) Then .TablaCancelaciones = Row.Item("TablaCancelaciones")


                    End With
                End If
                'Retorno el valor
                Return _ReturnValue
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_Conf_Import_SPDAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' Always returns an entity: when no row matches, it returns a newly constructed
        ''' CLS_Conf_Import_SPInfo rather than Nothing.
        ''' </summary>
        Public Function GetEntityObject(ByVal Id As Integer) As Guardata.Core.EntityObjects.CLS_Conf_Import_SPInfo
            Try
                ' The extra NUM_DOC > 0 test blocks fetching a deleted row by its negated number;
                ' for Id = -7 the first condition could match a deleted row, but the second
                ' rejects it.
                Dim SQLString As String = String.Format("SELECT * FROM {0} WHERE NUM_DOC = {1} AND NUM_DOC > 0", HeaderTableName, Id)
                Dim resutl As DataTable = SqlHelper.ExecuteDatatable(SQLString, Me.m_ConnectionString)
                Dim ReturnValue As New Guardata.Core.EntityObjects.CLS_Conf_Import_SPInfo
                If Not resutl Is Nothing AndAlso resutl.Rows.Count > 0 Then
                    ' Only the first row is mapped; the row itself is turned into the entity
                    ' through GetEntityObject(Row).
                    ReturnValue = GetEntityObject(resutl.Rows(0))
                End If
                Return ReturnValue
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_Conf_Import_SPDAL.GetEntityObject: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' Returns the live records whose MultiEmpresa equals the argument and whose TipoAccion is
        ''' 0, or Nothing when there are none.
        ''' </summary>
        Public Function GetEntityObjectList(ByVal MultiEmpresa As Integer) As DataTable

            Try
                ' isnull treats a NULL MultiEmpresa or TipoAccion as 0, so rows with NULLs are
                ' included when MultiEmpresa = 0 and they also count as TipoAccion 0.
                Dim SQLString As String = String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0 and isnull(MultiEmpresa,0)={1} and isnull(TipoAccion,0)=0", HeaderTableName, MultiEmpresa)
                Dim resutl As DataTable = SqlHelper.ExecuteDatatable(SQLString, Me.m_ConnectionString)
                If Not resutl Is Nothing AndAlso resutl.Rows.Count > 0 Then
                    Return resutl
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_Conf_Import_SPDAL.GetEntityObjectList: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' Builds one column, value and type entry for each of the 16 fields and hands the list to
        ''' InsertinBook; Id is not sent, and the returned Integer is whatever InsertinBook gives
        ''' back.
        ''' </summary>
        Public Function Insert(ByVal Conf_Import_SPInfo As Guardata.Core.EntityObjects.CLS_Conf_Import_SPInfo) As Integer
            Try
                'Valido que sea diferente de nulo
                If Not Conf_Import_SPInfo Is Nothing Then
                    'Declaro las variables que voy a usar
                    Dim ReturnValue As Integer
                    ' The order and content of this list must stay in step with Update and with
                    ' the columns read in GetEntityObject(Row).
                    Dim ListFieldValues As New List(Of MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues)
                    'instancio la entidad para trabajar 
                    With Conf_Import_SPInfo
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Servidor", .Servidor, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("USR", .USR, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Password", .Password, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("DataBase", .DataBase, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Service_Name", .Service_Name, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Puerto", .Puerto, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Protocolo", .Protocolo, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Origen", .Origen, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Paquete", .Paquete, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Funcion", .Funcion, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Procedimiento", .Procedimiento, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                        ' A Boolean MultiEmpresa is stored as the string "1" or "0" and marked
                        ' numeric; for example, True gives "1".
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("MultiEmpresa", CStr(If(.MultiEmpresa = True, 1, 0)), MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeNumeric))
                        ' Id_Proyecto and TipoAcccion are passed as they are, marked numeric,
                        ' while Puerto is marked as text.
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Id_Proyecto", .Id_Proyecto, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeNumeric))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("LicenciaM", .LicenciaM, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("TipoAccion", .TipoAcccion, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeNumeric))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("TablaCancelaciones", .TablaCancelaciones, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))

                    End With
                    'Inserto el documento (transacción)
                    ReturnValue = MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(BookName, ListFieldValues, Nothing, Me.m_ConnectionString)
                    'Retorno el valor
                    Return ReturnValue
                Else
                    ' Raised for a Nothing entity and then wrapped by the catch block, so callers
                    ' see the "CLS_Conf_Import_SPDAL.Insert: " prefix.
                    Throw New Exception("No recibí el parámetro correcto.")
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_Conf_Import_SPDAL.Insert: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' Sends the same 16 entries as Insert, plus the entity's Id, to UpdateinBook; a new column
        ''' must be added here, in Insert and in GetEntityObject(Row).
        ''' </summary>
        Public Function Update(ByVal Conf_Import_SPInfo As Guardata.Core.EntityObjects.CLS_Conf_Import_SPInfo) As Integer
            Try
                'Valido que sea diferente de nulo
                If Not Conf_Import_SPInfo Is Nothing Then
                    'Declaro las variables que voy a usar
                    Dim ReturnValue As Integer
                    Dim ListFieldValues As New List(Of MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues)
                    'instancio la entidad para trabajar 
                    With Conf_Import_SPInfo
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Servidor", .Servidor, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("USR", .USR, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Password", .Password, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("DataBase", .DataBase, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Service_Name", .Service_Name, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Puerto", .Puerto, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Protocolo", .Protocolo, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Origen", .Origen, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Paquete", .Paquete, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Funcion", .Funcion, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Procedimiento", .Procedimiento, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                        ' Same 1 or 0 encoding as in Insert, so a read and write round trip keeps
                        ' the flag consistent.
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("MultiEmpresa", CStr(If(.MultiEmpresa = True, 1, 0)), MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeNumeric))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("Id_Proyecto", .Id_Proyecto, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeNumeric))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("LicenciaM", .LicenciaM, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("TipoAccion", .TipoAcccion, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeNumeric))
                        ListFieldValues.Add(New MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues("TablaCancelaciones", .TablaCancelaciones, MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.TypeText))
                    End With
                    'Actualizo el documento (transacción)
                    ReturnValue = MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(BookName, ListFieldValues, Nothing, Conf_Import_SPInfo.Id, Me.m_ConnectionString)
                    'Retorno el valor
                    Return ReturnValue
                Else
                    Throw New Exception("No recibí el parámetro correcto.")
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_Conf_Import_SPDAL.Update: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        Public Function Delete(ByVal Id As Integer) As Integer
            Dim SQLString As String = String.Format("UPDATE {0} SET NUM_DOC = NUM_DOC * -1 WHERE NUM_DOC = {1}; SELECT @@RowCount ", HeaderTableName, Id)
            ' The scalar result of the SELECT @@RowCount is converted to Integer on return.
            Return SqlHelper.ExecuteScalar(SQLString, Me.m_ConnectionString)
        End Function

        ''' <summary>
        ''' Same as GetEntityObjectList but keeps TipoAccion = 1; rows whose TipoAccion is neither
        ''' 0, NULL nor 1 appear in neither list.
        ''' </summary>
        Public Function GetEntityObjectListCancelados(ByVal MultiEmpresa As Integer) As DataTable

            Try
                ' As in GetEntityObjectList, NULL MultiEmpresa counts as 0; NULL TipoAccion counts
                ' as 0, so those rows never appear here.
                Dim SQLString As String = String.Format("SELECT * FROM {0} WHERE NUM_DOC > 0 and isnull(MultiEmpresa,0)={1} and isnull(TipoAccion,0)=1", HeaderTableName, MultiEmpresa)
                Dim resutl As DataTable = SqlHelper.ExecuteDatatable(SQLString, Me.m_ConnectionString)
                If Not resutl Is Nothing AndAlso resutl.Rows.Count > 0 Then
                    Return resutl
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Dim msg As String = String.Format("CLS_Conf_Import_SPDAL.GetEntityObjectListCancelados: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

    End Class


End Namespace
