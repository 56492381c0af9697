' Carries a company's data: a numeric id, an RFC, NombreComercial, RazonSocial, Telefono and a
' CLS_DomicilioInfo address object. Every field starts at 0, at an empty string or at a new
' CLS_DomicilioInfo, so no property reads Nothing until a caller assigns it.
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Namespace EntityObjects
Public Class CLS_CompaniaInfo
    Private m_ID As Integer = 0
    Private m_RFC As String = ""
    Private m_NombreComercial As String = ""
    Private m_RazonSocial As String = ""
    ''' <summary>
    ''' Created up front so DomicilioFical can be read and its members set without a prior
    ''' assignment; assigning Nothing through the setter undoes this.
    ''' </summary>
    Private m_DOMICILIO As New CLS_DomicilioInfo
    Private m_Telefono As String = ""

    Public Property Id() As Integer
        Get
            Return (Me.m_ID)
        End Get
        Set(ByVal Value As Integer)
            Me.m_ID = Value
        End Set
    End Property
    Public Property Rfc() As String
        Get
            ' The stored text is passed through MOD_Funciones.ParseRfcString on every read, so
            ' callers get that call's result rather than the stored text directly.
            Return MOD_Funciones.ParseRfcString(Me.m_RFC)
        End Get
        Set(ByVal Value As String)
            Me.m_RFC = Value
        End Set
    End Property
    Public Property NombreComercial() As String
        Get
            Return (Me.m_NombreComercial)
        End Get
        Set(ByVal Value As String)
            Me.m_NombreComercial = Value
        End Set
    End Property
    Public Property RazonSocial() As String
        Get
            Return (Me.m_RazonSocial)
        End Get
        Set(ByVal Value As String)
            Me.m_RazonSocial = Value
        End Set
    End Property
    Public Property DomicilioFical() As CLS_DomicilioInfo
        Get
            Return (Me.m_DOMICILIO)
        End Get
        Set(ByVal Value As CLS_DomicilioInfo)
            Me.m_DOMICILIO = Value
        End Set
    End Property
    Public Property Telefono() As String
        Get
            Return (Me.m_Telefono)
        End Get
        Set(ByVal Value As String)
            Me.m_Telefono = Value
        End Set
    End Property
End Class
End Namespace
