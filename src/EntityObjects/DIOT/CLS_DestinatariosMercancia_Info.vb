' Holds one goods-recipient record as a mutable property bag. Each property reads and writes its
' own private field without checks, and the nested FieldNames class gives a string name per
' property. Apart from Id and FechaPagoReal, every value is a String, so postal codes and street
' numbers keep their text exactly as assigned, leading zeros included.
Namespace EntityObjects.DIOT
Public Class CLS_DestinatariosMercancia_Info
#Region "Declaraciones"
    ''' <summary>
    ''' Id is read and written under the name "Num_Doc" in FieldNames, not "Id".
    ''' </summary>
    Private _Id As Int32

    Private _Clave As String
    Private _Patente As String
    Private _Pedimento As String
    Private _SeccionAduanera As String
    ''' <summary>
    ''' Names such as IndentFiscalDestinatario and MunicpioDestinatario are spelled identically in
    ''' the field, the property and the FieldNames string. Changing the spelling in one place breaks
    ''' the match with the others.
    ''' </summary>
    Private _IndentFiscalDestinatario As String
    Private _NombreDestinatarioMercancia As String
    Private _CalleDestinatario As String
    ''' <summary>
    ''' There is no constructor setting defaults, so any String field never assigned stays Nothing,
    ''' and readers of this record should allow for that.
    ''' </summary>
    Private _NumInteriorDestinatario As String
    Private _NumExteriorDestinatario As String
    Private _CpDestinatario As String
    Private _MunicpioDestinatario As String
    Private _PaisDestinatario As String
    ''' <summary>
    ''' FechaPagoReal is a Date value type, so an unset record yields Date.MinValue rather than
    ''' Nothing.
    ''' </summary>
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

    Public Property IndentFiscalDestinatario() As String
        Get
            Return _IndentFiscalDestinatario
        End Get
        Set(ByVal value As String)
            _IndentFiscalDestinatario = value
        End Set
    End Property

    Public Property NombreDestinatarioMercancia() As String
        Get
            Return _NombreDestinatarioMercancia
        End Get
        Set(ByVal value As String)
            _NombreDestinatarioMercancia = value
        End Set
    End Property

    Public Property CalleDestinatario() As String
        Get
            Return _CalleDestinatario
        End Get
        Set(ByVal value As String)
            _CalleDestinatario = value
        End Set
    End Property

    Public Property NumInteriorDestinatario() As String
        Get
            Return _NumInteriorDestinatario
        End Get
        Set(ByVal value As String)
            _NumInteriorDestinatario = value
        End Set
    End Property

    Public Property NumExteriorDestinatario() As String
        Get
            Return _NumExteriorDestinatario
        End Get
        Set(ByVal value As String)
            _NumExteriorDestinatario = value
        End Set
    End Property

    Public Property CpDestinatario() As String
        Get
            Return _CpDestinatario
        End Get
        Set(ByVal value As String)
            _CpDestinatario = value
        End Set
    End Property

    Public Property MunicpioDestinatario() As String
        Get
            Return _MunicpioDestinatario
        End Get
        Set(ByVal value As String)
            _MunicpioDestinatario = value
        End Set
    End Property

    Public Property PaisDestinatario() As String
        Get
            Return _PaisDestinatario
        End Get
        Set(ByVal value As String)
            _PaisDestinatario = value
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
    ''' Constants matching the property names one to one, except Id, which maps to "Num_Doc". Const
    ''' values are inlined into callers when compiled, so an edited string reaches them only after
    ''' they are rebuilt.
    ''' </summary>
    Public Class FieldNames

        Public Const Id As String = "Num_Doc"

#Region "Informacion de las entradas"

        Public Const Clave As String = "Clave"
        Public Const Patente As String = "Patente"
        Public Const Pedimento As String = "Pedimento"
        Public Const SeccionAduanera As String = "SeccionAduanera"
        Public Const IndentFiscalDestinatario As String = "IndentFiscalDestinatario"
        Public Const NombreDestinatarioMercancia As String = "NombreDestinatarioMercancia"
        Public Const CalleDestinatario As String = "CalleDestinatario"
        Public Const NumInteriorDestinatario As String = "NumInteriorDestinatario"
        Public Const NumExteriorDestinatario As String = "NumExteriorDestinatario"
        Public Const CpDestinatario As String = "CpDestinatario"
        Public Const MunicpioDestinatario As String = "MunicpioDestinatario"
        Public Const PaisDestinatario As String = "PaisDestinatario"
        ''' <summary>
        ''' FechaPagoReal uses the same name in the invoice and contribution-difference record
        ''' classes as well.
        ''' </summary>
        Public Const FechaPagoReal As String = "FechaPagoReal"

#End Region

    End Class
#End Region

End Class
End Namespace
