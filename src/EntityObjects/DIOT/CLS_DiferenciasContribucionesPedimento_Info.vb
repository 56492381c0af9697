' Holds one contribution-difference record as a mutable property bag, with each property wrapping
' a private field and no checks. The nested FieldNames class names each property as a string. The
' key values Clave, Patente, Pedimento and SeccionAduanera are Strings, while the contribution
' code, payment form and amount are Doubles.
Namespace EntityObjects.DIOT
Public Class CLS_DiferenciasContribucionesPedimento_Info
#Region "Declaraciones"
    ''' <summary>
    ''' Mapped to "Num_Doc" in FieldNames rather than "Id".
    ''' </summary>
    Private _Id As Int32

    Private _Clave As String
    Private _Patente As String
    Private _Pedimento As String
    Private _SeccionAduanera As String
    ''' <summary>
    ''' ClaveContribucion and FormaPago are codes held as Double, so codes read as text have to be
    ''' converted before assignment.
    ''' </summary>
    Private _ClaveContribucion As Double
    Private _FormaPago As Double
    ''' <summary>
    ''' As a Double, ImportePago carries binary rounding; for example 0.1 + 0.2 gives
    ''' 0.30000000000000004, so amount comparisons need a tolerance.
    ''' </summary>
    Private _ImportePago As Double
    ''' <summary>
    ''' TipoPedimento is a String here but a Double in CLS_DescargoMercancias_Info, so values moved
    ''' between the two classes need a conversion.
    ''' </summary>
    Private _TipoPedimento As String
    Private _FechaPagoReal As Date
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

    Public Property ClaveContribucion() As Double
        Get
            Return _ClaveContribucion
        End Get
        Set(ByVal value As Double)
            _ClaveContribucion = value
        End Set
    End Property

    Public Property FormaPago() As Double
        Get
            Return _FormaPago
        End Get
        Set(ByVal value As Double)
            _FormaPago = value
        End Set
    End Property

    Public Property ImportePago() As Double
        Get
            Return _ImportePago
        End Get
        Set(ByVal value As Double)
            _ImportePago = value
        End Set
    End Property

    Public Property TipoPedimento() As String
        Get
            Return _TipoPedimento
        End Get
        Set(ByVal value As String)
            _TipoPedimento = value
        End Set
    End Property

    Public Property FechaPagoReal() As Date
        Get
            Return _FechaPagoReal
        End Get
        Set(ByVal value As Date)
            _FechaPagoReal = value
        End Set
    End Property

#End Region

#End Region 'End Region

#Region "Clase"
    ''' <summary>
    ''' Each constant equals its property's name except Id. Const strings are compiled into callers,
    ''' so editing one requires rebuilding them.
    ''' </summary>
    Public Class FieldNames

        Public Const Id As String = "Num_Doc"

#Region "Informacion de las entradas"

        Public Const Clave As String = "Clave"
        Public Const Patente As String = "Patente"
        Public Const Pedimento As String = "Pedimento"
        Public Const SeccionAduanera As String = "SeccionAduanera"
        Public Const ClaveContribucion As String = "ClaveContribucion"
        Public Const FormaPago As String = "FormaPago"
        Public Const ImportePago As String = "ImportePago"
        Public Const TipoPedimento As String = "TipoPedimento"
        Public Const FechaPagoReal As String = "FechaPagoReal"

#End Region

    End Class
#End Region

End Class
End Namespace
