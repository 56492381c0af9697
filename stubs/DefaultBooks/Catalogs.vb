' Stands in for the host's DefaultBooks catalog books (clients, workers, suppliers, products, product-supplier, product-worker, employees): their eBook books on PostgreSQL.
Imports System.Reflection
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.DefaultBooks
Imports LORVAVEX.PROCNASA.DataAccess

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.DefaultBooks
    Public Class CLS_ClientInfo
        Public Property Id As Integer
        Public Property RFC As String
        Public Property RazonSocial As String
        Public Property CveCtaContable As String
    End Class
    Public Class CLS_SupplierInfo
        Public Property Id As Integer
        Public Property RFC As String
        Public Property RazonSocial As String
    End Class
    ''' <summary>Code is column Clave, BarCode column CodigoProducto.</summary>
    Public Class CLS_ProductInfo
        Public Property Id As Integer
        Public Property Code As String
        Public Property BarCode As String
        Public Property RFCProveedor As String
    End Class
    Public Class CLS_EmployeeInfo
        Public Property Id As Integer
        Public Property NumEmpleado As String
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.DefaultBooks
    ''' <summary>A catalog book read into Info objects: a set property filters on its column (Code = Clave, BarCode = CodigoProducto); Id is num_doc.</summary>
    Public MustInherit Class CLS_CatalogBook(Of T As New)
        Public Property ConnectionString As String
        Protected MustOverride ReadOnly Property BookName As String
        ''' <summary>The name and address columns the module writes into the client, supplier and worker books.</summary>
        Protected Shared ReadOnly AddressFields As String() = {"Nombre:TEXTO", "NombreComercial:TEXTO", "Calle:TEXTO", "NoExterior:TEXTO", "NoInterior:TEXTO", "Colonia:TEXTO",
            "Localidad:TEXTO", "Referencia:TEXTO", "Municipio:TEXTO", "Estado:TEXTO", "Pais:TEXTO", "CodigoPostal:TEXTO"}
        ''' <summary>The product columns the module writes into the product books.</summary>
        Protected Shared ReadOnly ProductFields As String() = {"Nombre:TEXTO", "Descripcion:TEXTO", "Medida:TEXTO", "ValorUnitario:NUMERO"}

        Private Shared Function Column(p As PropertyInfo) As String
            Return If(p.Name = "Code", "Clave", If(p.Name = "BarCode", "CodigoProducto", If(p.Name = "Id", "num_doc", p.Name)))
        End Function

        ''' <summary>The rows equal to Info in each property set on it; Nothing when the book is missing.</summary>
        Public Function FindBy(Info As T, Optional Transaction As CLS_SqlCommandWithTransaction = Nothing) As List(Of T)
            Return Use(ConnectionString, Transaction, Function(cn, tr)
                Dim b As DataRow = Resolve(cn, tr, BookName)
                If b Is Nothing Then Return Nothing
                Dim props = GetType(T).GetProperties, conds As New List(Of String), args As New List(Of Object)
                For Each p In props.Where(Function(x) x.GetValue(Info) IsNot Nothing AndAlso Not 0.Equals(x.GetValue(Info)))
                    conds.Add($"{Q(Column(p))} = @p{args.Count}") : args.Add(p.GetValue(Info))
                Next
                Dim dt As DataTable = Fill(Cmd(cn, tr, $"SELECT * FROM {b("tab_enc")}{If(conds.Count = 0, "", " WHERE " & String.Join(" AND ", conds))}", args.ToArray))
                Dim list As New List(Of T)
                For Each r As DataRow In dt.Rows
                    Dim o As New T
                    For Each p In props.Where(Function(x) dt.Columns.Contains(Column(x)) AndAlso Not IsDBNull(r(Column(x))))
                        p.SetValue(o, CompilerServices.Conversions.ChangeType(r(Column(p)), p.PropertyType))
                    Next
                    list.Add(o)
                Next
                Return list
            End Function)
        End Function
    End Class

    Partial Public Class Client
        Inherits CLS_CatalogBook(Of CLS_ClientInfo)
        Protected Overrides ReadOnly Property BookName As String = "eClient"
        Protected Overrides ReadOnly Property Fields As String() = AddressFields
        ''' <summary>The client of this RFC, or Nothing.</summary>
        Public Function GetClient(RFC As String) As CLS_ClientInfo
            Return FindBy(New CLS_ClientInfo With {.RFC = RFC})?.FirstOrDefault
        End Function
    End Class
    Public Class Trabajador
        Inherits CLS_CatalogBook(Of CLS_ClientInfo)
        Protected Overrides ReadOnly Property BookName As String = "eTrabajador"
        Protected Overrides ReadOnly Property Fields As String() = AddressFields
    End Class
    Public Class CLS_SupplierBAL
        Inherits CLS_CatalogBook(Of CLS_SupplierInfo)
        Protected Overrides ReadOnly Property BookName As String = "eSupplier"
        Protected Overrides ReadOnly Property Fields As String() = AddressFields
    End Class
    Public Class CLS_ProductBAL
        Inherits CLS_CatalogBook(Of CLS_ProductInfo)
        Protected Overrides ReadOnly Property BookName As String = "eProduct"
        Protected Overrides ReadOnly Property Fields As String() = ProductFields
        ''' <summary>The products whose Clave is one of Codes.</summary>
        Public Function FindByCodes(Codes As List(Of String)) As List(Of CLS_ProductInfo)
            Return If(FindBy(New CLS_ProductInfo), New List(Of CLS_ProductInfo)).Where(Function(p) Codes.Contains(p.Code, StringComparer.OrdinalIgnoreCase)).ToList
        End Function
    End Class
    Public Class CLS_ProductSupplier
        Inherits CLS_CatalogBook(Of CLS_ProductInfo)
        Protected Overrides ReadOnly Property BookName As String = "eProductSupplier"
        Protected Overrides ReadOnly Property Fields As String() = ProductFields.Append("RazonSocialProveedor:TEXTO").ToArray
    End Class
    Public Class CLS_ProductTrabajadorBAL
        Inherits CLS_CatalogBook(Of CLS_ProductInfo)
        Protected Overrides ReadOnly Property BookName As String = "eProductTrabajador"
        Protected Overrides ReadOnly Property Fields As String() = ProductFields
    End Class
    Public Class CLS_EmployeeBAL
        Inherits CLS_CatalogBook(Of CLS_EmployeeInfo)
        Protected Overrides ReadOnly Property BookName As String = "eEmployee"
        Protected Overrides ReadOnly Property Fields As String() = {"Nombre:TEXTO", "RFC:TEXTO", "Curp:TEXTO", "Departamento:TEXTO", "Puesto:TEXTO", "Antiguedad:TEXTO",
            "NumSeguridadSocial:TEXTO", "RiesgoPuesto:TEXTO", "TipoRegimen:TEXTO", "TipoJornada:TEXTO", "TipoContrato:TEXTO", "Sindicalizado:TEXTO", "FechaInicioRelLaboral:FECHA",
            "PeriodicidadPago:TEXTO", "SalarioBaseCotApor:TEXTO", "SalarioDiarioIntegrado:TEXTO", "CuentaBancaria:TEXTO", "Banco:TEXTO", "ClaveEntFed:TEXTO", "RFCEmpresa:TEXTO",
            "RazonSocial:TEXTO", "MetodoDePago:TEXTO", "EstatusMigracionEspirit:NUMERO", "RegistroPatronal:TEXTO"}
        ''' <summary>The employee of this number, or Nothing.</summary>
        Public Function GetEmployeeByNumEmpleado(NumEmpleado As String) As CLS_EmployeeInfo
            Return FindBy(New CLS_EmployeeInfo With {.NumEmpleado = NumEmpleado})?.FirstOrDefault
        End Function
    End Class
End Namespace
