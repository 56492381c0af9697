' Holds one record as a mutable object whose private fields are exposed one-to-one through
' pass-through properties, with a nested FieldNames class giving a string name for each. It
' mirrors CLS_CuentasAduanerasGarantiaPedimento_Info, with four differences: it adds Fraccion and
' SecuenciaFraccion, stores InstitucionEmisora and NumeroCuenta as text, and has no TipoCuenta.
' Nothing checks or converts input, so an object can be filled in any order, and unset values keep
' their type defaults.
Namespace EntityObjects.DIOT
Public Class CLS_CuentasAduanerasGarantia_Info

#Region "Variables Privadas"
    Private _Id As Integer
    Private _Clave As String
    Private _Patente As String
    Private _Pedimento As String
    Private _SeccionAduanera As String
    ''' <summary>
    ''' Fraccion is text and SecuenciaFraccion is a Double. They live in separate fields, and
    ''' nothing checks that they agree with each other.
    ''' </summary>
    Private _Fraccion As String
    Private _SecuenciaFraccion As Double
    ''' <summary>
    ''' Held as String here, so leading zeros and non-digit characters survive, unlike the Double
    ''' fields of the same name in the other customs class.
    ''' </summary>
    Private _InstitucionEmisora As String
    Private _NumeroCuenta As String
    Private _FolioConstancia As String
    ''' <summary>
    ''' Holds Date.MinValue until a caller assigns a date.
    ''' </summary>
    Private _FechaConstancia As Date
    Private _ClaveGarantia As Double
    Private _ValorUnitarioTitulo As Double
    Private _TotalGarantia As Double
    Private _CantidadUnidadesMedida As Double
    Private _TitulosAsignados As Double
    Private _FechaPagoReal As Date
#End Region

#Region "Campos"
    ''' <summary>
    ''' Every constant except Id repeats its property's name, while Id maps to Num_Doc.
    ''' </summary>
    Public Class FieldNames
        Public Const Id As String = "Num_Doc"
        Public Const Clave As String = "Clave"
        Public Const Patente As String = "Patente"
        Public Const Pedimento As String = "Pedimento"
        Public Const SeccionAduanera As String = "SeccionAduanera"
        Public Const Fraccion As String = "Fraccion"
        Public Const SecuenciaFraccion As String = "SecuenciaFraccion"
        Public Const InstitucionEmisora As String = "InstitucionEmisora"
        Public Const NumeroCuenta As String = "NumeroCuenta"
        Public Const FolioConstancia As String = "FolioConstancia"
        Public Const FechaConstancia As String = "FechaConstancia"
        Public Const ClaveGarantia As String = "ClaveGarantia"
        Public Const ValorUnitarioTitulo As String = "ValorUnitarioTitulo"
        Public Const TotalGarantia As String = "TotalGarantia"
        ''' <summary>
        ''' This matches the property CantidadUnidadesMedida, not the shorter CantidadUnidades used
        ''' by the other customs class, so code that handles both classes must use each class's own
        ''' constant.
        ''' </summary>
        Public Const CantidadUnidadesMedida As String = "CantidadUnidadesMedida"
        Public Const TitulosAsignados As String = "TitulosAsignados"
        Public Const FechaPagoReal As String = "FechaPagoReal"
    End Class
#End Region

#Region "Propiedades"
    ''' <summary>
    ''' The getter and setter pass the backing field through unchanged, so zero or negative ids are
    ''' stored as given.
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
    Public Property Fraccion() As String
        Get
            Return _Fraccion
        End Get
        Set(ByVal value As String)
            _Fraccion = value
        End Set
    End Property

    ''' <summary>
    ''' A Double, so fractional or negative values are kept as set, since nothing rounds or rejects
    ''' them.
    ''' </summary>
    Public Property SecuenciaFraccion() As Double
        Get
            Return _SecuenciaFraccion
        End Get
        Set(ByVal value As Double)
            _SecuenciaFraccion = value
        End Set
    End Property

    Public Property InstitucionEmisora() As String
        Get
            Return _InstitucionEmisora
        End Get
        Set(ByVal value As String)
            _InstitucionEmisora = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the text exactly as given and returns Nothing if never set.
    ''' </summary>
    Public Property NumeroCuenta() As String
        Get
            Return _NumeroCuenta
        End Get
        Set(ByVal value As String)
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
    ''' Accepts any Double, including zero or negative amounts, with no link to TitulosAsignados or
    ''' TotalGarantia.
    ''' </summary>
    Public Property CantidadUnidadesMedida() As Double
        Get
            Return _CantidadUnidadesMedida
        End Get
        Set(ByVal value As Double)
            _CantidadUnidadesMedida = value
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
