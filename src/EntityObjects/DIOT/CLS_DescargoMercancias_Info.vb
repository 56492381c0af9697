' Holds one discharge record as a mutable property bag. Each property reads and writes its own
' private field, with no validation, conversion or change notice, and the nested FieldNames class
' supplies a string name for each property. The same four String values, Clave, Patente, Pedimento
' and SeccionAduanera, also open most of the sibling record classes in this namespace. Nothing is
' computed here, so callers may fill and read the values in any order.
Namespace EntityObjects.DIOT
Public Class CLS_DescargoMercancias_Info
#Region "Declaraciones"
    ''' <summary>
    ''' Backing field for Id. Its FieldNames counterpart is "Num_Doc", not "Id", so code that looks
    ''' this value up through FieldNames.Id uses that name.
    ''' </summary>
    Private _Id As Int32

    Private _Clave As String
    Private _Patente As String
    Private _Pedimento As String
    Private _SeccionAduanera As String
    ''' <summary>
    ''' These two original-operation values are Double, while Patente and Pedimento above are
    ''' String. Moving a value between the pairs therefore needs an explicit conversion, and a
    ''' Double keeps no leading zeros.
    ''' </summary>
    Private _PatenteAduanalOrig As Double
    Private _PedimentoOriginal As Double
    ''' <summary>
    ''' The doubled name is repeated exactly in the field, the property and the FieldNames constant,
    ''' so a rename has to touch all three to keep them matched.
    ''' </summary>
    Private _SeccionAduaneraDespOrigSeccionAduaneraDespOrig As String
    Private _DocumentoOriginal As String
    ''' <summary>
    ''' As a Date value type this is never Nothing; an unset record reports Date.MinValue (1/1/0001
    ''' 00:00:00).
    ''' </summary>
    Private _FechaOperacionOrig As Date
    Private _FraccionOriginal As String
    Private _UnidadMedida As Double
    Private _MercanciaDescargada As Double
    Private _TipoPedimento As Double
#End Region 'End Region

#Region "Propiedades"

    Public Property Id() As Int32
        Get
            Return _Id
        End Get
        Set(ByVal value As Int32)
            _Id = value
        End Set
    End Property

#Region "Propiedades de las Entradas de Pedimentos"

    Public Property Clave() As String
        Get
            Return _Clave
        End Get
        Set(ByVal value As String)
            _Clave = value
        End Set
    End Property

    Public Property Patente() As String
        Get
            Return _Patente
        End Get
        Set(ByVal value As String)
            _Patente = value
        End Set
    End Property

    Public Property Pedimento() As String
        Get
            Return _Pedimento
        End Get
        Set(ByVal value As String)
            _Pedimento = value
        End Set
    End Property

    Public Property SeccionAduanera() As String
        Get
            Return _SeccionAduanera
        End Get
        Set(ByVal value As String)
            _SeccionAduanera = value
        End Set
    End Property

    Public Property PatenteAduanalOrig() As Double
        Get
            Return _PatenteAduanalOrig
        End Get
        Set(ByVal value As Double)
            _PatenteAduanalOrig = value
        End Set
    End Property

    Public Property PedimentoOriginal() As Double
        Get
            Return _PedimentoOriginal
        End Get
        Set(ByVal value As Double)
            _PedimentoOriginal = value
        End Set
    End Property

    Public Property SeccionAduaneraDespOrigSeccionAduaneraDespOrig() As String
        Get
            Return _SeccionAduaneraDespOrigSeccionAduaneraDespOrig
        End Get
        Set(ByVal value As String)
            _SeccionAduaneraDespOrigSeccionAduaneraDespOrig = value
        End Set
    End Property

    Public Property DocumentoOriginal() As String
        Get
            Return _DocumentoOriginal
        End Get
        Set(ByVal value As String)
            _DocumentoOriginal = value
        End Set
    End Property

    Public Property FechaOperacionOrig() As Date
        Get
            Return _FechaOperacionOrig
        End Get
        Set(ByVal value As Date)
            _FechaOperacionOrig = value
        End Set
    End Property

    Public Property FraccionOriginal() As String
        Get
            Return _FraccionOriginal
        End Get
        Set(ByVal value As String)
            _FraccionOriginal = value
        End Set
    End Property

    Public Property UnidadMedida() As Double
        Get
            Return _UnidadMedida
        End Get
        Set(ByVal value As Double)
            _UnidadMedida = value
        End Set
    End Property

    Public Property MercanciaDescargada() As Double
        Get
            Return _MercanciaDescargada
        End Get
        Set(ByVal value As Double)
            _MercanciaDescargada = value
        End Set
    End Property

    ''' <summary>
    ''' TipoPedimento is a Double here but a String in CLS_DiferenciasContribucionesPedimento_Info,
    ''' so comparing or copying it between the two classes needs a conversion.
    ''' </summary>
    Public Property TipoPedimento() As Double
        Get
            Return _TipoPedimento
        End Get
        Set(ByVal value As Double)
            _TipoPedimento = value
        End Set
    End Property

#End Region

#End Region 'End Region

#Region "Clase"
    ''' <summary>
    ''' String names paired one to one with the properties above; every constant equals its property
    ''' name except Id. As Const values they are copied into referencing code at compile time, so
    ''' changing a string takes effect only after those callers are rebuilt.
    ''' </summary>
    Public Class FieldNames

        Public Const Id As String = "Num_Doc"

#Region "Informacion de las entradas"

        Public Const Clave As String = "Clave"
        Public Const Patente As String = "Patente"
        Public Const Pedimento As String = "Pedimento"
        Public Const SeccionAduanera As String = "SeccionAduanera"
        Public Const PatenteAduanalOrig As String = "PatenteAduanalOrig"
        Public Const PedimentoOriginal As String = "PedimentoOriginal"
        Public Const SeccionAduaneraDespOrigSeccionAduaneraDespOrig As String = "SeccionAduaneraDespOrigSeccionAduaneraDespOrig"
        Public Const DocumentoOriginal As String = "DocumentoOriginal"
        Public Const FechaOperacionOrig As String = "FechaOperacionOrig"
        Public Const FraccionOriginal As String = "FraccionOriginal"
        Public Const UnidadMedida As String = "UnidadMedida"
        Public Const MercanciaDescargada As String = "MercanciaDescargada"
        ''' <summary>
        ''' Last entry. A property added to the class gets a name here only if a matching constant
        ''' is added by hand.
        ''' </summary>
        Public Const TipoPedimento As String = "TipoPedimento"

#End Region

    End Class
#End Region

End Class
End Namespace
