' Stands in for the host's eBook templates (MINETRA CoreFoundation eBook): a book's field list, kept in dbCONF_DOC and dbDOC_GRL01/CVE02/NUM03.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
    Public Class CLS_TemplateInfo
        Public Enum eType
            GeneralTemplate = 0 : Captura = 1 : Assembly = 2
        End Enum
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer

    ''' <summary>One field of a template: FieldType TEXTO, CLAVE, ARCHIVO, NUMERO, FECHA or SINO; SectionType E (header) or D (detail).</summary>
    Public Class CLS_Template_Fields
        Public Property FieldName As String
        Public Property Description As String
        Public Property FieldType As String = "TEXTO"
        Public Property SectionType As String = "E"
        Public Property Length As Integer = 50
        Public Property Letter As String
        Public Property Coord_X As Integer
        Public Property Coord_Y As Integer
        Public Property Width As Integer
        Public Property TabIndex As Integer
        Public Property Hide As Boolean
        Public Property Read_Only As Boolean
        Public Property MultiLine As Boolean
        Public Property IsEmail As Boolean
        Public Property isMandatory As Boolean
        Public Property Unique As Boolean
        Public Property BaseField As Integer
        Public Property ActualizaChecka As Boolean
        Public Property Documentation As String
        Public Property DefaultValue As String
        Public Property Formula As String
        Public Property DisplayFormat As String
        Public Property Id As Integer
        Public Property TemplateId As Integer
        Public Property HelpId As Integer

        ''' <summary>The stored fields of the probe's template with its FieldName and SectionType.</summary>
        Public Shared Function FindBy(Probe As CLS_Template_Fields) As CLS_Template_Field_Collection
            Dim found As New CLS_Template_Field_Collection
            found.AddRange(New CLS_Template(Probe.TemplateId).Fields.Where(Function(f) String.Equals(f.FieldName, Probe.FieldName, StringComparison.OrdinalIgnoreCase) AndAlso f.SectionType = Probe.SectionType))
            Return found
        End Function

        ''' <summary>Stores the field's help and Hide in its template's field table; returns the rows changed.</summary>
        Public Function Save() As Integer
            Return Use(Nothing, Nothing, Function(cn, tr) Cmd(cn, tr, $"UPDATE {FieldTables(If(UCase(FieldType) = "CLAVE", 1, If(UCase(FieldType) = "NUMERO", 2, 0)))} SET helpid = @p1, oculto = (@p2 <> 0) WHERE id = @p0", Id, HelpId, Hide).ExecuteNonQuery())
        End Function
    End Class

    Public Class CLS_Template_Field_Collection
        Inherits List(Of CLS_Template_Fields)

        Public Overloads Function Contains(FieldName As String) As Boolean
            Return Exists(Function(f) String.Equals(f.FieldName, FieldName, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetField(FieldName As String, SectionType As Char) As CLS_Template_Fields
            Return Find(Function(f) String.Equals(f.FieldName, FieldName, StringComparison.OrdinalIgnoreCase) AndAlso f.SectionType = SectionType)
        End Function
    End Class

    ''' <summary>A book's template: its description and fields.</summary>
    Public Class CLS_Template
        Private Const FieldsSql As String = "(SELECT * FROM dbDOC_GRL01 UNION ALL SELECT * FROM dbDOC_CVE02 UNION ALL SELECT * FROM dbDOC_NUM03) f WHERE cve_doc = @p0"

        Public Property Id As Integer
        Public Property Description As String
        Public Property Version As String
        Public Property PnlHeight As Short
        Public Property TemplateType As Integer
        Public Property Fields As New CLS_Template_Field_Collection
        Public Property ConnectionString As String

        Public Sub New()
        End Sub

        ''' <summary>Loads the stored template with this id or description (Id stays 0 when there is none).</summary>
        Public Sub New(Template As Object)
            Load(Template)
        End Sub

        Friend Sub Load(Template As Object)
            Dim byId As Boolean = Not TypeOf Template Is String
            Use(ConnectionString, Nothing, Function(cn, tr)
                Dim d As DataTable = Fill(Cmd(cn, tr, "SELECT * FROM dbCONF_DOC WHERE cve_doc = @p0 OR desc_doc = @p1 ORDER BY cve_doc LIMIT 1", If(byId, CInt(Template), 0), If(byId, "", CStr(Template))))
                If d.Rows.Count = 0 Then Return 0
                Id = CInt(d.Rows(0)("cve_doc")) : Description = d.Rows(0)("desc_doc").ToString : Version = d.Rows(0)("version").ToString : TemplateType = CInt(d.Rows(0)("tipo"))
                Fields.Clear()
                For Each r As DataRow In Fill(Cmd(cn, tr, "SELECT * FROM " & FieldsSql & " ORDER BY orden", Id)).Rows
                    Fields.Add(New CLS_Template_Fields With {.FieldName = r("nombre").ToString, .Description = r("descripcion").ToString, .Documentation = r("documentacion").ToString,
                        .FieldType = r("tipo").ToString, .Length = CInt(r("longitud")), .SectionType = r("tipo_sec").ToString, .Letter = r("letra").ToString,
                        .Id = CInt(r("id")), .TemplateId = Id, .HelpId = CInt(r("helpid")), .Hide = CBool(r("oculto"))})
                Next
                Return Id
            End Function)
        End Sub

        ''' <summary>Stores the template (a new one when Id is 0) with its fields; returns its id.</summary>
        Public Function Save() As Integer
            Return Use(ConnectionString, Nothing, Function(cn, tr)
                If Id > 0 Then
                    Cmd(cn, tr, "UPDATE dbCONF_DOC SET desc_doc = @p1, version = @p2, tipo = @p3 WHERE cve_doc = @p0;" & String.Concat(FieldTables.Select(Function(t) $"DELETE FROM {t} WHERE cve_doc = @p0;")),
                        Id, Description, Version, TemplateType).ExecuteNonQuery()
                Else
                    Id = CInt(Cmd(cn, tr, "INSERT INTO dbCONF_DOC (desc_doc, version, tipo) VALUES (@p0, @p1, @p2) RETURNING cve_doc", Description, Version, TemplateType).ExecuteScalar())
                End If
                For i As Integer = 0 To Fields.Count - 1
                    With Fields(i)
                        Cmd(cn, tr, String.Format("INSERT INTO {0} (cve_doc, nombre, descripcion, documentacion, tipo, longitud, tipo_sec, letra, orden) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                            FieldTables(If(UCase(.FieldType) = "CLAVE", 1, If(UCase(.FieldType) = "NUMERO", 2, 0)))),
                            Id, .FieldName, .Description, .Documentation, UCase(.FieldType), .Length, UCase(.SectionType), .Letter, i).ExecuteNonQuery()
                    End With
                Next
                Return Id
            End Function)
        End Function

        ''' <summary>The highest column letter the template's fields use (by length, then alphabet); empty when none has one.</summary>
        Public Function GetLastLetter(TemplateId As Integer) As String
            Return CStr(Use(ConnectionString, Nothing, Function(cn, tr) Cmd(cn, tr, "SELECT letra FROM " & FieldsSql & " AND coalesce(letra, '') <> '' ORDER BY length(letra) DESC, letra DESC LIMIT 1", TemplateId).ExecuteScalar()))
        End Function
    End Class

End Namespace
