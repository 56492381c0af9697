' Stands in for the host's company book (eBook DefaultBooks CLS_CompaniaBAL/CLS_CompaniaInfo, book eFact_CompanyInfo) and its file attachments (CLS_FileAttach, table host_fileattach).
Imports LORVAVEX.PROCNASA.DataAccess

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.DefaultBooks

    ''' <summary>The company of the database.</summary>
    Public Class CLS_CompaniaInfo
        Public Property Id As Integer
        Public Property Rfc As String = ""
        Public Property RazonSocial As String = ""
        Public Property NombreComercial As String = ""
        Public Property DomicilioFical As New CLS_CompaniaDomicilioInfo
    End Class

    ''' <summary>The company's fiscal address.</summary>
    Public Class CLS_CompaniaDomicilioInfo
        Public Property Calle As String
        Public Property noExterior As String
        Public Property noInterior As String
        Public Property Colonia As String
        Public Property Localidad As String
        Public Property Referencia As String
        Public Property Municipio As String
        Public Property Estado As String
        Public Property Pais As String
        Public Property CodigoPostal As String
    End Class

End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.DefaultBooks

    Public Class CLS_CompaniaBAL
        Public Const BookName As String = "eFact_CompanyInfo"

        ''' <summary>Empty means CONFIG.SystemConnectionString.</summary>
        Public Property ConnectionString As String

        ''' <summary>The first company record of the company book; Nothing when there is none.</summary>
        Public Function GetCompaniaInfo() As EntityObjects.DefaultBooks.CLS_CompaniaInfo
            Dim conn As String = If(String.IsNullOrEmpty(ConnectionString), PROCNASA.GLOBAL.CONFIG.SystemConnectionString, ConnectionString)
            Dim table As String = New DataLayer.CLS_MAESTRA With {.ConnectionString = conn}.GetHeaderTableName(BookName)
            If String.IsNullOrEmpty(table) Then Return Nothing
            Dim dt As DataTable = SqlHelper.ExecuteDatatable($"SELECT * FROM {table} WHERE num_doc > 0 ORDER BY num_doc LIMIT 1", conn)
            If dt.Rows.Count = 0 Then Return Nothing
            Dim r As DataRow = dt.Rows(0)
            Dim info As New EntityObjects.DefaultBooks.CLS_CompaniaInfo With {.Id = CInt(r("num_doc")), .Rfc = r("rfc").ToString, .RazonSocial = r("razonsocial").ToString, .NombreComercial = r("nombrecomercial").ToString}
            With info.DomicilioFical
                .Calle = r("calle").ToString : .noExterior = r("noexterior").ToString : .noInterior = r("nointerior").ToString
                .Colonia = r("colonia").ToString : .Localidad = r("localidad").ToString : .Referencia = r("referencia").ToString
                .Municipio = r("municipio").ToString : .Estado = r("estado").ToString : .Pais = r("pais").ToString : .CodigoPostal = r("codigopostal").ToString
            End With
            Return info
        End Function

        ''' <summary>The host's company book: one header record with the company's identity and fiscal address.</summary>
        Public Function GetCompanyInfoBookStructure(AssemblyName As String) As CLS_BookStructure
            Dim fields As New CLS_Template_Field_Collection
            For Each f In {"rfc", "razonSocial", "NombreComercial", "calle", "noExterior", "noInterior", "colonia", "localidad", "referencia", "municipio", "estado", "pais", "codigoPostal", "telefono"}
                fields.Add(New CLS_Template_Fields With {.FieldName = f, .Description = f, .FieldType = "TEXTO", .Length = 255, .SectionType = "E"})
            Next
            Return New CLS_BookStructure(AssemblyName, New EntityObjects.CLS_BookInfo With {.Name = BookName, .Description = "Datos de la compañía"}, "Datos de la compañía",
                                         New CLS_Template With {.Description = BookName, .Fields = fields, .Version = "1.0.0.0"})
        End Function
    End Class

End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects

    ''' <summary>A file attached to a record of a program (ProgramSec) by its id (IdSec).</summary>
    Public Class CLS_FileAttachInfo
        Public Property Id As Integer
        Public Property ProgramSec As String
        Public Property IdSec As Integer
        Public Property FileName As String
        Public Property ContentType As String
        Public Property AttachDate As Date
        Public Property FileData As Byte()
    End Class

End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer

    Public Class CLS_FileAttach
        ''' <summary>Empty means CONFIG.SystemConnectionString.</summary>
        Public Property ConnectionString As String

        ''' <summary>Inserts the attachment (Id 0) or updates it; returns its Id.</summary>
        Public Function Save(Info As EntityObjects.CLS_FileAttachInfo) As Integer
            Dim args() As Object = {"@id", Info.Id, "@p", Info.ProgramSec, "@i", Info.IdSec, "@n", Info.FileName, "@c", Info.ContentType, "@d", Info.AttachDate, "@f", Info.FileData}
            If Info.Id > 0 Then
                Query(ConnectionString, "UPDATE host_fileattach SET programsec = @p, idsec = @i, filename = @n, contenttype = @c, attachdate = @d, filedata = @f WHERE id = @id", args)
            Else
                Info.Id = CInt(Query(ConnectionString, "INSERT INTO host_fileattach (programsec, idsec, filename, contenttype, attachdate, filedata) VALUES (@p, @i, @n, @c, @d, @f) RETURNING id", args).Rows(0)(0))
            End If
            Return Info.Id
        End Function

        ''' <summary>The last attachment of the record, its bytes only when WithData; an empty info (Id 0) when there is none.</summary>
        Public Function GetFileAttach(ProgramSec As String, IdSec As Integer, WithData As Boolean) As EntityObjects.CLS_FileAttachInfo
            Dim dt As DataTable = Query(ConnectionString, "SELECT id, filename, contenttype, attachdate, CASE WHEN @w = 1 THEN filedata END AS filedata FROM host_fileattach WHERE programsec = @p AND idsec = @i ORDER BY id DESC LIMIT 1",
                                        "@w", WithData, "@p", ProgramSec, "@i", IdSec)
            Dim info As New EntityObjects.CLS_FileAttachInfo With {.ProgramSec = ProgramSec, .IdSec = IdSec}
            If dt.Rows.Count = 0 Then Return info
            Dim r As DataRow = dt.Rows(0)
            info.Id = CInt(r("id")) : info.FileName = r("filename").ToString : info.ContentType = r("contenttype").ToString
            If Not IsDBNull(r("attachdate")) Then info.AttachDate = CDate(r("attachdate"))
            If Not IsDBNull(r("filedata")) Then info.FileData = CType(r("filedata"), Byte())
            Return info
        End Function
    End Class

End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.DefaultBooks
    ''' <summary>The same company look-up under the data layer's name.</summary>
    Public Class CLS_CompaniaDAO
        Inherits BusinessLayer.DefaultBooks.CLS_CompaniaBAL
    End Class
End Namespace
