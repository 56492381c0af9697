' Carries ten values for one record: the same five leading values as CLS_TasasNivelPartida_Info,
' then a contribution key, rate and rate type, a TipoPedimento code and a payment date. Against
' that class it drops Fraccion and SecuenciaFraccion and adds TipoPedimento, and its other nine
' property names and name strings match. Properties pass values through unchanged, and FieldNames
' holds one name string per property.
Namespace EntityObjects.DIOT
    Public Class CLS_TasasPedimento_Info
        Private _Id As Integer
        Private _Clave As String
        Private _Patente As String
        Private _Pedimento As String
        Private _SeccionAduanera As String
        ''' <summary>
        ''' The three codes and the rate are Double with 0 as the unset value, so a record whose
        ''' rate was never assigned reads the same as one with a real rate of 0.
        ''' </summary>
        Private _ClaveContribucion As Double
        Private _TasaContribucion As Double
        Private _TipoTasa As Double
        ''' <summary>
        ''' Because TipoPedimento is a Double code, converting it with CInt rounds any fractional
        ''' part, with halves going to the even neighbour, so 2.5 becomes 2.
        ''' </summary>
        Private _TipoPedimento As Double
        Private _FechaPagoReal As Date

        ''' <summary>
        ''' Empty constructor; FechaPagoReal starts at Date.MinValue and the strings at Nothing.
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' Id maps to Num_Doc as in the other classes of this namespace; the remaining constants
        ''' repeat their property names.
        ''' </summary>
        Public Class FieldNames
            Public Const Id As String = "Num_Doc"
            Public Const Clave As String = "Clave"
            Public Const Patente As String = "Patente"
            Public Const Pedimento As String = "Pedimento"
            Public Const SeccionAduanera As String = "SeccionAduanera"
            Public Const ClaveContribucion As String = "ClaveContribucion"
            Public Const TasaContribucion As String = "TasaContribucion"
            Public Const TipoTasa As String = "TipoTasa"
            Public Const TipoPedimento As String = "TipoPedimento"
            Public Const FechaPagoReal As String = "FechaPagoReal"
        End Class
        ''' <summary>
        ''' Pass-through property; the same pattern repeats for every member below.
        ''' </summary>
        Public Property Id() As Integer
            Get
                Id = _Id
            End Get
            Set(ByVal value As Integer)
                _Id = value
            End Set
        End Property
        Public Property Clave() As String
            Get
                Clave = _Clave
            End Get
            Set(ByVal value As String)
                _Clave = value
            End Set
        End Property
        Public Property Patente() As String
            Get
                Patente = _Patente
            End Get
            Set(ByVal value As String)
                _Patente = value
            End Set
        End Property
        Public Property Pedimento() As String
            Get
                Pedimento = _Pedimento
            End Get
            Set(ByVal value As String)
                _Pedimento = value
            End Set
        End Property
        Public Property SeccionAduanera() As String
            Get
                SeccionAduanera = _SeccionAduanera
            End Get
            Set(ByVal value As String)
                _SeccionAduanera = value
            End Set
        End Property
        Public Property ClaveContribucion() As Double
            Get
                ClaveContribucion = _ClaveContribucion
            End Get
            Set(ByVal value As Double)
                _ClaveContribucion = value
            End Set
        End Property
        Public Property TasaContribucion() As Double
            Get
                TasaContribucion = _TasaContribucion
            End Get
            Set(ByVal value As Double)
                _TasaContribucion = value
            End Set
        End Property
        Public Property TipoTasa() As Double
            Get
                TipoTasa = _TipoTasa
            End Get
            Set(ByVal value As Double)
                _TipoTasa = value
            End Set
        End Property
        Public Property TipoPedimento() As Double
            Get
                TipoPedimento = _TipoPedimento
            End Get
            Set(ByVal value As Double)
                _TipoPedimento = value
            End Set
        End Property
        Public Property FechaPagoReal() As Date
            Get
                FechaPagoReal = _FechaPagoReal
            End Get
            Set(ByVal value As Date)
                _FechaPagoReal = value
            End Set
        End Property
    End Class
End Namespace
