' Holds one payment-reception record: an integer key, a version, the operation identifiers it
' belongs to and a list of CLS_Pago entries. Each property simply reads or writes its private
' field, and the nested Fields class gives the matching string keys.
Namespace EntityObjects.Complementos

    Public Class CLS_RecepcionPagosInfo

        ''' <summary>
        ''' String keys for this record's values. The key for Id is "NUM_DOC", not the property
        ''' name. CuentaPago has a key here but no property on this class.
        ''' </summary>
        Public Class Fields
            Public Const ID As String = "NUM_DOC"
            Public Const Version As String = "Version"
            Public Const OperacionId As String = "OperacionId"
            Public Const OperacionBookId As String = "OperacionBookId"
            Public Const OperacionGenericId As String = "OperacionGenericId"
            Public Const CuentaPago As String = "CuentaPago"

        End Class

#Region "ATRIBUTOS"
        Private _ID As Integer = 0
        ''' <summary>
        ''' Starts at "1.0", so a new record has a version even if no caller sets one.
        ''' </summary>
        Private _version As String = "1.0"
        ''' <summary>
        ''' Starts as an empty list, so Pagos can be read or added to right after construction
        ''' without a null check.
        ''' </summary>
        Private _Pagos As New List(Of CLS_Pago)
        Private _OperacionId As Integer = 0
        Private _OperacionBookId As Integer = 0
        Private _OperacionGenericId As Integer = 0

#End Region

#Region "PROPIEDADES"
        Public Property Id As Integer
            Get
                Return _ID
            End Get
            Set(ByVal value As Integer)
                _ID = value
            End Set
        End Property

        Public Property Version As String
            Get
                Return _version
            End Get
            Set(ByVal Value As String)
                _version = Value
            End Set
        End Property


        ''' <summary>
        ''' The getter returns the stored list itself, so items a caller adds change this record.
        ''' The setter can replace the list, including with Nothing, and later reads then return
        ''' that value.
        ''' </summary>
        Public Property Pagos As List(Of CLS_Pago)
            Get
                Return _Pagos
            End Get
            Set(ByVal Value As List(Of CLS_Pago))
                _Pagos = Value
            End Set
        End Property

        Public Property OperacionId As Integer
            Get
                Return _OperacionId
            End Get
            Set(value As Integer)
                _OperacionId = value
            End Set
        End Property
        Public Property OperacionBookId As Integer
            Get
                Return _OperacionBookId
            End Get
            Set(value As Integer)
                _OperacionBookId = value
            End Set
        End Property
        Public Property OperacionGenericId As Integer
            Get
                Return _OperacionGenericId
            End Get
            Set(value As Integer)
                _OperacionGenericId = value
            End Set
        End Property
#End Region

    End Class

End Namespace
