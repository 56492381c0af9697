Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

Namespace BusinessLayer
    ''' <summary>
    ''' The import log (gBitacora): one row per import attempt.
    ''' </summary>
    Public Class CLS_BitacoraBAL
        Public Const m_BookName As String = "gBitacora"
        Public Const m_Version As String = "1.0.0.0"

        Public Property ConnectionString As String = LORVAVEX.PROCNASA.GLOBAL.CONFIG?.SystemConnectionString

        ''' <summary>
        ''' Writes the entry and returns its NUM_DOC. Usuario is the book's own user column.
        ''' </summary>
        Public Function Save(BitacoraInfo As CLS_BitacoraInfo) As Integer
            With BitacoraInfo
                Dim Fields As New List(Of CLS_FieldValues) From {
                    New CLS_FieldValues("IdgMaestra", .IdgMaestra, ModEnums.FieldType.Entero),
                    New CLS_FieldValues("Evento", .Evento),
                    New CLS_FieldValues("FechaDeEvento", .FechaDeEvento, ModEnums.FieldType.Fecha),
                    New CLS_FieldValues("FechaImportacion", .FechaImportacion, ModEnums.FieldType.Fecha),
                    New CLS_FieldValues("FileName", .FileName),
                    New CLS_FieldValues("FullFileName", .FullFileName),
                    New CLS_FieldValues("Message", .Message),
                    New CLS_FieldValues("Origen", .Origen),
                    New CLS_FieldValues("Usuario", .Usuario),
                    New CLS_FieldValues("XML", .XML, ModEnums.FieldType.Memo)}
                Return Functions.InsertinBook(m_BookName, Fields, Nothing, ConnectionString)
            End With
        End Function

        Public Function GetBookStructure(AssemblyName As String) As CLS_BookStructure
            Return NewBookStructure(AssemblyName, m_BookName, "Bitácora de importación", m_Version, AddFields(New CLS_Template_Field_Collection,
                "IdgMaestra:NUMERO:100", "Evento:TEXTO:100", "FechaDeEvento:FECHA:100", "FechaImportacion:FECHA:100", "FileName:TEXTO:300",
                "FullFileName:TEXTO:500", "Message:TEXTO:4000", "Origen:TEXTO:100", "XML:TEXTO:4000"))
        End Function

        ''' <summary>
        ''' Adds to a log table of an older version the columns it lacks.
        ''' </summary>
        Public Sub AltergBitacora()
            Try
                Dim TableSchema As DataTable = New CLS_gMaestraDAL With {.ConnectionString = ConnectionString}.GetTableSchemaG(m_BookName, "1")
                Dim TableName As String = TableSchema.TableName
                If Not TableSchema.Columns.Contains("IdgMaestra") Then SqlHelper.ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD IdgMaestra FLOAT", TableName), ConnectionString)
                If Not TableSchema.Columns.Contains("Evento") Then SqlHelper.ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD Evento NVARCHAR(MAX)", TableName), ConnectionString)
                If Not TableSchema.Columns.Contains("FechaDeEvento") Then SqlHelper.ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD FechaDeEvento DATETIME", TableName), ConnectionString)
                If Not TableSchema.Columns.Contains("FechaImportacion") Then SqlHelper.ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD FechaImportacion DATETIME", TableName), ConnectionString)
                If Not TableSchema.Columns.Contains("FileName") Then SqlHelper.ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD FileName NVARCHAR(MAX)", TableName), ConnectionString)
                If Not TableSchema.Columns.Contains("FullFileName") Then SqlHelper.ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD FullFileName NVARCHAR(MAX)", TableName), ConnectionString)
                If Not TableSchema.Columns.Contains("Message") Then SqlHelper.ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD Message NVARCHAR(MAX)", TableName), ConnectionString)
                If Not TableSchema.Columns.Contains("Origen") Then SqlHelper.ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD Origen NVARCHAR(MAX)", TableName), ConnectionString)
                If Not TableSchema.Columns.Contains("XML") Then SqlHelper.ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD XML NVARCHAR(MAX)", TableName), ConnectionString)
            Catch ex As Exception
                Throw New Exception(String.Format("AltergBitacora: {0}", ex.Message))
            End Try
        End Sub

    End Class
End Namespace
