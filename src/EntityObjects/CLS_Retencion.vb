' Represents one tax line with Impuesto, Importe, Base, Retencion, TipoFactor and TasaOCuota, plus
' an Id and the OperacionId that ties it to an operation. The members mix types: Base is a Decimal
' while Importe and TasaOCuota are strings, so arithmetic between them needs a conversion.
' FieldNames and Fields give the column name of every member, with Id mapped to NUM_DOC.
Namespace EntityObjects
Public Class CLS_Retencion

    Private _ID As Integer = 0
    ''' <summary>
    ''' Impuesto and Importe start as empty strings, so they never read Nothing unless Nothing is
    ''' assigned.
    ''' </summary>
    Private _Impuesto As String = ""
    Private _Importe As String = ""
    Private _OperacionId As Integer = 0
    ''' <summary>
    ''' Base has no initializer but, as a Decimal, still starts at 0D, so a base of zero and an
    ''' unset base look the same.
    ''' </summary>
    Private _Base As Decimal
    ''' <summary>
    ''' Retencion, TipoFactor and TasaOCuota have no initializer, so they read Nothing until set,
    ''' unlike Impuesto and Importe, which read "".
    ''' </summary>
    Private _Retencion As String
    Private _TipoFactor As String
    ''' <summary>
    ''' TasaOCuota is text, so "0.160000" and "0.16" are different values here; any numeric
    ''' comparison is left to callers.
    ''' </summary>
    Private _TasaOCuota As String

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
            Me._Impuesto = Value
        End Set
    End Property
    'NULABLE
    Public Property Importe() As String
        Get
            Return (Me._Importe)
        End Get
        Set(ByVal Value As String)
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

    Public Property Base() As Decimal
        Get
            Return _Base
        End Get
        Set(ByVal value As Decimal)
            _Base = value
        End Set
    End Property

    Public Property Retencion() As String
        Get
            Return _Retencion
        End Get
        Set(ByVal value As String)
            _Retencion = value
        End Set
    End Property

    Public Property TipoFactor() As String
        Get
            Return _TipoFactor
        End Get
        Set(ByVal value As String)
            _TipoFactor = value
        End Set
    End Property

    Public Property TasaOCuota() As String
        Get
            Return _TasaOCuota
        End Get
        Set(ByVal value As String)
            _TasaOCuota = value
        End Set
    End Property
#End Region

#Region " Classes Fields, FieldNames, and Validators (User See ) "

    ''' <summary>
    ''' The names are listed in a different order from the properties, with Retencion before Base.
    ''' The order has no effect on the strings returned.
    ''' </summary>
    Public Class FieldNames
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

        Public Overridable ReadOnly Property Retencion() As String
            Get
                Return "Retencion"
            End Get
        End Property

        Public Overridable ReadOnly Property Base() As String
            Get
                Return "Base"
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

    End Class

    ''' <summary>
    ''' Each constant equals the literal returned by the FieldNames property of the same name, so
    ''' both must change together if a column is renamed.
    ''' </summary>
    Public Class Fields
        Public Const ID As String = "NUM_DOC"
        Public Const Impuesto As String = "Impuesto"
        Public Const Importe As String = "Importe"
        Public Const OperacionId As String = "OperacionId"
        Public Const Retencion As String = "Retencion"
        Public Const Base As String = "Base"
        Public Const TipoFactor As String = "TipoFactor"
        Public Const TasaOCuota As String = "TasaOCuota"
    End Class
#End Region

End Class

End Namespace
