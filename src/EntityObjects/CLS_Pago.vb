' Models one payment through FechaPago, FormaDePagoP, MonedaP, TipoCambioP, Monto, NumOperacion,
' five account fields, four payment-chain fields, RFC, IsGenerated and two comprobante ids, plus
' lists of related documents and tax blocks. Every scalar except Id and OperacionId is a String,
' so values are stored as given, with no parsing or validation. CLS_DoctoRelacionado and
' CLS_Impuestos objects hang off the two lists. The nested FieldNames and Fields classes name the
' column of each scalar member and map Id to NUM_DOC.
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Namespace EntityObjects
Public Class CLS_Pago

    ''' <summary>
    ''' Id defaults to 0. Its column name in FieldNames and Fields is NUM_DOC, not Id.
    ''' </summary>
    Private _ID As Integer = 0
    ''' <summary>
    ''' Version has no initializer, so it reads Nothing until set. This differs from
    ''' CLS_ComplementosPagosInfo, whose Version starts at "1.0"; a payment does not pick up that
    ''' value.
    ''' </summary>
    Private _Version As String
    ''' <summary>
    ''' FechaPago is a String, so any format a caller supplies is kept as is and no date check
    ''' happens here.
    ''' </summary>
    Private _FechaPago As String = ""
    Private _FormaDePagoP As String = ""
    Private _MonedaP As String = ""
    ''' <summary>
    ''' TipoCambioP and Monto are text as well. Arithmetic on them needs a conversion by the caller,
    ''' and a value such as "1,000.50" keeps its separator exactly.
    ''' </summary>
    Private _TipoCambioP As String = ""
    Private _Monto As String = ""
    ''' <summary>
    ''' The account fields that follow all start empty, so a payment with no bank details reads ""
    ''' for each of them rather than Nothing.
    ''' </summary>
    Private _NumOperacion As String = ""
    Private _RfcEmisorCtaOrd As String = ""
    Private _NomBancoOrdExt As String = ""
    Private _CtaOrdenante As String = ""
    Private _RfcEmisorCtaBen As String = ""
    Private _CtaBeneficiario As String = ""
    ''' <summary>
    ''' TipoCadPago, CertPago, CadPago and SelloPago are stored side by side with no rule linking
    ''' them; setting one does not clear or fill the others.
    ''' </summary>
    Private _TipoCadPago As String = ""
    Private _CertPago As String = ""
    Private _CadPago As String = ""
    Private _SelloPago As String = ""
    ''' <summary>
    ''' Both lists are created empty for each instance, so two payments never share a list unless a
    ''' caller assigns the same one to both through the setters.
    ''' </summary>
    Private _Documentos As New List(Of CLS_DoctoRelacionado)
    Private _Impuestos As New List(Of CLS_Impuestos)
    ''' <summary>
    ''' OperacionId defaults to 0 and, as an Integer, cannot hold Nothing, so an unlinked payment is
    ''' told apart only by that 0.
    ''' </summary>
    Private _OperacionId As Integer = 0
    ''' <summary>
    ''' RFC here is a plain get and set. Unlike CLS_CompaniaInfo.Rfc, it is not passed through
    ''' MOD_Funciones.ParseRfcString on read.
    ''' </summary>
    Private _RFC As String = ""
    ''' <summary>
    ''' IsGenerated is a String, not a Boolean, so callers compare text. An unset payment reads "",
    ''' which matches neither a "True" nor a "False" string.
    ''' </summary>
    Private _IsGenerated As String = ""
    ''' <summary>
    ''' ComprobanteId and ComprobanteBookId are strings while OperacionId is an Integer, so
    ''' comparing them with numeric ids needs a conversion.
    ''' </summary>
    Private _ComprobanteId As String = ""
    Private _ComprobanteBookId As String = ""

#Region " Methods Properties (User * ) "

    Public Property Id() As Integer
        Get
            Return (Me._ID)
        End Get
        Set(ByVal Value As Integer)
            Me._ID = Value
        End Set
    End Property
    Public Property Version() As String
        Get
            Return (Me._Version)
        End Get
        Set(ByVal Value As String)
            Me._Version = Value
        End Set
    End Property
    Public Property FechaPago() As String
        Get
            Return (Me._FechaPago)
        End Get
        Set(ByVal Value As String)
            Me._FechaPago = Value
        End Set
    End Property
    Public Property FormaDePagoP() As String
        Get
            Return (Me._FormaDePagoP)
        End Get
        Set(ByVal Value As String)
            Me._FormaDePagoP = Value
        End Set
    End Property
    Public Property MonedaP() As String
        Get
            Return (Me._MonedaP)
        End Get
        Set(ByVal Value As String)
            Me._MonedaP = Value
        End Set
    End Property
    Public Property TipoCambioP() As String
        Get
            Return (Me._TipoCambioP)
        End Get
        Set(ByVal Value As String)
            Me._TipoCambioP = Value
        End Set
    End Property
    Public Property Monto() As String
        Get
            Return (Me._Monto)
        End Get
        Set(ByVal Value As String)
            Me._Monto = Value
        End Set
    End Property
    Public Property NumOperacion() As String
        Get
            Return (Me._NumOperacion)
        End Get
        Set(ByVal Value As String)
            Me._NumOperacion = Value
        End Set
    End Property
    Public Property RfcEmisorCtaOrd() As String
        Get
            Return (Me._RfcEmisorCtaOrd)
        End Get
        Set(ByVal Value As String)
            Me._RfcEmisorCtaOrd = Value
        End Set
    End Property
    Public Property NomBancoOrdExt() As String
        Get
            Return (Me._NomBancoOrdExt)
        End Get
        Set(ByVal Value As String)
            Me._NomBancoOrdExt = Value
        End Set
    End Property
    Public Property CtaOrdenante() As String
        Get
            Return (Me._CtaOrdenante)
        End Get
        Set(ByVal Value As String)
            Me._CtaOrdenante = Value
        End Set
    End Property
    Public Property RfcEmisorCtaBen() As String
        Get
            Return (Me._RfcEmisorCtaBen)
        End Get
        Set(ByVal Value As String)
            Me._RfcEmisorCtaBen = Value
        End Set
    End Property
    Public Property CtaBeneficiario() As String
        Get
            Return (Me._CtaBeneficiario)
        End Get
        Set(ByVal Value As String)
            Me._CtaBeneficiario = Value
        End Set
    End Property
    Public Property TipoCadPago() As String
        Get
            Return (Me._TipoCadPago)
        End Get
        Set(ByVal Value As String)
            Me._TipoCadPago = Value
        End Set
    End Property
    Public Property CertPago() As String
        Get
            Return (Me._CertPago)
        End Get
        Set(ByVal Value As String)
            Me._CertPago = Value
        End Set
    End Property

    ''' <summary>
    ''' CadPago is returned exactly as stored, so whitespace or line breaks in the assigned text
    ''' survive a round trip through this property.
    ''' </summary>
    Public Property CadPago() As String
        Get
            Return (Me._CadPago)
        End Get
        Set(ByVal Value As String)
            Me._CadPago = Value
        End Set
    End Property
    Public Property SelloPago() As String
        Get
            Return (Me._SelloPago)
        End Get
        Set(ByVal Value As String)
            Me._SelloPago = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting Nothing here makes later reads return Nothing, so code that calls Documentos.Add
    ''' after such an assignment throws a NullReferenceException.
    ''' </summary>
    Public Property Documentos() As List(Of CLS_DoctoRelacionado)
        Get
            Return (Me._Documentos)
        End Get
        Set(ByVal Value As List(Of CLS_DoctoRelacionado))
            Me._Documentos = Value
        End Set
    End Property

    ''' <summary>
    ''' Each element is a whole CLS_Impuestos block with its own Retenciones and Traslados lists, so
    ''' taxes nest two list levels below the payment.
    ''' </summary>
    Public Property Impuestos() As List(Of CLS_Impuestos)
        Get
            Return (Me._Impuestos)
        End Get
        Set(ByVal Value As List(Of CLS_Impuestos))
            Me._Impuestos = Value
        End Set
    End Property
    Public Property OperacionId() As Integer
        Get
            Return (Me._OperacionId)
        End Get
        Set(ByVal Value As Integer)
            Me._OperacionId = Value
        End Set
    End Property

    Public Property RFC() As String
        Get
            Return (Me._RFC)
        End Get
        Set(ByVal Value As String)
            Me._RFC = Value
        End Set
    End Property

    Public Property IsGenerated() As String
        Get
            Return (Me._IsGenerated)
        End Get
        Set(ByVal Value As String)
            Me._IsGenerated = Value
        End Set
    End Property

    Public Property ComprobanteId() As String
        Get
            Return (Me._ComprobanteId)
        End Get
        Set(ByVal Value As String)
            Me._ComprobanteId = Value
        End Set
    End Property
    Public Property ComprobanteBookId() As String
        Get
            Return (Me._ComprobanteBookId)
        End Get
        Set(ByVal Value As String)
            Me._ComprobanteBookId = Value
        End Set
    End Property

#End Region
#Region " Classes Fields, FieldNames, and Validators (User * ) "
    ''' <summary>
    ''' Each property returns its own literal. Overriding one in a subclass changes only that name,
    ''' while the matching constant in Fields stays the same.
    ''' </summary>
    Public Class FieldNames
        Public Overridable ReadOnly Property ID() As String
            Get
                Return "NUM_DOC"
            End Get
        End Property

        Public Overridable ReadOnly Property Version() As String
            Get
                Return "Version"
            End Get
        End Property

        Public Overridable ReadOnly Property FechaPago() As String
            Get
                Return "FechaPago"
            End Get
        End Property

        Public Overridable ReadOnly Property FormaDePagoP() As String
            Get
                Return "FormaDePagoP"
            End Get
        End Property

        Public Overridable ReadOnly Property MonedaP() As String
            Get
                Return "MonedaP"
            End Get
        End Property

        Public Overridable ReadOnly Property TipoCambioP() As String
            Get
                Return "TipoCambioP"
            End Get
        End Property

        Public Overridable ReadOnly Property Monto() As String
            Get
                Return "Monto"
            End Get
        End Property

        Public Overridable ReadOnly Property NumOperacion() As String
            Get
                Return "NumOperacion"
            End Get
        End Property

        Public Overridable ReadOnly Property RfcEmisorCtaOrd() As String
            Get
                Return "RfcEmisorCtaOrd"
            End Get
        End Property

        Public Overridable ReadOnly Property NomBancoOrdExt() As String
            Get
                Return "NomBancoOrdExt"
            End Get
        End Property

        Public Overridable ReadOnly Property CtaOrdenante() As String
            Get
                Return "CtaOrdenante"
            End Get
        End Property

        Public Overridable ReadOnly Property RfcEmisorCtaBen() As String
            Get
                Return "RfcEmisorCtaBen"
            End Get
        End Property

        Public Overridable ReadOnly Property CtaBeneficiario() As String
            Get
                Return "CtaBeneficiario"
            End Get
        End Property

        Public Overridable ReadOnly Property TipoCadPago() As String
            Get
                Return "TipoCadPago"
            End Get
        End Property

        Public Overridable ReadOnly Property CertPago() As String
            Get
                Return "CertPago"
            End Get
        End Property

        Public Overridable ReadOnly Property CadPago() As String
            Get
                Return "CadPago"
            End Get
        End Property

        Public Overridable ReadOnly Property SelloPago() As String
            Get
                Return "SelloPago"
            End Get
        End Property

        Public Overridable ReadOnly Property OperacionId() As String
            Get
                Return "OperacionId"
            End Get
        End Property

        Public Overridable ReadOnly Property RFC() As String
            Get
                Return "RFC"
            End Get
        End Property
        Public Overridable ReadOnly Property IsGenerated() As String
            Get
                Return "IsGenerated"
            End Get
        End Property
        Public Overridable ReadOnly Property ComprobanteId() As String
            Get
                Return "ComprobanteId"
            End Get
        End Property
        Public Overridable ReadOnly Property ComprobanteBookId() As String
            Get
                Return "ComprobanteBookId"
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Documentos and Impuestos have no constants, so only the scalar members have column names. A
    ''' new scalar property needs an entry here and in FieldNames to be named.
    ''' </summary>
    Public Class Fields
        Public Const ID As String = "NUM_DOC"
        Public Const Version As String = "Version"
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
        ''' <summary>
        ''' RFC maps to a column also named RFC, the same literal CLS_CompConInfo uses for its RFC
        ''' member.
        ''' </summary>
        Public Const RFC As String = "RFC"
        Public Const IsGenerated As String = "IsGenerated"
        Public Const ComprobanteId As String = "ComprobanteId"
        Public Const ComprobanteBookId As String = "ComprobanteBookId"
    End Class

#End Region 'Validators

End Class
End Namespace
