Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Reflection
Imports System.Xml
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.PROCNASA.GLOBAL
Imports LORVAVEX.PROCNASA.OracleDataAccess

Namespace DataLayer
    ''' <summary>
    ''' Data access for the gMaestra book (one row per imported CFDI) and, for the bulk import, its
    ''' sibling books. Tables are resolved from book names; a FieldNames set whose UUID column ends
    ''' in SAT reads the gMaestraSAT book.
    ''' </summary>
    Public Class CLS_gMaestraDAL
        Inherits CLS_BaseDataObject

        Public Const m_BookName As String = "gMaestra"
        Public Const m_BookNameOperacion As String = "gMaestraOperacion"
        Private Shared ReadOnly Meses() As String = {"Enero", "Febrero", "Marzo", "Abril", "Mayo", "Junio", "Julio", "Agosto", "Septiembre", "Octubre", "Noviembre", "Diciembre"}
        ''' <summary>Housekeeping columns the host's book functions fill themselves.</summary>
        Private Shared ReadOnly Keys() As String = {"NUM_DOC", "IDDET", "CVE_BLOQ", "FHA_ALTA", "USUARIO", "NUMDOCPADRE", "BLQPADRE", "CONT_ENC"}
        ''' <summary>Book.Column=ParentBook: the links InsertBooksG turns from local into real ids.</summary>
        Private Shared ReadOnly Links() As String = {"gComprobanteENC.IdgMaestra=gMaestra", "gTraslados.IdComprobante=gComprobanteENC", "gRetenciones.IdComprobante=gComprobanteENC",
            "gRecibos.ComprobanteId=gComprobanteENC", "gBitacora.IdgMaestra=gMaestra", "ComplementosPagosPago.OperacionId=gMaestra",
            "ComplementosPagosDoctoRelacionado.OperacionId=ComplementosPagosPago", "ComplementosPagosImpuestos.OperacionId=ComplementosPagosPago",
            "ComplementosPagosTraslado.OperacionId=ComplementosPagosImpuestos", "ComplementosPagosRetencion.OperacionId=ComplementosPagosImpuestos",
            "gComercioExterior.OperacionId=gMaestra", "gComercioExteriorMercancia.OperacionId=gComercioExterior", "gMercanciaDescripcionEspecifica.OperacionId=gComercioExteriorMercancia"}
        Private m_FieldName As New CLS_gMaestraInfo.FieldNames
        Private m_Result As DataTable

        ''' <summary>A book's rows gathered in memory by BuildDataBooksG before InsertBooksG writes them.</summary>
        Public Class GuardataBooks
            Public Property BookName As String
            Public Property DataContent As DataTable
        End Class

        Public BooksList As List(Of GuardataBooks)
        ''' <summary>Next local (0-based) id of each book in BooksList; local ids equal row indexes.</summary>
        Public IdMaestra, IdComprobante, IdDetalleComprobante, IdImpuestoTras, IdImpuestoRet, IdPago, IdPagoDocto, IdPagoImpuesto, IdPagoRet, IdPagoTras,
            IdRecibo, IdBitacora, IdComercioExterior, IdComercioExteriorMercancia, IdMercanciaDescripcionEspecifica, IdFileAttach, IdImpuestoProducto As Integer

        Public Overridable ReadOnly Property BookName As String
            Get
                Return m_BookName
            End Get
        End Property

        Public Overridable ReadOnly Property FieldName As CLS_gMaestraInfo.FieldNames
            Get
                Return m_FieldName
            End Get
        End Property

#Region "Helpers"
        Private Function HT(Book As String) As String
            Return New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(Book)
        End Function

        Private Function BookOf(F As CLS_gMaestraInfo.FieldNames) As String
            Return If(F IsNot Nothing AndAlso F.uuid.EndsWith("SAT", StringComparison.OrdinalIgnoreCase), BookName & "SAT", BookName)
        End Function

        Private Function Q(Sql As String, ParamArray nv() As Object) As DataTable
            Return ExecuteDatatable(Sql, Enumerable.Range(0, nv.Length \ 2).Select(Function(i) CStr(nv(2 * i))).ToArray, Enumerable.Range(0, nv.Length \ 2).Select(Function(i) If(nv(2 * i + 1), DBNull.Value)).ToArray)
        End Function

        Private Function X(Sql As String, ParamArray nv() As Object) As Integer
            Return ExecuteNonQuery(Sql, Enumerable.Range(0, nv.Length \ 2).Select(Function(i) CStr(nv(2 * i))).ToArray, Enumerable.Range(0, nv.Length \ 2).Select(Function(i) If(nv(2 * i + 1), DBNull.Value)).ToArray)
        End Function

        ''' <summary>Runs SQL on a connection (and transaction) the caller owns.</summary>
        Private Shared Function Run(Cn As SqlConnection, Tx As SqlTransaction, Sql As String, ParamArray nv() As Object) As DataTable
            Using Cmd As New SqlCommand(Sql, Cn, Tx)
                For i = 0 To nv.Length - 2 Step 2
                    Cmd.Parameters.AddWithValue(CStr(nv(i)), If(nv(i + 1), DBNull.Value))
                Next
                Dim Dt As New DataTable
                Using R = Cmd.ExecuteReader
                    Dt.Load(R)
                End Using
                Return Dt
            End Using
        End Function

        ''' <summary>"@p0,@p1..." for a comma list, quoted or not; adds the names and values to nv.</summary>
        Private Shared Function InList(List As String, nv As List(Of Object), Optional P As String = "@o") As String
            Dim Items = If(List, "").Split(","c).Select(Function(s) s.Trim.Trim("'"c)).Where(Function(s) s <> "").ToList
            If Items.Count = 0 Then Items.Add("")
            For i = 0 To Items.Count - 1
                nv.Add(P & i) : nv.Add(Items(i))
            Next
            Return String.Join(",", Items.Select(Function(s, i) P & i))
        End Function

        Private Shared Function MesNombre(Mes As String) As String
            Return If(IsNumeric(Mes), Meses(CInt(Mes) - 1), Mes)
        End Function

        Private Shared Function MesNumero(Mes As String) As Integer
            Return If(IsNumeric(Mes), CInt(Mes), Array.FindIndex(Meses, Function(m) m.Equals(Mes, StringComparison.OrdinalIgnoreCase)) + 1)
        End Function

        ''' <summary>Column name for a property: the value of the same-named property of a FieldNames set, else the name.</summary>
        Friend Shared Function Col(Names As Object, Prop As String) As String
            Dim P = If(Names Is Nothing, Nothing, Names.GetType.GetProperty(Prop, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase))
            Return If(P Is Nothing, Prop, CStr(P.GetValue(Names, Nothing)))
        End Function

        Friend Shared Function NamesOf(T As Type) As Object
            Dim N = T.GetNestedType("FieldNames")
            Return If(N Is Nothing, Nothing, Activator.CreateInstance(N))
        End Function

        ''' <summary>"a.Column AS PlainName" for each property, so SAT field sets come out under the plain names.</summary>
        Private Shared Function Sel(A As String, F As Object, ParamArray Props() As String) As String
            Dim T = F.GetType
            While T.BaseType IsNot GetType(Object) : T = T.BaseType : End While
            Dim Plain = Activator.CreateInstance(T)
            Return String.Join(", ", Props.Select(Function(p) $"{A}.{Col(F, p)} AS {Col(Plain, p)}"))
        End Function

        Friend Shared Function Conv(V As Object, T As Type) As Object
            T = If(Nullable.GetUnderlyingType(T), T)
            If T Is GetType(String) Then Return V.ToString.Trim
            If T Is GetType(Boolean) Then Return If(IsNumeric(V), CDbl(V) <> 0, {"TRUE", "S", "SI"}.Contains(V.ToString.Trim.ToUpper))
            If V.ToString.Trim = "" Then Return Activator.CreateInstance(T)
            Return Convert.ChangeType(V, T, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function Scalar(T As Type) As Boolean
            T = If(Nullable.GetUnderlyingType(T), T)
            Return T.IsPrimitive OrElse T.IsEnum OrElse T Is GetType(String) OrElse T Is GetType(Decimal) OrElse T Is GetType(Date)
        End Function

        Private Shared Sub SetProp(Obj As Object, Name As String, V As Object)
            Dim P = Obj.GetType.GetProperty(Name, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            If P IsNot Nothing AndAlso P.CanWrite AndAlso Scalar(P.PropertyType) Then P.SetValue(Obj, Conv(V, P.PropertyType), Nothing)
        End Sub

        ''' <summary>Builds an entity from a row, reading each scalar property from its column.</summary>
        Friend Shared Function ToEntity(Of T As New)(Row As DataRow, Optional Names As Object = Nothing) As T
            Dim Info As New T
            If Names Is Nothing Then Names = NamesOf(GetType(T))
            For Each P In GetType(T).GetProperties
                Dim C = Col(Names, P.Name)
                If P.CanWrite AndAlso P.GetIndexParameters.Length = 0 AndAlso Scalar(P.PropertyType) AndAlso Row.Table.Columns.Contains(C) AndAlso Not IsDBNull(Row(C)) Then P.SetValue(Info, Conv(Row(C), P.PropertyType), Nothing)
            Next
            Return Info
        End Function

        ''' <summary>
        ''' Column/value pairs of an entity for the columns Cols holds (housekeeping columns left out):
        ''' unset dates and Nothing are skipped, Booleans become 1/0, nested parts (ComercioExterior's
        ''' Emisor.Domicilio...) give prefixed columns such as EmisorCalle. Where two properties share
        ''' a column (Total, Total_ECCombustible) the one named as the column wins.
        ''' </summary>
        Friend Shared Function Fields(Info As Object, Cols As DataColumnCollection, Optional Names As Object = Nothing, Optional Prefix As String = "") As Dictionary(Of String, Object)
            Dim D As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            If Info Is Nothing Then Return D
            If Names Is Nothing Then Names = NamesOf(Info.GetType)
            For Each P In Info.GetType.GetProperties
                If P.GetIndexParameters.Length > 0 Then Continue For
                Dim V = P.GetValue(Info, Nothing), C = Prefix & Col(Names, P.Name)
                If V Is Nothing OrElse TypeOf V Is IEnumerable AndAlso Not TypeOf V Is String Then Continue For
                If Scalar(V.GetType) Then
                    If TypeOf V Is Boolean Then V = If(CBool(V), 1, 0)
                    If Not (TypeOf V Is Date AndAlso CDate(V) = Date.MinValue) AndAlso Cols.Contains(C) AndAlso Not Keys.Contains(C.ToUpper) AndAlso (Not D.ContainsKey(C) OrElse P.Name.Equals(C, StringComparison.OrdinalIgnoreCase)) Then D(C) = V
                ElseIf V.GetType.IsClass Then
                    For Each KV In Fields(V, Cols, Nothing, Prefix & If(P.Name = "Domicilio", "", P.Name))
                        D(KV.Key) = KV.Value
                    Next
                End If
            Next
            Return D
        End Function

        Friend Shared Function ToFieldValues(D As Dictionary(Of String, Object)) As List(Of CLS_FieldValues)
            Return D.Select(Function(KV) If(TypeOf KV.Value Is Date, New CLS_FieldValues(KV.Key, CDate(KV.Value).ToString("yyyy-MM-dd HH:mm:ss"), ModEnums.FieldType.DateTime),
                If(TypeOf KV.Value Is String, New CLS_FieldValues(KV.Key, KV.Value, ModEnums.FieldType.Texto), New CLS_FieldValues(KV.Key, KV.Value, ModEnums.FieldType.Numeric)))).ToList
        End Function

        ''' <summary>Adds each missing column (Name, Name:N number, Name:F date) to a book's header or detail table.</summary>
        Friend Sub AddColumns(Book As String, Detail As Boolean, ParamArray Cols() As String)
            Dim T = GetTableSchemaG(Book, If(Detail, "2", "1"))
            For Each C In Cols.Select(Function(s) s.Split(":"c)).Where(Function(s) Not T.Columns.Contains(s(0)))
                ExecuteNonQuery($"ALTER TABLE {T.TableName} ADD {C(0)} {If(C.Length = 1, "NVARCHAR(MAX)", If(C(1) = "N", "FLOAT", "DATETIME"))}", Nothing, Nothing)
            Next
        End Sub

        Friend Shared Function IndexQuery(Table As String, Name As String, Cols As String) As String
            Return $"IF NOT EXISTS (SELECT name FROM sysindexes WHERE name = 'idx_{Table}_{Name}') CREATE INDEX [idx_{Table}_{Name}] ON [dbo].[{Table}] ({Cols})"
        End Function

        Private Function List(Dt As DataTable, Optional F As CLS_gMaestraInfo.FieldNames = Nothing, Optional IncludeXML As Boolean = True) As List(Of CLS_gMaestraInfo)
            Dim L = Dt.Rows.Cast(Of DataRow).Select(Function(r) GetEntityObjects(r, If(F, FieldName))).ToList
            If Not IncludeXML Then L.ForEach(Sub(i) i.XML = Nothing)
            Return L
        End Function

        Private Function First(Dt As DataTable, Optional F As CLS_gMaestraInfo.FieldNames = Nothing) As CLS_gMaestraInfo
            Return If(Dt.Rows.Count > 0, GetEntityObjects(Dt.Rows(0), If(F, FieldName)), Nothing)
        End Function

        ''' <summary>Rows of the month (name or number) and year, of the listed origins.</summary>
        Private Function ByMes(F As CLS_gMaestraInfo.FieldNames, Mes As String, Anio As Integer, Origen As String, IncludeCancelled As Boolean, Optional Extra As String = "") As DataTable
            Dim nv As New List(Of Object) From {"@Mes", MesNombre(Mes), "@Anio", Anio}
            Return Q($"SELECT * FROM {HT(BookOf(F))} WHERE NUM_DOC > 0 AND {F.Mes} = @Mes AND {F.Año} = @Anio AND {F.Origen} IN ({InList(Origen, nv)}){If(IncludeCancelled, "", $" AND ISNULL({F.Cancelado}, 0) = 0")}{Extra}", nv.ToArray)
        End Function

        Private Function ByFechas(F As CLS_gMaestraInfo.FieldNames, Campo As String, Ini As Date, Fin As Date, Origen As String, Optional Extra As String = "", Optional nv As List(Of Object) = Nothing) As DataTable
            nv = If(nv, New List(Of Object))
            nv.AddRange({"@Ini", Ini, "@Fin", Fin})
            Return Q($"SELECT * FROM {HT(BookOf(F))} WHERE NUM_DOC > 0 AND {Campo} >= @Ini AND {Campo} <= @Fin{If(Origen Is Nothing, "", $" AND {F.Origen} IN ({InList(Origen, nv)})")}{Extra}", nv.ToArray)
        End Function
#End Region

#Region "Entities and CRUD"
        Public Function GetEntityObjects(Row As DataRow) As CLS_gMaestraInfo
            Return GetEntityObjects(Row, FieldName)
        End Function

        Public Function GetEntityObjects(Row As DataRow, FieldName As CLS_gMaestraInfo.FieldNames) As CLS_gMaestraInfo
            Return ToEntity(Of CLS_gMaestraInfo)(Row, FieldName)
        End Function

        Public Function GetEntityObjects() As List(Of CLS_gMaestraInfo)
            Return List(Q($"SELECT * FROM {HT(BookName)} WHERE NUM_DOC > 0"))
        End Function

        Public Function GetEntityObjects(Id As Integer) As CLS_gMaestraInfo
            Return First(Q($"SELECT * FROM {HT(BookName)} WHERE NUM_DOC > 0 AND NUM_DOC = @Id", "@Id", Id))
        End Function

        Public Function GetEntityObjects(Origen As String) As List(Of CLS_gMaestraInfo)
            Return GetEntityObjects(Origen, FieldName)
        End Function

        Public Function GetEntityObjects(Origen As String, FieldName As CLS_gMaestraInfo.FieldNames) As List(Of CLS_gMaestraInfo)
            Return List(Q($"SELECT * FROM {HT(BookOf(FieldName))} WHERE NUM_DOC > 0 AND {FieldName.Origen} = @Origen", "@Origen", Origen), FieldName)
        End Function

        Public Function GetEntityObjectsByUUID(UUID As String) As CLS_gMaestraInfo
            Return GetEntityObjectsByUUID(UUID, FieldName)
        End Function

        Public Function GetEntityObjectsByUUID(UUID As String, FieldName As CLS_gMaestraInfo.FieldNames) As CLS_gMaestraInfo
            Return First(Q($"SELECT * FROM {HT(BookOf(FieldName))} WHERE NUM_DOC > 0 AND {FieldName.uuid} = @UUID", "@UUID", UUID), FieldName)
        End Function

        Public Function GetEntityObjectsByUUID(UUID As String, conn As String) As CLS_gMaestraInfo
            Return New CLS_gMaestraDAL With {.ConnectionString = conn}.GetEntityObjectsByUUID(UUID)
        End Function

        ''' <summary>The host's transaction runs no parameters, so the read goes through the connection string.</summary>
        Public Function GetEntityObjectsByUUID(UUID As String, Transaction As CLS_SqlCommandWithTransaction) As CLS_gMaestraInfo
            Return GetEntityObjectsByUUID(UUID)
        End Function

        ''' <summary>Reads gBookName, or its SAT twin when Satellite is 1.</summary>
        Public Function GetEntityObjectsByUUID(Satellite As Integer, gBookName As String, UUID As String, FieldName As CLS_gMaestraInfo.FieldNames) As CLS_gMaestraInfo
            Return First(Q($"SELECT * FROM {HT(gBookName & If(Satellite = 1, "SAT", ""))} WHERE NUM_DOC > 0 AND {FieldName.uuid} = @UUID", "@UUID", UUID), FieldName)
        End Function

        Public Function GetEntityObjectsByUUIDPreFactura(UUID As String) As CLS_gMaestraInfo
            Return First(Q($"SELECT * FROM {HT(m_BookNameOperacion)} WHERE NUM_DOC > 0 AND UUID = @UUID", "@UUID", UUID))
        End Function

        Public Function GetEntityObjectsByUUIDFenreVik(UUID As String, ConexionFenreVik As String) As CLS_gMaestraInfo
            Return GetEntityObjectsByUUID(UUID, ConexionFenreVik)
        End Function

        Public Function Insert(gMaestraInfo As CLS_gMaestraInfo) As Integer
            gMaestraInfo.ID = Functions.InsertinBook(BookName, ToFieldValues(Fields(gMaestraInfo, GetTableSchemaG(BookName, "1").Columns)), Nothing, ConnectionString)
            Return gMaestraInfo.ID
        End Function

        Public Function Insert(gMaestraInfo As CLS_gMaestraInfo, conn As String) As Integer
            Return New CLS_gMaestraDAL With {.ConnectionString = conn}.Insert(gMaestraInfo)
        End Function

        ''' <summary>The host's book functions take no transaction; the id is also set on the record.</summary>
        Public Function Insert(gMaestraInfo As CLS_gMaestraInfo, Transaction As CLS_SqlCommandWithTransaction) As Integer
            Return Insert(gMaestraInfo)
        End Function

        Public Function Update(gMaestraInfo As CLS_gMaestraInfo) As Integer
            Return Functions.UpdateinBook(BookName, ToFieldValues(Fields(gMaestraInfo, GetTableSchemaG(BookName, "1").Columns)), Nothing, gMaestraInfo.ID, ConnectionString)
        End Function

        Public Function Update(gMaestraInfo As CLS_gMaestraInfo, conn As String) As Integer
            Return New CLS_gMaestraDAL With {.ConnectionString = conn}.Update(gMaestraInfo)
        End Function

        Public Function Update(gMaestraInfo As CLS_gMaestraInfo, Transaction As CLS_SqlCommandWithTransaction) As Integer
            Return Update(gMaestraInfo)
        End Function

        Public Function InsertPreFacturas(gMaestraInfo As CLS_gMaestraInfo) As Integer
            gMaestraInfo.ID = Functions.InsertinBook(m_BookNameOperacion, ToFieldValues(Fields(gMaestraInfo, GetTableSchemaG(m_BookNameOperacion, "1").Columns)), Nothing, ConnectionString)
            Return gMaestraInfo.ID
        End Function

        Public Function UpdatePreFacturas(gMaestraInfo As CLS_gMaestraInfo) As Integer
            Return Functions.UpdateinBook(m_BookNameOperacion, ToFieldValues(Fields(gMaestraInfo, GetTableSchemaG(m_BookNameOperacion, "1").Columns)), Nothing, gMaestraInfo.ID, ConnectionString)
        End Function

        ''' <summary>Returns the new id as text.</summary>
        Public Function InsertarNominaWsFenreVik(gMaestra As CLS_gMaestraInfo, ConexionFenreVik As String) As String
            Return CStr(Insert(gMaestra, ConexionFenreVik))
        End Function

        ''' <summary>Soft delete: NUM_DOC turns negative. Returns the rows changed.</summary>
        Public Function Delete(Id As Integer) As Integer
            Return X($"UPDATE {HT(BookName)} SET NUM_DOC = NUM_DOC * -1 WHERE NUM_DOC = @Id", "@Id", Id)
        End Function

        Public Function GetComprobanteId(UUID As String) As Integer
            Dim Dt = Q($"SELECT NUM_DOC FROM {HT(BookName)} WHERE NUM_DOC > 0 AND UUID = @UUID", "@UUID", UUID)
            Return If(Dt.Rows.Count > 0, CInt(Dt.Rows(0)(0)), 0)
        End Function

        ''' <summary>True when the record is cancelled.</summary>
        Public Function GetComprobanteStatus(UUID As String) As Boolean
            Dim Info = GetEntityObjectsByUUID(UUID)
            Return Info IsNot Nothing AndAlso Info.Cancelado
        End Function

        ''' <summary>The storage document id of a UUID's XML is the record's NUM_DOC.</summary>
        Public Function GetGenericXMLId(UUID As String) As Integer
            Return GetComprobanteId(UUID)
        End Function

        Public Function GetUUIDByID(ID As String) As String
            Dim Dt = Q($"SELECT UUID FROM {HT(BookName)} WHERE NUM_DOC = @Id", "@Id", CInt(ID))
            Return If(Dt.Rows.Count > 0, Dt.Rows(0)(0).ToString, String.Empty)
        End Function

        Public Function GetAcuseCancelado(gMaestraID As Integer) As String
            Dim Info = GetEntityObjects(gMaestraID)
            Return If(Info Is Nothing, String.Empty, Info.AcuseCancelado)
        End Function

        Public Function GetAcuseCancelado(UUID As String) As String
            Dim Info = GetEntityObjectsByUUID(UUID)
            Return If(Info Is Nothing, String.Empty, Info.AcuseCancelado)
        End Function

        Public Function GetDtMaestraById(Id As Integer) As DataTable
            Return Q($"SELECT * FROM {HT(BookName)} WHERE NUM_DOC = @Id", "@Id", Id)
        End Function

        Public Function GetEntityObjectsNoContablilizadas() As List(Of CLS_gMaestraInfo)
            Return GetEntityObjects().Where(Function(i) Not i.PolizaGenerada).ToList
        End Function

        Public Function ExistenFacturas(IdAgrupacion As Integer) As Boolean
            Return Q($"SELECT NUM_DOC FROM {HT(BookName)} WHERE NUM_DOC > 0 AND AgrupacionId = @Id", "@Id", IdAgrupacion).Rows.Count > 0
        End Function

        ''' <summary>Moves every record of one grouping to another; the host's transaction takes no parameters, so it runs on the connection string.</summary>
        Public Function UpdateIdAgrupaciones(BookName As String, newIdAgrupacion As Integer, oldIdAgrupacion As Integer, transaction As CLS_SqlCommandWithTransaction) As Integer
            Return X($"UPDATE {HT(BookName)} SET AgrupacionId = @New WHERE AgrupacionId = @Old", "@New", newIdAgrupacion, "@Old", oldIdAgrupacion)
        End Function

        ''' <summary>Takes the records of a grouping out of it (AgrupacionId 0); returns how many.</summary>
        Public Function resetAgrupacionByIdAgrupacion(IdAgrupacion As Integer) As String
            Return CStr(X($"UPDATE {HT(BookName)} SET AgrupacionId = 0 WHERE AgrupacionId = @Id", "@Id", IdAgrupacion))
        End Function

        Public Sub UpdateStatus(gMaestraId As Integer, estatus As Boolean)
            X($"UPDATE {HT(BookName)} SET Cancelado = @C WHERE NUM_DOC = @Id", "@C", If(estatus, 1, 0), "@Id", gMaestraId)
        End Sub

        Public Sub UpdateStatusAndFhaCancel(gMaestraId As Integer, estatus As Boolean, FechaCancelacion As DateTime)
            X($"UPDATE {HT(BookName)} SET Cancelado = @C, FechaCancelacion = @F WHERE NUM_DOC = @Id", "@C", If(estatus, 1, 0), "@F", FechaCancelacion, "@Id", gMaestraId)
        End Sub

        ''' <summary>Marks the listed UUIDs (a quoted comma list) as cancelled.</summary>
        Public Sub UpdateStatus_UUIDs(UUIDs As String)
            Dim nv As New List(Of Object) From {"@I", "Cancelado"}
            X($"UPDATE {HT(BookName)} SET Cancelado = 1, Informacion = @I WHERE UUID IN ({InList(UUIDs, nv)})", nv.ToArray)
        End Sub

        Public Function ActualizarFechaCambioEstatus(gMaestraInfo As CLS_gMaestraInfo) As Boolean
            With gMaestraInfo
                Return X($"UPDATE {HT(BookName)} SET Cancelado = @C, Informacion = @I, IsValid = @V, FechaCambioEstatus = @F WHERE NUM_DOC = @Id",
                         "@C", If(.Cancelado, 1, 0), "@I", .Informacion, "@V", If(.IsValid, 1, 0), "@F", Now, "@Id", .ID) > 0
            End With
        End Function

        Public Function CancelOnSatellite(MaestraInfo As CLS_gMaestraInfo, FieldName As CLS_gMaestraInfo.FieldNames) As Boolean
            With FieldName
                Return X($"UPDATE {HT(BookOf(FieldName))} SET {.Cancelado} = 1, {.Informacion} = @I, {.AcuseCancelado} = @A, {.FechaCancelacion} = @F WHERE {.uuid} = @U",
                         "@I", "Cancelado", "@A", MaestraInfo.AcuseCancelado, "@F", If(MaestraInfo.FechaCancelacion = Date.MinValue, Now, MaestraInfo.FechaCancelacion), "@U", MaestraInfo.uuid) > 0
            End With
        End Function

        Public Function DesmarcarPoliza(Ids As List(Of String)) As Boolean
            Dim nv As New List(Of Object)
            Return X($"UPDATE {HT(BookName)} SET PolizaGenerada = 0, FechaGeneracionPoliza = NULL WHERE NUM_DOC IN ({InList(String.Join(",", Ids), nv)})", nv.ToArray) > 0
        End Function

        ''' <summary>Writes the XML text to a temporary file and returns its path.</summary>
        Public Function DownloadXml(XML As String) As String
            Dim FilePath = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString & ".xml")
            IO.File.WriteAllText(FilePath, XML)
            Return FilePath
        End Function

        ''' <summary>Gives older tables the columns later versions of the book added.</summary>
        Public Sub AltergMaestra()
            AddColumns(BookName, False, "Version", "FormaDePago", "MetodoDePago", "EstatusSAT", "FechaIniSAT", "FechaActualizacionSAT", "MontoPago:N", "FechaCancelacion:F", "FechaCambioEstatus:F", "LugarExpedicion", "ImportFilePathCancel")
        End Sub

        Public Sub AlterFieldsMaestra()
            AddColumns(BookName, False, "numOrden", "Observaciones6", "Observaciones7", "Observaciones8", "Observaciones9", "Observaciones10", "ExtraNumerico1:N", "ExtraNumerico2:N", "ExtraNumerico3:N", "ExtraNumerico4:N",
                       "ExtraNumerico5:N", "ExtraNumerico6:N", "ExtraNumerico7:N", "ExtraNumerico8:N", "ExtraNumerico9:N", "ExtraNumerico10:N", "DeduccionImporteSAT:N")
        End Sub

        ''' <summary>Template version the registry holds for aud_sucursales; empty when it holds none.</summary>
        Public Function getVersionAud_Sucursal() As String
            Try
                Dim Dt = Q("SELECT VERSION FROM dbCONF_BLOQ WHERE des_bloq = @B", "@B", "aud_sucursales")
                Return If(Dt.Rows.Count > 0, Dt.Rows(0)(0).ToString, String.Empty)
            Catch ex As Exception
                Return String.Empty
            End Try
        End Function

        Public Sub UpdateVersionAud_Suc(version As String)
            If Not String.IsNullOrEmpty(version) Then X("UPDATE dbCONF_BLOQ SET VERSION = @V WHERE des_bloq = @B", "@V", version, "@B", "aud_sucursales")
        End Sub
#End Region

#Region "Queries by period"
        Public Function GetEntityObjectsByFechas(FechaInicial As DateTime, FechaFinal As DateTime) As List(Of CLS_gMaestraInfo)
            Return GetEntityObjectsByFechas(FechaInicial, FechaFinal, FieldName)
        End Function

        Public Function GetEntityObjectsByFechas(FechaInicial As DateTime, FechaFinal As DateTime, FieldName As CLS_gMaestraInfo.FieldNames) As List(Of CLS_gMaestraInfo)
            Return List(ByFechas(FieldName, FieldName.FechaFacturacion, FechaInicial, FechaFinal, Nothing), FieldName)
        End Function

        Public Function GetEntityObjectsbyFechas2(FechaInicial As DateTime, FechaFinal As DateTime, FieldName As CLS_gMaestraInfo.FieldNames, Origen As String) As List(Of CLS_gMaestraInfo)
            Return List(ByFechas(FieldName, FieldName.FechaFacturacion, FechaInicial, FechaFinal, Origen), FieldName)
        End Function

        Public Function GetRangofechas(FechaInicial As String, FechaFinal As String, MostrarCancelados As Boolean, Origen As String) As DataTable
            Return ByFechas(FieldName, FieldName.FechaFacturacion, CDate(FechaInicial), CDate(FechaFinal), Origen, If(MostrarCancelados, "", " AND ISNULL(Cancelado, 0) = 0"))
        End Function

        Public Function GetEntityObjectsbyMesAño(Mes As String, Anio As Integer, IncludeXML As Boolean, Origen As String) As List(Of CLS_gMaestraInfo)
            Return GetEntityObjectsbyMesAño(Mes, Anio, IncludeXML, FieldName, Origen)
        End Function

        Public Function GetEntityObjectsbyMesAño(Mes As String, Anio As Integer, IncludeXML As Boolean, FieldName As CLS_gMaestraInfo.FieldNames, Origen As String) As List(Of CLS_gMaestraInfo)
            Return List(ByMes(FieldName, Mes, Anio, Origen, True), FieldName, IncludeXML)
        End Function

        ''' <summary>Like GetEntityObjectsbyMesAño, but by the billing date's year and month.</summary>
        Public Function GetEntityObjectsbyMesAño2(Mes As String, Anio As Integer, IncludeXML As Boolean, FieldName As CLS_gMaestraInfo.FieldNames, Origen As String) As List(Of CLS_gMaestraInfo)
            Dim nv As New List(Of Object) From {"@M", MesNumero(Mes), "@A", Anio}
            Return List(Q($"SELECT * FROM {HT(BookOf(FieldName))} WHERE NUM_DOC > 0 AND MONTH({FieldName.FechaFacturacion}) = @M AND YEAR({FieldName.FechaFacturacion}) = @A AND {FieldName.Origen} IN ({InList(Origen, nv)})", nv.ToArray), FieldName, IncludeXML)
        End Function

        ''' <summary>The month's records that are not cancelled.</summary>
        Public Function GetEntityObjectsbyMesAño_MISATIX(Mes As String, Anio As Integer, IncludeXML As Boolean, FieldName As CLS_gMaestraInfo.FieldNames, Origen As String) As List(Of CLS_gMaestraInfo)
            Return List(ByMes(FieldName, Mes, Anio, Origen, False), FieldName, IncludeXML)
        End Function

        ''' <summary>Records cancelled in the month (by FechaCancelacion).</summary>
        Public Function GetCancelledEntityObjectsbyMesAño(Mes As String, Anio As Integer, IncludeXML As Boolean, FieldName As CLS_gMaestraInfo.FieldNames, Origen As String) As List(Of CLS_gMaestraInfo)
            Dim nv As New List(Of Object) From {"@M", MesNumero(Mes), "@A", Anio}
            With FieldName
                Return List(Q($"SELECT * FROM {HT(BookOf(FieldName))} WHERE NUM_DOC > 0 AND {.Cancelado} = 1 AND MONTH({ .FechaCancelacion}) = @M AND YEAR({ .FechaCancelacion}) = @A AND {.Origen} IN ({InList(Origen, nv)})", nv.ToArray), FieldName, IncludeXML)
            End With
        End Function

        ''' <summary>CampoFecha names the date column; AgrupacionIdList, when not empty, limits the groupings.</summary>
        Public Function GetEntityObjectsbyMesAño_BRADEVIK(CampoFecha As String, fechainicial As String, fechafinal As String, IncludeXML As Boolean, FieldName As CLS_gMaestraInfo.FieldNames, AgrupacionIdList As List(Of Integer), Origen As String) As List(Of CLS_gMaestraInfo)
            Dim nv As New List(Of Object)
            Dim Agr = If(AgrupacionIdList Is Nothing OrElse AgrupacionIdList.Count = 0, "", $" AND {FieldName.AgrupacionId} IN ({InList(String.Join(",", AgrupacionIdList), nv, "@g")})")
            Return List(ByFechas(FieldName, CampoFecha, CDate(fechainicial), CDate(fechafinal), Origen, Agr, nv), FieldName, IncludeXML)
        End Function

        Public Function GetEntityObjectsbyMesAño_Detalle_BRADEVIK(CampoFecha As String, fechainicial As String, fechafinal As String, IncludeXML As Boolean, FieldName As CLS_gMaestraInfo.FieldNames, AgrupacionIdList As List(Of Integer), Origen As String) As List(Of CLS_gMaestraInfo)
            Return GetEntityObjectsbyMesAño_Detalle_BRADEVIK(False, CampoFecha, fechainicial, fechafinal, IncludeXML, FieldName, AgrupacionIdList, Origen)
        End Function

        ''' <summary>One record per concept line, the line's fields filled in; IsRecibo keeps payroll receipts only.</summary>
        Public Function GetEntityObjectsbyMesAño_Detalle_BRADEVIK(IsRecibo As Boolean, CampoFecha As String, fechainicial As String, fechafinal As String, IncludeXML As Boolean, FieldName As CLS_gMaestraInfo.FieldNames, AgrupacionIdList As List(Of Integer), Origen As String) As List(Of CLS_gMaestraInfo)
            Dim nv As New List(Of Object) From {"@Ini", CDate(fechainicial), "@Fin", CDate(fechafinal)}
            Dim F = FieldName, C As New CLS_gComprobanteInfo.FieldNames
            Dim Det = String.Join(", ", {"ClaveProdServ", "noIdentificacion", "Descripcion", "Cantidad", "valorUnitario", "Importe", "TrasladoTasaoCuota", "TrasladoImporte", "IvaTraslado", "IEPSTraslado",
                                         "RetencionBase", "RetencionTasaoCuota", "RetencionImporte", "unidad", "ClaveUnidad"}.Select(Function(p) $"d.{Col(F, p)}"))
            Dim Sql = $"SELECT m.*, {Det} FROM {HT(BookOf(F))} m JOIN {HT(CLS_gComprobanteDAL.m_BookName)} c ON c.{C.IdgMaestra} = m.NUM_DOC JOIN {New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetDetailTableName(CLS_gComprobanteDAL.m_BookName)} d ON d.NUM_DOC = c.NUM_DOC " &
                      $"WHERE m.NUM_DOC > 0 AND m.{CampoFecha} >= @Ini AND m.{CampoFecha} <= @Fin AND m.{F.Origen} IN ({InList(If(IsRecibo, CLS_gMaestraInfo.OrigenDatos.ReciboNET, Origen), nv)})"
            If AgrupacionIdList IsNot Nothing AndAlso AgrupacionIdList.Count > 0 Then Sql &= $" AND m.{F.AgrupacionId} IN ({InList(String.Join(",", AgrupacionIdList), nv, "@g")})"
            Return List(Q(Sql, nv.ToArray), F, IncludeXML)
        End Function

        Public Function GetEntityObjectsbyMesAñoDt(Mes As String, Anio As Integer) As DataTable
            Return GetEntityObjectsbyMesAñoDt(Mes, Anio, FieldName)
        End Function

        Public Function GetEntityObjectsbyMesAñoDt(Mes As String, Anio As Integer, FieldName As CLS_gMaestraInfo.FieldNames) As DataTable
            Return ByMes(FieldName, Mes, Anio, String.Join(",", {CLS_gMaestraInfo.OrigenDatos.Facturak, CLS_gMaestraInfo.OrigenDatos.ValidaNET, CLS_gMaestraInfo.OrigenDatos.ReciboNET}), True)
        End Function

        Public Function GetDTbyMesAño(Mes As String, Anio As Integer, IncludeXML As Boolean) As DataTable
            Dim Dt = GetEntityObjectsbyMesAñoDt(Mes, Anio)
            If Not IncludeXML AndAlso Dt.Columns.Contains(FieldName.XML) Then Dt.Columns.Remove(FieldName.XML)
            Return Dt
        End Function

        Public Function GetDTbyMesAño(Mes As String, Anio As Integer, IncludeCancelled As Boolean, FieldName As CLS_gMaestraInfo.FieldNames, Origen As String) As DataTable
            Return ByMes(FieldName, Mes, Anio, Origen, IncludeCancelled)
        End Function

        Public Function GetEntityObjectsbyAño(Anio As Integer) As List(Of CLS_gMaestraInfo)
            Return GetEntityObjectsbyAño(Anio, FieldName)
        End Function

        Public Function GetEntityObjectsbyAño(Anio As Integer, FieldName As CLS_gMaestraInfo.FieldNames) As List(Of CLS_gMaestraInfo)
            Return List(GetDTbyAño(Anio, FieldName), FieldName)
        End Function

        Public Function GetDTbyAño(Anio As Integer) As DataTable
            Return GetDTbyAño(Anio, FieldName)
        End Function

        Public Function GetDTbyAño(Anio As Integer, FieldName As CLS_gMaestraInfo.FieldNames) As DataTable
            Return Q($"SELECT * FROM {HT(BookOf(FieldName))} WHERE NUM_DOC > 0 AND {FieldName.Año} = @Anio", "@Anio", Anio)
        End Function
#End Region

#Region "Taxes"
        ''' <summary>
        ''' Tax lines of the records Where selects: from gTraslados/gRetenciones, or (v33) from the
        ''' concept lines. Kind 0 lines, 1 summed by tax, 2 records with their lines, 3 records with
        ''' their transferred and withheld totals.
        ''' </summary>
        Private Function Impuestos(Where As String, nv As List(Of Object), v33 As Boolean, Kind As Integer) As DataTable
            Dim M = HT(BookName), C = HT(CLS_gComprobanteDAL.m_BookName)
            Dim Src As String
            If v33 Then
                Dim D = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetDetailTableName(CLS_gComprobanteDAL.m_BookName)
                Src = $"SELECT m.NUM_DOC, m.Origen, 'Traslado' AS Tipo, d.TrasladoImpuesto AS Impuesto, d.TrasladoTasaoCuota AS Tasa, d.TrasladoImporte AS Importe FROM {M} m JOIN {C} c ON c.IdgMaestra = m.NUM_DOC JOIN {D} d ON d.NUM_DOC = c.NUM_DOC WHERE ISNULL(d.TrasladoImporte, 0) <> 0 AND {Where} " &
                      $"UNION ALL SELECT m.NUM_DOC, m.Origen, 'Retencion', d.RetencionImpuesto, d.RetencionTasaoCuota, d.RetencionImporte FROM {M} m JOIN {C} c ON c.IdgMaestra = m.NUM_DOC JOIN {D} d ON d.NUM_DOC = c.NUM_DOC WHERE ISNULL(d.RetencionImporte, 0) <> 0 AND {Where}"
            Else
                Src = $"SELECT m.NUM_DOC, m.Origen, 'Traslado' AS Tipo, t.impuesto AS Impuesto, t.tasa AS Tasa, t.importe AS Importe FROM {M} m JOIN {C} c ON c.IdgMaestra = m.NUM_DOC JOIN {HT("gTraslados")} t ON t.IdComprobante = c.NUM_DOC WHERE {Where} " &
                      $"UNION ALL SELECT m.NUM_DOC, m.Origen, 'Retencion', r.impuesto, 0, r.importe FROM {M} m JOIN {C} c ON c.IdgMaestra = m.NUM_DOC JOIN {HT("gRetenciones")} r ON r.IdComprobante = c.NUM_DOC WHERE {Where}"
            End If
            Const Doc As String = "m.NUM_DOC, m.UUID, m.Serie, m.Folio, m.FechaFacturacion, m.Origen, m.TipoComprobante, m.RFCEmisor, m.RazonSocialEmisor, m.RFCReceptor, m.RazonSocialReceptor, m.Moneda, m.Subtotal, m.Total"
            Dim Sql = {$"SELECT x.*, m.UUID FROM ({Src}) x JOIN {M} m ON m.NUM_DOC = x.NUM_DOC",
                       $"SELECT x.Origen, x.Tipo, x.Impuesto, x.Tasa, SUM(x.Importe) AS Importe FROM ({Src}) x GROUP BY x.Origen, x.Tipo, x.Impuesto, x.Tasa",
                       $"SELECT {Doc}, x.Tipo, x.Impuesto, x.Tasa, x.Importe FROM {M} m LEFT JOIN ({Src}) x ON x.NUM_DOC = m.NUM_DOC WHERE m.NUM_DOC > 0 AND {Where}",
                       $"SELECT {Doc}, SUM(CASE WHEN x.Tipo = 'Traslado' THEN x.Importe ELSE 0 END) AS Trasladados, SUM(CASE WHEN x.Tipo = 'Retencion' THEN x.Importe ELSE 0 END) AS Retenidos " &
                       $"FROM {M} m LEFT JOIN ({Src}) x ON x.NUM_DOC = m.NUM_DOC WHERE m.NUM_DOC > 0 AND {Where} GROUP BY {Doc}"}(Kind)
            Return Q(Sql, nv.ToArray)
        End Function

        Private Function ImpuestosMes(Mes As String, Anio As Integer, Origen As String, v33 As Boolean, Kind As Integer) As DataTable
            Dim nv As New List(Of Object) From {"@Mes", MesNombre(Mes), "@Anio", Anio}
            Return Impuestos($"m.Mes = @Mes AND m.Anio = @Anio AND m.Origen IN ({InList(Origen, nv)})", nv, v33, Kind)
        End Function

        Public Function GetImpuestosbyMesAño(Mes As String, Anio As Integer, Origen As String) As DataTable
            Return ImpuestosMes(Mes, Anio, Origen, False, 0)
        End Function

        Public Function GetImpuestosbyMesAño3_3(Mes As String, Anio As Integer, Origen As String) As DataTable
            Return ImpuestosMes(Mes, Anio, Origen, True, 0)
        End Function

        Public Function GetImpuestosbyMesAñoSum(Mes As String, Anio As Integer, Origen As String) As DataTable
            Return ImpuestosMes(Mes, Anio, Origen, False, 1)
        End Function

        Public Function GetImpuestosbyMesAñoSum3_3(Mes As String, Anio As Integer, Origen As String) As DataTable
            Return ImpuestosMes(Mes, Anio, Origen, True, 1)
        End Function

        Public Function GetFacturasAndImpuestosbyMesAño(Mes As String, Anio As Integer, Origen As String) As DataTable
            Return ImpuestosMes(Mes, Anio, Origen, False, 2)
        End Function

        Public Function GetFacturasAndImpuestosbyMesAño3_3(Mes As String, Anio As Integer, Origen As String) As DataTable
            Return ImpuestosMes(Mes, Anio, Origen, True, 2)
        End Function

        Public Function GetFacturasAndImpuestosbyMesAñoSum(Mes As String, Anio As Integer, Origen As String) As DataTable
            Return ImpuestosMes(Mes, Anio, Origen, False, 3)
        End Function

        Public Function GetFacturasAndImpuestosbyMesAñoSum3_3(Mes As String, Anio As Integer, Origen As String) As DataTable
            Return ImpuestosMes(Mes, Anio, Origen, True, 3)
        End Function

        ''' <summary>Taxes of the records billed between the dates, summed by origin and tax.</summary>
        Public Function GetTaxes(FechaInicial As DateTime, FechaFinal As DateTime) As DataTable
            Return Impuestos("m.FechaFacturacion >= @Ini AND m.FechaFacturacion <= @Fin", New List(Of Object) From {"@Ini", FechaInicial, "@Fin", FechaFinal}, False, 1)
        End Function

        ''' <summary>The month's records that carry transferred (TipoImpuesto 1) or withheld (2) taxes.</summary>
        Public Function GetComprobantesByMesAñoAndImpuestos(Mes As String, Anio As Integer, FieldName As CLS_gMaestraInfo.FieldNames, TipoImpuesto As Integer, Origen As String) As DataTable
            Dim T = HT(If(TipoImpuesto = 2, "gRetenciones", "gTraslados"))
            Return ByMes(FieldName, Mes, Anio, Origen, True, $" AND NUM_DOC IN (SELECT c.IdgMaestra FROM {HT(CLS_gComprobanteDAL.m_BookName)} c JOIN {T} t ON t.IdComprobante = c.NUM_DOC)")
        End Function
#End Region

#Region "Credit notes and calculated tables (caller's connection)"
        Private Function NCSql(Fm As CLS_gMaestraInfo.FieldNames, Fc As CLS_gComprobanteInfo.FieldNames, UUIDs As String) As String
            Return $"SELECT {Sel("m", Fm, "ID", "uuid", "Serie", "Folio", "FechaFacturacion", "Origen", "TipoComprobante", "RFCEmisor", "RFCReceptor", "Moneda", "TipoDeCambio", "Subtotal", "Iva", "Total", "Cancelado")}, {Sel("c", Fc, "CfdiRelacionadoTipoRelacion", "CfdiRelacionadoUUID")} " &
                   $"FROM {HT(BookOf(Fm))} m JOIN {HT(CLS_gComprobanteDAL.m_BookName & If(BookOf(Fm) = BookName, "", "SAT"))} c ON c.{Fc.IdgMaestra} = m.NUM_DOC " &
                   $"WHERE m.NUM_DOC > 0 AND m.{Fm.TipoComprobante} IN ('Egreso', 'E') AND m.{Fm.Año} = @Anio AND m.{Fm.Mes} = @Mes AND c.{Fc.CfdiRelacionadoUUID} IN ({UUIDs})"
        End Function

        ''' <summary>Credit notes of the month related to the listed UUIDs.</summary>
        Public Function GetNCDtByUUIDs(Anio As Integer, Mes As Integer, UUIDs As String, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames) As DataTable
            Dim nv As New List(Of Object) From {"@Anio", Anio, "@Mes", MesNombre(CStr(Mes))}
            Return Q(NCSql(FieldsMaestra, FieldsComprobante, InList(UUIDs, nv, "@u")), nv.ToArray)
        End Function

        ''' <summary>As GetNCDtByUUIDs, the UUIDs taken from the UUID column of TableName on the caller's connection.</summary>
        Public Function GetNCDtByUUIDs2(Anio As Integer, Mes As Integer, TableName As String, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames, ByRef Connection As SqlConnection) As DataTable
            Return Run(Connection, Nothing, NCSql(FieldsMaestra, FieldsComprobante, $"SELECT UUID FROM {TableName}"), "@Anio", Anio, "@Mes", MesNombre(CStr(Mes)))
        End Function

        Public Function GetNCDtByUUIDsCalculado(Anio As Integer, Mes As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames, ByRef Connection As SqlConnection) As DataTable
            Return GetNCDtByUUIDs2(Anio, Mes, "#TEMP_MAESTRA", FieldsMaestra, FieldsComprobante, Connection)
        End Function

        ''' <summary>Leaves the month's records in #TEMP_MAESTRA (plain column names) on the caller's connection.</summary>
        Public Function GetDTbyMesAñoCalculado(Mes As String, Anio As Integer, IncludeCancelled As Boolean, Origen As String, FieldName As CLS_gMaestraInfo.FieldNames, ByRef Connection As SqlConnection) As Boolean
            Dim nv As New List(Of Object) From {"@Mes", MesNombre(Mes), "@Anio", Anio}
            With FieldName
                Run(Connection, Nothing, $"SELECT m.NUM_DOC, {Sel("m", FieldName, "uuid", "Version", "Serie", "Folio", "FechaFacturacion", "FechaTimbrado", "Origen", "TipoComprobante", "RFCEmisor", "RazonSocialEmisor", "RFCReceptor", "RazonSocialReceptor",
                    "Moneda", "TipoDeCambio", "Subtotal", "Descuento", "Iva", "Total", "Cancelado", "Mes", "Año")} INTO #TEMP_MAESTRA FROM {HT(BookOf(FieldName))} m WHERE m.NUM_DOC > 0 AND m.{.Mes} = @Mes AND m.{.Año} = @Anio AND m.{.Origen} IN ({InList(Origen, nv)})" &
                    If(IncludeCancelled, "", $" AND ISNULL(m.{ .Cancelado}, 0) = 0"), nv.ToArray)
            End With
            Return True
        End Function

        Public Function GetDtTotalesCalculado(ByRef Connection As SqlConnection) As DataTable
            Return Run(Connection, Nothing, "SELECT Origen, TipoComprobante, COUNT(*) AS Comprobantes, SUM(Subtotal) AS Subtotal, SUM(Descuento) AS Descuento, SUM(Iva) AS Iva, SUM(Total) AS Total FROM #TEMP_MAESTRA GROUP BY Origen, TipoComprobante")
        End Function

        ''' <summary>#UUIDExistentes holds the records an overwriting import replaces.</summary>
        Public Sub CreateTableUUIDS_TMP(ByRef transacConnection As SqlTransaction)
            Run(transacConnection.Connection, transacConnection, "CREATE TABLE #UUIDExistentes (NUM_DOC INT, UUID NVARCHAR(100))")
        End Sub

        Public Sub DROPTableUUIDS_TMP(ByRef transacConnection As SqlTransaction)
            Run(transacConnection.Connection, transacConnection, "DROP TABLE #UUIDExistentes")
        End Sub

        ''' <summary>Deletes the records listed in #UUIDExistentes with their comprobante and its lines.</summary>
        Public Sub ExecDeleteUUIDs(ByRef transacConnection As SqlTransaction)
            Dim M = HT(BookName), C = HT(CLS_gComprobanteDAL.m_BookName), D = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetDetailTableName(CLS_gComprobanteDAL.m_BookName)
            Run(transacConnection.Connection, transacConnection, $"DELETE FROM {D} WHERE NUM_DOC IN (SELECT NUM_DOC FROM {C} WHERE IdgMaestra IN (SELECT NUM_DOC FROM #UUIDExistentes)); " &
                $"DELETE FROM {C} WHERE IdgMaestra IN (SELECT NUM_DOC FROM #UUIDExistentes); DELETE FROM {M} WHERE NUM_DOC IN (SELECT NUM_DOC FROM #UUIDExistentes)")
        End Sub

        ''' <summary>Next free folio of a book (dbCONF_BLOQ.fol_act).</summary>
        Public Function GetFolioOnly(Book As String, Connection As SqlConnection, transacConnection As SqlTransaction) As Integer
            Dim Dt = Run(Connection, transacConnection, "SELECT fol_act FROM dbCONF_BLOQ WHERE des_bloq = @B AND estatus = 'A'", "@B", Book)
            Return If(Dt.Rows.Count > 0 AndAlso Not IsDBNull(Dt.Rows(0)(0)), CInt(Dt.Rows(0)(0)), 1)
        End Function

        ''' <summary>Reserves Count folios of a book and returns the first.</summary>
        Public Function GetFolio(Book As String, Count As Integer, Connection As SqlConnection, transacConnection As SqlTransaction) As Integer
            Dim Folio = GetFolioOnly(Book, Connection, transacConnection)
            Run(Connection, transacConnection, "UPDATE dbCONF_BLOQ SET fol_act = @F WHERE des_bloq = @B AND estatus = 'A'", "@F", Folio + Count, "@B", Book)
            Return Folio
        End Function

        Public Function GetNextId(TableName As String, Connection As SqlConnection, transacConnection As SqlTransaction) As Integer
            Return CInt(Run(Connection, transacConnection, $"SELECT ISNULL(MAX(IdDet), 0) + 1 FROM {TableName}").Rows(0)(0))
        End Function
#End Region

#Region "Bulk import (BooksList)"
        ''' <summary>Empty table with the columns of a book's header (tipo 1) or detail (2) table, or of table Book (3); TableName holds the table.</summary>
        Public Function GetTableSchemaG(Book As String, tipo As String) As DataTable
            Dim T = If(tipo = "1", HT(Book), If(tipo = "2", New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetDetailTableName(Book), Book))
            If String.IsNullOrEmpty(T) Then Return New DataTable(Book)
            Dim Dt = Q($"SELECT * FROM {T} WHERE 1 = 0")
            Dt.TableName = T
            For Each C As DataColumn In Dt.Columns
                C.ReadOnly = False : C.AllowDBNull = True
            Next
            Return Dt
        End Function

        Public Function AddDTToProcessG(DataContent As DataTable, BookName As String) As GuardataBooks
            Return New GuardataBooks With {.BookName = BookName, .DataContent = DataContent}
        End Function

        ''' <summary>Copy of row Index whose NUM_DOC is the next local id (Index + 1).</summary>
        Public Function AddGenericRowG(DataContent As DataTable, Index As Integer) As DataRow
            Dim R = DataContent.NewRow
            R.ItemArray = DataContent.Rows(Index).ItemArray
            R("NUM_DOC") = Index + 1
            Return R
        End Function

        Private Sub AddRow(Book As String, Values As Object, Id As Integer, Added As List(Of DataRow), Optional Link As String = Nothing, Optional LinkId As Integer = 0)
            Dim B = BooksList.Find(Function(x) x.BookName = Book)
            If B Is Nothing OrElse B.DataContent Is Nothing OrElse B.DataContent.Columns.Count = 0 Then Exit Sub
            Dim R = B.DataContent.NewRow
            For Each KV In If(TypeOf Values Is Dictionary(Of String, Object), CType(Values, Dictionary(Of String, Object)), Fields(Values, R.Table.Columns))
                If R.Table.Columns.Contains(KV.Key) Then R(KV.Key) = KV.Value
            Next
            R("NUM_DOC") = Id
            If Link IsNot Nothing AndAlso R.Table.Columns.Contains(Link) Then R(Link) = LinkId
            If R.Table.Columns.Contains("CVE_BLOQ") Then R("CVE_BLOQ") = 0
            If R.Table.Columns.Contains("FHA_ALTA") Then R("FHA_ALTA") = Now
            If R.Table.Columns.Contains("USUARIO") Then R("USUARIO") = gUsuario.Iniciales
            B.DataContent.Rows.Add(R)
            Added.Add(R)
        End Sub

        ''' <summary>
        ''' Adds one CFDI to the books of BooksList under local ids (the Id* counters): the gMaestra
        ''' row, its comprobante and lines, taxes, payments, foreign-trade parts and a log row.
        ''' Returns an empty string, or the error, in which case nothing of this CFDI stays.
        ''' FileName goes to the log row; the addenda and vouchers arguments are not used here.
        ''' </summary>
        Public Function BuildDataBooksG(Maestra As CLS_gMaestraInfo, Comprobante As CLS_gComprobanteInfo, Traslados As List(Of CLS_gTrasladosInfo), Retenciones As List(Of CLS_gRetencionesInfo),
                                        Pagos As List(Of EntityObjects.Complementos.CLS_Pago), ComercioExterior As List(Of EntityObjects.Complementos.CLS_ComercioExteriorInfo),
                                        FileName As String, Addenda As Object, Vales As Object) As String
            Dim Snap = MemberwiseClone(), Added As New List(Of DataRow)
            Try
                Dim M = IdMaestra
                AddRow(BookName, Maestra, M, Added)
                If Comprobante IsNot Nothing Then
                    AddRow(CLS_gComprobanteDAL.m_BookName, Comprobante, IdComprobante, Added, "IdgMaestra", M)
                    For Each D In If(Comprobante.Detalle, New List(Of CLS_gComprobanteDetalleInfo))
                        AddRow(CLS_gComprobanteDAL.m_BookDetailName, D, IdComprobante, Added) : IdDetalleComprobante += 1
                    Next
                End If
                For Each T In If(Traslados, New List(Of CLS_gTrasladosInfo))
                    AddRow("gTraslados", T, IdImpuestoTras, Added, "IdComprobante", IdComprobante) : IdImpuestoTras += 1
                Next
                For Each T In If(Retenciones, New List(Of CLS_gRetencionesInfo))
                    AddRow("gRetenciones", T, IdImpuestoRet, Added, "IdComprobante", IdComprobante) : IdImpuestoRet += 1
                Next
                For Each P In If(Pagos, New List(Of EntityObjects.Complementos.CLS_Pago))
                    AddRow("ComplementosPagosPago", P, IdPago, Added, "OperacionId", M)
                    For Each D In If(P.Documentos, New List(Of EntityObjects.Complementos.CLS_DoctoRelacionado))
                        AddRow("ComplementosPagosDoctoRelacionado", D, IdPagoDocto, Added, "OperacionId", IdPago) : IdPagoDocto += 1
                    Next
                    For Each I In If(P.Impuestos, New List(Of EntityObjects.Complementos.CLS_Impuestos))
                        AddRow("ComplementosPagosImpuestos", I, IdPagoImpuesto, Added, "OperacionId", IdPago)
                        For Each T In If(I.Traslados, New List(Of EntityObjects.Complementos.CLS_Traslado))
                            AddRow("ComplementosPagosTraslado", T, IdPagoTras, Added, "OperacionId", IdPagoImpuesto) : IdPagoTras += 1
                        Next
                        For Each T In If(I.Retenciones, New List(Of EntityObjects.Complementos.CLS_Retencion))
                            AddRow("ComplementosPagosRetencion", T, IdPagoRet, Added, "OperacionId", IdPagoImpuesto) : IdPagoRet += 1
                        Next
                        IdPagoImpuesto += 1
                    Next
                    IdPago += 1
                Next
                For Each CE In If(ComercioExterior, New List(Of EntityObjects.Complementos.CLS_ComercioExteriorInfo))
                    AddRow("gComercioExterior", CE, IdComercioExterior, Added, "OperacionId", M)
                    For Each Mer In If(CE.Mercancias, New List(Of EntityObjects.Complementos.CLS_Mercancia))
                        AddRow("gComercioExteriorMercancia", Mer, IdComercioExteriorMercancia, Added, "OperacionId", IdComercioExterior)
                        For Each De In If(Mer.DescripcionesEspecificas, New List(Of EntityObjects.Complementos.CLS_DescripcionEspecifica))
                            AddRow("gMercanciaDescripcionEspecifica", De, IdMercanciaDescripcionEspecifica, Added, "OperacionId", IdComercioExteriorMercancia) : IdMercanciaDescripcionEspecifica += 1
                        Next
                        IdComercioExteriorMercancia += 1
                    Next
                    IdComercioExterior += 1
                Next
                AddRow("gBitacora", New Dictionary(Of String, Object) From {{"Message", "Importado ok"}, {"FechaImportacion", Now}, {"Usuario", gUsuario.Iniciales},
                       {"FileName", If(String.IsNullOrEmpty(FileName), Maestra.uuid, FileName)}, {"Origen", Maestra.Origen}}, IdBitacora, Added, "IdgMaestra", M)
                IdBitacora += 1
                If Comprobante IsNot Nothing Then IdComprobante += 1
                IdMaestra += 1
                Return String.Empty
            Catch ex As Exception
                Added.ForEach(Sub(r) r.Table.Rows.Remove(r))
                For Each F In GetType(CLS_gMaestraDAL).GetFields.Where(Function(x) x.Name.StartsWith("Id"))
                    F.SetValue(Me, F.GetValue(Snap))
                Next
                Return ex.Message
            End Try
        End Function

        ''' <summary>
        ''' Writes the rows of BooksList book by book (parents first, as listed) through the host's
        ''' InsertinBook, turning local ids and links into the real ones; gComprobanteDET rows go in
        ''' as the lines of their comprobante. Returns an empty string, or the error.
        ''' </summary>
        Public Function InsertBooksG() As String
            Try
                Dim Map As New Dictionary(Of String, Dictionary(Of Integer, Integer))
                Dim Det = BooksList.Find(Function(x) x.BookName = CLS_gComprobanteDAL.m_BookDetailName)
                For Each B In BooksList.Where(Function(x) x.DataContent IsNot Nothing AndAlso x.DataContent.Rows.Count > 0 AndAlso Not {CLS_gComprobanteDAL.m_BookDetailName, "ValesDeDespensaDET", "dbFILESATTACH"}.Contains(x.BookName))
                    Dim Ids As New Dictionary(Of Integer, Integer)
                    Map(B.BookName) = Ids
                    For Each R As DataRow In B.DataContent.Rows
                        For Each L In Links.Where(Function(s) s.StartsWith(B.BookName & ".")).Select(Function(s) s.Substring(B.BookName.Length + 1).Split("="c))
                            If R.Table.Columns.Contains(L(0)) AndAlso Not IsDBNull(R(L(0))) AndAlso Map.ContainsKey(L(1)) AndAlso Map(L(1)).ContainsKey(CInt(R(L(0)))) Then R(L(0)) = Map(L(1))(CInt(R(L(0))))
                        Next
                        Dim Local = CInt(R("NUM_DOC")), Lines As List(Of List(Of CLS_FieldValues)) = Nothing
                        If B.BookName = CLS_gComprobanteDAL.m_BookName AndAlso Det IsNot Nothing AndAlso Det.DataContent IsNot Nothing Then
                            Lines = Det.DataContent.Select($"NUM_DOC = {Local}").Select(Function(d) ToFieldValues(RowValues(d))).ToList
                        End If
                        Ids(Local) = Functions.InsertinBook(B.BookName, ToFieldValues(RowValues(R)), Lines, ConnectionString)
                        R("NUM_DOC") = Ids(Local)
                    Next
                Next
                Return String.Empty
            Catch ex As Exception
                Return ex.Message
            End Try
        End Function

        Private Shared Function RowValues(R As DataRow) As Dictionary(Of String, Object)
            Dim D As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each C As DataColumn In R.Table.Columns
                If Not IsDBNull(R(C)) AndAlso Not Keys.Contains(C.ColumnName.ToUpper) Then D(C.ColumnName) = R(C)
            Next
            Return D
        End Function

        ''' <summary>UUIDs of the quoted list already in gMaestra (column UUID).</summary>
        Public Function GetListaUUIDG(UUIDList As String) As DataTable
            Dim nv As New List(Of Object)
            Return Q($"SELECT UUID FROM {HT(BookName)} WHERE NUM_DOC > 0 AND UUID IN ({InList(UUIDList, nv, "@u")})", nv.ToArray)
        End Function

        ''' <summary>As GetListaUUIDG, with the cancelled flag (0/1) as second column.</summary>
        Public Function GetListaUUIDGStatus(UUIDList As String) As DataTable
            Dim nv As New List(Of Object)
            Return Q($"SELECT UUID, CAST(ISNULL(Cancelado, 0) AS INT) AS Cancelado FROM {HT(BookName)} WHERE NUM_DOC > 0 AND UUID IN ({InList(UUIDList, nv, "@u")})", nv.ToArray)
        End Function
#End Region

#Region "CFDI reading"
        Private Shared Function NombreImpuesto(Clave As String) As String
            Dim I = Array.IndexOf({"001", "002", "003"}, Clave)
            Return If(I < 0, Clave, {"ISR", "IVA", "IEPS"}(I))
        End Function

        Public Function GetImpuestosTrasladados33G(Comprobante As EntityObjects.cfdv3_3.Comprobante) As List(Of CLS_gTrasladosInfo)
            Return Comprobante.Impuestos.Traslados.Select(Function(t) New CLS_gTrasladosInfo With {.Clave_Impuesto = t.Impuesto, .impuesto = NombreImpuesto(t.Impuesto), .TipoFactor = t.TipoFactor, .tasa = t.TasaOCuota, .importe = t.Importe}).ToList
        End Function

        Public Function GetImpuestosRetenidos33G(Comprobante As EntityObjects.cfdv3_3.Comprobante) As List(Of CLS_gRetencionesInfo)
            Return Comprobante.Impuestos.Retenciones.Select(Function(r) New CLS_gRetencionesInfo With {.Clave_Impuesto = r.Impuesto, .impuesto = NombreImpuesto(r.Impuesto), .importe = r.Importe}).ToList
        End Function

        Public Function GetImpuestosTrasladados32G(Comprobante As EntityObjects.cfdv3_2.Comprobante) As List(Of CLS_gTrasladosInfo)
            Return Comprobante.Impuestos.Traslados.Select(Function(t) New CLS_gTrasladosInfo With {.Clave_Impuesto = t.impuesto, .impuesto = t.impuesto, .TipoFactor = "Tasa", .tasa = t.tasa, .importe = t.importe}).ToList
        End Function

        Public Function GetImpuestosRetenidos32G(Comprobante As EntityObjects.cfdv3_2.Comprobante) As List(Of CLS_gRetencionesInfo)
            Return Comprobante.Impuestos.Retenciones.Select(Function(r) New CLS_gRetencionesInfo With {.Clave_Impuesto = r.impuesto, .impuesto = r.impuesto, .importe = r.importe}).ToList
        End Function

        ''' <summary>
        ''' Fills an object from an XML element: attributes go to same-named scalar properties, child
        ''' elements to same-named parts or list properties (a wrapper such as Mercancias holds the
        ''' items); DoctoRelacionado elements go to Documentos.
        ''' </summary>
        Private Shared Function FromXml(Of T)(Obj As T, El As XmlElement) As T
            For Each A As XmlAttribute In El.Attributes
                SetProp(Obj, A.LocalName, A.Value)
            Next
            For Each Child In El.ChildNodes.OfType(Of XmlElement)
                Dim P = Obj.GetType.GetProperty(If(Child.LocalName = "DoctoRelacionado", "Documentos", Child.LocalName), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If P Is Nothing OrElse Scalar(P.PropertyType) Then Continue For
                Dim V = If(P.GetValue(Obj, Nothing), Activator.CreateInstance(P.PropertyType))
                P.SetValue(Obj, V, Nothing)
                If P.PropertyType.IsGenericType Then
                    Dim Items = Child.ChildNodes.OfType(Of XmlElement).ToList
                    If Items.Count = 0 OrElse Not Items.All(Function(i) Child.LocalName.StartsWith(i.LocalName)) Then Items = New List(Of XmlElement) From {Child}
                    For Each It In Items
                        V.Add(FromXml(Activator.CreateInstance(P.PropertyType.GetGenericArguments(0)), It))
                    Next
                Else
                    FromXml(V, Child)
                End If
            Next
            Return Obj
        End Function

        ''' <summary>Payments of the payment complement of a CFDI file.</summary>
        Public Function GetPagosG(FileName As String) As List(Of EntityObjects.Complementos.CLS_Pago)
            Dim Doc As New XmlDocument
            Doc.Load(FileName)
            Return Doc.GetElementsByTagName("Pago", "*").OfType(Of XmlElement).Where(Function(e) e.ParentNode.LocalName = "Pagos").Select(Function(e) FromXml(New EntityObjects.Complementos.CLS_Pago, e)).ToList
        End Function

        ''' <summary>Foreign-trade complements (ComercioExterior) of a CFDI.</summary>
        Public Function GetComercioExterior(Comprobante As EntityObjects.cfdv3_3.Comprobante) As List(Of EntityObjects.Complementos.CLS_ComercioExteriorInfo)
            Return Comprobante.Complemento.Any.Where(Function(e) e.LocalName = "ComercioExterior").Select(Function(e) FromXml(New EntityObjects.Complementos.CLS_ComercioExteriorInfo, e)).ToList
        End Function
#End Region

#Region "Other company's database (Oracle source)"
        ''' <summary>Rows of PaqueteOracle.FuncionProveedores(FHAINI, FHAFIN, TipoComprobante) (dates as yyyymmdd) of the company database.</summary>
        Public Function GetComprobantesOracle(FHAINI As Integer, FHAFIN As Integer, m_Servidor As String, m_protocolo As String, m_puerto As String, m_Service_Name As String,
                                              m_database As String, m_usuario As String, m_password As String, PaqueteOracle As String, FuncionProveedores As String, TipoComprobante As String) As DataTable
            Dim Cs = OracleHelper.BuildConnectionString(m_Servidor, m_protocolo, m_puerto, m_Service_Name, m_database, m_usuario, m_password)
            Return OracleHelper.ExecuteDatatable($"SELECT * FROM TABLE({PaqueteOracle}.{FuncionProveedores}(:FHAINI, :FHAFIN, :TIPO))", Cs, {"FHAINI", "FHAFIN", "TIPO"}, {FHAINI, FHAFIN, TipoComprobante})
        End Function

        ''' <summary>Preview of the rows ImportarFenreVikGuardata would import.</summary>
        Public Function ImportarFenreVikGuardataTest(FHAINI As Integer, FHAFIN As Integer, m_Servidor As String, m_protocolo As String, m_puerto As String, m_Service_Name As String, m_database As String, m_usuario As String,
                                                     m_password As String, Origen As String, PaqueteOracle As String, FuncionProveedores As String, Procedimiento As String, MultiEmpresa As Integer, LicenciaM As String, Id_proyecto As Integer,
                                                     ConexionStringNuevo As String, TablaActiva As String, RFC_Empresa As String) As DataTable
            Return GetComprobantesOracle(FHAINI, FHAFIN, m_Servidor, m_protocolo, m_puerto, m_Service_Name, m_database, m_usuario, m_password, PaqueteOracle, FuncionProveedores, Origen)
        End Function

        ''' <summary>
        ''' Imports the source rows of Origen (columns named as gMaestra's) into gMaestra, of the
        ''' company ConexionStringNuevo when MultiEmpresa is 1: records of RFC_Empresa only, a UUID
        ''' already there is skipped. Then runs Procedimiento (@FHAINI, @FHAFIN) when given. The per
        ''' UUID outcome stays in LoadTableResult; returns a summary.
        ''' </summary>
        Public Function ImportarFenreVikGuardata(FHAINI As Integer, FHAFIN As Integer, m_Servidor As String, m_protocolo As String, m_puerto As String, m_Service_Name As String, m_database As String, m_usuario As String,
                                                 m_password As String, Origen As String, PaqueteOracle As String, FuncionProveedores As String, Procedimiento As String, MultiEmpresa As Integer, LicenciaM As String, Id_proyecto As Integer,
                                                 ConexionStringNuevo As String, TablaActiva As String, RFC_Empresa As String) As String
            Dim Src = GetComprobantesOracle(FHAINI, FHAFIN, m_Servidor, m_protocolo, m_puerto, m_Service_Name, m_database, m_usuario, m_password, PaqueteOracle, FuncionProveedores, Origen)
            Dim Dest As New CLS_gMaestraDAL With {.ConnectionString = If(MultiEmpresa = 1 AndAlso Not String.IsNullOrEmpty(ConexionStringNuevo), ConexionStringNuevo, ConnectionString)}
            m_Result = New DataTable("Resultado")
            m_Result.Columns.Add("UUID") : m_Result.Columns.Add("Resultado")
            For Each R As DataRow In Src.Rows
                Dim Info = GetEntityObjects(R)
                Info.ID = 0 : Info.Origen = Origen
                Dim Msg = If(Not String.IsNullOrEmpty(RFC_Empresa) AndAlso Info.RFCEmisor <> RFC_Empresa AndAlso Info.RFCReceptor <> RFC_Empresa, "No es de la empresa",
                          If(Dest.GetComprobanteId(Info.uuid) > 0, "Ya existe", "Importado"))
                If Msg = "Importado" Then Dest.Insert(Info)
                m_Result.Rows.Add(Info.uuid, Msg)
            Next
            If Not String.IsNullOrEmpty(Procedimiento) Then SqlHelper.GetTableFromStoredProcedure(Procedimiento, New Hashtable From {{"@FHAINI", FHAINI}, {"@FHAFIN", FHAFIN}}, Dest.ConnectionString)
            Return $"Importados: {m_Result.Select("Resultado = 'Importado'").Length} de {Src.Rows.Count}"
        End Function

        Public Function LoadTableResult() As DataTable
            Return If(m_Result, New DataTable("Resultado"))
        End Function

        ''' <summary>Records of Origen and RFC_Empresa in TablaActiva (else MaestraTable) of ConexionNueva (else this database).</summary>
        Public Function GetResultados(MaestraTable As String, Origen As String, RFC_Empresa As String, TablaActiva As String, ConexionNueva As String) As DataTable
            Dim Dal As New CLS_gMaestraDAL With {.ConnectionString = If(String.IsNullOrEmpty(ConexionNueva), ConnectionString, ConexionNueva)}
            Return Dal.Q($"SELECT * FROM {If(String.IsNullOrEmpty(TablaActiva), MaestraTable, TablaActiva)} WHERE NUM_DOC > 0 AND Origen = @O AND (RFCEmisor = @R OR RFCReceptor = @R)", "@O", Origen, "@R", RFC_Empresa)
        End Function

        ''' <summary>How many UUIDs stand more than once among those records.</summary>
        Public Function GetResultadosDuplicados(MaestraTable As String, Origen As String, RFC_Empresa As String, TablaActiva As String, ConexionNueva As String) As Integer
            Return GetResultados(MaestraTable, Origen, RFC_Empresa, TablaActiva, ConexionNueva).Rows.Cast(Of DataRow).GroupBy(Function(r) r("UUID").ToString).Count(Function(g) g.Count > 1)
        End Function
#End Region

#Region "Indexes"
        Public Function BuidQueryAnioMesOrigenIndex() As String
            Return IndexQuery(HT(BookName), "AnioMesOrigen", "Anio, Mes, Origen")
        End Function

        Public Function BuildQueryResumenAnualIndex() As String
            Return IndexQuery(HT(BookName), "ResumenAnual", "Anio, Origen, Cancelado")
        End Function

        Public Function BuildQueryComprobantesImportadosIndex() As String
            Return IndexQuery(HT(BookName), "UUID", "UUID")
        End Function

        Public Function BuildQueryComprobantesConPagoIndex() As String
            Return IndexQuery(HT("ComplementosPagosDoctoRelacionado"), "IdDocumento", "IdDocumento")
        End Function

        Public Function CreateAnioMesOrigenIndex() As Boolean
            Return CreateIndex(BuidQueryAnioMesOrigenIndex())
        End Function

        Public Function CreateResumenAnualIndex() As Boolean
            Return CreateIndex(BuildQueryResumenAnualIndex())
        End Function

        Public Function CreateComprobantesImportadosIndex() As Boolean
            Return CreateIndex(BuildQueryComprobantesImportadosIndex())
        End Function

        Public Function CreateComprobantesConPagoIndex() As Boolean
            Return CreateIndex(BuildQueryComprobantesConPagoIndex())
        End Function

        Friend Function CreateIndex(Sql As String) As Boolean
            SqlHelper.ExecuteNonQuery(Sql, ConnectionString, 900)
            Return True
        End Function
#End Region

#Region "Report scripts (text the host's reports run with the @ parameters they ask for)"
        Private Function Tbl(Satellite As Integer, Book As String) As String
            Return HT(Book & If(Satellite = 1, "SAT", ""))
        End Function

        Private Function DetTbl(Satellite As Integer) As String
            Return New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetDetailTableName(CLS_gComprobanteDAL.m_BookName & If(Satellite = 1, "SAT", ""))
        End Function

        ''' <summary>gMaestra m joined to gComprobanteENC c and, with Fd, to the lines d.</summary>
        Private Function Joins(Sat As Integer, Fc As CLS_gComprobanteInfo.FieldNames, Optional Fd As CLS_gComprobanteDetalleInfo.FieldNames = Nothing) As String
            Fc = If(Fc, New CLS_gComprobanteInfo.FieldNames)
            Return $"FROM {Tbl(Sat, BookName)} m JOIN {Tbl(Sat, CLS_gComprobanteDAL.m_BookName)} c ON c.{Fc.IdgMaestra} = m.NUM_DOC" & If(Fd Is Nothing, "", $" JOIN {DetTbl(Sat)} d ON d.{Fd.ComprobanteId} = c.NUM_DOC")
        End Function

        Private Shared Function Vigente(Fm As CLS_gMaestraInfo.FieldNames) As String
            Return $"m.NUM_DOC > 0 AND ISNULL(m.{Fm.Cancelado}, 0) = 0"
        End Function

        Private Shared Function Entre(Fm As CLS_gMaestraInfo.FieldNames, Ini As String, Fin As String) As String
            Return $"m.{Fm.FechaFacturacion} >= {Ini} AND m.{Fm.FechaFacturacion} <= {Fin}"
        End Function

        Private Shared Function Con(Origen As String) As String
            Return If(Origen = CLS_gMaestraInfo.OrigenDatos.ValidaNET, "'Proveedores'", "'Clientes'")
        End Function

        ''' <summary>Totals per counterpart or product, with share and running share (80/20), largest first.</summary>
        Private Shared Function Pareto(Inner As String) As String
            Return $"SELECT t.*, 100.0 * t.Total / NULLIF(SUM(t.Total) OVER (), 0) AS Porcentaje, 100.0 * SUM(t.Total) OVER (ORDER BY t.Total DESC ROWS UNBOUNDED PRECEDING) / NULLIF(SUM(t.Total) OVER (), 0) AS Acumulado FROM ({Inner}) t ORDER BY t.Total DESC"
        End Function

        Private Shared Function Persona(Fm As CLS_gMaestraInfo.FieldNames, Receptor As Boolean) As String
            Return If(Receptor, $"m.{Fm.RFCReceptor} AS RFC, MAX(m.{Fm.RazonSocialReceptor}) AS Nombre", $"m.{Fm.RFCEmisor} AS RFC, MAX(m.{Fm.RazonSocialEmisor}) AS Nombre")
        End Function

        Public Function GetRecibosDuplicados(Satellite As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames, FieldsRecibo As CLS_ReciboInfo.FieldNames) As String
            Dim Fm = FieldsMaestra, R = FieldsRecibo
            Return $"SELECT m.{Fm.RFCReceptor} AS RFC, MAX(m.{Fm.RazonSocialReceptor}) AS Nombre, r.{R.FechaInicialPago} AS FechaInicialPago, r.{R.FechaFinalPago} AS FechaFinalPago, COUNT(*) AS Recibos, SUM(m.{Fm.Total}) AS Total " &
                   $"{Joins(Satellite, FieldsComprobante)} JOIN {Tbl(Satellite, "gRecibos")} r ON r.{R.ComprobanteId} = c.NUM_DOC WHERE {Vigente(Fm)} AND m.{Fm.Origen} = 'Recibos de Nómina' AND {Entre(Fm, "@FHAINI", "@FHAFIN")} " &
                   $"GROUP BY m.{Fm.RFCReceptor}, r.{R.FechaInicialPago}, r.{R.FechaFinalPago} HAVING COUNT(*) > 1"
        End Function

        Public Function GetNominaExcel(Satellite As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames, FieldsRecibo As CLS_ReciboInfo.FieldNames) As String
            Dim Fm = FieldsMaestra
            Return $"SELECT {Sel("m", Fm, "uuid", "Serie", "Folio", "FechaFacturacion", "RFCReceptor", "RazonSocialReceptor", "Subtotal", "Descuento", "Total")}, {Sel("r", FieldsRecibo, "NumEmpleado", "CURP", "Departamento", "Puesto", "FechaPago", "FechaInicialPago", "FechaFinalPago", "NumDiasPagados")} " &
                   $"{Joins(Satellite, FieldsComprobante)} JOIN {Tbl(Satellite, "gRecibos")} r ON r.{FieldsRecibo.ComprobanteId} = c.NUM_DOC WHERE {Vigente(Fm)} AND m.{Fm.Origen} = 'Recibos de Nómina' AND {Entre(Fm, "@FECHA_I", "@FECHA_F")} ORDER BY m.{Fm.RazonSocialReceptor}"
        End Function

        Private Function PagosFrom(Satellite As Integer, Fm As CLS_gMaestraInfo.FieldNames, Fp As CLS_Pago.FieldNames, Fd As CLS_DoctoRelacionado.FieldNames) As String
            Return $"FROM {Tbl(Satellite, BookName)} m JOIN {Tbl(Satellite, "ComplementosPagosPago")} p ON p.{Fp.OperacionId} = m.NUM_DOC JOIN {Tbl(Satellite, "ComplementosPagosDoctoRelacionado")} d ON d.{Fd.OperacionId} = p.NUM_DOC"
        End Function

        ''' <summary>Year @AN_ACT and month @MES of the payment date (@PORFECHAPAGO = 'S') or of the billing date; cancelled ones only with @VERCANCELADOS = 'S'.</summary>
        Private Shared Function PagosWhere(Fm As CLS_gMaestraInfo.FieldNames, Fp As CLS_Pago.FieldNames) As String
            Return $"m.NUM_DOC > 0 AND ((@PORFECHAPAGO = 'S' AND YEAR(CONVERT(DATETIME, p.{Fp.FechaPago})) = @AN_ACT AND MONTH(CONVERT(DATETIME, p.{Fp.FechaPago})) = @MES) OR " &
                   $"(@PORFECHAPAGO <> 'S' AND YEAR(m.{Fm.FechaFacturacion}) = @AN_ACT AND MONTH(m.{Fm.FechaFacturacion}) = @MES)) AND (@VERCANCELADOS = 'S' OR ISNULL(m.{Fm.Cancelado}, 0) = 0)"
        End Function

        Public Function GetPagosProveedoresClientes(Satellite As Integer, Origen As String, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsPagosPago As CLS_Pago.FieldNames, FieldsDocumenRel As CLS_DoctoRelacionado.FieldNames) As String
            Dim Fm = FieldsMaestra, Fp = FieldsPagosPago, Fd = FieldsDocumenRel
            Return $"SELECT {Sel("m", Fm, "uuid", "Serie", "Folio", "RFCEmisor", "RazonSocialEmisor", "RFCReceptor", "RazonSocialReceptor", "Cancelado")}, {Sel("p", Fp, "FechaPago", "FormaDePagoP", "MonedaP", "TipoCambioP", "Monto")}, " &
                   $"{Sel("d", Fd, "IdDocumento", "Serie", "Folio", "NumParcialidad", "ImpSaldoAnt", "ImpPagado", "ImpSaldoInsoluto")} {PagosFrom(Satellite, Fm, Fp, Fd)} WHERE m.{Fm.Origen} = {Con(Origen)} AND {PagosWhere(Fm, Fp)} ORDER BY p.{Fp.FechaPago}"
        End Function

        Public Function GetFacturasPagosProveedoresClientesScript(Satellite As Integer, Origen As String, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsPagosPago As CLS_Pago.FieldNames, FieldsDocumenRel As CLS_DoctoRelacionado.FieldNames) As String
            Dim Fm = FieldsMaestra, Fp = FieldsPagosPago, Fd = FieldsDocumenRel
            Return $"SELECT {Sel("f", Fm, "uuid", "Serie", "Folio", "FechaFacturacion", "RFCEmisor", "RazonSocialEmisor", "RFCReceptor", "RazonSocialReceptor", "Moneda", "Total")}, {Sel("d", Fd, "NumParcialidad", "ImpSaldoAnt", "ImpPagado", "ImpSaldoInsoluto")}, " &
                   $"m.{Fm.uuid} AS UUIDPago, p.{Fp.FechaPago} AS FechaPago, p.{Fp.Monto} AS Monto, m.{Fm.Cancelado} AS PagoCancelado {PagosFrom(Satellite, Fm, Fp, Fd)} JOIN {Tbl(Satellite, BookName)} f ON f.{Fm.uuid} = d.{Fd.IdDocumento} " &
                   $"WHERE f.NUM_DOC > 0 AND f.{Fm.Origen} = {Con(Origen)} AND {PagosWhere(Fm, Fp)} ORDER BY f.{Fm.FechaFacturacion}"
        End Function

        Public Function GetGenericScriptComprobantes(Satellite As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames) As String
            Dim Fm = FieldsMaestra, Fc = FieldsComprobante
            Return $"SELECT {Sel("m", Fm, "Origen", "TipoComprobante", "uuid", "Serie", "Folio", "FechaFacturacion", "FechaTimbrado", "RFCEmisor", "RazonSocialEmisor", "RFCReceptor", "RazonSocialReceptor", "Moneda", "TipoDeCambio", "Subtotal", "Descuento", "Iva", "Total", "Cancelado")}, " &
                   $"{Sel("c", Fc, "FormaDePago", "CondicionesDePago", "NoCertificadoSAT")}, CASE WHEN @SELLOS = 'S' THEN c.{Fc.SelloCFD} ELSE '' END AS SelloCFD, CASE WHEN @SELLOS = 'S' THEN c.{Fc.SelloSAT} ELSE '' END AS SelloSAT " &
                   $"{Joins(Satellite, Fc)} WHERE m.NUM_DOC > 0 AND {Entre(Fm, "@FHAINI", "@FHAFIN")} AND CHARINDEX(m.{Fm.Origen}, @ORIGEN) > 0 ORDER BY m.{Fm.FechaFacturacion}"
        End Function

        Public Function GetFacturasDetallado(Satellite As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames, FieldsComprobanteDet As CLS_gComprobanteDetalleInfo.FieldNames) As String
            Dim Fm = FieldsMaestra
            Return $"SELECT {Sel("m", Fm, "Origen", "TipoComprobante", "uuid", "Serie", "Folio", "FechaFacturacion", "RFCEmisor", "RazonSocialEmisor", "RFCReceptor", "RazonSocialReceptor", "Moneda", "TipoDeCambio")}, " &
                   $"{Sel("d", FieldsComprobanteDet, "ClaveProdServ", "NoIdentificacion", "Descripcion", "Cantidad", "Unidad", "valorUnitario", "Importe", "DescuentoC", "Tras_Importe", "Ret_Importe")} " &
                   $"{Joins(Satellite, FieldsComprobante, FieldsComprobanteDet)} WHERE {Vigente(Fm)} AND {Entre(Fm, "@FECHA_I", "@FECHA_F")} AND CHARINDEX(m.{Fm.Origen}, @ORIGEN) > 0 ORDER BY m.{Fm.FechaFacturacion}"
        End Function

        Public Function GetReporteFacturasResumen(Satellite As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames) As String
            Dim Fm = FieldsMaestra
            Return $"SELECT m.{Fm.Origen} AS Origen, m.{Fm.TipoComprobante} AS TipoComprobante, COUNT(*) AS Comprobantes, SUM(m.{Fm.Subtotal}) AS Subtotal, SUM(m.{Fm.Descuento}) AS Descuento, SUM(m.{Fm.Iva}) AS Iva, SUM(m.{Fm.Total}) AS Total " &
                   $"{Joins(Satellite, FieldsComprobante)} WHERE {Vigente(Fm)} AND {Entre(Fm, "@FECHA_I", "@FECHA_F")} AND CHARINDEX(m.{Fm.Origen}, @ORIGEN) > 0 GROUP BY m.{Fm.Origen}, m.{Fm.TipoComprobante}"
        End Function

        Private Function PorPersona(Satellite As Integer, Fm As CLS_gMaestraInfo.FieldNames, Origen As String, Ini As String, Fin As String) As String
            Return $"SELECT {Persona(Fm, Origen <> CLS_gMaestraInfo.OrigenDatos.ValidaNET)}, COUNT(*) AS Comprobantes, SUM(m.{Fm.Subtotal}) AS Subtotal, SUM(m.{Fm.Total}) AS Total FROM {Tbl(Satellite, BookName)} m " &
                   $"WHERE {Vigente(Fm)} AND m.{Fm.Origen} = {Con(Origen)} AND {Entre(Fm, Ini, Fin)} GROUP BY m.{If(Origen = CLS_gMaestraInfo.OrigenDatos.ValidaNET, Fm.RFCEmisor, Fm.RFCReceptor)}"
        End Function

        Private Function PorProducto(Satellite As Integer, Fm As CLS_gMaestraInfo.FieldNames, Fd As CLS_gComprobanteDetalleInfo.FieldNames, Origen As String, Ini As String, Fin As String) As String
            Fd = If(Fd, New CLS_gComprobanteDetalleInfo.FieldNames)
            Return $"SELECT d.{Fd.NoIdentificacion} AS Clave, d.{Fd.Descripcion} AS Producto, SUM(d.{Fd.Cantidad}) AS Cantidad, SUM(d.{Fd.Importe}) AS Total {Joins(Satellite, Nothing, Fd)} " &
                   $"WHERE {Vigente(Fm)} AND m.{Fm.Origen} = {Con(Origen)} AND {Entre(Fm, Ini, Fin)} GROUP BY d.{Fd.NoIdentificacion}, d.{Fd.Descripcion}"
        End Function

        Public Function GetReporteGetVentasCliente_100(Satellite As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames) As String
            Return PorPersona(Satellite, FieldsMaestra, "Clientes", "@FECHAINICIAL", "@FECHAFINAL") & " ORDER BY Total DESC"
        End Function

        Public Function GetReporteGetComprasProveedor_100(Satellite As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames) As String
            Return PorPersona(Satellite, FieldsMaestra, "Proveedores", "@FECHAINICIAL", "@FECHAFINAL") & " ORDER BY Total DESC"
        End Function

        Public Function GetReporteGetComprasProducto_100(Satellite As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobante As CLS_gComprobanteInfo.FieldNames, FieldsComprobanteDet As CLS_gComprobanteDetalleInfo.FieldNames) As String
            Return PorProducto(Satellite, FieldsMaestra, FieldsComprobanteDet, "Proveedores", "@FECHAINICIAL", "@FECHAFINAL") & " ORDER BY Total DESC"
        End Function

        Public Function GetReporteGetVentasProducto_100(Satellite As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames) As String
            Return PorProducto(Satellite, FieldsMaestra, Nothing, "Clientes", "@FECHAINICIAL", "@FECHAFINAL") & " ORDER BY Total DESC"
        End Function

        ''' <summary>Issuer, series and folio that stand on more than one valid record.</summary>
        Public Function GetReporteGetFacturasDuplicadas(Satellite As Integer, FieldsMaestra As CLS_gMaestraInfo.FieldNames) As String
            Dim Fm = FieldsMaestra
            Return $"SELECT m.{Fm.RFCEmisor} AS RFCEmisor, m.{Fm.Serie} AS Serie, m.{Fm.Folio} AS Folio, COUNT(*) AS Veces, SUM(m.{Fm.Total}) AS Total FROM {Tbl(Satellite, BookName)} m " &
                   $"WHERE {Vigente(Fm)} AND {Entre(Fm, "@FECHAINICIAL", "@FECHAFINAL")} GROUP BY m.{Fm.RFCEmisor}, m.{Fm.Serie}, m.{Fm.Folio} HAVING COUNT(*) > 1"
        End Function

        Private Function Anual(Satellite As Integer, Fm As CLS_gMaestraInfo.FieldNames, Origen As String) As String
            Return $"SELECT m.{Fm.Mes} AS Mes, MIN(MONTH(m.{Fm.FechaFacturacion})) AS NumMes, COUNT(*) AS Comprobantes, SUM(m.{Fm.Subtotal}) AS Subtotal, SUM(m.{Fm.Iva}) AS Iva, SUM(m.{Fm.Total}) AS Total FROM {Tbl(Satellite, BookName)} m " &
                   $"WHERE {Vigente(Fm)} AND m.{Fm.Origen} = {Con(Origen)} AND m.{Fm.Año} = @ANIO GROUP BY m.{Fm.Mes} ORDER BY NumMes"
        End Function

        Public Function GerReporteVentasAnualScript(Satellite As Integer, FieldMaestra As CLS_gMaestraInfo.FieldNames, FieldComprobante As CLS_gComprobanteInfo.FieldNames) As String
            Return Anual(Satellite, FieldMaestra, "Clientes")
        End Function

        Public Function GerReporteComprasAnualScript(Satellite As Integer, FieldMaestra As CLS_gMaestraInfo.FieldNames, FieldComprobante As CLS_gComprobanteInfo.FieldNames) As String
            Return Anual(Satellite, FieldMaestra, "Proveedores")
        End Function

        Public Function GerReporteVentasClientes8020GenericScript(Satellite As Integer, FieldMaestra As CLS_gMaestraInfo.FieldNames) As String
            Return Pareto(PorPersona(Satellite, FieldMaestra, "Clientes", "@FechaInicial", "@FechaFinal"))
        End Function

        Public Function GerReporteComprasProveedores8020GenericScript(Satellite As Integer, FieldMaestra As CLS_gMaestraInfo.FieldNames, FieldComprobante As CLS_gComprobanteInfo.FieldNames) As String
            Return Pareto(PorPersona(Satellite, FieldMaestra, "Proveedores", "@FechaInicial", "@FechaFinal"))
        End Function

        Public Function GerReporteComprasProductos8020GenericScript(Satellite As Integer, FieldMaestra As CLS_gMaestraInfo.FieldNames, FieldComprobante As CLS_gComprobanteInfo.FieldNames, FieldsComprobanteDet As CLS_gComprobanteDetalleInfo.FieldNames) As String
            Return Pareto(PorProducto(Satellite, FieldMaestra, FieldsComprobanteDet, "Proveedores", "@FechaInicial", "@FechaFinal"))
        End Function

        Public Function GerReporteVentasProductos8020GenericScript(Satellite As Integer, FieldMaestra As CLS_gMaestraInfo.FieldNames, FieldsComprobanteDet As CLS_gComprobanteDetalleInfo.FieldNames) As String
            Return Pareto(PorProducto(Satellite, FieldMaestra, FieldsComprobanteDet, "Clientes", "@FechaInicial", "@FechaFinal"))
        End Function

        ''' <summary>Products by month of year @ANIO for origin @ORIGEN.</summary>
        Public Function GerReporteProductsAnual2GenericScript(Satellite As Integer, FieldMaestra As CLS_gMaestraInfo.FieldNames, FieldComprobante As CLS_gComprobanteInfo.FieldNames, FieldsComprobanteDet As CLS_gComprobanteDetalleInfo.FieldNames) As String
            Dim Fm = FieldMaestra, Fd = FieldsComprobanteDet
            Return $"SELECT m.{Fm.Mes} AS Mes, d.{Fd.NoIdentificacion} AS Clave, d.{Fd.Descripcion} AS Producto, SUM(d.{Fd.Cantidad}) AS Cantidad, SUM(d.{Fd.Importe}) AS Total {Joins(Satellite, FieldComprobante, Fd)} " &
                   $"WHERE {Vigente(Fm)} AND m.{Fm.Año} = @ANIO AND m.{Fm.Origen} = @ORIGEN GROUP BY m.{Fm.Mes}, d.{Fd.NoIdentificacion}, d.{Fd.Descripcion}"
        End Function

        ''' <summary>Totals by counterpart and month of year @ANIO for origin @ORIGEN.</summary>
        Public Function GerReporteClientSuplierGenericScript(Satellite As Integer, FieldMaestra As CLS_gMaestraInfo.FieldNames) As String
            Dim Fm = FieldMaestra
            Dim Rfc = $"CASE WHEN m.{Fm.Origen} = 'Proveedores' THEN m.{Fm.RFCEmisor} ELSE m.{Fm.RFCReceptor} END"
            Return $"SELECT {Rfc} AS RFC, MAX(CASE WHEN m.{Fm.Origen} = 'Proveedores' THEN m.{Fm.RazonSocialEmisor} ELSE m.{Fm.RazonSocialReceptor} END) AS Nombre, m.{Fm.Mes} AS Mes, COUNT(*) AS Comprobantes, SUM(m.{Fm.Total}) AS Total " &
                   $"FROM {Tbl(Satellite, BookName)} m WHERE {Vigente(Fm)} AND m.{Fm.Año} = @ANIO AND m.{Fm.Origen} = @ORIGEN GROUP BY {Rfc}, m.{Fm.Mes}"
        End Function

        ''' <summary>Month totals of year @ANIO and origin @ORIGEN in gMaestra against gMaestraSAT (whose columns end in SAT).</summary>
        Public Function GetReporteEmpresaVsSATAnualGenericScript() As String
            Return $"SELECT x.Mes, SUM(x.Empresa) AS Empresa, SUM(x.SAT) AS SAT, SUM(x.Empresa) - SUM(x.SAT) AS Diferencia FROM (" &
                   $"SELECT Mes, Total AS Empresa, 0 AS SAT FROM {HT(BookName)} WHERE NUM_DOC > 0 AND ISNULL(Cancelado, 0) = 0 AND Anio = @ANIO AND Origen = @ORIGEN UNION ALL " &
                   $"SELECT MesSAT, 0, TotalSAT FROM {HT(BookName & "SAT")} WHERE NUM_DOC > 0 AND ISNULL(CanceladoSAT, 0) = 0 AND AnioSAT = @ANIO AND OrigenSAT = @ORIGEN) x GROUP BY x.Mes"
        End Function

        ''' <summary>Pre-invoice operations (gMaestraOperacion) billed in year @ANIO, month @MES.</summary>
        Public Function GetOperaciones() As String
            Return $"SELECT NUM_DOC, UUID, Serie, Folio, FechaFacturacion, RFCReceptor, RazonSocialReceptor, Moneda, Subtotal, Iva, Total, Informacion FROM {HT(m_BookNameOperacion)} " &
                   "WHERE NUM_DOC > 0 AND YEAR(FechaFacturacion) = @ANIO AND MONTH(FechaFacturacion) = @MES ORDER BY FechaFacturacion"
        End Function
#End Region

    End Class
End Namespace
