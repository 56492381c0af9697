' Describes one related document through IdDocumento, Serie, Folio, MonedaDR, TipoCambioDR,
' MetodoDePagoDR, NumParcialidad, ImpSaldoAnt, ImpPagado, ImpSaldoInsoluto and ObjetoImpDR, plus
' an Id and the OperacionId it belongs to. The amounts and the exchange rate are all kept as text,
' so no parsing, rounding or range check happens in this class. FieldNames and Fields give the
' column name for each member, with Id mapped to NUM_DOC.
Namespace EntityObjects
Public Class CLS_DoctoRelacionado

    ''' <summary>
    ''' Id and OperacionId are the only Integer members. Both default to 0, which callers cannot
    ''' tell apart from an explicit 0.
    ''' </summary>
    Private _ID As Integer = 0
    ''' <summary>
    ''' These text fields start as empty strings, so an unset value reads as "" and string
    ''' operations on it do not throw. Assigning Nothing through a setter is still accepted.
    ''' </summary>
    Private _IdDocumento As String = ""
    Private _Serie As String = ""
    Private _Folio As String = ""
    Private _MonedaDR As String = ""
    ''' <summary>
    ''' TipoCambioDR is a String, so a value such as "17.25" is kept exactly as given. Converting it
    ''' to a number is left to the code that reads it.
    ''' </summary>
    Private _TipoCambioDR As String = ""
    Private _MetodoDePagoDR As String = ""
    ''' <summary>
    ''' NumParcialidad is also text, so "2" and "02" are stored as different values, and nothing
    ''' here ties it to a count.
    ''' </summary>
    Private _NumParcialidad As String = ""
    ''' <summary>
    ''' The three balance fields are independent strings. Nothing here enforces that, for example,
    ''' an ImpSaldoAnt of "100.00" minus an ImpPagado of "40.00" equals an ImpSaldoInsoluto of
    ''' "60.00"; any such relation has to be kept by the code that sets them.
    ''' </summary>
    Private _ImpSaldoAnt As String = ""
    Private _ImpPagado As String = ""
    Private _ImpSaldoInsoluto As String = ""
    ''' <summary>
    ''' Unlike the other text fields this one has no initializer, so ObjetoImpDR returns Nothing
    ''' until set, and a caller that expects "" must check for Nothing.
    ''' </summary>
    Private _ObjetoImpDR As String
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
    Public Property IdDocumento() As String
        Get
            Return (Me._IdDocumento)
        End Get
        Set(ByVal Value As String)
            Me._IdDocumento = Value
        End Set
    End Property
    'NULABLE
    Public Property Serie() As String
        Get
            Return (Me._Serie)
        End Get
        Set(ByVal Value As String)
            Me._Serie = Value
        End Set
    End Property
    'NULABLE
    Public Property Folio() As String
        Get
            Return (Me._Folio)
        End Get
        Set(ByVal Value As String)
            Me._Folio = Value
        End Set
    End Property
    'NULABLE
    Public Property MonedaDR() As String
        Get
            Return (Me._MonedaDR)
        End Get
        Set(ByVal Value As String)
            Me._MonedaDR = Value
        End Set
    End Property
    'NULABLE
    Public Property TipoCambioDR() As String
        Get
            Return (Me._TipoCambioDR)
        End Get
        Set(ByVal Value As String)
            Me._TipoCambioDR = Value
        End Set
    End Property
    'NULABLE
    Public Property MetodoDePagoDR() As String
        Get
            Return (Me._MetodoDePagoDR)
        End Get
        Set(ByVal Value As String)
            Me._MetodoDePagoDR = Value
        End Set
    End Property
    'NULABLE
    Public Property NumParcialidad() As String
        Get
            Return (Me._NumParcialidad)
        End Get
        Set(ByVal Value As String)
            Me._NumParcialidad = Value
        End Set
    End Property
    'NULABLE
    Public Property ImpSaldoAnt() As String
        Get
            Return (Me._ImpSaldoAnt)
        End Get
        Set(ByVal Value As String)
            Me._ImpSaldoAnt = Value
        End Set
    End Property
    'NULABLE
    Public Property ImpPagado() As String
        Get
            Return (Me._ImpPagado)
        End Get
        Set(ByVal Value As String)
            Me._ImpPagado = Value
        End Set
    End Property
    'NULABLE
    Public Property ImpSaldoInsoluto() As String
        Get
            Return (Me._ImpSaldoInsoluto)
        End Get
        Set(ByVal Value As String)
            Me._ImpSaldoInsoluto = Value
        End Set
    End Property

    Public Property ObjetoImpDR() As String
        Get
            Return _ObjetoImpDR
        End Get
        Set(ByVal Value As String)
            _ObjetoImpDR = Value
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

#End Region 'Properties

#Region " Classes Fields, FieldNames, and Validators (User See ) "

    ''' <summary>
    ''' Every property returns a fixed literal. Overridable lets a subclass substitute another
    ''' column name, while Fields holds the same names as constants for places that need
    ''' compile-time values, such as Select Case labels or attribute arguments.
    ''' </summary>
    Public Class FieldNames
        Public Overridable ReadOnly Property ID() As String
            Get
                Return "NUM_DOC"
            End Get
        End Property

        Public Overridable ReadOnly Property IdDocumento() As String
            Get
                Return "IdDocumento"
            End Get
        End Property

        Public Overridable ReadOnly Property Serie() As String
            Get
                Return "Serie"
            End Get
        End Property

        Public Overridable ReadOnly Property Folio() As String
            Get
                Return "Folio"
            End Get
        End Property

        Public Overridable ReadOnly Property MonedaDR() As String
            Get
                Return "MonedaDR"
            End Get
        End Property

        Public Overridable ReadOnly Property TipoCambioDR() As String
            Get
                Return "TipoCambioDR"
            End Get
        End Property

        Public Overridable ReadOnly Property MetodoDePagoDR() As String
            Get
                Return "MetodoDePagoDR"
            End Get
        End Property

        Public Overridable ReadOnly Property NumParcialidad() As String
            Get
                Return "NumParcialidad"
            End Get
        End Property

        Public Overridable ReadOnly Property ImpSaldoAnt() As String
            Get
                Return "ImpSaldoAnt"
            End Get
        End Property

        Public Overridable ReadOnly Property ImpPagado() As String
            Get
                Return "ImpPagado"
            End Get
        End Property

        Public Overridable ReadOnly Property ImpSaldoInsoluto() As String
            Get
                Return "ImpSaldoInsoluto"
            End Get
        End Property
        Public Overridable ReadOnly Property ObjetoImpDR() As String
            Get
                Return "ObjetoImpDR"
            End Get
        End Property
        Public Overridable ReadOnly Property OperacionId() As String
            Get
                Return "OperacionId"
            End Get
        End Property
    End Class

    Public Class Fields
        ''' <summary>
        ''' ID maps to NUM_DOC and not to a column called Id, so a lookup by property name would
        ''' miss it.
        ''' </summary>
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
        Public Const ObjetoImpDR As String = "ObjetoImpDR"
        Public Const OperacionId As String = "OperacionId"
    End Class

#End Region 'Validators

End Class
End Namespace
