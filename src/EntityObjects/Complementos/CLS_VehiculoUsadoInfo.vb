' Holds one vehicle record as settable values: MontoAdquisicion, MontoEnajenacion and Valor as
' Decimal, identifying text such as ClaveVehicular, Marca, Modelo, NumeroMotor, NumeroSerie and
' NIV, three Integer operation ids, and the Aduana values. Defaults come from field initialisers
' rather than from the constructor, which is empty. The Fields class supplies a key string for
' every property, mostly in lower camel case.
Namespace EntityObjects.Complementos
Public Class CLS_VehiculoUsadoInfo

    Private _ID As Integer = 0
    Public Property Id() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as the text 1.0 on every new instance, so a record that never sets Version still
    ''' reports 1.0; compare the Double version in CLS_ValesDeDespensa_Info.
    ''' </summary>
    Private _version As String = "1.0"
    Public Property Version() As String
        Get
            Return _version
        End Get
        Set(ByVal value As String)
            _version = value
        End Set
    End Property
    ''' <summary>
    ''' A Decimal, so amounts are exact to the cent: 0.10 plus 0.20 gives exactly 0.30, unlike the
    ''' Double amounts in CLS_ValesDeDespensa_Info.
    ''' </summary>
    Private _montoAdquisicion As Decimal = 0
    Public Property MontoAdquisicion() As Decimal
        Get
            Return _montoAdquisicion
        End Get
        Set(ByVal value As Decimal)
            _montoAdquisicion = value
        End Set
    End Property
    Private _montoEnajenacion As Decimal = 0
    Public Property MontoEnajenacion() As Decimal
        Get
            Return _montoEnajenacion
        End Get
        Set(ByVal value As Decimal)
            _montoEnajenacion = value
        End Set
    End Property
    Private _claveVehicular As String = String.Empty
    Public Property ClaveVehicular() As String
        Get
            Return _claveVehicular
        End Get
        Set(ByVal value As String)
            _claveVehicular = value
        End Set
    End Property
    Private _marca As String = String.Empty
    Public Property Marca() As String
        Get
            Return _marca
        End Get
        Set(ByVal value As String)
            _marca = value
        End Set
    End Property
    Private _tipo As String = String.Empty
    Public Property Tipo() As String
        Get
            Return _tipo
        End Get
        Set(ByVal value As String)
            _tipo = value
        End Set
    End Property
    Private _modelo As String = String.Empty
    Public Property Modelo() As String
        Get
            Return _modelo
        End Get
        Set(ByVal value As String)
            _modelo = value
        End Set
    End Property
    Private _numeroMotor As String = String.Empty
    Public Property NumeroMotor() As String
        Get
            Return _numeroMotor
        End Get
        Set(ByVal value As String)
            _numeroMotor = value
        End Set
    End Property
    Private _numeroSerie As String = String.Empty
    Public Property NumeroSerie() As String
        Get
            Return _numeroSerie
        End Get
        Set(ByVal value As String)
            _numeroSerie = value
        End Set
    End Property
    Private _niv As String = String.Empty
    Public Property NIV() As String
        Get
            Return _niv
        End Get
        Set(ByVal value As String)
            _niv = value
        End Set
    End Property
    Private _valor As Decimal = 0
    Public Property Valor() As Decimal
        Get
            Return _valor
        End Get
        Set(ByVal value As Decimal)
            _valor = value
        End Set
    End Property
    Private _OperacionId As Integer = 0
    Public Property OperacionId() As Integer
        Get
            Return _OperacionId
        End Get
        Set(ByVal value As Integer)
            _OperacionId = value
        End Set
    End Property
    ''' <summary>
    ''' OperacionId, OperacionBookId and OperacionGenericId all start at 0 and are independent;
    ''' nothing here ties one to another.
    ''' </summary>
    Private _OperacionBookId As Integer = 0
    Public Property OperacionBookId() As Integer
        Get
            Return _OperacionBookId
        End Get
        Set(ByVal value As Integer)
            _OperacionBookId = value
        End Set
    End Property
    Private _OperacionGenericId As Integer = 0
    Public Property OperacionGenericId() As Integer
        Get
            Return _OperacionGenericId
        End Get
        Set(ByVal value As Integer)
            _OperacionGenericId = value
        End Set
    End Property
    Private _aduanaNumero As String = String.Empty
    Public Property AduanaNumero() As String
        Get
            Return _aduanaNumero
        End Get
        Set(ByVal value As String)
            _aduanaNumero = value
        End Set
    End Property
    ''' <summary>
    ''' Now() runs in the initialiser once for each instance, so an unset AduanaFecha holds the
    ''' moment the object was created rather than an empty date. Two records built seconds apart get
    ''' different defaults, and an unset date cannot be told from one assigned at that moment.
    ''' </summary>
    Private _aduanaFecha As Date = Now()
    Public Property AduanaFecha() As Date
        Get
            Return _aduanaFecha
        End Get
        Set(ByVal value As Date)
            _aduanaFecha = value
        End Set
    End Property
    Private _aduana As String = String.Empty
    Public Property Aduana() As String
        Get
            Return _aduana
        End Get
        Set(ByVal value As String)
            _aduana = value
        End Set
    End Property

    ''' <summary>
    ''' These keys mostly differ in case from the property names, for example montoAdquisicion for
    ''' MontoAdquisicion. NoMotor and NoSerie are the constant names for NumeroMotor and
    ''' NumeroSerie, whose keys are numeroMotor and numeroSerie, so code matching keys to properties
    ''' must allow for both differences.
    ''' </summary>
    Public Class Fields
        Public Const ID As String = "NUM_DOC"
        Public Const Version As String = "Version"
        Public Const MontoAdquisicion As String = "montoAdquisicion"
        Public Const MontoEnajenacion As String = "montoEnajenacion"
        Public Const ClaveVehicular As String = "claveVehicular"
        Public Const Marca As String = "marca"
        Public Const Tipo As String = "tipo"
        Public Const Modelo As String = "modelo"
        Public Const NoMotor As String = "numeroMotor"
        Public Const NoSerie As String = "numeroSerie"
        Public Const NIV As String = "NIV"
        Public Const Valor As String = "valor"
        Public Const OperacionId As String = "OperacionId"
        Public Const OperacionBookId As String = "OperacionBookId"
        Public Const OperacionGenericId As String = "OperacionGenericId"
        Public Const AduanaNumero As String = "aduanaNumero"
        Public Const AduanaFecha As String = "aduanaFecha"
        Public Const Aduana As String = "aduana"
    End Class

    ''' <summary>
    ''' Left empty because the field initialisers above already run for every instance before this
    ''' body executes.
    ''' </summary>
    Sub New()

    End Sub
End Class
End Namespace
