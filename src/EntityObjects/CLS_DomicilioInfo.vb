Namespace EntityObjects
    ''' <summary>
    ''' Holds fiscal address data. Unlike the other classes in this folder, it declares no
    ''' field-name constants.
    ''' </summary>
    Public Class CLS_DomicilioInfo
#Region " Variables "
        ''' <summary>
        ''' These fields start as "" only because the constructor sets them. The setters replace
        ''' "" or Nothing with a placeholder default before storing it.
        ''' </summary>
        Private m_calle As String
        Private m_noExterior As String
        Private m_noInterior As String
        Private m_colonia As String
        Private m_localidad As String
        Private m_referencia As String
        Private m_municipio As String
        Private m_estado As String
        Private m_pais As String
        Private m_codigoPostal As String
#End Region

#Region " Propiedades "
        ''' <summary>
        ''' Obtiene o establece la calle
        ''' </summary>
        Public Property Calle() As String
            Get
                Return Me.m_calle
            End Get
            Set(ByVal Value As String)
                Value = CStr(IIf(Value = String.Empty, ".", Value))
                Me.m_calle = Value
            End Set
        End Property

        ''' <summary>
        ''' Obtiene o establece el numero exterior
        ''' </summary>
        Public Property noExterior() As String
            Get
                Return Me.m_noExterior
            End Get
            Set(ByVal Value As String)
                Value = CStr(IIf(Value = String.Empty, "0", Value))
                Me.m_noExterior = Value
            End Set
        End Property

        ''' <summary>
        ''' Obtiene o establece el numero interior
        ''' </summary>
        Public Property noInterior() As String
            Get
                Return Me.m_noInterior
            End Get
            Set(ByVal Value As String)
                Value = CStr(IIf(Value = String.Empty, "0", Value))
                Me.m_noInterior = Value
            End Set
        End Property

        ''' <summary>
        ''' Obtiene o establece la colonia
        ''' </summary>
        Public Property Colonia() As String
            Get
                Return Me.m_colonia
            End Get
            Set(ByVal Value As String)
                Value = CStr(IIf(Value = String.Empty, ".", Value))
                Me.m_colonia = Value
            End Set
        End Property

        ''' <summary>
        ''' Obtiene o establece la localidad
        ''' </summary>
        Public Property Localidad() As String
            Get
                Return Me.m_localidad
            End Get
            Set(ByVal Value As String)
                Value = CStr(IIf(Value = String.Empty, ".", Value))
                Me.m_localidad = Value
            End Set
        End Property

        ''' <summary>
        ''' Obtiene o establece la referencia
        ''' </summary>
        Public Property Referencia() As String
            Get
                Return Me.m_referencia
            End Get
            Set(ByVal Value As String)
                Value = CStr(IIf(Value = String.Empty, ".", Value))
                Me.m_referencia = Value
            End Set
        End Property

        ''' <summary>
        ''' Obtiene o establece el municipio
        ''' </summary>
        Public Property Municipio() As String
            Get
                Return Me.m_municipio
            End Get
            Set(ByVal Value As String)
                Value = CStr(IIf(Value = String.Empty, ".", Value))
                Me.m_municipio = Value
            End Set
        End Property

        ''' <summary>
        ''' Obtiene o establece el estado
        ''' </summary>
        Public Property Estado() As String
            Get
                Return Me.m_estado
            End Get
            Set(ByVal Value As String)
                Value = CStr(IIf(Value = String.Empty, ".", Value))
                Me.m_estado = Value
            End Set
        End Property

        ''' <summary>
        ''' Obtiene o establece el pais
        ''' </summary>
        Public Property Pais() As String
            Get
                Return Me.m_pais
            End Get
            Set(ByVal Value As String)
                Value = CStr(IIf(Value = String.Empty, "MEXICO", Value))
                Me.m_pais = Value
            End Set
        End Property

        ''' <summary>
        ''' Obtiene o establece el codigo postal
        ''' </summary>
        Public Property CodigoPostal() As String
            Get
                Return Me.m_codigoPostal
            End Get
            Set(ByVal Value As String)
                Value = CStr(IIf(Value = String.Empty, "0", Value))
                Me.m_codigoPostal = Value
            End Set
        End Property
#End Region

#Region " Constructores "
        ''' <summary>
        ''' The constructor writes the fields directly instead of going through the property
        ''' setters, so every address part starts as "".
        ''' </summary>
        Public Sub New()
            Me.m_calle = ""
            Me.m_noExterior = ""
            Me.m_noInterior = ""
            Me.m_colonia = ""
            Me.m_localidad = ""
            Me.m_referencia = ""
            Me.m_municipio = ""
            Me.m_estado = ""
            Me.m_pais = ""
            Me.m_codigoPostal = ""
        End Sub
#End Region

    End Class
End Namespace
