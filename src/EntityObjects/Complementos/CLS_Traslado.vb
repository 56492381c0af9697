' Holds one entry of the Traslados list in CLS_Impuestos, shaped like CLS_Retencion with
' TipoFactor and TasaOCuota added. The constructor sets every string to an empty string and both
' Integer ids to 0. The Fields class names a key for each property, using NUM_DOC for Id.
Namespace EntityObjects.Complementos
Public Class CLS_Traslado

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

    Private _TipoFactor As String
    Public Property TipoFactor() As String
        Get
            Return _TipoFactor
        End Get
        Set(ByVal value As String)
            _TipoFactor = value
        End Set
    End Property

    ''' <summary>
    ''' TipoFactor, TasaOCuota and Importe are independent text. Nothing here derives Importe from
    ''' TasaOCuota or checks either against TipoFactor, so the caller must keep the three
    ''' consistent.
    ''' </summary>
    Private _TasaOCuota As String
    Public Property TasaOCuota() As String
        Get
            Return _TasaOCuota
        End Get
        Set(ByVal value As String)
            _TasaOCuota = value
        End Set
    End Property

    ''' <summary>
    ''' Like TotalImpuestosTrasladados in the parent, it is stored as given and not summed from or
    ''' into other entries.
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
        Public Const TipoFactor As String = "TipoFactor"
        Public Const TasaOCuota As String = "TasaOCuota"
        Public Const Importe As String = "Importe"
        Public Const OperacionId As String = "OperacionId"

    End Class

    Public Sub New()
        _ID = 0
        _Impuesto = ""
        _TipoFactor = ""
        _TasaOCuota = ""
        _Importe = ""
        _OperacionId = 0

    End Sub
End Class


End Namespace
