' Holds one pedimento date entry as a mutable property bag. It has a text TipoFecha beside two
' Date values, plus the shared Clave, Patente, Pedimento and SeccionAduanera keys, and FieldNames
' names each property.
Namespace EntityObjects.DIOT
Public Class CLS_FechaPedimento_Info
#Region "Declaraciones"
    ''' <summary>
    ''' Named "Num_Doc" in FieldNames, not "Id".
    ''' </summary>
    Private _Id As Int32

    Private _Clave As String
    Private _Patente As String
    Private _Pedimento As String
    Private _SeccionAduanera As String
    ''' <summary>
    ''' TipoFecha is free text. Nothing here restricts it to a set of values or ties it to either
    ''' date below.
    ''' </summary>
    Private _TipoFecha As String
    ''' <summary>
    ''' Both dates are value types, so an unset one reads as Date.MinValue. A missing date can only
    ''' be detected by comparing against that value.
    ''' </summary>
    Private _FechaOperacion As Date
    Private _FechaValidacionPagoR As Date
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

    Public Property TipoFecha() As String
        Get
            Return _TipoFecha
        End Get
        Set(ByVal value As String)
            _TipoFecha = value
        End Set
    End Property

    Public Property FechaOperacion() As Date
        Get
            Return _FechaOperacion
        End Get
        Set(ByVal value As Date)
            _FechaOperacion = value
        End Set
    End Property

    Public Property FechaValidacionPagoR() As Date
        Get
            Return _FechaValidacionPagoR
        End Get
        Set(ByVal value As Date)
            _FechaValidacionPagoR = value
        End Set
    End Property

#End Region

#End Region 'End Region

#Region "Clase"
    ''' <summary>
    ''' Same naming rule as the sibling classes. Because these are Const strings compiled into
    ''' callers, an edit reaches those callers only after they are rebuilt.
    ''' </summary>
    Public Class FieldNames

        Public Const Id As String = "Num_Doc"

#Region "Informacion de las entradas"

        Public Const Clave As String = "Clave"
        Public Const Patente As String = "Patente"
        Public Const Pedimento As String = "Pedimento"
        Public Const SeccionAduanera As String = "SeccionAduanera"
        Public Const TipoFecha As String = "TipoFecha"
        Public Const FechaOperacion As String = "FechaOperacion"
        ''' <summary>
        ''' Last constant, kept in step by hand with the FechaValidacionPagoR property name.
        ''' </summary>
        Public Const FechaValidacionPagoR As String = "FechaValidacionPagoR"

#End Region

    End Class
#End Region

End Class
End Namespace
