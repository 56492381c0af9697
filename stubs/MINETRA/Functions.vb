' Stands in for the host's eBook data functions (MINETRA CoreFoundation eBOOK DataLayer): Functions, CLS_MAESTRA, CLS_Conf_Bloq.
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.PROCNASA.DataAccess

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer

    ''' <summary>Writes and looks up books; Book is a book name, a header table name or a book id.</summary>
    Public Module Functions

        ''' <summary>Adds a record (header fields and detail rows) under the book's next number; returns that NUM_DOC.</summary>
        Public Function InsertinBook(Book As Object, HeaderFields As List(Of CLS_FieldValues), Optional DetailFields As List(Of List(Of CLS_FieldValues)) = Nothing, Optional ConnectionString As String = Nothing) As Integer
            Return InsertinBook(Book, HeaderFields, DetailFields, "0", ConnectionString)
        End Function

        ''' <summary>Adds a record under the given NUM_DOC.</summary>
        Public Function InsertinBook(Book As Object, HeaderFields As List(Of CLS_FieldValues), DetailFields As List(Of List(Of CLS_FieldValues)), NumDoc As String, ConnectionString As String) As Integer
            Return Use(ConnectionString, Nothing, Function(cn, tr) Insert(cn, tr, Found(cn, tr, Book), HeaderFields, DetailFields, CInt(NumDoc)))
        End Function

        ''' <summary>Changes the record NUM_DOC = Id (its detail rows are replaced when given); returns the rows changed.</summary>
        Public Function UpdateinBook(Book As Object, HeaderFields As List(Of CLS_FieldValues), Optional DetailFields As List(Of List(Of CLS_FieldValues)) = Nothing, Optional Id As Long = 0, Optional ConnectionString As String = Nothing) As Integer
            Return Use(ConnectionString, Nothing, Function(cn, tr) Update(cn, tr, Found(cn, tr, Book), HeaderFields, DetailFields, CInt(Id)))
        End Function

        Public Function GetHeaderTableName(Book As Object, Optional ConnectionString As String = Nothing) As String
            Return CStr(If(Lookup(ConnectionString, Nothing, Book, "tab_enc"), ""))
        End Function

        Public Function GetDetailTableName(Book As Object, Optional ConnectionString As String = Nothing) As String
            Return CStr(If(Lookup(ConnectionString, Nothing, Book, "tab_det"), ""))
        End Function

        Private Function Found(cn As Npgsql.NpgsqlConnection, tr As Npgsql.NpgsqlTransaction, Book As Object) As DataRow
            Dim b As DataRow = Resolve(cn, tr, Book)
            If b Is Nothing Then Throw New Exception(String.Format("No existe el book [{0}].", Book))
            Return b
        End Function

    End Module

    ''' <summary>The registry's table names of a book.</summary>
    Public Class CLS_MAESTRA
        Public Property ConnectionString As String

        ''' <summary>The header table of a book (by name, id or table name); empty when there is none.</summary>
        Public Function GetHeaderTableName(Book As Object, Optional Transaction As CLS_SqlCommandWithTransaction = Nothing) As String
            Return CStr(If(Lookup(ConnectionString, Transaction, Book, "tab_enc"), ""))
        End Function

        Public Function GetDetailTableName(Book As Object, Optional Transaction As CLS_SqlCommandWithTransaction = Nothing) As String
            Return CStr(If(Lookup(ConnectionString, Transaction, Book, "tab_det"), ""))
        End Function

        ''' <summary>The id of the book whose header table (or name) this is; 0 when there is none.</summary>
        Public Function GetBookIdbyTableName(TableName As String) As Integer
            Return CInt(If(Lookup(ConnectionString, Nothing, TableName, "cve_bloq"), 0))
        End Function
    End Class

    ''' <summary>The registry's book entries.</summary>
    Public Class CLS_Conf_Bloq
        Public Property ConnectionString As String

        Public Function GetBookId(BookName As String) As Integer
            Return CInt(If(Lookup(ConnectionString, Nothing, BookName, "cve_bloq"), 0))
        End Function
    End Class

End Namespace
