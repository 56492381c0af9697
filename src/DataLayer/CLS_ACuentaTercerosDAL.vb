Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

Namespace DataLayer
    ''' <summary>
    ''' Data access for the ACuentaTerceros book (the third party a CFDI concept is billed for).
    ''' </summary>
    Public Class CLS_ACuentaTercerosDAL
        Inherits CLS_BaseDataObject
        ''' <summary>
        ''' This one name is used both to look up the header table in Query and as the book passed
        ''' to InsertinBook and UpdateinBook.
        ''' </summary>
        Public Const m_BookName As String = "ACuentaTerceros"
        ''' <summary>
        ''' A single FieldNames instance per DAL supplies every column name used for reading,
        ''' filtering and writing.
        ''' </summary>
        Private ReadOnly FN As New CLS_ACuentaTercerosInfo.FieldNames

        ''' <summary>A blank argument falls back to the system connection string.</summary>
        Public Sub New(Optional ConnectionString As String = "")
            ' If CONFIG is Nothing, the ?. operator yields Nothing, so the connection string ends
            ' up as Nothing rather than raising an error here.
            Me.ConnectionString = If(String.IsNullOrWhiteSpace(ConnectionString), PROCNASA.[GLOBAL].CONFIG?.SystemConnectionString, ConnectionString)
        End Sub

        Public Function GetEntityObjects(Row As DataRow) As CLS_ACuentaTercerosInfo
            ' A null Id or MaestraId becomes 0. Text columns use ToString, so a DBNull value
            ' becomes an empty string, while a non-numeric Id makes CInt throw.
            Return New CLS_ACuentaTercerosInfo With {
                .Id = If(IsDBNull(Row(FN.Id)), 0, CInt(Row(FN.Id))),
                .MaestraId = If(IsDBNull(Row(FN.MaestraId)), 0, CInt(Row(FN.MaestraId))),
                .RfcACuentaTerceros = Row(FN.RfcACuentaTerceros).ToString,
                .NombreACuentaTerceros = Row(FN.NombreACuentaTerceros).ToString,
                .RegimenFiscalACuentaTerceros = Row(FN.RegimenFiscalACuentaTerceros).ToString,
                .DomicilioFiscalACuentaTerceros = Row(FN.DomicilioFiscalACuentaTerceros).ToString}
        End Function

        ''' <summary>The live records of a gMaestra record.</summary>
        Public Function GetEntityObjects(MaestraId As Integer) As List(Of CLS_ACuentaTercerosInfo)
            ' Only the column name goes into the SQL text; the value is bound through @MaestraId.
            ' For example, MaestraId 7 adds "AND <MaestraId column> = @MaestraId" with 7 bound to
            ' the parameter.
            Return Query($"AND {FN.MaestraId} = @MaestraId", {"@MaestraId"}, {MaestraId})
        End Function

        Public Function GetEntityObjects() As List(Of CLS_ACuentaTercerosInfo)
            ' With an empty filter and no parameters, every row with NUM_DOC above 0 is returned.
            Return Query("", Nothing, Nothing)
        End Function

        Private Function Query(Filter As String, Names() As String, Values() As Object) As List(Of CLS_ACuentaTercerosInfo)
            ' The header table name is looked up on every call, using this object's connection
            ' string.
            Dim Table As String = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(m_BookName)
            ' Filter is appended after "NUM_DOC > 0", so it must be empty or start with AND. Rows
            ' come back ordered by NUM_DOC, and Names and Values pair up by position.
            Return ExecuteDatatable($"SELECT * FROM {Table} WHERE NUM_DOC > 0 {Filter} ORDER BY NUM_DOC", Names, Values).Rows.Cast(Of DataRow).Select(Function(r) GetEntityObjects(r)).ToList
        End Function

        Private Function Values(Info As CLS_ACuentaTercerosInfo) As List(Of CLS_FieldValues)
            With Info
                ' Id is left out because Update passes it separately. MaestraId is marked Entero,
                ' while the text columns use the constructor's default type.
                Return New List(Of CLS_FieldValues) From {
                    New CLS_FieldValues(FN.MaestraId, .MaestraId, ModEnums.FieldType.Entero),
                    New CLS_FieldValues(FN.RfcACuentaTerceros, .RfcACuentaTerceros),
                    New CLS_FieldValues(FN.NombreACuentaTerceros, .NombreACuentaTerceros),
                    New CLS_FieldValues(FN.RegimenFiscalACuentaTerceros, .RegimenFiscalACuentaTerceros),
                    New CLS_FieldValues(FN.DomicilioFiscalACuentaTerceros, .DomicilioFiscalACuentaTerceros)}
            End With
        End Function

        ''' <summary>Returns the new NUM_DOC.</summary>
        Public Function Insert(Info As CLS_ACuentaTercerosInfo) As Integer
            Return Functions.InsertinBook(m_BookName, Values(Info), Nothing, ConnectionString)
        End Function

        Public Function Update(Info As CLS_ACuentaTercerosInfo) As Integer
            ' Info.Id is passed exactly as given, with no check that it is above 0.
            Return Functions.UpdateinBook(m_BookName, Values(Info), Nothing, Info.Id, ConnectionString)
        End Function
    End Class
End Namespace
