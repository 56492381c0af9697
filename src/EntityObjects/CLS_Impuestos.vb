' Groups one tax block: two total strings plus lists of CLS_Retencion and CLS_Traslado entries,
' tied to an operation by OperacionId. The totals are stored apart from the lists and are not
' computed from them, so changing a list leaves the totals as they were. Only the scalar members
' have column names in FieldNames and Fields.
Namespace EntityObjects
Public Class CLS_Impuestos

    Private _ID As Integer = 0
    ''' <summary>
    ''' The totals are strings starting empty, so a total of zero has to be written explicitly; ""
    ''' and "0" are distinct values here.
    ''' </summary>
    Private _TotalImpuestosRetenidos As String = ""
    Private _TotalImpuestosTrasladados As String = ""
    ''' <summary>
    ''' Both lists start empty so entries can be added directly. The getters return the stored list
    ''' itself, so a caller's Add or Remove changes this object, and a setter call swaps the whole
    ''' list.
    ''' </summary>
    Private _Retenciones As New List(Of CLS_Retencion)
    Private _Traslados As New List(Of CLS_Traslado)
    Private _OperacionId As Integer = 0

#Region " Methods Properties (User See ) "

    Public Property Id() As Integer
        Get
            Return (Me._ID)
        End Get
        Set(ByVal Value As Integer)
            Me._ID = Value
        End Set
    End Property
    'NULABLE
    Public Property TotalImpuestosRetenidos() As String
        Get
            Return (Me._TotalImpuestosRetenidos)
        End Get
        Set(ByVal Value As String)
            Me._TotalImpuestosRetenidos = Value
        End Set
    End Property
    'NULABLE
    Public Property TotalImpuestosTrasladados() As String
        Get
            Return (Me._TotalImpuestosTrasladados)
        End Get
        Set(ByVal Value As String)
            Me._TotalImpuestosTrasladados = Value
        End Set
    End Property
    'NULABLE
    Public Property Retenciones() As List(Of CLS_Retencion)
        Get
            Return (Me._Retenciones)
        End Get
        Set(ByVal Value As List(Of CLS_Retencion))
            Me._Retenciones = Value
        End Set
    End Property

    Public Property Traslados() As List(Of CLS_Traslado)
        Get
            Return (Me._Traslados)
        End Get
        Set(ByVal Value As List(Of CLS_Traslado))
            Me._Traslados = Value
        End Set
    End Property
    'NULABLE

    Public Property OperacionId() As Integer
        Get
            Return (Me._OperacionId)
        End Get
        Set(ByVal Value As Integer)
            Me._OperacionId = Value
        End Set
    End Property
#End Region

#Region " Classes Fields, FieldNames, and Validators (User See ) "
    ''' <summary>
    ''' These names cover the four scalar members only; the two lists have none.
    ''' </summary>
    Public Class FieldNames
        Public Overridable ReadOnly Property ID() As String
            Get
                Return "NUM_DOC"
            End Get
        End Property

        Public Overridable ReadOnly Property TotalImpuestosRetenidos() As String
            Get
                Return "TotalImpuestosRetenidos"
            End Get
        End Property

        Public Overridable ReadOnly Property TotalImpuestosTrasladados() As String
            Get
                Return "TotalImpuestosTrasladados"
            End Get
        End Property

        Public Overridable ReadOnly Property OperacionId() As String
            Get
                Return "OperacionId"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The constants mirror FieldNames one for one, so changing a name in one class without the
    ''' other makes them disagree.
    ''' </summary>
    Public Class Fields
        Public Const ID As String = "NUM_DOC"
        Public Const TotalImpuestosRetenidos As String = "TotalImpuestosRetenidos"
        Public Const TotalImpuestosTrasladados As String = "TotalImpuestosTrasladados"
        Public Const OperacionId As String = "OperacionId"
    End Class

#End Region
End Class
End Namespace
