' Holds one record as a mutable object. Each value sits in a private field that a public property
' reads and writes with no checks or conversion. A nested FieldNames class carries a string name
' for each value. The only link between a property and its FieldNames string is matching spelling,
' so renaming one side leaves the other untouched. No member runs logic, so values can be set in
' any order, and an unset value keeps its type's default.
Namespace EntityObjects.DIOT
Public Class CLS_CuentasAduanerasGarantiaPedimento_Info

#Region "Variables Privadas"
    ''' <summary>
    ''' Unset, this is 0, the Integer default.
    ''' </summary>
    Private _Id As Integer
    ''' <summary>
    ''' String fields start as Nothing until a caller sets them, and the properties pass Nothing
    ''' through unchanged.
    ''' </summary>
    Private _Clave As String
    Private _Patente As String
    Private _Pedimento As String
    Private _SeccionAduanera As String
    ''' <summary>
    ''' Held as Double, so a value parsed from text loses any leading zeros, and whole numbers above
    ''' 2^53 may not be exact.
    ''' </summary>
    Private _InstitucionEmisora As Double
    Private _NumeroCuenta As Double
    Private _FolioConstancia As String
    ''' <summary>
    ''' Date fields hold Date.MinValue when never set, so a caller cannot tell an unset date from
    ''' that value.
    ''' </summary>
    Private _FechaConstancia As Date
    Private _TipoCuenta As Double
    Private _ClaveGarantia As Double
    Private _ValorUnitarioTitulo As Double
    Private _TotalGarantia As Double
    Private _CantidadUnidades As Double
    Private _TitulosAsignados As Double
    Private _FechaPagoReal As Date
#End Region

#Region "Campos"
    ''' <summary>
    ''' Holds one column-name constant per property, reachable without an instance through the class
    ''' name.
    ''' </summary>
    Public Class FieldNames
        ''' <summary>
        ''' The Id property pairs with the name Num_Doc, not Id, so any lookup by this constant uses
        ''' that string.
        ''' </summary>
        Public Const Id As String = "Num_Doc"
        Public Const Clave As String = "Clave"
        Public Const Patente As String = "Patente"
        Public Const Pedimento As String = "Pedimento"
        Public Const SeccionAduanera As String = "SeccionAduanera"
        Public Const InstitucionEmisora As String = "InstitucionEmisora"
        Public Const NumeroCuenta As String = "NumeroCuenta"
        Public Const FolioConstancia As String = "FolioConstancia"
        Public Const FechaConstancia As String = "FechaConstancia"
        Public Const TipoCuenta As String = "TipoCuenta"
        Public Const ClaveGarantia As String = "ClaveGarantia"
        Public Const ValorUnitarioTitulo As String = "ValorUnitarioTitulo"
        Public Const TotalGarantia As String = "TotalGarantia"
        Public Const CantidadUnidades As String = "CantidadUnidades"
        Public Const TitulosAsignados As String = "TitulosAsignados"
        Public Const FechaPagoReal As String = "FechaPagoReal"
    End Class
#End Region

#Region "Propiedades"
    ''' <summary>
    ''' Like every property here, the getter and setter pass the backing field straight through, so
    ''' zero or negative ids are accepted as given.
    ''' </summary>
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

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
    ''' <summary>
    ''' InstitucionEmisora and NumeroCuenta are Double in this class, while
    ''' CLS_CuentasAduanerasGarantia_Info types them as String, so copying values between the two
    ''' needs a conversion.
    ''' </summary>
    Public Property InstitucionEmisora() As Double
        Get
            Return _InstitucionEmisora
        End Get
        Set(ByVal value As Double)
            _InstitucionEmisora = value
        End Set
    End Property
    Public Property NumeroCuenta() As Double
        Get
            Return _NumeroCuenta
        End Get
        Set(ByVal value As Double)
            _NumeroCuenta = value
        End Set
    End Property
    Public Property FolioConstancia() As String
        Get
            Return _FolioConstancia
        End Get
        Set(ByVal value As String)
            _FolioConstancia = value
        End Set
    End Property
    Public Property FechaConstancia() As Date
        Get
            Return _FechaConstancia
        End Get
        Set(ByVal value As Date)
            _FechaConstancia = value
        End Set
    End Property

    ''' <summary>
    ''' TipoCuenta exists only in this class and has no counterpart in
    ''' CLS_CuentasAduanerasGarantia_Info.
    ''' </summary>
    Public Property TipoCuenta() As Double
        Get
            Return _TipoCuenta
        End Get
        Set(ByVal value As Double)
            _TipoCuenta = value
        End Set
    End Property

    Public Property ClaveGarantia() As Double
        Get
            Return _ClaveGarantia
        End Get
        Set(ByVal value As Double)
            _ClaveGarantia = value
        End Set
    End Property

    Public Property ValorUnitarioTitulo() As Double
        Get
            Return _ValorUnitarioTitulo
        End Get
        Set(ByVal value As Double)
            _ValorUnitarioTitulo = value
        End Set
    End Property

    Public Property TotalGarantia() As Double
        Get
            Return _TotalGarantia
        End Get
        Set(ByVal value As Double)
            _TotalGarantia = value
        End Set
    End Property

    ''' <summary>
    ''' Named CantidadUnidades here, with a matching FieldNames string, while the other customs
    ''' class names its counterpart CantidadUnidadesMedida.
    ''' </summary>
    Public Property CantidadUnidades() As Double
        Get
            Return _CantidadUnidades
        End Get
        Set(ByVal value As Double)
            _CantidadUnidades = value
        End Set
    End Property

    Public Property TitulosAsignados() As Double
        Get
            Return _TitulosAsignados
        End Get
        Set(ByVal value As Double)
            _TitulosAsignados = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Date.MinValue if never assigned.
    ''' </summary>
    Public Property FechaPagoReal() As Date
        Get
            Return _FechaPagoReal
        End Get
        Set(ByVal value As Date)
            _FechaPagoReal = value
        End Set
    End Property

#End Region

End Class
End Namespace
