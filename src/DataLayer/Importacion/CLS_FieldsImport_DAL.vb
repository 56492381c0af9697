Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.Importacion

Namespace DataLayer.Importacion
    ''' <summary>
    ''' Data access for the import field mappings (book gFieldsImport): one header per product and
    ''' source book, one detail row per field.
    ''' </summary>
    Public Class CLS_FieldsImport_DAL
        Public Const BookName As String = "gFieldsImport"

        Public Property ConnectionString As String

        Public Sub New(Optional ConnectionString As String = "")
            ' An empty or missing argument falls back to the global configuration's system
            ' connection string, and the null-conditional gives Nothing when that configuration is
            ' not set.
            Me.ConnectionString = If(String.IsNullOrEmpty(ConnectionString), LORVAVEX.PROCNASA.GLOBAL.CONFIG?.SystemConnectionString, ConnectionString)
        End Sub

        ''' <summary>
        ''' A new data object is built on each call, so each query uses whatever ConnectionString
        ''' holds at that moment.
        ''' </summary>
        Private Function Data() As CLS_BaseDataObject
            Return New CLS_BaseDataObject With {.ConnectionString = ConnectionString}
        End Function

        ''' <summary>
        ''' The table name is looked up again on every call, not cached. True gives the detail table
        ''' and False gives the header table, both for the same book.
        ''' </summary>
        Private Function Table(Detail As Boolean) As String
            Dim maestra As New CLS_MAESTRA With {.ConnectionString = ConnectionString}
            Return If(Detail, maestra.GetDetailTableName(BookName), maestra.GetHeaderTableName(BookName))
        End Function

        Public Function GetEntityObject(Id As Integer) As CLS_FieldsImport_Info
            ' Returns Nothing when no header row has that NUM_DOC.
            Return GetEntityObjects("NUM_DOC = @Id", {"@Id"}, {Id}).FirstOrDefault
        End Function

        Public Function GetFieldsByProduct(Producto As String) As List(Of CLS_FieldsImport_Info)
            ' Producto is bound as a parameter, so it is matched as a value and never joined into
            ' the SQL text.
            Return GetEntityObjects("Producto = @Producto", {"@Producto"}, {Producto})
        End Function

        ''' <summary>
        ''' The mappings whose header matches Where, each with its detail rows.
        ''' </summary>
        Private Function GetEntityObjects(Where As String, Names() As String, Values() As Object) As List(Of CLS_FieldsImport_Info)
            Dim list As New List(Of CLS_FieldsImport_Info)
            ' NUM_DOC > 0 leaves out headers numbered zero or below. Where is placed into the
            ' query as written, so the parameter names it uses must match Names. Rows come back in
            ' NUM_DOC order.
            For Each r As DataRow In Data.ExecuteDatatable($"SELECT * FROM {Table(False)} WHERE NUM_DOC > 0 AND {Where} ORDER BY NUM_DOC", Names, Values).Rows
                ' Text columns are read with ToString, so a database null becomes an empty string
                ' rather than Nothing.
                Dim info As New CLS_FieldsImport_Info With {.ID = CInt(r("NUM_DOC")), .Producto = r("Producto").ToString, .BookOrigen = r("BookOrigen").ToString,
                    .BookDestino = r("BookDestino").ToString, .BookDestinoInterno = r("BookDestinoInterno").ToString, .Detalle = New List(Of CLS_FieldsImportDetail_Info)}
                ' Each header costs one more query. Its detail rows keep IDDET order, and a header
                ' with no detail rows still gets an empty Detalle list.
                For Each d As DataRow In Data.ExecuteDatatable($"SELECT * FROM {Table(True)} WHERE NUM_DOC = @Id ORDER BY IDDET", {"@Id"}, {info.ID}).Rows
                    info.Detalle.Add(New CLS_FieldsImportDetail_Info With {.CampoOrigen = d("CampoOrigen").ToString, .CampoDestino = d("CampoDestino").ToString,
                        .TipoCampo = d("TipoCampo").ToString, .Parametro = d("Parametro").ToString})
                Next
                list.Add(info)
            Next
            Return list
        End Function

        Private Shared Function Header(Info As CLS_FieldsImport_Info) As List(Of CLS_FieldValues)
            ' ID is not among these values because the book helpers take it separately or hand it
            ' back.
            Return New List(Of CLS_FieldValues) From {New CLS_FieldValues("Producto", Info.Producto), New CLS_FieldValues("BookOrigen", Info.BookOrigen),
                New CLS_FieldValues("BookDestino", Info.BookDestino), New CLS_FieldValues("BookDestinoInterno", Info.BookDestinoInterno)}
        End Function

        Private Shared Function Detail(Info As CLS_FieldsImport_Info) As List(Of List(Of CLS_FieldValues))
            ' A Nothing Detalle counts as empty, so a header can be saved with no detail rows.
            ' Each detail becomes its own list of four column values.
            Return If(Info.Detalle, New List(Of CLS_FieldsImportDetail_Info)).Select(Function(d) New List(Of CLS_FieldValues) From {
                New CLS_FieldValues("CampoOrigen", d.CampoOrigen), New CLS_FieldValues("CampoDestino", d.CampoDestino),
                New CLS_FieldValues("TipoCampo", d.TipoCampo), New CLS_FieldValues("Parametro", d.Parametro)}).ToList
        End Function

        Public Function Insert(Info As CLS_FieldsImport_Info) As Integer
            ' The number the helper returns is written back into Info.ID, so the same object can
            ' be passed to Update afterwards.
            Info.ID = Functions.InsertinBook(BookName, Header(Info), Detail(Info), ConnectionString)
            Return Info.ID
        End Function

        Public Function Update(Info As CLS_FieldsImport_Info) As Integer
            ' Info.ID selects the header to rewrite. Header and detail values are built from Info
            ' the same way Insert builds them.
            Return Functions.UpdateinBook(BookName, Header(Info), Detail(Info), Info.ID, ConnectionString)
        End Function

        Public Function DeleteHeaderTable(Id As Integer) As Integer
            ' Only the header row is removed. Detail rows under the same NUM_DOC stay until
            ' DeleteDetailTable is called with that Id.
            Return Data.ExecuteNonQuery($"DELETE FROM {Table(False)} WHERE NUM_DOC = @Id", {"@Id"}, {Id})
        End Function

        Public Function DeleteDetailTable(Id As Integer) As Integer
            Return Data.ExecuteNonQuery($"DELETE FROM {Table(True)} WHERE NUM_DOC = @Id", {"@Id"}, {Id})
        End Function
    End Class
End Namespace
