' Reads and writes rows of the c_Municipio_ENC table as CLS_MunicipioInfo entities. All reads
' funnel through GetSimpleDatatableBy, which adds one exact-match condition for each entity
' property that differs from a default-constructed entity. FindBy and GetEntityObjects convert the
' returned rows with GetEntityObject. Insert and Update pass the column list from GetListValues to
' the shared book functions. Delete and DeleteAll negate NUM_DOC so the readers' NUM_DOC > 0
' condition hides the rows, whereas Destroy and DestroyAll remove rows for good.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer


Namespace DataLayer.CatalogoSAT
Public Class CLS_MunicipioDAL
    '===========================================================================================================================
    Public Const BookName As String = "c_Municipio_ENC"
    Public Const BookNameDet As String = "c_Municipio_DET"
    '===========================================================================================================================
    Private _ConnectionString As String
    ''' <summary>
    ''' Read queries and the delete and destroy statements use this value, but Insert and Update do
    ''' not. Without a configured value it remains Nothing until a caller sets it.
    ''' </summary>
    Public Property ConnectionString() As String
        Get
            Return _ConnectionString
        End Get
        Set(ByVal value As String)
            _ConnectionString = value
        End Set
    End Property
    '===========================================================================================================================
    Public Sub New()
        ' CONFIG is tested before its connection string is read, preventing a null dereference. If
        ' either test fails, the property is left unchanged and must be assigned before any query.
        If Not (PROCNASA.GLOBAL.CONFIG Is Nothing) Then
            If Not String.IsNullOrEmpty(PROCNASA.GLOBAL.CONFIG.SystemConnectionString) Then
                ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString
            End If
        End If
    End Sub
    '===========================================================================================================================
    Private Function GetListValues(ByVal ObjInfo As EntityObjects.CatalogoSAT.CLS_MunicipioInfo) As List(Of CLS_FieldValues)
        ' NUM_DOC is absent, so it is never written by Insert. Update locates its row through
        ' ObjInfo.Id instead.
        Return New List(Of CLS_FieldValues) From {
            New CLS_FieldValues("c_Estado", ObjInfo.C_Estado, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text),
            New CLS_FieldValues("c_Municipio", ObjInfo.C_Municipio, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.Text),
            New CLS_FieldValues("Descripcion", ObjInfo.Descripcion, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.SimpleText)
        }
    End Function
    '===========================================================================================================================
    ''' <summary>
    ''' Regresar un datatable sin formato del Municipio que coinciden con los criterios de la entidad
    ''' </summary>
    ''' <param name="ObjInfo">Entidad Municipio</param>
    ''' <returns>Datatable sin formato de las Municipios encontradas</returns>
    Public Function GetSimpleDatatableBy(ByVal ObjInfo As EntityObjects.CatalogoSAT.CLS_MunicipioInfo) As DataTable
        Try
            If ObjInfo Is Nothing Then
                Throw New Exception("Sin datos en la entidad")
            End If
            ' A property is filtered only when it differs from this fresh entity's value. A value
            ' equal to the default can therefore never be searched for.
            Dim EmptyInfo As New EntityObjects.CatalogoSAT.CLS_MunicipioInfo
            ' This starting condition excludes rows negated by Delete and lets each following
            ' condition begin with AND.
            Dim WhereCriteria As String = String.Format("WHERE {0} > 0 ", "NUM_DOC")
            ' For example, Id 40 appends "AND NUM_DOC = 40 ". An Id at or below the default adds
            ' nothing.
            If ObjInfo.Id > EmptyInfo.Id Then
                WhereCriteria &= String.Format("AND {0} = {1} ", "NUM_DOC", ObjInfo.Id)
            End If
            If ObjInfo.C_Estado <> EmptyInfo.C_Estado Then
                ' Quotes are doubled so the value stays inside its literal: a'b becomes 'a''b'.
                ' Comparison is exact equality.
                WhereCriteria &= String.Format("AND {0} = '{1}' ", "c_Estado", Replace(ObjInfo.C_Estado, "'", "''"))
            End If
            If ObjInfo.C_Municipio <> EmptyInfo.C_Municipio Then
                WhereCriteria &= String.Format("AND {0} = '{1}' ", "c_Municipio", Replace(ObjInfo.C_Municipio, "'", "''"))
            End If
            If ObjInfo.Descripcion <> EmptyInfo.Descripcion Then
                WhereCriteria &= String.Format("AND {0} = '{1}' ", "Descripcion", Replace(ObjInfo.Descripcion, "'", "''"))
            End If
            ' For example, C_Municipio 005 alone gives "SELECT NUM_DOC, c_Estado, c_Municipio,
            ' Descripcion FROM c_Municipio_ENC WHERE NUM_DOC > 0 AND c_Municipio = '005' ".
            Dim QRY As String = String.Format("SELECT {0}, ", "NUM_DOC") &
                                String.Format("{0}, {1}, ", "c_Estado", "c_Municipio") &
                                String.Format("{0} ", "Descripcion") &
                                String.Format("FROM {0} {1}", BookName, WhereCriteria)
            Return PROCNASA.DataAccess.SqlHelper.ExecuteDatatable(QRY, ConnectionString)
        Catch ex As Exception
            ' Keeps only the inner message, prefixed with class and method name. Errors passing
            ' through FindBy then read "CLS_MunicipioDAL.FindBy:
            ' CLS_MunicipioDAL.GetSimpleDatatableBy: ...".
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function
    '===========================================================================================================================
    ''' <summary>
    ''' Regresar un datatable sin formato de todas las Municipios
    ''' </summary>
    ''' <returns>Datatable sin formato de las Municipios encontradas</returns>
    Public Function GetSimpleDatatable() As DataTable
        Try
            ' The untouched properties match the defaults and add no condition. With Id 0 not
            ' above the default, every row with positive NUM_DOC comes back.
            Return GetSimpleDatatableBy(New EntityObjects.CatalogoSAT.CLS_MunicipioInfo With {.Id = 0})
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function
    '===========================================================================================================================
    ''' <summary>
    ''' Regresar un objeto de Municipio del DataRow
    ''' </summary>
    ''' <param name="Row">Datarow del que se va leer el objeto de Municipio</param>
    ''' <returns>Entidad Municipio</returns>
    Public Function GetEntityObject(ByVal Row As DataRow) As EntityObjects.CatalogoSAT.CLS_MunicipioInfo
        Try
            If Row Is Nothing Then
                Throw New Exception("Sin datos en DataRow")
            End If
            ' The column names must agree with the SELECT in GetSimpleDatatableBy. Values are
            ' implicitly converted from Object, and any failure is reported through the wrapper
            ' below.
            Return New EntityObjects.CatalogoSAT.CLS_MunicipioInfo With {
                .Id = Row("NUM_DOC"),
                .C_Estado = Row("c_Estado"),
                .C_Municipio = Row("c_Municipio"),
                .Descripcion = Row("Descripcion")
            }
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function
    '===========================================================================================================================
    ''' <summary>
    ''' Regresar una lista de objetos Municipio 
    ''' </summary>
    ''' <returns>Lista de entidades Municipio, vacía si no encuentra nada</returns>
    Public Function FindBy(ByVal ObjInfo As EntityObjects.CatalogoSAT.CLS_MunicipioInfo) As List(Of EntityObjects.CatalogoSAT.CLS_MunicipioInfo)
        Try
            Dim Tb As DataTable = GetSimpleDatatableBy(ObjInfo)
            Dim Lista As New List(Of EntityObjects.CatalogoSAT.CLS_MunicipioInfo)
            ' A Nothing table or one with no rows yields an empty list, so callers never receive
            ' Nothing.
            If Tb IsNot Nothing AndAlso Tb.Rows.Count > 0 Then
                For Each Dr As DataRow In Tb.Rows
                    Lista.Add(GetEntityObject(Dr))
                Next
            End If
            Return Lista
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function
    '===========================================================================================================================
    ''' <summary>
    ''' Regresar una lista de objetos de Municipios 
    ''' </summary>
    ''' <returns>Lista de entidades de Municipios</returns>
    Public Function GetEntityObjects() As List(Of EntityObjects.CatalogoSAT.CLS_MunicipioInfo)
        Try
            ' With no property set, no filters are added and the result is all rows that have not
            ' been soft-deleted.
            Return FindBy(New EntityObjects.CatalogoSAT.CLS_MunicipioInfo)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function
    '===========================================================================================================================
    ''' <summary>
    ''' Insertar en la BD un objeto de Municipio
    ''' </summary>
    ''' <param name="ObjInfo">Objeto de Municipio</param>
    ''' <returns>Cuenta de registros afectados</returns>
    Public Function Insert(ByVal ObjInfo As EntityObjects.CatalogoSAT.CLS_MunicipioInfo) As Integer
        Try
            ' Nothing is passed as the third argument, and the ConnectionString property plays no
            ' part. The return value is whatever InsertinBook reports.
            Return CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(BookName, GetListValues(ObjInfo), Nothing)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function
    '===========================================================================================================================
    ''' <summary>
    ''' Actualizar en la BD un objeto de Municipio
    ''' </summary>
    ''' <param name="ObjInfo">Objeto de Municipio</param>
    ''' <returns>Cuenta de registros afectados</returns>
    Public Function Update(ByVal ObjInfo As EntityObjects.CatalogoSAT.CLS_MunicipioInfo) As Integer
        Try
            ' ObjInfo.Id selects the row to change, with the columns built by GetListValues. A
            ' Nothing ObjInfo fails inside GetListValues and is rethrown wrapped.
            Return CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(BookName, GetListValues(ObjInfo), Nothing, ObjInfo.Id)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function
    '===========================================================================================================================
    ''' <summary>
    ''' Borrar un objeto de la BD
    ''' </summary>
    ''' <param name="Id">Identificador del objeto de Municipio</param>
    ''' <returns>Cuenta de registros afectados</returns>
    Public Function Delete(ByVal Id As Integer) As Integer
        Try
            ' Soft delete: Id 40 becomes -40 and disappears from all reads. Repeating with 40
            ' affects 0 rows, while passing -40 turns the row back to 40.
            Return PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} = {1} * (-1) WHERE {1} = {2}",
                                                                               BookName, "NUM_DOC", Id), ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function
    '===========================================================================================================================
    ''' <summary>
    ''' Borrar lógicamente todas las Municipios
    ''' </summary>
    ''' <returns>Cuenta de registros afectados</returns>
    Public Function DeleteAll() As Integer
        Try
            ' Restricting the update to positive rows keeps already deleted rows negative on
            ' repeated calls.
            Return PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(String.Format("UPDATE {0} SET {1} = {1} * (-1) WHERE {1} > 0",
                                                                               BookName, "NUM_DOC"), ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function
    '===========================================================================================================================
    ''' <summary>
    ''' Destruir un registro de Municipio de la BD
    ''' </summary>
    ''' <param name="Id">Identificador del objeto de Municipio</param>
    ''' <returns>Cuenta de registros afectados</returns>
    Public Function Destroy(ByVal Id As Integer) As Integer
        Try
            ' Deletes the row for good whatever its sign. A soft-deleted row is reached only
            ' through its negative Id.
            Return PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(String.Format("DELETE FROM {0} WHERE {1} = {2}",
                                                                               BookName, "NUM_DOC", Id), ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function
    '===========================================================================================================================
    ''' <summary>
    ''' Destruir todos los registros de Municipios
    ''' </summary>
    ''' <returns>Cuenta de registros afectados</returns>
    Public Function DestroyAll() As Integer
        Try
            ' Removes every row in the table, including soft-deleted ones.
            Return PROCNASA.DataAccess.SqlHelper.ExecuteNonQuery(String.Format("TRUNCATE TABLE {0}",
                                                                               BookName), ConnectionString)
        Catch ex As Exception
            Throw New Exception(String.Format("{0}.{1}: {2}{3}", Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod.Name, ex.Message, Environment.NewLine))
        End Try
    End Function
    '===========================================================================================================================
End Class
End Namespace
