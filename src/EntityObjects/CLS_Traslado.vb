Namespace EntityObjects
''' <summary>
''' One transferred tax line: tax, factor type, rate or quota, amount and base.
''' </summary>
Public Class CLS_Traslado

    ''' <summary>
    ''' A new instance reports Id as 0 until it is set, so zero cannot be told apart from an Id that
    ''' was never assigned.
    ''' </summary>
    Private _ID As Integer = 0
    ''' <summary>
    ''' Impuesto reads as an empty string on a fresh object. The 'NULABLE marker above its property
    ''' does not enforce this, and the setter will store Nothing as given.
    ''' </summary>
    Private _Impuesto As String = ""
    ''' <summary>
    ''' Here TipoFactor and TasaOCuota start empty, whereas in CLS_Retencion they start as Nothing.
    ''' Code shared across both classes must handle either case.
    ''' </summary>
    Private _TipoFactor As String = ""
    Private _TasaOCuota As String = ""
    ''' <summary>
    ''' The amount is kept as text, so nothing here checks that it parses as a number or rounds it.
    ''' Callers that parse it must cope with "" on a fresh instance.
    ''' </summary>
    Private _Importe As String = ""
    ''' <summary>
    ''' OperacionId starts at 0, which is indistinguishable from an operation that was never linked.
    ''' </summary>
    Private _OperacionId As Integer = 0
    ''' <summary>
    ''' Only Traslado starts as Nothing. Base is a Decimal starting at zero, while Importe is text.
    ''' </summary>
    Private _Traslado As String
    Private _Base As Decimal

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
    Public Property Impuesto() As String
        Get
            Return (Me._Impuesto)
        End Get
        Set(ByVal Value As String)
            ' The setter stores the value unchanged, including Nothing. After assignment, Impuesto
            ' can be Nothing even though it starts as "".
            Me._Impuesto = Value
        End Set
    End Property
    'NULABLE
    Public Property TipoFactor() As String
        Get
            Return (Me._TipoFactor)
        End Get
        Set(ByVal Value As String)
            Me._TipoFactor = Value
        End Set
    End Property
    'NULABLE
    Public Property TasaOCuota() As String
        Get
            Return (Me._TasaOCuota)
        End Get
        Set(ByVal Value As String)
            Me._TasaOCuota = Value
        End Set
    End Property
    'NULABLE
    Public Property Importe() As String
        Get
            Return (Me._Importe)
        End Get
        Set(ByVal Value As String)
            ' Any string is accepted, so "12.50", "" or Nothing all pass through untouched.
            Me._Importe = Value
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

    ''' <summary>
    ''' Unlike the other text properties, reading Traslado before any assignment returns Nothing
    ''' rather than "".
    ''' </summary>
    Public Property Traslado() As String
        Get
            Return _Traslado
        End Get
        Set(ByVal value As String)
            _Traslado = value
        End Set
    End Property

    ''' <summary>
    ''' Being a Decimal, Base can never be Nothing. A default of 0 looks the same as a genuine zero
    ''' base.
    ''' </summary>
    Public Property Base() As Decimal
        Get
            Return _Base
        End Get
        Set(ByVal value As Decimal)
            _Base = value
        End Set
    End Property

#End Region 'Properties

#Region " Classes Fields, FieldNames, and Validators (User See ) "
    ''' <summary>
    ''' ID maps to NUM_DOC; keep FieldNames and Fields in step.
    ''' </summary>
    Public Class FieldNames
        ''' <summary>
        ''' FieldNames exposes the same names as the Fields constants through Overridable instance
        ''' properties. A subclass can therefore rename a single column, while Fields stays fixed.
        ''' </summary>
        Public Overridable ReadOnly Property ID() As String
            Get
                Return "NUM_DOC"
            End Get
        End Property

        Public Overridable ReadOnly Property Impuesto() As String
            Get
                Return "Impuesto"
            End Get
        End Property

        Public Overridable ReadOnly Property TipoFactor() As String
            Get
                Return "TipoFactor"
            End Get
        End Property

        Public Overridable ReadOnly Property TasaOCuota() As String
            Get
                Return "TasaOCuota"
            End Get
        End Property

        Public Overridable ReadOnly Property Importe() As String
            Get
                Return "Importe"
            End Get
        End Property

        Public Overridable ReadOnly Property OperacionId() As String
            Get
                Return "OperacionId"
            End Get
        End Property

        Public Overridable ReadOnly Property Traslado() As String
            Get
                Return "Traslado"
            End Get
        End Property

        Public Overridable ReadOnly Property Base() As String
            Get
                Return "Base"
            End Get
        End Property

    End Class

    ''' <summary>
    ''' These constants need no instance and can be used in constant expressions. Their values are
    ''' compiled into the calling code, so changing one means rebuilding the callers.
    ''' </summary>
    Public Class Fields
        ''' <summary>
        ''' The column name NUM_DOC differs from the property name Id. Code that maps properties to
        ''' columns must use this constant, not the property name.
        ''' </summary>
        Public Const ID As String = "NUM_DOC"
        Public Const Impuesto As String = "Impuesto"
        Public Const TipoFactor As String = "TipoFactor"
        Public Const TasaOCuota As String = "TasaOCuota"
        Public Const Importe As String = "Importe"
        Public Const OperacionId As String = "OperacionId"
        Public Const Traslado As String = "Traslado"
        Public Const Base As String = "Base"
    End Class

#End Region

End Class
End Namespace
