' Keeps thirteen values for one record in a mutable object whose read-write properties store and
' return their fields unchanged, with a nested FieldNames class giving a string key for each. No
' constructor is declared, so numeric fields start at 0, strings at Nothing and _FechaPagoReal at
' Date.MinValue. Properties may be set in any order and none depends on another.
Namespace EntityObjects.DIOT

    ''' <summary>
    ''' Equality is by reference, since no Equals override exists; equal contents do not make two
    ''' instances equal.
    ''' </summary>
    Public Class CLS_Permisos_Info
#Region " Private Members "

        ''' <summary>
        ''' _Id is keyed as "Num_Doc" in FieldNames, the same key the other classes in this
        ''' namespace use for their Id.
        ''' </summary>
        Private _Id As Integer
        Private _Clave As String
        Private _Patente As String
        Private _Pedimento As String
        Private _SeccionAduanera As String
        Private _Fraccion As String
        ''' <summary>
        ''' _SecuenciaFraccion is a Double here, as in CLS_Partidas_Info, so values copied between
        ''' the two classes need no conversion.
        ''' </summary>
        Private _SecuenciaFraccion As Double
        Private _ClavePermiso As String
        Private _FirmaDescargo As String
        Private _NumeroPermiso As String
        ''' <summary>
        ''' _ValorComercialDolares and _CantidadMUMTarifa are binary floating point, so 0.1 and
        ''' similar decimals are stored only approximately.
        ''' </summary>
        Private _ValorComercialDolares As Double
        Private _CantidadMUMTarifa As Double
        ''' <summary>
        ''' An unset _FechaPagoReal reads Date.MinValue, never Nothing.
        ''' </summary>
        Private _FechaPagoReal As Date

#End Region

#Region " Constructors "

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Each property is a plain pass-through with no validation, so any value, including
        ''' Nothing or a negative number, is kept as given.
        ''' </summary>
        Public Property Id() As Integer
            Get
                Return _Id
            End Get
            Set(ByVal Value As Integer)
                _Id = Value
            End Set
        End Property

        Public Property Clave() As String
            Get
                Return _Clave
            End Get
            Set(ByVal Value As String)
                _Clave = Value
            End Set
        End Property

        Public Property Patente() As String
            Get
                Return _Patente
            End Get
            Set(ByVal Value As String)
                _Patente = Value
            End Set
        End Property

        Public Property Pedimento() As String
            Get
                Return _Pedimento
            End Get
            Set(ByVal Value As String)
                _Pedimento = Value
            End Set
        End Property

        Public Property SeccionAduanera() As String
            Get
                Return _SeccionAduanera
            End Get
            Set(ByVal Value As String)
                _SeccionAduanera = Value
            End Set
        End Property

        Public Property Fraccion() As String
            Get
                Return _Fraccion
            End Get
            Set(ByVal Value As String)
                _Fraccion = Value
            End Set
        End Property

        Public Property SecuenciaFraccion() As Double
            Get
                Return _SecuenciaFraccion
            End Get
            Set(ByVal Value As Double)
                _SecuenciaFraccion = Value
            End Set
        End Property

        Public Property ClavePermiso() As String
            Get
                Return _ClavePermiso
            End Get
            Set(ByVal Value As String)
                _ClavePermiso = Value
            End Set
        End Property

        ''' <summary>
        ''' The String is stored exactly as passed, with no trimming or length check.
        ''' </summary>
        Public Property FirmaDescargo() As String
            Get
                Return _FirmaDescargo
            End Get
            Set(ByVal Value As String)
                _FirmaDescargo = Value
            End Set
        End Property

        Public Property NumeroPermiso() As String
            Get
                Return _NumeroPermiso
            End Get
            Set(ByVal Value As String)
                _NumeroPermiso = Value
            End Set
        End Property

        Public Property ValorComercialDolares() As Double
            Get
                Return _ValorComercialDolares
            End Get
            Set(ByVal Value As Double)
                _ValorComercialDolares = Value
            End Set
        End Property

        Public Property CantidadMUMTarifa() As Double
            Get
                Return _CantidadMUMTarifa
            End Get
            Set(ByVal Value As Double)
                _CantidadMUMTarifa = Value
            End Set
        End Property

        Public Property FechaPagoReal() As Date
            Get
                Return _FechaPagoReal
            End Get
            Set(ByVal Value As Date)
                _FechaPagoReal = Value
            End Set
        End Property

#End Region

#Region " Public Constants "

        ''' <summary>
        ''' Constant values are copied into calling code at build time. The keys match their
        ''' property names except Id, whose key is "Num_Doc".
        ''' </summary>
        Public Class FieldNames
            Public Const Id As String = "Num_Doc"
            Public Const Clave As String = "Clave"
            Public Const Patente As String = "Patente"
            Public Const Pedimento As String = "Pedimento"
            Public Const SeccionAduanera As String = "SeccionAduanera"
            Public Const Fraccion As String = "Fraccion"
            Public Const SecuenciaFraccion As String = "SecuenciaFraccion"
            Public Const ClavePermiso As String = "ClavePermiso"
            Public Const FirmaDescargo As String = "FirmaDescargo"
            Public Const NumeroPermiso As String = "NumeroPermiso"
            Public Const ValorComercialDolares As String = "ValorComercialDolares"
            Public Const CantidadMUMTarifa As String = "CantidadMUMTarifa"
            Public Const FechaPagoReal As String = "FechaPagoReal"
        End Class

#End Region

    End Class

End Namespace
