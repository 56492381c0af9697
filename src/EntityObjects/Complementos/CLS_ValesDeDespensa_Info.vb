' Holds a header record, CLS_ValesDeDespensa_Info, and its detail rows,
' CLS_ValesDeDespensaDET_Info; the header owns the rows through its Detalle list. Both classes
' have empty constructors, so strings start as Nothing, numbers as 0, the detail date as the Date
' default, and Detalle as Nothing until a list is assigned. Each class has a FieldNames class of
' key strings that match its property names except Id, whose key is Num_Doc.
Namespace EntityObjects.Complementos
Public Class CLS_ValesDeDespensaDET_Info
    ''' <summary>
    ''' Named FieldNames here, not Fields as in the other classes of this namespace. The Id key is
    ''' spelled Num_Doc rather than NUM_DOC, and the two spellings match only under a
    ''' case-insensitive comparison.
    ''' </summary>
    Public Class FieldNames
        Public Const Id As String = "Num_Doc"
        Public Const identificador As String = "identificador"
        Public Const fecha As String = "fecha"
        Public Const rfc As String = "rfc"
        Public Const curp As String = "curp"
        Public Const nombre As String = "nombre"
        Public Const numSeguridadSocial As String = "numSeguridadSocial"
        Public Const importe As String = "importe"
    End Class

    Public Sub New()

    End Sub

    Private _Id As Integer
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    Private _identificador As String
    Public Property identificador() As String
        Get
            Return _identificador
        End Get
        Set(ByVal value As String)
            _identificador = value
        End Set
    End Property

    ''' <summary>
    ''' A Date that nothing sets on construction, so a new instance holds the Date default of
    ''' January 1 in year 1; an unset date cannot be told apart from that value.
    ''' </summary>
    Private _fecha As Date
    Public Property fecha() As Date
        Get
            Return _fecha
        End Get
        Set(ByVal value As Date)
            _fecha = value
        End Set
    End Property

    Private _rfc As String
    Public Property rfc() As String
        Get
            Return _rfc
        End Get
        Set(ByVal value As String)
            _rfc = value
        End Set
    End Property

    Private _curp As String
    Public Property curp() As String
        Get
            Return _curp
        End Get
        Set(ByVal value As String)
            _curp = value
        End Set
    End Property

    Private _nombre As String
    Public Property nombre() As String
        Get
            Return _nombre
        End Get
        Set(ByVal value As String)
            _nombre = value
        End Set
    End Property

    Private _numSeguridadSocial As String
    Public Property numSeguridadSocial() As String
        Get
            Return _numSeguridadSocial
        End Get
        Set(ByVal value As String)
            _numSeguridadSocial = value
        End Set
    End Property

    ''' <summary>
    ''' A Double, so amounts carry binary floating-point rounding; for example, 0.1 + 0.2 gives
    ''' 0.30000000000000004, unlike the Decimal amounts in CLS_VehiculoUsadoInfo.
    ''' </summary>
    Private _importe As Double
    Public Property importe() As Double
        Get
            Return _importe
        End Get
        Set(ByVal value As Double)
            _importe = value
        End Set
    End Property

End Class

Public Class CLS_ValesDeDespensa_Info

    Public Class FieldNames
        Public Const Id As String = "Num_Doc"
        Public Const version As String = "version"
        Public Const tipoOperacion As String = "tipoOperacion"
        Public Const registroPatronal As String = "registroPatronal"
        Public Const numeroDeCuenta As String = "numeroDeCuenta"
        Public Const total As String = "total"
        Public Const UUID As String = "UUID"
    End Class

    Public Sub New()

    End Sub

    Private _Id As Integer
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    ''' <summary>
    ''' Numeric here, while CLS_VehiculoUsadoInfo keeps its version as a String; a value of 1.0 is
    ''' stored as the number 1 and formats as "1" by default.
    ''' </summary>
    Private _version As Double
    Public Property version() As Double
        Get
            Return _version
        End Get
        Set(ByVal value As Double)
            _version = value
        End Set
    End Property

    Private _tipoOperacion As String
    Public Property tipoOperacion() As String
        Get
            Return _tipoOperacion
        End Get
        Set(ByVal value As String)
            _tipoOperacion = value
        End Set
    End Property

    Private _registroPatronal As String
    Public Property registroPatronal() As String
        Get
            Return _registroPatronal
        End Get
        Set(ByVal value As String)
            _registroPatronal = value
        End Set
    End Property

    Private _numeroDeCuenta As String
    Public Property numeroDeCuenta() As String
        Get
            Return _numeroDeCuenta
        End Get
        Set(ByVal value As String)
            _numeroDeCuenta = value
        End Set
    End Property

    ''' <summary>
    ''' Not computed from the Detalle rows; a header total of 300 with rows of 100 and 150 is
    ''' accepted as is.
    ''' </summary>
    Private _total As Double
    Public Property total() As Double
        Get
            Return _total
        End Get
        Set(ByVal value As Double)
            _total = value
        End Set
    End Property

    Private _UUID As String
    Public Property UUID() As String
        Get
            Return _UUID
        End Get
        Set(ByVal value As String)
            _UUID = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as Nothing because the constructor does not create a list; assign a list before
    ''' calling Add or iterating over it.
    ''' </summary>
    Private _Detalle As List(Of CLS_ValesDeDespensaDET_Info)
    Public Property Detalle() As List(Of CLS_ValesDeDespensaDET_Info)
        Get
            Return _Detalle
        End Get
        Set(ByVal value As List(Of CLS_ValesDeDespensaDET_Info))
            _Detalle = value
        End Set
    End Property

End Class
End Namespace
