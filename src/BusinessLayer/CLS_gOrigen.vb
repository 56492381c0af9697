Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Namespace BusinessLayer
    ''' <summary>
    ''' The origins of the CFDI (gOrigen) and their help list for the report prompts.
    ''' </summary>
    Public Class CLS_gOrigen
        Public Const m_BookName As String = "gOrigen"
        Public Const m_Version As String = "1.0.0.0"

        ''' <summary>
        ''' Defaults to the system connection string from the global configuration;
        ''' FillDefaulDataBase uses it for both the table-name lookup and the inserts, so it must be
        ''' set before that call to work on another database.
        ''' </summary>
        Public Property ConnectionString As String = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString

        ''' <summary>
        ''' Delegates to CLS_gMaestraBAL and returns its integer result unchanged; this class adds
        ''' no logic of its own here.
        ''' </summary>
        Public Function GetOrCreateHelp() As Integer
            Return New CLS_gMaestraBAL().GetOrCreateReportHelp()
        End Function

        ''' <summary>
        ''' Adds the origins that are missing.
        ''' </summary>
        Public Sub FillDefaulDataBase()
            ' Seeds the three origins Clientes, Proveedores and Recibos de Nómina. For each name
            ' it asks the book's header table for a row with NUM_DOC above zero and that Nombre,
            ' and inserts one only when none is found, writing the name to both Nombre and
            ' Descripcion. Rows with NUM_DOC of zero or below do not count, so such a row alone
            ' does not stop an insert.
            Dim TableName As String = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(m_BookName)
            Dim Data As New CoreFoundation.Common.DataLayer.CLS_BaseDataObject With {.ConnectionString = ConnectionString}
            For Each Origen In {"Clientes", "Proveedores", "Recibos de Nómina"}
                ' The table name comes from GetHeaderTableName and is placed into the SQL text,
                ' while the origin name goes in as the @Nombre parameter.
                If Data.ExecuteDatatable($"SELECT NUM_DOC FROM {TableName} WHERE NUM_DOC > 0 AND Nombre = @Nombre", {"@Nombre"}, {Origen}).Rows.Count = 0 Then
                    Functions.InsertinBook(m_BookName, New List(Of CLS_FieldValues) From {
                        New CLS_FieldValues("Nombre", Origen), New CLS_FieldValues("Descripcion", Origen)}, Nothing, ConnectionString)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Two text fields, Nombre (length 100) and Descripcion (length 255), stacked 20 units
        ''' apart at Coord_Y 5 and 25 with TabIndex 1 and 2; the names seeded by FillDefaulDataBase
        ''' fit well within Nombre's 100 characters.
        ''' </summary>
        Public Function GetTemplateFieldCollection() As CLS_Template_Field_Collection
            Try
                Dim _Template_Fields As New CLS_Template_Field_Collection
                Dim _Template_Field As New CLS_Template_Fields

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 5
                    .Description = "Nombre"
                    .FieldName = "Nombre"
                    .FieldType = "TEXTO"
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
                    .Description = "Descripcion"
                    .FieldName = "Descripcion"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 255
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 2
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                Return _Template_Fields
            Catch ex As Exception
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' Builds book info and template from m_BookName and m_Version with fields from
        ''' GetTemplateFieldCollection; since the catch always rethrows, it returns the structure or
        ''' throws, never Nothing.
        ''' </summary>
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Dim result As CLS_BookStructure = Nothing

            Try
                Dim BookInfo As New CLS_BookInfo

                BookInfo.Description = "Origen de los comprobantes"
                BookInfo.IsForModule = True
                BookInfo.Name = m_BookName

                Dim template As New CLS_Template
                template.Description = m_BookName
                template.Fields = Me.GetTemplateFieldCollection
                template.Version = m_Version
                result = New CLS_BookStructure(AssemblyName, BookInfo, "Origen de los comprobantes", template)

            Catch ex As Exception
                Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
            End Try
            Return result
        End Function
    End Class
End Namespace
