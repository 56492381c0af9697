' Holds one account-statement entry as plain values: an integer Id read from the Num_Doc column, a
' UUID, an operation type and an account number as text, and SubTotal and Total as Double. Each
' property only stores and returns its field. Nothing derives Total from SubTotal or checks that
' the two agree.
Namespace EntityObjects
    Public Class CLS_EstadoDeCuentaCombustibleInfo

        Public Class FieldNames
            Public Const Id As String = "Num_Doc"
            Public Const UUID As String = "UUID"
            Public Const TipoOperacion As String = "TipoOperacion"
            Public Const NumeroDeCuenta As String = "NumeroDeCuenta"
            Public Const SubTotal As String = "SubTotal"
            Public Const Total As String = "Total"
        End Class

        ''' <summary>
        ''' No initializers, so strings start as Nothing and numbers start at 0.
        ''' </summary>
        Private _Id As Integer
        Private _UUID As String
        Private _TipoOperacion As String
        Private _NumeroDeCuenta As String
        ''' <summary>
        ''' Stored as Double, so amounts carry binary floating-point rounding; for example, 0.1 +
        ''' 0.2 stored here is not exactly 0.3.
        ''' </summary>
        Private _SubTotal As Double
        Private _Total As Double

        Public Property Id() As Integer
            Get
                Return _Id
            End Get
            Set(ByVal value As Integer)
                _Id = value
            End Set
        End Property

        Public Property UUID() As String
            Get
                Return _UUID
            End Get
            Set(ByVal value As String)
                _UUID = value
            End Set
        End Property

        Public Property TipoOperacion() As String
            Get
                Return _TipoOperacion
            End Get
            Set(ByVal value As String)
                _TipoOperacion = value
            End Set
        End Property

        Public Property NumeroDeCuenta() As String
            Get
                Return _NumeroDeCuenta
            End Get
            Set(ByVal value As String)
                _NumeroDeCuenta = value
            End Set
        End Property

        Public Property SubTotal() As Double
            Get
                Return _SubTotal
            End Get
            Set(ByVal value As Double)
                _SubTotal = value
            End Set
        End Property

        Public Property Total() As Double
            Get
                Return _Total
            End Get
            Set(ByVal value As Double)
                _Total = value
            End Set
        End Property

    End Class
End Namespace
