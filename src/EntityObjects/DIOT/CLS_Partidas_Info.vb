' Holds one record of thirty-two values as a plain mutable object. Each private field is exposed
' by a read-write property that stores and returns the value unchanged. The nested FieldNames
' class supplies a string key for each property. No constructor is declared, so Visual Basic
' supplies a public parameterless one, and every field starts at its type default: 0 for Integer
' and Double, Nothing for String, and Date.MinValue for Date. Callers fill an instance by setting
' properties one at a time in any order. Nothing ties one field to another or checks ranges, so
' the object never rejects input.
Namespace EntityObjects.DIOT

    ''' <summary>
    ''' Neither Equals nor GetHashCode is overridden, so instances compare by reference. Two records
    ''' holding identical values are still different keys in a dictionary or set.
    ''' </summary>
    Public Class CLS_Partidas_Info
#Region " Private Members "

        ''' <summary>
        ''' _Id is the only Integer field. Its key in FieldNames is "Num_Doc", not "Id", so code
        ''' that pairs properties with keys by matching their text will miss it.
        ''' </summary>
        Private _Id As Integer
        Private _Clave As String
        Private _Patente As String
        ''' <summary>
        ''' _Patente and _Pedimento are Strings, so any leading zeros, padding or spacing in their
        ''' text is kept exactly as set.
        ''' </summary>
        Private _Pedimento As String
        Private _SeccionAduanera As String
        ''' <summary>
        ''' _Fraccion and _SubdivisionFraccion are separate Strings; the class never joins or splits
        ''' them.
        ''' </summary>
        Private _Fraccion As String
        ''' <summary>
        ''' _SecuenciaFraccion is a Double rather than an Integer. A whole value such as 3 reads
        ''' back as 3.0, and a fractional value such as 2.5 is accepted just as readily.
        ''' </summary>
        Private _SecuenciaFraccion As Double
        Private _SubdivisionFraccion As String
        Private _DescripcionMercancia As String
        ''' <summary>
        ''' The amounts from here through _ValorDolares are binary floating point. A value such as
        ''' 0.1 is stored only approximately, so sums over many records can differ from decimal
        ''' totals in the last digits.
        ''' </summary>
        Private _PrecioUnitario As Double
        Private _ValorAduana As Double
        Private _ValorComercial As Double
        Private _ValorDolares As Double
        ''' <summary>
        ''' Quantities are Doubles and their units are Strings held in separate fields, so setting a
        ''' quantity never changes a unit or the reverse.
        ''' </summary>
        Private _CantidadUMComercial As Double
        Private _UnidadMedidaComercial As String
        Private _CantidadUMTarifa As Double
        Private _UnidadMedidaTarifa As String
        Private _ValorAgregado As Double
        Private _ClaveVinculacion As String
        Private _MetodoValorizacion As String
        Private _CodigoMercanciaProducto As String
        Private _MarcaMercanciaProducto As String
        Private _ModeloMercanciaProducto As String
        ''' <summary>
        ''' The country and state fields through _EntidadFedVendedor are free text, checked against
        ''' no list of codes.
        ''' </summary>
        Private _PaisOrigenDestino As String
        Private _PaisCompradorVendedor As String
        Private _EntidadFedOrigen As String
        Private _EntidadFedDestino As String
        Private _EntidadFedComprador As String
        Private _EntidadFedVendedor As String
        Private _TipoOperacion As String
        Private _ClaveDocumento As String
        ''' <summary>
        ''' _FechaPagoReal is a Date, which is a value type, so a record whose date was never set
        ''' reports Date.MinValue rather than Nothing. A test for a missing date has to compare
        ''' against that value.
        ''' </summary>
        Private _FechaPagoReal As Date

#End Region

#Region " Constructors "

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Every property below is a pass-through: Get returns the field and Set stores Value with
        ''' no trimming, validation or change notification. Nothing, empty strings, negative amounts
        ''' and NaN are all kept as given.
        ''' </summary>
        Public Property Id() As Integer
            Get
                Return _Id
            End Get
            Set(ByVal Value As Integer)
                _Id = Value
            End Set
        End Property

        ''' <summary>
        ''' Set keeps the same string reference it receives; .NET strings are immutable, so no later
        ''' action elsewhere can alter the stored text.
        ''' </summary>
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

        ''' <summary>
        ''' Because the type is Double, this property accepts fractional values as well as whole
        ''' numbers; no rounding happens here.
        ''' </summary>
        Public Property SecuenciaFraccion() As Double
            Get
                Return _SecuenciaFraccion
            End Get
            Set(ByVal Value As Double)
                _SecuenciaFraccion = Value
            End Set
        End Property

        Public Property SubdivisionFraccion() As String
            Get
                Return _SubdivisionFraccion
            End Get
            Set(ByVal Value As String)
                _SubdivisionFraccion = Value
            End Set
        End Property

        Public Property DescripcionMercancia() As String
            Get
                Return _DescripcionMercancia
            End Get
            Set(ByVal Value As String)
                _DescripcionMercancia = Value
            End Set
        End Property

        ''' <summary>
        ''' PrecioUnitario is not computed from ValorComercial and CantidadUMComercial. With
        ''' ValorComercial 100 and CantidadUMComercial 4, it still holds whatever was last assigned,
        ''' not 25.
        ''' </summary>
        Public Property PrecioUnitario() As Double
            Get
                Return _PrecioUnitario
            End Get
            Set(ByVal Value As Double)
                _PrecioUnitario = Value
            End Set
        End Property

        Public Property ValorAduana() As Double
            Get
                Return _ValorAduana
            End Get
            Set(ByVal Value As Double)
                _ValorAduana = Value
            End Set
        End Property

        Public Property ValorComercial() As Double
            Get
                Return _ValorComercial
            End Get
            Set(ByVal Value As Double)
                _ValorComercial = Value
            End Set
        End Property

        ''' <summary>
        ''' ValorDolares is independent of ValorComercial and ValorAduana; no exchange rate or
        ''' conversion is applied inside the class.
        ''' </summary>
        Public Property ValorDolares() As Double
            Get
                Return _ValorDolares
            End Get
            Set(ByVal Value As Double)
                _ValorDolares = Value
            End Set
        End Property

        Public Property CantidadUMComercial() As Double
            Get
                Return _CantidadUMComercial
            End Get
            Set(ByVal Value As Double)
                _CantidadUMComercial = Value
            End Set
        End Property

        Public Property UnidadMedidaComercial() As String
            Get
                Return _UnidadMedidaComercial
            End Get
            Set(ByVal Value As String)
                _UnidadMedidaComercial = Value
            End Set
        End Property

        Public Property CantidadUMTarifa() As Double
            Get
                Return _CantidadUMTarifa
            End Get
            Set(ByVal Value As Double)
                _CantidadUMTarifa = Value
            End Set
        End Property

        Public Property UnidadMedidaTarifa() As String
            Get
                Return _UnidadMedidaTarifa
            End Get
            Set(ByVal Value As String)
                _UnidadMedidaTarifa = Value
            End Set
        End Property

        ''' <summary>
        ''' When never set, ValorAgregado reads 0, which cannot be told apart from an explicit zero.
        ''' </summary>
        Public Property ValorAgregado() As Double
            Get
                Return _ValorAgregado
            End Get
            Set(ByVal Value As Double)
                _ValorAgregado = Value
            End Set
        End Property

        Public Property ClaveVinculacion() As String
            Get
                Return _ClaveVinculacion
            End Get
            Set(ByVal Value As String)
                _ClaveVinculacion = Value
            End Set
        End Property

        Public Property MetodoValorizacion() As String
            Get
                Return _MetodoValorizacion
            End Get
            Set(ByVal Value As String)
                _MetodoValorizacion = Value
            End Set
        End Property

        Public Property CodigoMercanciaProducto() As String
            Get
                Return _CodigoMercanciaProducto
            End Get
            Set(ByVal Value As String)
                _CodigoMercanciaProducto = Value
            End Set
        End Property

        Public Property MarcaMercanciaProducto() As String
            Get
                Return _MarcaMercanciaProducto
            End Get
            Set(ByVal Value As String)
                _MarcaMercanciaProducto = Value
            End Set
        End Property

        Public Property ModeloMercanciaProducto() As String
            Get
                Return _ModeloMercanciaProducto
            End Get
            Set(ByVal Value As String)
                _ModeloMercanciaProducto = Value
            End Set
        End Property

        Public Property PaisOrigenDestino() As String
            Get
                Return _PaisOrigenDestino
            End Get
            Set(ByVal Value As String)
                _PaisOrigenDestino = Value
            End Set
        End Property

        Public Property PaisCompradorVendedor() As String
            Get
                Return _PaisCompradorVendedor
            End Get
            Set(ByVal Value As String)
                _PaisCompradorVendedor = Value
            End Set
        End Property

        Public Property EntidadFedOrigen() As String
            Get
                Return _EntidadFedOrigen
            End Get
            Set(ByVal Value As String)
                _EntidadFedOrigen = Value
            End Set
        End Property

        Public Property EntidadFedDestino() As String
            Get
                Return _EntidadFedDestino
            End Get
            Set(ByVal Value As String)
                _EntidadFedDestino = Value
            End Set
        End Property

        Public Property EntidadFedComprador() As String
            Get
                Return _EntidadFedComprador
            End Get
            Set(ByVal Value As String)
                _EntidadFedComprador = Value
            End Set
        End Property

        Public Property EntidadFedVendedor() As String
            Get
                Return _EntidadFedVendedor
            End Get
            Set(ByVal Value As String)
                _EntidadFedVendedor = Value
            End Set
        End Property

        Public Property TipoOperacion() As String
            Get
                Return _TipoOperacion
            End Get
            Set(ByVal Value As String)
                _TipoOperacion = Value
            End Set
        End Property

        Public Property ClaveDocumento() As String
            Get
                Return _ClaveDocumento
            End Get
            Set(ByVal Value As String)
                _ClaveDocumento = Value
            End Set
        End Property

        ''' <summary>
        ''' The whole Date, including any time of day and its Kind, is stored as passed in; nothing
        ''' truncates it to a day.
        ''' </summary>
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
        ''' These constants are compile-time values that Visual Basic copies into each caller when
        ''' it is built, so a changed string here reaches other assemblies only after they are
        ''' rebuilt. Each constant has the same name as a property of the outer class.
        ''' </summary>
        Public Class FieldNames
            ''' <summary>
            ''' Id is the one key whose text differs from its member name; the other thirty-one
            ''' constants repeat their property names exactly.
            ''' </summary>
            Public Const Id As String = "Num_Doc"
            Public Const Clave As String = "Clave"
            Public Const Patente As String = "Patente"
            Public Const Pedimento As String = "Pedimento"
            Public Const SeccionAduanera As String = "SeccionAduanera"
            Public Const Fraccion As String = "Fraccion"
            Public Const SecuenciaFraccion As String = "SecuenciaFraccion"
            Public Const SubdivisionFraccion As String = "SubdivisionFraccion"
            Public Const DescripcionMercancia As String = "DescripcionMercancia"
            Public Const PrecioUnitario As String = "PrecioUnitario"
            Public Const ValorAduana As String = "ValorAduana"
            Public Const ValorComercial As String = "ValorComercial"
            Public Const ValorDolares As String = "ValorDolares"
            Public Const CantidadUMComercial As String = "CantidadUMComercial"
            Public Const UnidadMedidaComercial As String = "UnidadMedidaComercial"
            Public Const CantidadUMTarifa As String = "CantidadUMTarifa"
            Public Const UnidadMedidaTarifa As String = "UnidadMedidaTarifa"
            Public Const ValorAgregado As String = "ValorAgregado"
            Public Const ClaveVinculacion As String = "ClaveVinculacion"
            Public Const MetodoValorizacion As String = "MetodoValorizacion"
            Public Const CodigoMercanciaProducto As String = "CodigoMercanciaProducto"
            Public Const MarcaMercanciaProducto As String = "MarcaMercanciaProducto"
            Public Const ModeloMercanciaProducto As String = "ModeloMercanciaProducto"
            Public Const PaisOrigenDestino As String = "PaisOrigenDestino"
            Public Const PaisCompradorVendedor As String = "PaisCompradorVendedor"
            Public Const EntidadFedOrigen As String = "EntidadFedOrigen"
            Public Const EntidadFedDestino As String = "EntidadFedDestino"
            Public Const EntidadFedComprador As String = "EntidadFedComprador"
            Public Const EntidadFedVendedor As String = "EntidadFedVendedor"
            Public Const TipoOperacion As String = "TipoOperacion"
            Public Const ClaveDocumento As String = "ClaveDocumento"
            ''' <summary>
            ''' The same "FechaPagoReal" text is used by CLS_Permisos_Info and
            ''' CLS_Rectificaciones_Info, as "Num_Doc" is for Id, so a key alone does not tell which
            ''' record type a value belongs to.
            ''' </summary>
            Public Const FechaPagoReal As String = "FechaPagoReal"
        End Class

#End Region

    End Class

End Namespace
