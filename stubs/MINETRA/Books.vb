' Stands in for the host's eBook books (MINETRA CoreFoundation eBook): book entries, book structures, book tables, book datasets, system settings.
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects

    ''' <summary>A book's registry entry.</summary>
    Public Class CLS_BookInfo
        Public Enum eStatus
            Initial = 0 : Active = 1 : Activo = 1 : Enabled = 1 : Open = 1
        End Enum

        Public Property Id As Integer
        Public Property Name As String
        Public Property Description As String
        Public Property TemplateId As Integer
        Public Property HeaderTableName As String
        Public Property DetailTableName As String
        Public Property IsForModule As Boolean
        Public Property ModuleName As String
        Public Property IsInternalBook As Boolean
        Public Property isMonthlyBook As Boolean
        Public Property Status As eStatus = eStatus.Active
        Public Property InitialFolio As Integer = 1
        Public Property ActualFolio As Integer = 1
        Public Property LastUser As String
    End Class

End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer

    Public Module MOD_SystemGlobals
        ''' <summary>The host's system settings.</summary>
        Public ReadOnly gSystemConfig As New CLS_SystemConfig
    End Module

    Public Class CLS_SystemConfig
        ''' <summary>Folder for work files, ending in a separator.</summary>
        Public Property TempDirectory As String = IO.Path.GetTempPath()
    End Class

    ''' <summary>What a module declares for one of its books.</summary>
    Public Class CLS_BookStructure
        Public Property AssemblyName As String
        Public Property BookInfo As CLS_BookInfo
        Public Property Description As String
        Public Property Template As CLS_Template

        Public Sub New(AssemblyName As String, BookInfo As CLS_BookInfo, Description As String, Template As CLS_Template)
            Me.AssemblyName = AssemblyName : Me.BookInfo = BookInfo : Me.Description = Description : Me.Template = Template
        End Sub
    End Class

    ''' <summary>Books in the registry (dbCONF_BLOQ, dbMAESTRA) and their tables (dbENC/dbDET plus the book id unless named).</summary>
    Public Class CLS_Book
        Public Property ConnectionString As String

        Public Function GetId(BookName As String) As Integer
            Return CInt(If(Lookup(ConnectionString, Nothing, BookName, "cve_bloq"), 0))
        End Function

        Public Function GetBookId(BookName As String) As Integer
            Return GetId(BookName)
        End Function

        Public Function ChkifBookExists(BookName As String) As Boolean
            Return GetId(BookName) > 0
        End Function

        Public Function GetBookName(BookId As Integer) As String
            Return CStr(If(Lookup(ConnectionString, Nothing, BookId, "des_bloq"), ""))
        End Function

        ''' <summary>The entry of a book by name or id, or Nothing.</summary>
        Public Function GetBook(Book As Object) As CLS_BookInfo
            Return Use(ConnectionString, Nothing, Function(cn, tr)
                Dim b As DataRow = Resolve(cn, tr, Book)
                If b Is Nothing Then Return Nothing
                Return New CLS_BookInfo With {.Id = CInt(b("cve_bloq")), .Name = b("des_bloq").ToString, .TemplateId = CInt(b("cve_doc")),
                    .HeaderTableName = b("tab_enc").ToString, .DetailTableName = b("tab_det").ToString}
            End Function)
        End Function

        ''' <summary>Registers a book (tables dbENC/dbDET + id unless BookInfo names them); returns its id.</summary>
        Public Function Save(BookInfo As CLS_BookInfo) As Integer
            With BookInfo
                .Id = Use(ConnectionString, Nothing, Function(cn, tr)
                    Dim nId As Integer = CInt(Cmd(cn, tr, "INSERT INTO dbCONF_BLOQ (des_bloq, descripcion, fol_act, cve_doc, modulo, usuario) VALUES (@p0, @p1, @p2, @p3, @p4, @p5) RETURNING cve_bloq",
                        .Name, .Description, Math.Max(.ActualFolio, 1), .TemplateId, .ModuleName, If(.LastUser, PROCNASA.GLOBAL.gUsuario?.Login)).ExecuteScalar())
                    Cmd(cn, tr, "INSERT INTO dbMAESTRA (cve_bloq, tab_enc, tab_det) VALUES (@p0, @p1, @p2)", nId,
                        If(String.IsNullOrWhiteSpace(.HeaderTableName), "dbENC" & nId, .HeaderTableName), If(String.IsNullOrWhiteSpace(.DetailTableName), "dbDET" & nId, .DetailTableName)).ExecuteNonQuery()
                    Return nId
                End Function)
                Return .Id
            End With
        End Function

        ''' <summary>Makes the book's tables with the fixed columns and a column per template field (missing ones are added); returns 1.</summary>
        Public Function CreateNormalBookTables(BookInfo As CLS_BookInfo) As Integer
            Dim t As New CLS_Template With {.ConnectionString = ConnectionString}
            t.Load(BookInfo.TemplateId)
            MakeTables(BookInfo.Id, t.Fields)
            Return 1
        End Function

        Public Function CreateBookTablesOnlyFixedFields(BookId As Integer) As Boolean
            MakeTables(BookId, New CLS_Template_Field_Collection)
            Return True
        End Function

        ''' <summary>Installs the book of a structure: registers its template and entry when missing, then makes or completes its tables; returns its id.</summary>
        Public Function CreateBook(BookStructure As CLS_BookStructure) As Integer
            With BookStructure
                Dim b As CLS_BookInfo = GetBook(.BookInfo.Name)
                .Template.ConnectionString = ConnectionString
                If String.IsNullOrEmpty(.Template.Description) Then .Template.Description = .BookInfo.Name
                If b IsNot Nothing Then .Template.Id = b.TemplateId : .BookInfo.Id = b.Id
                .BookInfo.TemplateId = .Template.Save()
                If b Is Nothing Then Save(.BookInfo)
                MakeTables(.BookInfo.Id, .Template.Fields)
                Return .BookInfo.Id
            End With
        End Function

        Private Sub MakeTables(BookId As Integer, Fields As CLS_Template_Field_Collection)
            Use(ConnectionString, Nothing, Function(cn, tr)
                Dim b As DataRow = Resolve(cn, tr, BookId)
                Dim sql As New Text.StringBuilder
                sql.AppendFormat("CREATE TABLE IF NOT EXISTS {0} (cve_bloq int, num_doc int, fha_alta timestamp DEFAULT localtimestamp, fha_cambio timestamp, usuario citext, ultimousr citext, numdocpadre int, blqpadre int, cont_enc int);", b("tab_enc"))
                sql.AppendFormat("CREATE TABLE IF NOT EXISTS {0} (iddet int GENERATED BY DEFAULT AS IDENTITY PRIMARY KEY, cve_bloq int, num_doc int);", b("tab_det"))
                For Each f In Fields
                    Dim t As String = UCase(f.FieldType)
                    sql.AppendFormat("ALTER TABLE {0} ADD COLUMN IF NOT EXISTS {1} {2};", b(If(UCase(f.SectionType) = "D", "tab_det", "tab_enc")), Q(f.FieldName),
                        If(t = "NUMERO", "float" & If(IsNumeric(f.DefaultValue), " DEFAULT " & CDbl(f.DefaultValue).ToString(Globalization.CultureInfo.InvariantCulture), ""), If(t = "FECHA", "timestamp", If(t = "SINO", "smallint", "citext DEFAULT ''"))))
                Next
                Return Cmd(cn, tr, sql.ToString).ExecuteNonQuery()
            End Function)
        End Sub
    End Class

    ''' <summary>The rows of a book chosen by a WHERE text, to read, change, add to and write back.</summary>
    Public Class CLS_BookDataset
        Private ReadOnly m_ConnectionString As String
        Private ReadOnly m_Transaction As CLS_SqlCommandWithTransaction
        Private m_Book As DataRow

        Public Property HeaderTable As DataTable
        Public Property DetailTable As DataTable

        ''' <summary>Reads the header rows matching WhereSql (all when empty) and their detail rows.</summary>
        Public Sub New(Book As Object, WhereSql As String, Optional Transaction As CLS_SqlCommandWithTransaction = Nothing, Optional ConnectionString As String = Nothing)
            m_ConnectionString = ConnectionString : m_Transaction = Transaction
            Use(ConnectionString, Transaction, Function(cn, tr)
                m_Book = Resolve(cn, tr, Book)
                If m_Book Is Nothing Then Throw New Exception(String.Format("No existe el book [{0}].", Book))
                Dim sWhere As String = If(String.IsNullOrWhiteSpace(WhereSql), "", " WHERE " & WhereSql)
                HeaderTable = Fill(NewCommand("SELECT * FROM " & CStr(m_Book("tab_enc")) & sWhere, cn, tr))
                DetailTable = Fill(NewCommand(String.Format("SELECT * FROM {0} WHERE num_doc IN (SELECT num_doc FROM {1}{2})", m_Book("tab_det"), m_Book("tab_enc"), sWhere), cn, tr))
                For Each c As DataColumn In HeaderTable.Columns.Cast(Of DataColumn).Concat(DetailTable.Columns.Cast(Of DataColumn))
                    c.ReadOnly = False : c.AllowDBNull = True
                Next
                Return 0
            End Function)
        End Sub

        ''' <summary>Writes back added header rows (under their NUM_DOC or the next number), changed header rows and added detail rows.</summary>
        Public Sub Update(Optional Transaction As CLS_SqlCommandWithTransaction = Nothing)
            Use(m_ConnectionString, If(Transaction, m_Transaction), Function(cn, tr)
                For Each r As DataRow In HeaderTable.Rows
                    If r.RowState = DataRowState.Added Then
                        r("num_doc") = Insert(cn, tr, m_Book, Fields(r), Nothing, If(IsDBNull(r("num_doc")), 0, CInt(r("num_doc"))))
                    ElseIf r.RowState = DataRowState.Modified Then
                        BookDb.Update(cn, tr, m_Book, Fields(r), Nothing, CInt(r("num_doc", DataRowVersion.Original)))
                    End If
                Next
                For Each r As DataRow In DetailTable.Rows
                    If r.RowState = DataRowState.Added Then InsertDetail(cn, tr, m_Book, CInt(r("num_doc")), {Fields(r)})
                Next
                Return 0
            End Function)
            HeaderTable.AcceptChanges() : DetailTable.AcceptChanges()
        End Sub

        Private Shared Function Fields(Row As DataRow) As List(Of CLS_FieldValues)
            Return Row.Table.Columns.Cast(Of DataColumn).Select(Function(c) New CLS_FieldValues(c.ColumnName, Row(c))).ToList
        End Function
    End Class

End Namespace
