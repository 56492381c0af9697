' Holds one entry of the Retenciones list in CLS_Impuestos: Impuesto and Importe as text, plus an
' Integer Id and OperacionId that the constructor sets to 0. Its Fields class names the key
' strings, with NUM_DOC as the key for Id.
Namespace EntityObjects.Complementos
Public Class CLS_Retencion

    Private _ID As Integer
    Public Property Id() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property

    Private _Impuesto As String
    Public Property Impuesto() As String
        Get
            Return _Impuesto
        End Get
        Set(ByVal value As String)
            _Impuesto = value
        End Set
    End Property

    ''' <summary>
    ''' Text, not a number; the parent's TotalImpuestosRetenidos is not derived from it here.
    ''' </summary>
    Private _Importe As String
    Public Property Importe() As String
        Get
            Return _Importe
        End Get
        Set(ByVal value As String)
            _Importe = value
        End Set
    End Property

    Private _OperacionId As Integer
    Public Property OperacionId() As Integer
        Get
            Return _OperacionId
        End Get
        Set(ByVal value As Integer)
            _OperacionId = value
        End Set
    End Property

    Public Class Fields
        Public Const ID As String = "NUM_DOC"
        Public Const Impuesto As String = "Impuesto"
        Public Const Importe As String = "Importe"
        Public Const OperacionId As String = "OperacionId"
    End Class

    ''' <summary>
    ''' Sets all four fields, so every getter on a new instance returns an empty string or 0 and
    ''' never Nothing.
    ''' </summary>
    Public Sub New()
        _ID = 0
        _Impuesto = ""
        _Importe = ""
        _OperacionId = 0

    End Sub
End Class


End Namespace
