' Holds five free-text Observaciones fields for a record identified by Id and UUID, with the
' column names in FieldName. Each property wraps one private field and stores the value unchanged,
' so an unset observation is Nothing rather than an empty string. The five slots are independent:
' filling Observaciones3 does not require Observaciones1 or Observaciones2.
Namespace EntityObjects
Public Class CLS_gMaestraObservaciones_Info
    ''' <summary>
    ''' These constants name the columns. Id maps to NUM_DOC, while UUID and the five observation
    ''' names keep their property names.
    ''' </summary>
    Public Class FieldName
        Public Const Id As String = "NUM_DOC"
        Public Const UUID As String = "UUID"
        Public Const Observaciones1 As String = "Observaciones1"
        Public Const Observaciones2 As String = "Observaciones2"
        Public Const Observaciones3 As String = "Observaciones3"
        Public Const Observaciones4 As String = "Observaciones4"
        Public Const Observaciones5 As String = "Observaciones5"

    End Class

#Region "Atributos"

    ''' <summary>
    ''' Backing fields start as 0 and Nothing. Code writing them to storage has to choose whether a
    ''' Nothing observation becomes a null or an empty value.
    ''' </summary>
    Private _Id As Integer
    Private _UUID As String
    Private _Observaciones1 As String
    Private _Observaciones2 As String
    Private _Observaciones3 As String
    Private _Observaciones4 As String
    Private _Observaciones5 As String

#End Region

#Region "Propiedades"

    Public Property Id() As Integer
        Get
            Return Me._Id
        End Get
        Set(ByVal Value As Integer)
            Me._Id = Value
        End Set
    End Property
    Public Property UUID() As String
        Get
            Return Me._UUID
        End Get
        Set(ByVal Value As String)
            Me._UUID = Value
        End Set
    End Property
    Public Property Observaciones1() As String
        Get
            Return Me._Observaciones1
        End Get
        Set(ByVal Value As String)
            Me._Observaciones1 = Value
        End Set
    End Property
    Public Property Observaciones2() As String
        Get
            Return Me._Observaciones2
        End Get
        Set(ByVal Value As String)
            Me._Observaciones2 = Value
        End Set
    End Property
    Public Property Observaciones3() As String
        Get
            Return Me._Observaciones3
        End Get
        Set(ByVal Value As String)
            Me._Observaciones3 = Value
        End Set
    End Property
    Public Property Observaciones4() As String
        Get
            Return Me._Observaciones4
        End Get
        Set(ByVal Value As String)
            Me._Observaciones4 = Value
        End Set
    End Property
    Public Property Observaciones5() As String
        Get
            Return Me._Observaciones5
        End Get
        Set(ByVal Value As String)
            Me._Observaciones5 = Value
        End Set
    End Property
#End Region

End Class
End Namespace
