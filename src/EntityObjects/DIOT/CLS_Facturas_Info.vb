' Holds one invoice record as a mutable property bag of twenty-one values, each property wrapping
' its own private field without validation or conversion. The nested FieldNames class gives the
' string name of every property. Alongside the shared Clave, Patente, Pedimento and
' SeccionAduanera keys, it carries the invoice date, number, terms and currency, two amounts, and
' the supplier's identity and address, ending with FechaPagoReal.
Namespace EntityObjects.DIOT
Public Class CLS_Facturas_Info
#Region "Declaraciones"
    ''' <summary>
    ''' Id maps to the name "Num_Doc" in FieldNames.
    ''' </summary>
    Private _Id As Int32

    Private _Clave As String
    Private _Patente As String
    Private _Pedimento As String
    Private _SeccionAduanera As String
    ''' <summary>
    ''' FechaFacturacion and FechaPagoReal are Date values and never Nothing; an unset one reads as
    ''' Date.MinValue, 1/1/0001.
    ''' </summary>
    Private _FechaFacturacion As Date
    ''' <summary>
    ''' NumeroFactura is text, so invoice numbers containing letters or leading zeros keep their
    ''' exact form.
    ''' </summary>
    Private _NumeroFactura As String
    Private _TerminoFacturacion As String
    Private _MonedaFacturacion As String
    ''' <summary>
    ''' Both amounts are independent Doubles. Nothing here derives one from the other or checks them
    ''' against MonedaFacturacion, so keeping them consistent falls to whoever fills the record.
    ''' Compare them with a tolerance, since a Double sum such as 0.1 + 0.2 is 0.30000000000000004.
    ''' </summary>
    Private _ValorDolares As Double
    Private _ValorMonedaExtranjera As Double
    Private _PaisFacturacion As String
    Private _EntidadFedFacturacion As String
    Private _IndentFiscalProveedor As String
    Private _ProveedorMercancia As String
    Private _CalleProveedor As String
    Private _NumInteriorProveedor As String
    Private _NumExteriorProveedor As String
    ''' <summary>
    ''' CpProveedor is a String, so a postal code such as 01000 keeps its leading zero.
    ''' </summary>
    Private _CpProveedor As String
    ''' <summary>
    ''' MunicipioProveedor is spelled this way here, while the recipient class uses
    ''' MunicpioDestinatario. Each FieldNames string follows its own class's spelling.
    ''' </summary>
    Private _MunicipioProveedor As String
    Private _FechaPagoReal As Date
#End Region 'End Region

#Region "Propiedades"

    Public Property Id() As Int32
        Get
            Return _Id
        End Get
        Set(ByVal value As Int32)
            _Id = value
        End Set
    End Property

#Region "Propiedades de las Entradas de Pedimentos"

    Public Property Clave() As String
        Get
            Return _Clave
        End Get
        Set(ByVal value As String)
            _Clave = value
        End Set
    End Property

    Public Property Patente() As String
        Get
            Return _Patente
        End Get
        Set(ByVal value As String)
            _Patente = value
        End Set
    End Property

    Public Property Pedimento() As String
        Get
            Return _Pedimento
        End Get
        Set(ByVal value As String)
            _Pedimento = value
        End Set
    End Property

    Public Property SeccionAduanera() As String
        Get
            Return _SeccionAduanera
        End Get
        Set(ByVal value As String)
            _SeccionAduanera = value
        End Set
    End Property

    Public Property FechaFacturacion() As Date
        Get
            Return _FechaFacturacion
        End Get
        Set(ByVal value As Date)
            _FechaFacturacion = value
        End Set
    End Property

    Public Property NumeroFactura() As String
        Get
            Return _NumeroFactura
        End Get
        Set(ByVal value As String)
            _NumeroFactura = value
        End Set
    End Property

    Public Property TerminoFacturacion() As String
        Get
            Return _TerminoFacturacion
        End Get
        Set(ByVal value As String)
            _TerminoFacturacion = value
        End Set
    End Property

    Public Property MonedaFacturacion() As String
        Get
            Return _MonedaFacturacion
        End Get
        Set(ByVal value As String)
            _MonedaFacturacion = value
        End Set
    End Property

    Public Property ValorDolares() As Double
        Get
            Return _ValorDolares
        End Get
        Set(ByVal value As Double)
            _ValorDolares = value
        End Set
    End Property

    Public Property ValorMonedaExtranjera() As Double
        Get
            Return _ValorMonedaExtranjera
        End Get
        Set(ByVal value As Double)
            _ValorMonedaExtranjera = value
        End Set
    End Property

    Public Property PaisFacturacion() As String
        Get
            Return _PaisFacturacion
        End Get
        Set(ByVal value As String)
            _PaisFacturacion = value
        End Set
    End Property

    Public Property EntidadFedFacturacion() As String
        Get
            Return _EntidadFedFacturacion
        End Get
        Set(ByVal value As String)
            _EntidadFedFacturacion = value
        End Set
    End Property

    Public Property IndentFiscalProveedor() As String
        Get
            Return _IndentFiscalProveedor
        End Get
        Set(ByVal value As String)
            _IndentFiscalProveedor = value
        End Set
    End Property

    Public Property ProveedorMercancia() As String
        Get
            Return _ProveedorMercancia
        End Get
        Set(ByVal value As String)
            _ProveedorMercancia = value
        End Set
    End Property

    Public Property CalleProveedor() As String
        Get
            Return _CalleProveedor
        End Get
        Set(ByVal value As String)
            _CalleProveedor = value
        End Set
    End Property

    Public Property NumInteriorProveedor() As String
        Get
            Return _NumInteriorProveedor
        End Get
        Set(ByVal value As String)
            _NumInteriorProveedor = value
        End Set
    End Property

    Public Property NumExteriorProveedor() As String
        Get
            Return _NumExteriorProveedor
        End Get
        Set(ByVal value As String)
            _NumExteriorProveedor = value
        End Set
    End Property

    Public Property CpProveedor() As String
        Get
            Return _CpProveedor
        End Get
        Set(ByVal value As String)
            _CpProveedor = value
        End Set
    End Property

    Public Property MunicipioProveedor() As String
        Get
            Return _MunicipioProveedor
        End Get
        Set(ByVal value As String)
            _MunicipioProveedor = value
        End Set
    End Property

    Public Property FechaPagoReal() As Date
        Get
            Return _FechaPagoReal
        End Get
        Set(ByVal value As Date)
            _FechaPagoReal = value
        End Set
    End Property

#End Region

#End Region 'End Region

#Region "Clase"
    ''' <summary>
    ''' Constants equal the property names except Id, which is "Num_Doc". Const values are inlined
    ''' into callers at compile time, so changing one needs those callers rebuilt.
    ''' </summary>
    Public Class FieldNames

        Public Const Id As String = "Num_Doc"

#Region "Informacion de las entradas"

        Public Const Clave As String = "Clave"
        Public Const Patente As String = "Patente"
        Public Const Pedimento As String = "Pedimento"
        Public Const SeccionAduanera As String = "SeccionAduanera"
        Public Const FechaFacturacion As String = "FechaFacturacion"
        Public Const NumeroFactura As String = "NumeroFactura"
        Public Const TerminoFacturacion As String = "TerminoFacturacion"
        Public Const MonedaFacturacion As String = "MonedaFacturacion"
        Public Const ValorDolares As String = "ValorDolares"
        Public Const ValorMonedaExtranjera As String = "ValorMonedaExtranjera"
        Public Const PaisFacturacion As String = "PaisFacturacion"
        Public Const EntidadFedFacturacion As String = "EntidadFedFacturacion"
        Public Const IndentFiscalProveedor As String = "IndentFiscalProveedor"
        Public Const ProveedorMercancia As String = "ProveedorMercancia"
        Public Const CalleProveedor As String = "CalleProveedor"
        Public Const NumInteriorProveedor As String = "NumInteriorProveedor"
        Public Const NumExteriorProveedor As String = "NumExteriorProveedor"
        Public Const CpProveedor As String = "CpProveedor"
        Public Const MunicipioProveedor As String = "MunicipioProveedor"
        ''' <summary>
        ''' Final constant. A property added above gets a name here only if a matching constant is
        ''' added by hand.
        ''' </summary>
        Public Const FechaPagoReal As String = "FechaPagoReal"

#End Region

    End Class
#End Region

End Class
End Namespace
