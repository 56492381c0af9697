' Data access for postal-code catalogue records in the c_CodigoPostal_ENC table. Reads build one
' SELECT from an entity used as a filter. Writes go either through the Functions book helpers or
' through direct SQL run by SqlHelper, using the connection string taken from the global
' configuration at construction or set later. Delete and DeleteAll hide rows by negating NUM_DOC,
' which every query excludes with NUM_DOC > 0, while Destroy and DestroyAll remove rows
' physically. Separately, UnzipCatalogo downloads the catalogue zip, falls back to an embedded
' resource when the download fails, and extracts the zip into a Temp folder under the current
' directory.
Imports System.Reflection
Imports LORVAVEX.MINETRA.CoreFoundation.Common
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess
Imports System.Net
Imports Ionic.Zip
Imports System.IO
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.CatalogoSAT
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Namespace DataLayer.CatalogoSAT

    Public Class CLS_CodigoPostalDAL
#Region "Constantes"
        ''' <summary>
        ''' The table used by every query in this class and by the book insert and update helpers.
        ''' </summary>
        Public Const BookName As String = "c_CodigoPostal_ENC"
        Public Const BookNameDet As String = "c_CodigoPostal_DET"

        ''' <summary>
        ''' Joined with CatalogosZip to form the address DownloadZipCatalogo fetches.
        ''' </summary>
        Protected Const CatalogosSATWebFolder As String = "https://catalogos.example/Downloads/facturak/"
        ''' <summary>
        ''' Used both as the remote file name and as the local file name inside the Temp folder.
        ''' </summary>
        Protected Const CatalogosZip As String = "CatalogosSAT.zip"
#End Region
#Region "Propiedades"
        Private _ConnectionString As String
        Public Property ConnectionString() As String
            Get
                Return _ConnectionString
            End Get
            Set(ByVal Value As String)
                _ConnectionString = Value
            End Set
        End Property
#End Region
#Region "Métodos internos"
        ''' <summary>
        ''' Constructor de la entidad
        ''' </summary>
        Public Sub New()
            ' The connection string comes from the global configuration only when that
            ' configuration exists and its value is non-empty. Otherwise it stays Nothing until a
            ' caller sets ConnectionString.
            If PROCNASA.[GLOBAL].CONFIG IsNot Nothing Then
                If Not String.IsNullOrEmpty(PROCNASA.[GLOBAL].CONFIG.SystemConnectionString) Then
                    ConnectionString = PROCNASA.[GLOBAL].CONFIG.SystemConnectionString
                End If
            End If
        End Sub
        ''' <summary>
        ''' Crea una lista de valores para que sea compatibe con eBook
        ''' </summary>
        ''' <param name="ObjInfo">Objeto con los datos a almacenar</param>
        Private Function GetListValues(ByVal ObjInfo As CLS_CodigoPostalInfo) As List(Of CLS_FieldValues)
            ' These column names match those selected in GetSimpleDatatableBy. The Boolean is
            ' passed as text through CStr, which gives 'True' or 'False', and is typed Booleano.
            Return New List(Of CLS_FieldValues) From {
                        New CLS_FieldValues("c_CodigoPostal", ObjInfo.C_CodigoPostal, ModEnums.FieldType.Texto),
                        New CLS_FieldValues("c_Estado", ObjInfo.C_Estado, ModEnums.FieldType.Texto),
                        New CLS_FieldValues("c_Localidad", ObjInfo.C_Localidad, ModEnums.FieldType.Texto),
                        New CLS_FieldValues("c_Municipio", ObjInfo.C_Municipio, ModEnums.FieldType.Texto),
                        New CLS_FieldValues("EstimuloFranjaFronteriza", CStr(ObjInfo.EstimuloFranjaFronteriza), ModEnums.FieldType.Booleano)
            }
        End Function
#End Region
#Region "Métodos"
        Public Function DownloadZipCatalogo(ByVal PathFileName As String) As Boolean
            Try
                ' Any failure (network, path or write) is caught and returned as False, so the
                ' caller learns only success or failure and never sees the exception.
                Dim Web As New WebClient
                Web.DownloadFile(New Uri($"{CatalogosSATWebFolder}{CatalogosZip}"), PathFileName)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
        Public Function UnzipCatalogo() As Boolean
            Try
                ' Resolved from Environment.CurrentDirectory, not the executable's folder, so the
                ' extraction target moves if the working directory changes.
                Dim AppFolder As String = Path.Combine(Environment.CurrentDirectory, "Temp")
                If Not Directory.Exists(AppFolder) Then Directory.CreateDirectory(AppFolder)
                Dim FullPathCatalogo As String = Path.Combine(AppFolder, CatalogosZip)

                ' When the download fails, the zip bundled as the CatalogosSAT resource is written
                ' to the same path, so extraction still runs from a local copy.
                If Not DownloadZipCatalogo(FullPathCatalogo) Then
                    CLS_FileAccess.WriteFile(FullPathCatalogo, My.Resources.CatalogosSAT)
                End If

                Using Zip = ZipFile.Read(FullPathCatalogo)
                ' A normalised full path with exactly one trailing separator. Without the
                ' separator, an entry resolving into a sibling such as ...\Temp2 would also pass
                ' the StartsWith test against ...\Temp.
                Dim BaseFolder As String = Path.GetFullPath(AppFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
                For Each Entry As ZipEntry In Zip
                    ' Each entry name is resolved against the base folder; a name with '..'
                    ' segments can resolve to a path outside it.
                    Dim EntryPath As String = Path.GetFullPath(Path.Combine(BaseFolder, Entry.FileName))
                    ' All entries are checked before anything is extracted. One entry outside the
                    ' folder stops the whole archive: the zip is closed and deleted, and False is
                    ' returned with nothing written.
                    If Not EntryPath.StartsWith(BaseFolder, StringComparison.OrdinalIgnoreCase) Then
                        ' The archive is disposed before the delete so it no longer holds the zip
                        ' file open.
                        Zip.Dispose()
                        If File.Exists(FullPathCatalogo) Then File.Delete(FullPathCatalogo)
                        Return False
                    End If
                Next
                ' Files left from an earlier run are overwritten without prompting.
                Zip.ExtractAll(AppFolder, ExtractExistingFileAction.OverwriteSilently)
                End Using
                ' Runs after the Using block has released the archive, leaving only the extracted
                ' files in Temp.
                If File.Exists(FullPathCatalogo) Then File.Delete(FullPathCatalogo)

                Return True
            Catch ex As Exception
                ' Any I/O or zip error, including one from the fallback write, returns False.
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Obtiene un datable de cuerpo con filtro
        ''' </summary>
        Public Function GetSimpleDatatableBy(ByVal ObjInfo As CLS_CodigoPostalInfo) As DataTable
            Dim Result As DataTable

            Try
                If ObjInfo Is Nothing Then Throw New Exception("Sin datos en la entidad")
                Dim EmptyInfo As New CLS_CodigoPostalInfo

                ' NUM_DOC > 0 is always in the condition, so rows that Delete made negative never
                ' come back from any read.
                Dim Condition As String = $"WHERE {"NUM_DOC"} > 0 "

                ' A property adds an AND clause only when it differs from a newly constructed
                ' entity. With only C_Estado set to "X", the condition is WHERE NUM_DOC > 0 AND
                ' c_Estado = 'X'. A field therefore cannot be filtered on its default value.
                If ObjInfo.Id > EmptyInfo.Id Then Condition &= $"AND {"NUM_DOC"} = {ObjInfo.Id} "
                ' Single quotes are doubled, so O'X becomes 'O''X' and stays inside the SQL string
                ' literal.
                If ObjInfo.C_CodigoPostal <> EmptyInfo.C_CodigoPostal Then Condition &= $"AND c_CodigoPostal = '{ObjInfo.C_CodigoPostal.Replace("'", "''")}' "
                If ObjInfo.C_Estado <> EmptyInfo.C_Estado Then Condition &= $"AND c_Estado = '{ObjInfo.C_Estado.Replace("'", "''")}' "
                If ObjInfo.C_Localidad <> EmptyInfo.C_Localidad Then Condition &= $"AND c_Localidad = '{ObjInfo.C_Localidad.Replace("'", "''")}' "
                If ObjInfo.C_Municipio <> EmptyInfo.C_Municipio Then Condition &= $"AND c_Municipio = '{ObjInfo.C_Municipio.Replace("'", "''")}' "
                ' The Boolean is interpolated as True or False text inside quotes.
                If ObjInfo.EstimuloFranjaFronteriza <> EmptyInfo.EstimuloFranjaFronteriza Then Condition &= $"AND EstimuloFranjaFronteriza = '{ObjInfo.EstimuloFranjaFronteriza}' "

                ' The interpolated literals insert the column names as written; these are the same
                ' columns GetEntityObject reads back.
                Result = SqlHelper.ExecuteDatatable($"SELECT {"NUM_DOC"}, " &
                                                    $"{"c_CodigoPostal"}, {"c_Estado"}, " &
                                                    $"{"c_Localidad"}, {"c_Municipio"}, " &
                                                    $"{"EstimuloFranjaFronteriza"} " &
                                                    $"FROM {BookName} " &
                                                    $"{Condition}", ConnectionString)
            Catch ex As Exception
                ' Rethrows with a 'ClassName.MethodName: ' prefix. When these methods call each
                ' other the prefixes stack, e.g. 'CLS_CodigoPostalDAL.FindBy:
                ' CLS_CodigoPostalDAL.GetSimpleDatatableBy: <message>'.
                Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
            End Try
            Return Result
        End Function
        ''' <summary>
        ''' Obtiene un datable de cuerpo
        ''' </summary>
        Public Function GetSimpleDatatable() As DataTable
            Try
                ' The other properties keep their defaults and add no clause. Id 0 adds a clause
                ' only if it is greater than a new entity's default Id.
                Return GetSimpleDatatableBy(New CLS_CodigoPostalInfo With {.Id = 0})
            Catch ex As Exception
                Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
            End Try
        End Function
        ''' <summary>
        ''' Toma un DataRow y regresa una entidad
        ''' </summary>
        ''' <param name="Row">Registro a cargar como entidad</param>
        Public Function GetEntityObject(ByVal Row As DataRow) As CLS_CodigoPostalInfo
            Try
                ' Each column is converted with CInt, CStr or CBool. A DBNull value makes that
                ' conversion throw, and the error surfaces wrapped with this method's name.
                If Row Is Nothing Then Throw New Exception("Sin datos en DataRow")

                Return New CLS_CodigoPostalInfo With {
                    .Id = CInt(Row("NUM_DOC")),
                    .C_CodigoPostal = CStr(Row("c_CodigoPostal")),
                    .C_Estado = CStr(Row("c_Estado")),
                    .C_Localidad = CStr(Row("c_Localidad")),
                    .C_Municipio = CStr(Row("c_Municipio")),
                    .EstimuloFranjaFronteriza = CBool(Row("EstimuloFranjaFronteriza"))
                }
            Catch ex As Exception
                Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
            End Try
        End Function
        ''' <summary>
        ''' Busca códigos postales con los parámetros a filtrar
        ''' </summary>
        ''' <param name="ObjInfo">Entidad con los parámetros a filtrar</param>
        Public Function FindBy(ByVal ObjInfo As CLS_CodigoPostalInfo) As List(Of CLS_CodigoPostalInfo)
            Dim Result As List(Of CLS_CodigoPostalInfo)
            Dim Dt As DataTable
            Dim _row As DataRow
            Try
                Dt = GetSimpleDatatableBy(ObjInfo)

                Result = New List(Of CLS_CodigoPostalInfo)
                ' No matching rows gives an empty list, not Nothing.
                If Dt IsNot Nothing AndAlso Dt.Rows.Count > 0 Then
                    For Each _row In Dt.Rows
                        Result.Add(GetEntityObject(_row))
                    Next
                End If
            Catch ex As Exception
                Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
            End Try
            Return Result
        End Function
        ''' <summary>
        ''' Obtiene una colección de objetos
        ''' </summary>
        Public Function GetEntityObjects() As List(Of CLS_CodigoPostalInfo)
            Try
                ' A default entity equals the comparison entity in every property, so no filter is
                ' added and all rows that are not soft-deleted are returned.
                Return FindBy(New CLS_CodigoPostalInfo())
            Catch ex As Exception
                Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
            End Try
        End Function
        ''' <summary>
        ''' Inserta un registro a la tabla c_CodigoPostal_ENC
        ''' </summary>
        ''' <param name="ObjInfo">Código postal a insertar</param>
        Public Function Insert(ByVal ObjInfo As CLS_CodigoPostalInfo) As Integer
            Try
                ' The third argument is passed as Nothing, and whatever the helper returns is
                ' passed back unchanged.
                Return Functions.InsertinBook(BookName, GetListValues(ObjInfo), Nothing)
            Catch ex As Exception
                Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
            End Try
        End Function
        ''' <summary>
        ''' Actualiza un registro a la tabla c_CodigoPostal_ENC 
        ''' </summary>
        ''' <param name="ObjInfo">Código postal a actualizar</param>
        Public Function Update(ByVal ObjInfo As CLS_CodigoPostalInfo) As Integer
            Try
                ' The record to change is identified by ObjInfo.Id, and its values come from the
                ' same field list used for inserts.
                Return Functions.UpdateinBook(BookName, GetListValues(ObjInfo), Nothing, ObjInfo.Id)
            Catch ex As Exception
                Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
            End Try
        End Function
        ''' <summary>
        ''' Elimina un registro de la tabla de códigos postales 
        ''' </summary>
        ''' <param name="Id">Id del registro a eliminar </param>
        Public Function Delete(ByVal Id As Integer) As Integer
            Try
                ' Soft delete: NUM_DOC 7 becomes -7, which the NUM_DOC > 0 filter hides. Calling
                ' Delete(7) again matches nothing and returns 0, while Delete(-7) turns the row
                ' back to 7.
                Return SqlHelper.ExecuteNonQuery($"UPDATE {BookName} SET {"NUM_DOC"} = {"NUM_DOC"} * (-1) WHERE {"NUM_DOC"} = {Id}", ConnectionString)
            Catch ex As Exception
                Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
            End Try
        End Function
        ''' <summary>
        ''' Elimina todos los registros de la tabla de códigos postales 
        ''' </summary>
        Public Function DeleteAll() As Integer
            Try
                ' Only positive rows are negated, so rows already soft-deleted are not turned back
                ' positive.
                Return SqlHelper.ExecuteNonQuery($"UPDATE {BookName} SET {"NUM_DOC"} = {"NUM_DOC"} * (-1) WHERE {"NUM_DOC"} > 0", ConnectionString)
            Catch ex As Exception
                Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
            End Try
        End Function
        ''' <summary>
        ''' Destruye el registro en la base de sistema
        ''' </summary>
        ''' <param name="Id">Id del registro a eliminar </param>
        Public Function Destroy(ByVal Id As Integer) As Integer
            Try
                ' Physical delete by exact NUM_DOC. After Delete(7) the row holds -7, so
                ' Destroy(7) removes nothing and Destroy(-7) is needed.
                Return SqlHelper.ExecuteNonQuery($"DELETE FROM {BookName} WHERE {"NUM_DOC"} = {Id}", ConnectionString)
            Catch ex As Exception
                Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
            End Try
        End Function
        ''' <summary>
        ''' Destruye todos los registros en la base de sistema
        ''' </summary>
        Public Function DestroyAll() As Integer
            Try
                ' TRUNCATE removes every row, soft-deleted ones included, with no NUM_DOC filter.
                Return SqlHelper.ExecuteNonQuery($"TRUNCATE TABLE {BookName}", ConnectionString)
            Catch ex As Exception
                Throw New Exception($"{Me.GetType().Name}.{MethodBase.GetCurrentMethod().Name}: {ex.Message}{Environment.NewLine}")
            End Try
        End Function
#End Region
    End Class

End Namespace
