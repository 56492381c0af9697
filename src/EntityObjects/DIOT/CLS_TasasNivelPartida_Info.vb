' Carries eleven values for one record in the same shape as the other classes of this namespace:
' private fields behind pass-through properties, plus a nested FieldNames class with a name string
' per property. The first five values repeat those of CLS_SeleccionAutomatizada_Info and
' CLS_TasasPedimento_Info. The rest add Fraccion and its sequence, a contribution key, rate and
' rate type, and a payment date. No value is validated or derived, so what the caller assigns is
' what is read back.
Namespace EntityObjects.DIOT
    Public Class CLS_TasasNivelPartida_Info
        Private _Id As Integer
        Private _Clave As String
        Private _Patente As String
        Private _Pedimento As String
        Private _SeccionAduanera As String
        ''' <summary>
        ''' Fraccion is text while SecuenciaFraccion is Double, so leading zeros survive in the
        ''' first but not in the second.
        ''' </summary>
        Private _Fraccion As String
        Private _SecuenciaFraccion As Double
        Private _ClaveContribucion As Double
        ''' <summary>
        ''' TasaContribucion is a Double, so a rate such as 0.16 is held in binary floating point
        ''' and may not compare exactly equal to a decimal literal. ClaveContribucion and TipoTasa
        ''' are Double codes with 0 as their unset value.
        ''' </summary>
        Private _TasaContribucion As Double
        Private _TipoTasa As Double
        ''' <summary>
        ''' Reads as Date.MinValue until assigned, and that default can't be told apart from a real
        ''' value of the same date.
        ''' </summary>
        Private _FechaPagoReal As Date

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Id pairs with Num_Doc, and every other constant equals its property name, so only Id
        ''' needs mapping when names are matched by text.
        ''' </summary>
        Public Class FieldNames
            Public Const Id As String = "Num_Doc"
            Public Const Clave As String = "Clave"
            Public Const Patente As String = "Patente"
            Public Const Pedimento As String = "Pedimento"
            Public Const SeccionAduanera As String = "SeccionAduanera"
            Public Const Fraccion As String = "Fraccion"
            Public Const SecuenciaFraccion As String = "SecuenciaFraccion"
            Public Const ClaveContribucion As String = "ClaveContribucion"
            Public Const TasaContribucion As String = "TasaContribucion"
            Public Const TipoTasa As String = "TipoTasa"
            Public Const FechaPagoReal As String = "FechaPagoReal"
        End Class
        ''' <summary>
        ''' Plain pass-through to the backing field, using the assign-to-name return in the getter.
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
        Public Property Fraccion() As String
            Get
                Fraccion = _Fraccion
            End Get
            Set(ByVal value As String)
                _Fraccion = value
            End Set
        End Property
        Public Property SecuenciaFraccion() As Double
            Get
                SecuenciaFraccion = _SecuenciaFraccion
            End Get
            Set(ByVal value As Double)
                _SecuenciaFraccion = value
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
