Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

Namespace BusinessLayer
    ''' <summary>
    ''' The import log (gBitacora): one row per import attempt.
    ''' </summary>
    Public Class CLS_BitacoraBAL
        ''' <summary>
        ''' Serves as the book name for Save and AltergBitacora and as the subset code in
        ''' GetOrCreateBitacoraSubset, so all three address the same book.
        ''' </summary>
        Public Const m_BookName As String = "gBitacora"
        Public Const m_Version As String = "1.0.0.0"

        ''' <summary>
        ''' Defaults to the system connection string. The null-conditional ?. makes the default
        ''' Nothing when CONFIG is Nothing, in which case it must be set before any call that
        ''' reaches the database.
        ''' </summary>
        Public Property ConnectionString As String = LORVAVEX.PROCNASA.GLOBAL.CONFIG?.SystemConnectionString

        ''' <summary>
        ''' Writes the entry and returns its NUM_DOC. Usuario is the book's own user column.
        ''' </summary>
        Public Function Save(BitacoraInfo As CLS_BitacoraInfo) As Integer
            ' Builds one field-value pair per column and inserts them as a single entry. Only
            ' IdgMaestra (Entero), the two dates (Fecha) and XML (Memo) get an explicit type; the
            ' rest are passed without one. Apart from Usuario, the column names are the nine the
            ' template declares and AltergBitacora adds.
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
                ' The result of InsertinBook is returned unchanged, and the insert goes to the
                ' database this instance's ConnectionString points to.
                Return Functions.InsertinBook(m_BookName, Fields, Nothing, ConnectionString)
            End With
        End Function

        ''' <summary>
        ''' Nine fields in tab order 1 to 9 at Coord_X 5, with Coord_Y rising by 20 from 5 to 165,
        ''' so TabIndex n sits at 5 + 20×(n−1). IdgMaestra is NUMERO, the two dates are FECHA and
        ''' the rest are TEXTO. FileName has length 300, FullFileName 500, Message and XML 4000, and
        ''' the others 100.
        ''' </summary>
        Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            Try
                Dim _Template_Fields As New CLS_Template_Field_Collection
                Dim _Template_Field As New CLS_Template_Fields

                ' IdgMaestra is NUMERO here; Save sends its value as Entero and AltergBitacora
                ' creates the column as FLOAT.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "IdgMaestra"
                    .FieldName = "IdgMaestra"
                    .FieldType = "NUMERO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 1
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 25
                    .Description = "Evento"
                    .FieldName = "Evento"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 2
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' FechaDeEvento and FechaImportacion are the two FECHA fields, matching the Fecha
                ' type Save gives both values and the DATETIME columns AltergBitacora adds.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 45
                    .Description = "FechaDeEvento"
                    .FieldName = "FechaDeEvento"
                    .FieldType = "FECHA"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 3
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 65
                    .Description = "FechaImportacion"
                    .FieldName = "FechaImportacion"
                    .FieldType = "FECHA"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 4
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 85
                    .Description = "FileName"
                    .FieldName = "FileName"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 300
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 5
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 105
                    .Description = "FullFileName"
                    .FieldName = "FullFileName"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 500
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 6
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' Message and XML take the largest length, 4000; AltergBitacora creates both
                ' columns as NVARCHAR(MAX).
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 125
                    .Description = "Message"
                    .FieldName = "Message"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 4000
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 7
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 145
                    .Description = "Origen"
                    .FieldName = "Origen"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 8
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                ' XML is declared TEXTO here, while Save passes its value with the Memo type.
                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 165
                    .Description = "XML"
                    .FieldName = "XML"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 4000
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 9
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                Return _Template_Fields
            Catch ex As Exception
                ' Only the message is kept, prefixed with the method name; GetBookStructure then
                ' prefixes its own name when it wraps this.
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Wraps the book info for gBitacora, the nine fields and m_Version in one
        ''' CLS_BookStructure under AssemblyName. A failure anywhere is rethrown with the method
        ''' name and the original exception as inner, so the caller gets either a built result or an
        ''' exception.
        ''' </summary>
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Dim result As CLS_BookStructure = Nothing

            Try
                Dim BookInfo As New CLS_BookInfo

                BookInfo.Description = "Bitácora de importación"
                BookInfo.IsForModule = True
                BookInfo.Name = m_BookName

                Dim template As New CLS_Template
                template.Description = m_BookName
                template.Fields = Me.GetTemplateFieldCollection
                template.Version = m_Version
                result = New CLS_BookStructure(AssemblyName, BookInfo, "Bitácora de importación", template)

            Catch ex As Exception
                Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Adds to a log table of an older version the columns it lacks.
        ''' </summary>
        Public Sub AltergBitacora()
            Try
                ' Reads the current schema of the book's table. Its TableName is what the ALTER
                ' statements below modify, and its Columns decide which of them run.
                Dim TableSchema As DataTable = New CLS_gMaestraDAL With {.ConnectionString = ConnectionString}.GetTableSchemaG(m_BookName, "1")
                Dim TableName As String = TableSchema.TableName
                ' Each column is added only when the schema lacks it, so a call on an up-to-date
                ' table adds nothing and repeated calls change nothing more. Dates become
                ' DATETIME, IdgMaestra becomes FLOAT and the text columns become NVARCHAR(MAX).
                If Not TableSchema.Columns.Contains("IdgMaestra") Then SqlHelper.ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD IdgMaestra FLOAT", TableName), ConnectionString)
                ' Every ALTER runs as its own statement, so if one fails, the columns added before
                ' it stay in place and the catch below reports the failure.
                If Not TableSchema.Columns.Contains("Evento") Then SqlHelper.ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD Evento NVARCHAR(MAX)", TableName), ConnectionString)
                If Not TableSchema.Columns.Contains("FechaDeEvento") Then SqlHelper.ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD FechaDeEvento DATETIME", TableName), ConnectionString)
                If Not TableSchema.Columns.Contains("FechaImportacion") Then SqlHelper.ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD FechaImportacion DATETIME", TableName), ConnectionString)
                If Not TableSchema.Columns.Contains("FileName") Then SqlHelper.ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD FileName NVARCHAR(MAX)", TableName), ConnectionString)
                If Not TableSchema.Columns.Contains("FullFileName") Then SqlHelper.ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD FullFileName NVARCHAR(MAX)", TableName), ConnectionString)
                If Not TableSchema.Columns.Contains("Message") Then SqlHelper.ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD Message NVARCHAR(MAX)", TableName), ConnectionString)
                If Not TableSchema.Columns.Contains("Origen") Then SqlHelper.ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD Origen NVARCHAR(MAX)", TableName), ConnectionString)
                If Not TableSchema.Columns.Contains("XML") Then SqlHelper.ExecuteNonQuery(String.Format("ALTER TABLE {0} ADD XML NVARCHAR(MAX)", TableName), ConnectionString)
            Catch ex As Exception
                ' Rethrows with the method name prefixed to the message. The original exception is
                ' not attached, so its stack trace does not reach the caller.
                Throw New Exception(String.Format("AltergBitacora: {0}", ex.Message))
            End Try
        End Sub

    End Class
End Namespace
