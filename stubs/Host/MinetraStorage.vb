' Stands in for the host's document storage library (MinetraStorage): documents are rows of table host_documentos.
Imports System.IO
Imports LORVAVEX.PROCNASA.DataAccess

Namespace MinetraStorage.Entities

    ''' <summary>Selects a stored document: project, book, book section, field and document id.</summary>
    Public Class Filter
        Public Property ProjectId As Integer
        Public Property BookId As Integer
        Public Property BookSection As String
        Public Property FieldName As String
        Public Property DocumentId As Integer
        Public Property FolderOrTable As String
    End Class

    ''' <summary>A stored document with its file.</summary>
    Public Class Document
        Inherits Filter
        Public Property FileName As String
        Public Property UserName As String
        Public Property FileData As Stream
    End Class

End Namespace

Namespace MinetraStorage

    Public Class StorageManager
        Private ReadOnly m_ConnectionString As String
        Private Const m_Where As String = " WHERE projectid = @p AND bookid = @b AND booksection = @s AND fieldname = @f AND documentid = @d"

        Public Sub New(ConnectionString As String)
            m_ConnectionString = ConnectionString
        End Sub

        ''' <summary>The document the filter selects, or Nothing.</summary>
        Public Function GetDocument(Filter As Entities.Filter) As Entities.Document
            Dim dt As DataTable = Query(m_ConnectionString, "SELECT filename, username, filedata FROM host_documentos" & m_Where & " ORDER BY id DESC LIMIT 1", Args(Filter))
            If dt.Rows.Count = 0 Then Return Nothing
            Return New Entities.Document With {.ProjectId = Filter.ProjectId, .BookId = Filter.BookId, .BookSection = Filter.BookSection, .FieldName = Filter.FieldName, .DocumentId = Filter.DocumentId,
                .FileName = dt.Rows(0)("filename").ToString, .UserName = dt.Rows(0)("username").ToString, .FileData = New MemoryStream(CType(dt.Rows(0)("filedata"), Byte()))}
        End Function

        ''' <summary>Stores the document in place of the one its keys select.</summary>
        Public Sub SaveDocument(Document As Entities.Document)
            Dim ms As New MemoryStream
            Document.FileData.CopyTo(ms)
            DeleteDocument(Document)
            Query(m_ConnectionString, "INSERT INTO host_documentos (projectid, bookid, booksection, fieldname, documentid, filename, username, filedata) VALUES (@p, @b, @s, @f, @d, @n, @u, @data)",
                  Args(Document).Concat({"@n", Document.FileName, "@u", Document.UserName, "@data", ms.ToArray}).ToArray)
        End Sub

        Public Sub DeleteDocument(Filter As Entities.Filter)
            Query(m_ConnectionString, "DELETE FROM host_documentos" & m_Where, Args(Filter))
        End Sub

        Private Shared Function Args(f As Entities.Filter) As Object()
            Return {"@p", f.ProjectId, "@b", f.BookId, "@s", f.BookSection, "@f", f.FieldName, "@d", f.DocumentId}
        End Function
    End Class

End Namespace
