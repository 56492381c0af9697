' Holds one document entry as plain settable values: identifiers such as IdDocumento, Serie and
' Folio, text amounts such as ImpSaldoAnt, ImpPagado and ImpSaldoInsoluto, the Propina values and
' GranTotal, and a single Decimal, TipoCambioFactura. CLS_Pago collects instances of this class in
' its Documentos list. The nested Fields class gives the key string for each stored value. The
' constructor puts almost every value into a known empty state before any caller assigns it.
Namespace EntityObjects.Complementos
Public Class CLS_DoctoRelacionado

    ''' <summary>
    ''' Key strings for the stored values, one for each property except TipoCambioFactura, which has
    ''' none. Each key equals its property name except ID, whose key is NUM_DOC; the other Fields
    ''' classes in this namespace use the same key for Id.
    ''' </summary>
    Public Class Fields
        Public Const ID As String = "NUM_DOC"
        Public Const IdDocumento As String = "IdDocumento"
        Public Const Serie As String = "Serie"
        Public Const Folio As String = "Folio"
        Public Const MonedaDR As String = "MonedaDR"
        Public Const TipoCambioDR As String = "TipoCambioDR"
        Public Const MetodoDePagoDR As String = "MetodoDePagoDR"
        Public Const NumParcialidad As String = "NumParcialidad"
        Public Const ImpSaldoAnt As String = "ImpSaldoAnt"
        Public Const ImpPagado As String = "ImpPagado"
        Public Const ImpSaldoInsoluto As String = "ImpSaldoInsoluto"
        Public Const OperacionId As String = "OperacionId"
        Public Const NoControl As String = "NoControl"
        Public Const ResidenciaFiscal As String = "ResidenciaFiscal"
        Public Const NumRegIdTrib As String = "NumRegIdTrib"
        Public Const PropinaAnt As String = "PropinaAnt"
        Public Const PropinaPagada As String = "PropinaPagada"
        Public Const PropinaInsoluto As String = "PropinaInsoluto"
        Public Const GranTotal As String = "GranTotal"

    End Class
    ''' <summary>
    ''' Starts at 0 from the constructor; its key in Fields is NUM_DOC, not Id.
    ''' </summary>
    Private _ID As Integer
    Public Property Id() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property

    Private _IdDocumento As String
    Public Property IdDocumento() As String
        Get
            Return _IdDocumento
        End Get
        Set(ByVal value As String)
            _IdDocumento = value
        End Set
    End Property

    Private _Serie As String
    Public Property Serie() As String
        Get
            Return _Serie
        End Get
        Set(ByVal value As String)
            _Serie = value
        End Set
    End Property

    Private _Folio As String
    Public Property Folio() As String
        Get
            Return _Folio
        End Get
        Set(ByVal value As String)
            _Folio = value
        End Set
    End Property

    Private _MonedaDR As String
    Public Property MonedaDR() As String
        Get
            Return _MonedaDR
        End Get
        Set(ByVal value As String)
            _MonedaDR = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as text, like every amount-style value here except TipoCambioFactura. Nothing in the
    ''' class parses or checks the format, so whatever string is set is returned unchanged, and a
    ''' new instance returns an empty string.
    ''' </summary>
    Private _TipoCambioDR As String
    Public Property TipoCambioDR() As String
        Get
            Return _TipoCambioDR
        End Get
        Set(ByVal value As String)
            _TipoCambioDR = value
        End Set
    End Property

    Private _MetodoDePagoDR As String
    Public Property MetodoDePagoDR() As String
        Get
            Return _MetodoDePagoDR
        End Get
        Set(ByVal value As String)
            _MetodoDePagoDR = value
        End Set
    End Property

    Private _NumParcialidad As String
    Public Property NumParcialidad() As String
        Get
            Return _NumParcialidad
        End Get
        Set(ByVal value As String)
            _NumParcialidad = value
        End Set
    End Property

    ''' <summary>
    ''' ImpSaldoAnt, ImpPagado and ImpSaldoInsoluto are independent strings. The class neither
    ''' computes one from the others nor checks that they agree, so setting ImpSaldoAnt to 500 and
    ''' ImpPagado to 200 leaves ImpSaldoInsoluto at whatever was last assigned, not 300.
    ''' </summary>
    Private _ImpSaldoAnt As String
    Public Property ImpSaldoAnt() As String
        Get
            Return _ImpSaldoAnt
        End Get
        Set(ByVal value As String)
            _ImpSaldoAnt = value
        End Set
    End Property

    Private _ImpPagado As String
    Public Property ImpPagado() As String
        Get
            Return _ImpPagado
        End Get
        Set(ByVal value As String)
            _ImpPagado = value
        End Set
    End Property

    Private _ImpSaldoInsoluto As String
    Public Property ImpSaldoInsoluto() As String
        Get
            Return _ImpSaldoInsoluto
        End Get
        Set(ByVal value As String)
            _ImpSaldoInsoluto = value
        End Set
    End Property

    ''' <summary>
    ''' Has the same name and Integer type as OperacionId in the other entity classes of this
    ''' namespace; the constructor sets it to 0 and nothing else here changes it.
    ''' </summary>
    Private _OperacionId As Integer
    Public Property OperacionId() As Integer
        Get
            Return _OperacionId
        End Get
        Set(ByVal value As Integer)
            _OperacionId = value
        End Set
    End Property

    ''' <summary>
    ''' The constructor does not set this one, so it reads as Nothing rather than an empty string
    ''' until assigned; code that calls string methods on it must check for Nothing first.
    ''' </summary>
    Private _NoControl As String
    Public Property NoControl() As String
        Get
            Return _NoControl
        End Get
        Set(ByVal value As String)
            _NoControl = value
        End Set
    End Property

    Private _ResidenciaFiscal As String
    Public Property ResidenciaFiscal() As String
        Get
            Return _ResidenciaFiscal
        End Get
        Set(ByVal value As String)
            _ResidenciaFiscal = value
        End Set
    End Property

    Private _NumRegIdTrib As String
    Public Property NumRegIdTrib() As String
        Get
            Return _NumRegIdTrib
        End Get
        Set(ByVal value As String)
            _NumRegIdTrib = value
        End Set
    End Property


    ''' <summary>
    ''' The only Decimal value here and the only property with no key in Fields; the constructor
    ''' leaves it at the Decimal default of 0.
    ''' </summary>
    Private _TipoCambioFactura As Decimal
    Public Property TipoCambioFactura() As Decimal
        Get
            Return _TipoCambioFactura
        End Get
        Set(ByVal value As Decimal)
            _TipoCambioFactura = value
        End Set
    End Property

    ''' <summary>
    ''' PropinaAnt, PropinaPagada, PropinaInsoluto and GranTotal are further text values, and
    ''' nothing in this class calculates one from another.
    ''' </summary>
    Private _PropinaAnt As String
    Public Property PropinaAnt() As String
        Get
            Return _PropinaAnt
        End Get
        Set(ByVal value As String)
            _PropinaAnt = value
        End Set
    End Property

    Private _GranTotal As String
    Public Property GranTotal() As String
        Get
            Return _GranTotal
        End Get
        Set(ByVal value As String)
            _GranTotal = value
        End Set
    End Property

    Private _PropinaPagada As String
    Public Property PropinaPagada() As String
        Get
            Return _PropinaPagada
        End Get
        Set(ByVal value As String)
            _PropinaPagada = value
        End Set
    End Property

    Private _PropinaInsoluto As String
    Public Property PropinaInsoluto() As String
        Get
            Return _PropinaInsoluto
        End Get
        Set(ByVal value As String)
            _PropinaInsoluto = value
        End Set
    End Property


    ''' <summary>
    ''' Sets every string field except _NoControl to an empty string and both Integer ids to 0, so
    ''' most getters on a new instance return an empty string instead of Nothing.
    ''' </summary>
    Public Sub New()
        _ID = 0
        _IdDocumento = ""
        _Serie = ""
        _Folio = ""
        _MonedaDR = ""
        _TipoCambioDR = ""
        _MetodoDePagoDR = ""
        _NumParcialidad = ""
        _ImpSaldoAnt = ""
        _ImpPagado = ""
        _ImpSaldoInsoluto = ""
        _OperacionId = 0
        _ResidenciaFiscal = ""
        _NumRegIdTrib = ""
        _PropinaAnt = ""
        _PropinaPagada = ""
        _PropinaInsoluto = ""
        _GranTotal = ""

    End Sub


End Class
End Namespace
