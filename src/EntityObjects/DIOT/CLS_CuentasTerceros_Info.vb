' Holds one record with an integer Id and three text values. Each value is kept in a private field
' behind a pass-through property, and a nested FieldNames class supplies string names. As in the
' customs classes, the Id pairs with the name Num_Doc, and no member checks or converts values.
Namespace EntityObjects.DIOT
Public Class CLS_CuentasTerceros_Info

#Region "Variables Privadas"
    Private _Id As Integer
    Private _NumeroCuenta As String
    Private _Descripcion As String
    Private _Origen As String
#End Region

#Region "Campos"
    Public Class FieldNames
        Public Const Id As String = "Num_Doc"
        Public Const NumeroCuenta As String = "NumeroCuenta"
        Public Const Descripcion As String = "Descripcion"
        Public Const CodigoAgrupador As String = "CodigoAgrupador"
        Public Const Origen As String = "Origen"
    End Class
#End Region

#Region "Propiedades"
    ''' <summary>
    ''' Defaults to 0 until set.
    ''' </summary>
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    Public Property NumeroCuenta() As String
        Get
            Return _NumeroCuenta
        End Get
        Set(ByVal value As String)
            _NumeroCuenta = value
        End Set
    End Property
    Public Property Descripcion() As String
        Get
            Return _Descripcion
        End Get
        Set(ByVal value As String)
            _Descripcion = value
        End Set
    End Property

    ''' <summary>
    ''' Returns whatever text was last assigned, or Nothing if never set.
    ''' </summary>
    Public Property Origen() As String
        Get
            Return _Origen
        End Get
        Set(ByVal value As String)
            _Origen = value
        End Set
    End Property


#End Region

End Class
End Namespace
