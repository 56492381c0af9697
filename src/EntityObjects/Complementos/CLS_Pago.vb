' Holds one payment record: values such as FechaPago, FormaDePagoP, MonedaP, TipoCambioP and Monto
' held as text, values such as CtaOrdenante, CtaBeneficiario and SelloPago, link ids, and
' free-form Observaciones and Extranumerico slots. Documentos holds CLS_DoctoRelacionado entries
' and Impuestos holds CLS_Impuestos groups, each of which has its own CLS_Retencion and
' CLS_Traslado lists, so a payment is the root of a tree up to three levels deep. The nested
' Fields class supplies key strings for the scalar values. The constructor gives the core values
' empty defaults but leaves the slot values at their type defaults.
Namespace EntityObjects.Complementos
Public Class CLS_Pago

    ''' <summary>
    ''' Key strings for every scalar property; each equals its property name except ID, whose key is
    ''' NUM_DOC. Documentos and Impuestos, which hold child objects, have no key.
    ''' </summary>
    Public Class Fields
        Public Const ID As String = "NUM_DOC"
        Public Const CuentaPago As String = "CuentaPago"
        Public Const FechaPago As String = "FechaPago"
        Public Const FormaDePagoP As String = "FormaDePagoP"
        Public Const MonedaP As String = "MonedaP"
        Public Const TipoCambioP As String = "TipoCambioP"
        Public Const Monto As String = "Monto"
        Public Const NumOperacion As String = "NumOperacion"
        Public Const RfcEmisorCtaOrd As String = "RfcEmisorCtaOrd"
        Public Const NomBancoOrdExt As String = "NomBancoOrdExt"
        Public Const CtaOrdenante As String = "CtaOrdenante"
        Public Const RfcEmisorCtaBen As String = "RfcEmisorCtaBen"
        Public Const CtaBeneficiario As String = "CtaBeneficiario"
        Public Const TipoCadPago As String = "TipoCadPago"
        Public Const CertPago As String = "CertPago"
        Public Const CadPago As String = "CadPago"
        Public Const SelloPago As String = "SelloPago"
        Public Const OperacionId As String = "OperacionId"
        Public Const RFC As String = "RFC"
        Public Const IsGenerated As String = "IsGenerated"
        Public Const ComprobanteId As String = "ComprobanteId"
        Public Const ComprobanteBookId As String = "ComprobanteBookId"
        Public Const TotalPropina As String = "TotalPropina"
        Public Const GranTotalPago As String = "GranTotalPago"
        Public Const NoDeControl As String = "NoDeControl"
        Public Const Observaciones As String = "Observaciones"
        Public Const Observaciones2 As String = "Observaciones2"
        Public Const Observaciones3 As String = "Observaciones3"
        Public Const Observaciones4 As String = "Observaciones4"
        Public Const Observaciones5 As String = "Observaciones5"
        Public Const Observaciones6 As String = "Observaciones6"
        Public Const Observaciones7 As String = "Observaciones7"
        Public Const Observaciones8 As String = "Observaciones8"
        Public Const Observaciones9 As String = "Observaciones9"
        Public Const Observaciones10 As String = "Observaciones10"
        Public Const Extranumerico As String = "Extranumerico"
        Public Const Extranumerico2 As String = "Extranumerico2"
        Public Const Extranumerico3 As String = "Extranumerico3"
        Public Const Extranumerico4 As String = "Extranumerico4"
        Public Const Extranumerico5 As String = "Extranumerico5"
        Public Const Extranumerico6 As String = "Extranumerico6"
        Public Const Extranumerico7 As String = "Extranumerico7"
        Public Const Extranumerico8 As String = "Extranumerico8"
        Public Const Extranumerico9 As String = "Extranumerico9"
        Public Const Extranumerico10 As String = "Extranumerico10"
        Public Const TipoRelacionCFDIRelacionado As String = "TipoRelacionCFDIRelacionado"
        Public Const UUIDCFDIRelacionado As String = "UUIDCFDIRelacionado"
        Public Const IDCliente As String = "IDCliente"

    End Class

    ''' <summary>
    ''' Starts at 0; its key in Fields is NUM_DOC.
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

    Private _CuentaPago As String
    Public Property CuentaPago() As String
        Get
            Return _CuentaPago
        End Get
        Set(ByVal value As String)
            _CuentaPago = value
        End Set
    End Property


    ''' <summary>
    ''' A String rather than a Date, so no parsing or format check happens here; the value is
    ''' returned exactly as set and is an empty string on a new instance.
    ''' </summary>
    Private _FechaPago As String
    Public Property FechaPago() As String
        Get
            Return _FechaPago
        End Get
        Set(ByVal value As String)
            _FechaPago = value
        End Set
    End Property

    Private _FormaDePagoP As String
    Public Property FormaDePagoP() As String
        Get
            Return _FormaDePagoP
        End Get
        Set(ByVal value As String)
            _FormaDePagoP = value
        End Set
    End Property

    Private _MonedaP As String
    Public Property MonedaP() As String
        Get
            Return _MonedaP
        End Get
        Set(ByVal value As String)
            _MonedaP = value
        End Set
    End Property

    ''' <summary>
    ''' Held as text alongside MonedaP; the class does not check that a value is present when
    ''' MonedaP is set, and it does not convert Monto by it.
    ''' </summary>
    Private _TipoCambioP As String
    Public Property TipoCambioP() As String
        Get
            Return _TipoCambioP
        End Get
        Set(ByVal value As String)
            _TipoCambioP = value
        End Set
    End Property

    ''' <summary>
    ''' Text, not a number, like TipoCambioP. Nothing here relates it to the ImpPagado values of the
    ''' entries in Documentos, so a Monto of 1000 with entries paying 600 and 300 is accepted as is;
    ''' any sum check belongs to the caller.
    ''' </summary>
    Private _Monto As String
    Public Property Monto() As String
        Get
            Return _Monto
        End Get
        Set(ByVal value As String)
            _Monto = value
        End Set
    End Property

    Private _NumOperacion As String
    Public Property NumOperacion() As String
        Get
            Return _NumOperacion
        End Get
        Set(ByVal value As String)
            _NumOperacion = value
        End Set
    End Property

    ''' <summary>
    ''' RfcEmisorCtaOrd, NomBancoOrdExt and CtaOrdenante, and RfcEmisorCtaBen and CtaBeneficiario
    ''' below, are independent strings with no rule linking them; each is an empty string on a new
    ''' instance.
    ''' </summary>
    Private _RfcEmisorCtaOrd As String
    Public Property RfcEmisorCtaOrd() As String
        Get
            Return _RfcEmisorCtaOrd
        End Get
        Set(ByVal value As String)
            _RfcEmisorCtaOrd = value
        End Set
    End Property

    Private _NomBancoOrdExt As String
    Public Property NomBancoOrdExt() As String
        Get
            Return _NomBancoOrdExt
        End Get
        Set(ByVal value As String)
            _NomBancoOrdExt = value
        End Set
    End Property

    Private _CtaOrdenante As String
    Public Property CtaOrdenante() As String
        Get
            Return _CtaOrdenante
        End Get
        Set(ByVal value As String)
            _CtaOrdenante = value
        End Set
    End Property

    Private _RfcEmisorCtaBen As String
    Public Property RfcEmisorCtaBen() As String
        Get
            Return _RfcEmisorCtaBen
        End Get
        Set(ByVal value As String)
            _RfcEmisorCtaBen = value
        End Set
    End Property

    Private _CtaBeneficiario As String
    Public Property CtaBeneficiario() As String
        Get
            Return _CtaBeneficiario
        End Get
        Set(ByVal value As String)
            _CtaBeneficiario = value
        End Set
    End Property

    ''' <summary>
    ''' TipoCadPago, CertPago, CadPago and SelloPago are four independent strings; the class does
    ''' not require them to be set together or check one against another.
    ''' </summary>
    Private _TipoCadPago As String
    Public Property TipoCadPago() As String
        Get
            Return _TipoCadPago
        End Get
        Set(ByVal value As String)
            _TipoCadPago = value
        End Set
    End Property

    Private _CertPago As String
    Public Property CertPago() As String
        Get
            Return _CertPago
        End Get
        Set(ByVal value As String)
            _CertPago = value
        End Set
    End Property

    Private _CadPago As String
    Public Property CadPago() As String
        Get
            Return _CadPago
        End Get
        Set(ByVal value As String)
            _CadPago = value
        End Set
    End Property

    Private _SelloPago As String
    Public Property SelloPago() As String
        Get
            Return _SelloPago
        End Get
        Set(ByVal value As String)
            _SelloPago = value
        End Set
    End Property


    ''' <summary>
    ''' Created empty by the constructor. The setter accepts any list, including Nothing, and keeps
    ''' the reference it is given, so later changes the caller makes to that list show through this
    ''' property.
    ''' </summary>
    Private _Documentos As List(Of CLS_DoctoRelacionado)
    Public Property Documentos() As List(Of CLS_DoctoRelacionado)
        Get
            Return _Documentos
        End Get
        Set(ByVal value As List(Of CLS_DoctoRelacionado))
            _Documentos = value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same ownership rule as Documentos: each instance has a new empty list until the
    ''' setter replaces it with the caller's own list or with Nothing.
    ''' </summary>
    Private _Impuestos As List(Of CLS_Impuestos)
    Public Property Impuestos() As List(Of CLS_Impuestos)
        Get
            Return _Impuestos
        End Get
        Set(ByVal value As List(Of CLS_Impuestos))
            _Impuestos = value
        End Set
    End Property

    ''' <summary>
    ''' An Integer, unlike the String ComprobanteId and ComprobanteBookId further down; starts at 0.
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
    ''' Gives the core values empty strings, gives both lists new empty instances, and sets
    ''' OperacionId and IDCliente to 0. It does not touch the Observaciones, Extranumerico,
    ''' TipoRelacionCFDIRelacionado or UUIDCFDIRelacionado fields, so those strings read Nothing and
    ''' those Decimals read 0 until a caller sets them.
    ''' </summary>
    Public Sub New()
        _ID = 0
        ' Goes through the property rather than the field; the setter only stores the value, so
        ' the result is the same as assigning _CuentaPago directly.
        CuentaPago = ""
        _FechaPago = ""
        _FormaDePagoP = ""
        _MonedaP = ""
        _TipoCambioP = ""
        _Monto = ""
        _NumOperacion = ""
        _RfcEmisorCtaOrd = ""
        _NomBancoOrdExt = ""
        _CtaOrdenante = ""
        _RfcEmisorCtaBen = ""
        _CtaBeneficiario = ""
        _TipoCadPago = ""
        _CertPago = ""
        _CadPago = ""
        _SelloPago = ""
        ' Each instance gets new lists, so two payments share a Documentos or Impuestos list only
        ' when a caller assigns the same list to both.
        _Documentos = New List(Of CLS_DoctoRelacionado)
        _Impuestos = New List(Of CLS_Impuestos)
        _OperacionId = 0
        ' _RFC and the fields after it are declared below the constructor; field declarations are
        ' visible throughout the class, so these assignments work wherever they are placed.
        _RFC = ""
        _IsGenerated = ""
        _ComprobanteId = ""
        _ComprobanteBookId = ""
        _TotalPropina = ""
        _GranTotalPago = ""
        _NoDeControl = ""
        _IDCliente = 0
    End Sub

    ''' <summary>
    ''' Its key is RFC; it starts as an empty string and is separate from RfcEmisorCtaOrd and
    ''' RfcEmisorCtaBen, which have their own keys.
    ''' </summary>
    Private _RFC As String
    Public Property RFC() As String
        Get
            Return _RFC
        End Get
        Set(ByVal value As String)
            _RFC = value
        End Set
    End Property

    ''' <summary>
    ''' A String, not a Boolean; it starts as an empty string and the class gives no meaning to any
    ''' particular value, so any test of it depends on what the caller stores.
    ''' </summary>
    Private _IsGenerated As String
    Public Property IsGenerated() As String
        Get
            Return _IsGenerated
        End Get
        Set(ByVal value As String)
            _IsGenerated = value
        End Set
    End Property
    ''' <summary>
    ''' ComprobanteId and ComprobanteBookId are Strings, unlike the Integer OperacionId, so they
    ''' compare as text: "10" and "010" are different values.
    ''' </summary>
    Private _ComprobanteId As String
    Public Property ComprobanteId() As String
        Get
            Return _ComprobanteId
        End Get
        Set(ByVal value As String)
            _ComprobanteId = value
        End Set
    End Property
    Private _ComprobanteBookId As String
    Public Property ComprobanteBookId() As String
        Get
            Return _ComprobanteBookId
        End Get
        Set(ByVal value As String)
            _ComprobanteBookId = value
        End Set
    End Property
    ''' <summary>
    ''' TotalPropina and GranTotalPago are set directly and are not computed from the PropinaPagada
    ''' or GranTotal values of the entries in Documentos.
    ''' </summary>
    Private _TotalPropina As String
    Public Property TotalPropina() As String
        Get
            Return _TotalPropina
        End Get
        Set(ByVal value As String)
            _TotalPropina = value
        End Set
    End Property


    Private _GranTotalPago As String
    Public Property GranTotalPago() As String
        Get
            Return _GranTotalPago
        End Get
        Set(ByVal value As String)
            _GranTotalPago = value
        End Set
    End Property


    ''' <summary>
    ''' Spelled differently from NoControl in CLS_DoctoRelacionado and stored under its own key,
    ''' NoDeControl; unlike that field, the constructor sets it to an empty string.
    ''' </summary>
    Private _NoDeControl As String
    Public Property NoDeControl() As String
        Get
            Return _NoDeControl
        End Get
        Set(ByVal value As String)
            _NoDeControl = value
        End Set
    End Property

    ''' <summary>
    ''' First of ten text slots, Observaciones through Observaciones10; the constructor sets none of
    ''' them, so each reads Nothing, not an empty string, until assigned.
    ''' </summary>
    Private _Observaciones As String
    Public Property Observaciones() As String
        Get
            Return _Observaciones
        End Get
        Set(ByVal value As String)
            _Observaciones = value
        End Set
    End Property

    Private _Observaciones2 As String
    Public Property Observaciones2() As String
        Get
            Return _Observaciones2
        End Get
        Set(ByVal value As String)
            _Observaciones2 = value
        End Set
    End Property

    Private _Observaciones3 As String
    Public Property Observaciones3() As String
        Get
            Return _Observaciones3
        End Get
        Set(ByVal value As String)
            _Observaciones3 = value
        End Set
    End Property

    Private _Observaciones4 As String
    Public Property Observaciones4() As String
        Get
            Return _Observaciones4
        End Get
        Set(ByVal value As String)
            _Observaciones4 = value
        End Set
    End Property

    Private _Observaciones5 As String
    Public Property Observaciones5() As String
        Get
            Return _Observaciones5
        End Get
        Set(ByVal value As String)
            _Observaciones5 = value
        End Set
    End Property

    Private _Observaciones6 As String
    Public Property Observaciones6() As String
        Get
            Return _Observaciones6
        End Get
        Set(ByVal value As String)
            _Observaciones6 = value
        End Set
    End Property

    Private _Observaciones7 As String
    Public Property Observaciones7() As String
        Get
            Return _Observaciones7
        End Get
        Set(ByVal value As String)
            _Observaciones7 = value
        End Set
    End Property

    Private _Observaciones8 As String
    Public Property Observaciones8() As String
        Get
            Return _Observaciones8
        End Get
        Set(ByVal value As String)
            _Observaciones8 = value
        End Set
    End Property

    Private _Observaciones9 As String
    Public Property Observaciones9() As String
        Get
            Return _Observaciones9
        End Get
        Set(ByVal value As String)
            _Observaciones9 = value
        End Set
    End Property

    Private _Observaciones10 As String
    Public Property Observaciones10() As String
        Get
            Return _Observaciones10
        End Get
        Set(ByVal value As String)
            _Observaciones10 = value
        End Set
    End Property

    ''' <summary>
    ''' First of ten Decimal slots, Extranumerico through Extranumerico10; none is set in the
    ''' constructor, so each starts at 0, which cannot be told apart from an assigned 0.
    ''' </summary>
    Private _Extranumerico As Decimal
    Public Property Extranumerico() As Decimal
        Get
            Return _Extranumerico
        End Get
        Set(ByVal value As Decimal)
            _Extranumerico = value
        End Set
    End Property

    Private _Extranumerico2 As Decimal
    Public Property Extranumerico2() As Decimal
        Get
            Return _Extranumerico2
        End Get
        Set(ByVal value As Decimal)
            _Extranumerico2 = value
        End Set
    End Property

    Private _Extranumerico3 As Decimal
    Public Property Extranumerico3() As Decimal
        Get
            Return _Extranumerico3
        End Get
        Set(ByVal value As Decimal)
            _Extranumerico3 = value
        End Set
    End Property

    Private _Extranumerico4 As Decimal
    Public Property Extranumerico4() As Decimal
        Get
            Return _Extranumerico4
        End Get
        Set(ByVal value As Decimal)
            _Extranumerico4 = value
        End Set
    End Property

    Private _Extranumerico5 As Decimal
    Public Property Extranumerico5() As Decimal
        Get
            Return _Extranumerico5
        End Get
        Set(ByVal value As Decimal)
            _Extranumerico5 = value
        End Set
    End Property

    Private _Extranumerico6 As Decimal
    Public Property Extranumerico6() As Decimal
        Get
            Return _Extranumerico6
        End Get
        Set(ByVal value As Decimal)
            _Extranumerico6 = value
        End Set
    End Property

    Private _Extranumerico7 As Decimal
    Public Property Extranumerico7() As Decimal
        Get
            Return _Extranumerico7
        End Get
        Set(ByVal value As Decimal)
            _Extranumerico7 = value
        End Set
    End Property

    Private _Extranumerico8 As Decimal
    Public Property Extranumerico8() As Decimal
        Get
            Return _Extranumerico8
        End Get
        Set(ByVal value As Decimal)
            _Extranumerico8 = value
        End Set
    End Property

    Private _Extranumerico9 As Decimal
    Public Property Extranumerico9() As Decimal
        Get
            Return _Extranumerico9
        End Get
        Set(ByVal value As Decimal)
            _Extranumerico9 = value
        End Set
    End Property

    Private _Extranumerico10 As Decimal
    Public Property Extranumerico10() As Decimal
        Get
            Return _Extranumerico10
        End Get
        Set(ByVal value As Decimal)
            _Extranumerico10 = value
        End Set
    End Property

    ''' <summary>
    ''' TipoRelacionCFDIRelacionado and UUIDCFDIRelacionado are single values held directly on the
    ''' payment, not in a list, so one instance holds at most one such pair; both read Nothing until
    ''' set.
    ''' </summary>
    Private _TipoRelacionCFDIRelacionado As String
    Public Property TipoRelacionCFDIRelacionado() As String
        Get
            Return _TipoRelacionCFDIRelacionado
        End Get
        Set(ByVal value As String)
            _TipoRelacionCFDIRelacionado = value
        End Set
    End Property

    Private _UUIDCFDIRelacionado As String
    Public Property UUIDCFDIRelacionado() As String
        Get
            Return _UUIDCFDIRelacionado
        End Get
        Set(ByVal value As String)
            _UUIDCFDIRelacionado = value
        End Set
    End Property

    ''' <summary>
    ''' An Integer key that the constructor sets to 0; no other value in this class is derived from
    ''' it.
    ''' </summary>
    Private _IDCliente As Integer
    Public Property IDCliente() As Integer
        Get
            Return _IDCliente
        End Get
        Set(ByVal value As Integer)
            _IDCliente = value
        End Set
    End Property

End Class
End Namespace
