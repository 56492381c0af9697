' Stands in for the host's DefaultBooks catalog books at install time (eBook DefaultBooks): their book structures, integrator configurations and indexes.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.DefaultBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks
Imports LORVAVEX.PROCNASA.DataAccess

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.DefaultBooks
    Partial Public MustInherit Class CLS_CatalogBook(Of T As New)
        ''' <summary>The book: a text column per property of its Info class (Code is Clave, BarCode CodigoProducto) plus Fields ("Name:TYPE").</summary>
        Public Function GetBookStructure(AssemblyName As String) As CLS_BookStructure
            Dim fields As New CLS_Template_Field_Collection
            For Each f In GetType(T).GetProperties.Where(Function(p) p.Name <> "Id").Select(Function(p) Column(p) & ":TEXTO").Concat(Me.Fields)
                fields.Add(New CLS_Template_Fields With {.FieldName = f.Split(":"c)(0), .Description = f.Split(":"c)(0), .FieldType = f.Split(":"c)(1), .Length = 255, .SectionType = "E"})
            Next
            Return New CLS_BookStructure(AssemblyName, New CLS_BookInfo With {.Name = BookName, .Description = BookName}, BookName,
                                         New CLS_Template With {.Description = BookName, .Fields = fields, .Version = "1.0.0.0"})
        End Function

        ''' <summary>Further columns the module's SQL reads.</summary>
        Protected Overridable ReadOnly Property Fields As String() = {"Nombre:TEXTO"}

        ''' <summary>The integrator configuration of the book (eIntegrador and the book name without its "e"), made when missing.</summary>
        Public Function GetOrCreateDefaultIntegrador() As CLS_IntegradorConfigInfo
            Dim bal As New InternalBooks.CLS_IntegradorConfigBAL With {.ConnectionString = ConnectionString}
            Dim info As CLS_IntegradorConfigInfo = bal.GetEntityObject("eIntegrador" & BookName.Substring(1))
            If info Is Nothing Then info = New CLS_IntegradorConfigInfo With {.Name = "eIntegrador" & BookName.Substring(1)} : HostRegistry.Store(ConnectionString, info)
            Return info
        End Function
    End Class

    Partial Public Class Client
        Public Function GetClientsBookStructure(AssemblyName As String) As CLS_BookStructure
            Return GetBookStructure(AssemblyName)
        End Function
    End Class

    Partial Public Class CLS_EmployeeBAL
        Public Function GetEmployeeBookStructure(AssemblyName As String) As CLS_BookStructure
            Return GetBookStructure(AssemblyName)
        End Function
    End Class

    ''' <summary>The employees of the end user (book eEndUserEmployee).</summary>
    Public Class CLS_EndUserEmployeeBAL
        Inherits CLS_CatalogBook(Of CLS_EmployeeInfo)
        Protected Overrides ReadOnly Property BookName As String = "eEndUserEmployee"
        Public Function GetEndUserEmployeeBookStructure(AssemblyName As String) As CLS_BookStructure
            Return GetBookStructure(AssemblyName)
        End Function
    End Class

    Partial Public Class CLS_ProductBAL
        ''' <summary>Indexes the products book on NUM_DOC and Clave.</summary>
        Public Sub CreateIndexProductosNUM_DOCAndClave(ConnectionString As String)
            Dim table As String = New CLS_MAESTRA With {.ConnectionString = ConnectionString}.GetHeaderTableName(BookName)
            SqlHelper.ExecuteNonQuery($"CREATE INDEX IF NOT EXISTS ix_{table}_num_doc_clave ON {table} (num_doc, clave)", ConnectionString)
        End Sub
    End Class

    Partial Public Class CLS_ProductSupplier
        ''' <summary>The host drops a unique key of the book here; the stand-in's books have no such key.</summary>
        Public Sub AltergProductSupplier()
        End Sub
    End Class
End Namespace
