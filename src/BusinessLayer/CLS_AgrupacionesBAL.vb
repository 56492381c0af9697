Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

Namespace BusinessLayer
    ''' <summary>
    ''' The groupings of the CFDI (gAgrupaciones); each origin and type has a "Sin clasificar" one.
    ''' </summary>
    Public Class CLS_AgrupacionesBAL
        Public Const m_BookName As String = "gAgrupaciones"
        Public Const m_Version As String = "1.0.0.0"
        ''' <summary>
        ''' Serves both as the Nombre filter in GetSinClasificar and as the Nombre written by
        ''' FillDefaulDataBase. They must match, or the existence check would miss rows it wrote and
        ''' each run would insert them again.
        ''' </summary>
        Public Const m_SinClasificar As String = "Sin clasificar"

        ''' <summary>
        ''' Owns the connection string behind the ConnectionString property. GetSinClasificar runs
        ''' its query through it and also hands the same string to CLS_MAESTRA, so the property must
        ''' be set before any lookup.
        ''' </summary>
        Private m_Data As New CoreFoundation.Common.DataLayer.CLS_BaseDataObject

        Public Property ConnectionString() As String
            Get
                Return m_Data.ConnectionString
            End Get
            Set(ByVal value As String)
                m_Data.ConnectionString = value
            End Set
        End Property

        ''' <summary>
        ''' The "Sin clasificar" grouping of an origin and type, or Nothing.
        ''' </summary>
        Public Function GetAgrupacionSinClasificar(Origen As String, TipoComprobante As String) As CLS_AgrupacionesInfo
            ' The extra condition narrows the shared query to one origin and type. With ORDER BY
            ' NUM_DOC, FirstOrDefault picks the lowest NUM_DOC when several rows match, and
            ' Nothing when none match or the book's table is not found.
            Return GetSinClasificar(" AND Origen = @Origen AND TipoComprobante = @TipoComprobante", Origen, TipoComprobante).FirstOrDefault
        End Function

        ''' <summary>
        ''' Every "Sin clasificar" grouping.
        ''' </summary>
        Public Function GetAgreupacionesDefault() As List(Of CLS_AgrupacionesInfo)
            ' An empty condition leaves only Nombre in the WHERE clause, so the Nothing values
            ' bound to @Origen and @TipoComprobante are never referenced by the SQL.
            Return GetSinClasificar("", Nothing, Nothing)
        End Function

        ''' <summary>
        ''' Adds the "Sin clasificar" groupings that are missing.
        ''' </summary>
        Public Sub FillDefaulDataBase()
            ' Covers 2 origins × 5 types = 10 combinations, each checked with its own query before
            ' inserting. A combination that already has a row is skipped, so running this again
            ' adds only what is still missing.
            For Each Origen In {"Clientes", "Proveedores"}
                For Each Tipo In {"ingreso", "egreso", "traslado", "nomina", "pago"}
                    If GetAgrupacionSinClasificar(Origen, Tipo) Is Nothing Then
                        ' For Origen "Proveedores" and Tipo "pago" this writes Nombre "Sin
                        ' clasificar" and Descripcion "Sin clasificar Proveedores pago", through
                        ' the same ConnectionString used by the check.
                        Functions.InsertinBook(m_BookName, New List(Of CLS_FieldValues) From {
                            New CLS_FieldValues("Nombre", m_SinClasificar),
                            New CLS_FieldValues("Descripcion", $"{m_SinClasificar} {Origen} {Tipo}"),
                            New CLS_FieldValues("Origen", Origen),
                            New CLS_FieldValues("TipoComprobante", Tipo)}, Nothing, ConnectionString)
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Four TEXTO fields at Coord_X 5, stepping Coord_Y by 20 (5, 25, 45, 65) with TabIndex 1
        ''' to 4. Nombre and Descripcion get length 255, and Origen and TipoComprobante get 100. The
        ''' names match the columns FillDefaulDataBase writes and GetSinClasificar reads.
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
                    .Length = 255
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

                _Template_Field = New CLS_Template_Fields
                With _Template_Field
                    .Coord_X = 5
                    .Coord_Y = 45
                    .Description = "Origen"
                    .FieldName = "Origen"
                    .FieldType = "TEXTO"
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
                    .Description = "TipoComprobante"
                    .FieldName = "TipoComprobante"
                    .FieldType = "TEXTO"
                    .Hide = False
                    .Length = 100
                    .Letter = ""
                    .Read_Only = False
                    .SectionType = "E"
                    .TabIndex = 4
                    .Width = 112
                End With
                _Template_Fields.Add(_Template_Field)

                Return _Template_Fields
            Catch ex As Exception
                Throw New Exception(String.Format("GetTemplateFieldCollection: {0}", ex.Message))
            End Try
        End Function

        ''' <summary>
        ''' The book info, the fields from GetTemplateFieldCollection and m_Version are wrapped in
        ''' one CLS_BookStructure under AssemblyName. Any failure is rethrown with the method name
        ''' and the original as inner exception.
        ''' </summary>
        Public Function GetBookStructure(ByVal AssemblyName As String) As CLS_BookStructure
            Dim result As CLS_BookStructure = Nothing

            Try
                Dim BookInfo As New CLS_BookInfo

                BookInfo.Description = "Agrupaciones de comprobantes"
                BookInfo.IsForModule = True
                BookInfo.Name = m_BookName

                Dim template As New CLS_Template
                template.Description = m_BookName
                template.Fields = Me.GetTemplateFieldCollection
                template.Version = m_Version
                result = New CLS_BookStructure(AssemblyName, BookInfo, "Agrupaciones de comprobantes", template)

            Catch ex As Exception
                Throw New Exception(String.Format("GetBookStructure: {0}", ex.Message), ex)
            End Try
            Return result
        End Function

        Private Function GetSinClasificar(Where As String, Origen As String, TipoComprobante As String) As List(Of CLS_AgrupacionesInfo)
            Dim TableName As String = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(m_BookName)
            If String.IsNullOrEmpty(TableName) Then Return New List(Of CLS_AgrupacionesInfo)
            Dim Data As DataTable = m_Data.ExecuteDatatable(String.Format("SELECT NUM_DOC, Nombre, Origen, TipoComprobante FROM {0} WHERE NUM_DOC > 0 AND Nombre = @Nombre{1} ORDER BY NUM_DOC", TableName, Where),
                                                            {"@Nombre", "@Origen", "@TipoComprobante"}, {m_SinClasificar, Origen, TipoComprobante})
            ' Each row becomes one CLS_AgrupacionesInfo with NUM_DOC as Id. The text columns go
            ' through ToString, so a null Origen or TipoComprobante comes back as an empty string
            ' rather than failing.
            Return Data.Rows.Cast(Of DataRow).Select(Function(Row) New CLS_AgrupacionesInfo With {.Id = Row("NUM_DOC"), .Nombre = Row("Nombre").ToString,
                                                                                                 .Origen = Row("Origen").ToString, .TipoComprobante = Row("TipoComprobante").ToString}).ToList
        End Function

    End Class
End Namespace
