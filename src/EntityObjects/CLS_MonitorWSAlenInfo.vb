' Holds five values: an Integer Dias, a DateTime Hora, DateTime FechaInicio and FechaFin, and a
' Boolean Automatico, with the column names for them in FieldName. No Id property or column
' exists, so the record carries no key of its own. Properties store what they are given. A fresh
' instance reports 0 days, DateTime.MinValue for each date and False for Automatico.
Namespace EntityObjects
Public Class CLS_MonitorWSAlenInfo

#Region "Innerclass SQL"

    Public Class FieldName

        Public Const Dias As String = "Dias"
        Public Const Hora As String = "Hora"
        Public Const FechaInicio As String = "FechaInicio"
        Public Const FechaFin As String = "FechaFin"
        Public Const Automatico As String = "Automatico"
    End Class
#End Region

#Region "Atributos   "

    Private _Dias As Integer
    ''' <summary>
    ''' Hora is a full DateTime, so its date part is kept and takes part in comparisons along with
    ''' the time.
    ''' </summary>
    Private _Hora As DateTime
    Private _FechaInicio As DateTime
    ''' <summary>
    ''' Nothing keeps FechaFin on or after FechaInicio; both are stored exactly as assigned.
    ''' </summary>
    Private _FechaFin As DateTime
    Private _Automatico As Boolean

#End Region

#Region "Propiedades"

    Public Property Dias() As Integer
        Get
            Return Me._Dias
        End Get
        Set(ByVal value As Integer)
            Me._Dias = value
        End Set
    End Property

    Public Property Hora() As DateTime
        Get
            Return Me._Hora
        End Get
        Set(ByVal value As DateTime)
            Me._Hora = value
        End Set
    End Property

    Public Property FechaInicio() As DateTime
        Get
            Return Me._FechaInicio
        End Get
        Set(ByVal value As DateTime)
            Me._FechaInicio = value
        End Set
    End Property

    Public Property FechaFin() As DateTime
        Get
            Return Me._FechaFin
        End Get
        Set(ByVal value As DateTime)
            Me._FechaFin = value
        End Set
    End Property

    Public Property Automatico() As Boolean
        Get
            Return Me._Automatico
        End Get
        Set(ByVal value As Boolean)
            Me._Automatico = value
        End Set
    End Property

#End Region

End Class
End Namespace
