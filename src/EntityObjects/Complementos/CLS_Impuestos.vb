' Groups the tax data that CLS_Pago keeps in its Impuestos list: two totals held as text, a list
' of CLS_Retencion entries and a list of CLS_Traslado entries. The constructor creates both lists
' empty so callers can add items at once. The Fields class names only the scalar values, not the
' lists.
Namespace EntityObjects.Complementos
Public Class CLS_Impuestos

    Private _ID As Integer
    Public Property Id() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property


    ''' <summary>
    ''' The totals are free text; nothing here sums Retenciones or Traslados, so a total stays as
    ''' assigned even when the entries change.
    ''' </summary>
    Private _TotalImpuestosRetenidos As String
    Public Property TotalImpuestosRetenidos() As String
        Get
            Return _TotalImpuestosRetenidos
        End Get
        Set(ByVal value As String)
            _TotalImpuestosRetenidos = value
        End Set
    End Property

    Private _TotalImpuestosTrasladados As String
    Public Property TotalImpuestosTrasladados() As String
        Get
            Return _TotalImpuestosTrasladados
        End Get
        Set(ByVal value As String)
            _TotalImpuestosTrasladados = value
        End Set
    End Property


    ''' <summary>
    ''' The setter stores the list reference it is given, including Nothing, so the caller and this
    ''' object then share one list; Traslados works the same way.
    ''' </summary>
    Private _Retenciones As List(Of CLS_Retencion)
    Public Property Retenciones() As List(Of CLS_Retencion)
        Get
            Return _Retenciones
        End Get
        Set(ByVal value As List(Of CLS_Retencion))
            _Retenciones = value
        End Set
    End Property

    Private _Traslados As List(Of CLS_Traslado)
    Public Property Traslados() As List(Of CLS_Traslado)
        Get
            Return _Traslados
        End Get
        Set(ByVal value As List(Of CLS_Traslado))
            _Traslados = value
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
        Public Const TotalImpuestosRetenidos As String = "TotalImpuestosRetenidos"
        Public Const TotalImpuestosTrasladados As String = "TotalImpuestosTrasladados"
        Public Const OperacionId As String = "OperacionId"
    End Class

    Public Sub New()
        _ID = 0
        _TotalImpuestosRetenidos = ""
        _TotalImpuestosTrasladados = ""
        _Retenciones = New List(Of CLS_Retencion)
        _Traslados = New List(Of CLS_Traslado)
        _OperacionId = 0

    End Sub
End Class


End Namespace
