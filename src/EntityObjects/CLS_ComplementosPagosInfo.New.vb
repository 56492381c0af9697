' Holds a payments complement: a Version string, a list of CLS_Pago entries and three operation
' ids. The scalar members get column names from the nested FieldNames and Fields classes, where Id
' maps to NUM_DOC rather than Id. The Pagos list has no column entry in either class.
Imports System.Collections.Generic

Namespace EntityObjects
Public Class CLS_ComplementosPagosInfo

    Private _ID As Integer = 0
    ''' <summary>
    ''' Defaults to "1.0", so an object that never has Version set still reports that value rather
    ''' than an empty string.
    ''' </summary>
    Private _version As String = "1.0"
    ''' <summary>
    ''' Created empty so callers can Add payments at once. The getter hands out this same list, so
    ''' changes made through it change this object, and the setter replaces it wholesale, including
    ''' with Nothing.
    ''' </summary>
    Private _Pagos As New List(Of CLS_Pago)
    Private _OperacionId As Integer = 0
    Private _OperacionBookId As Integer = 0
    Private _OperacionGenericId As Integer = 0

#Region " Methods Properties (User * ) "

    Public Property Id() As Integer
        Get
            Return (Me._ID)
        End Get
        Set(ByVal Value As Integer)
            Me._ID = Value
        End Set
    End Property
    Public Property Version() As String
        Get
            Return (Me._version)
        End Get
        Set(ByVal Value As String)
            Me._version = Value
        End Set
    End Property

    Public Property Pagos() As List(Of CLS_Pago)
        Get
            Return (Me._Pagos)
        End Get
        Set(ByVal Value As List(Of CLS_Pago))
            Me._Pagos = Value
        End Set
    End Property
    Public Property OperacionId() As Integer
        Get
            Return (Me._OperacionId)
        End Get
        Set(ByVal Value As Integer)
            Me._OperacionId = Value
        End Set
    End Property
    Public Property OperacionBookId() As Integer
        Get
            Return (Me._OperacionBookId)
        End Get
        Set(ByVal Value As Integer)
            Me._OperacionBookId = Value
        End Set
    End Property

    Public Property OperacionGenericId() As Integer
        Get
            Return (Me._OperacionGenericId)
        End Get
        Set(ByVal Value As Integer)
            Me._OperacionGenericId = Value
        End Set
    End Property

#End Region
#Region " Classes Fields, FieldNames, and Validators (User * ) "
    ''' <summary>
    ''' Overridable names let a subclass point a member at another column, but the constants in
    ''' Fields stay fixed, so code that mixes the two would then read different names.
    ''' </summary>
    Public Class FieldNames
        Public Overridable ReadOnly Property Id() As String
            Get
                Return "NUM_DOC"
            End Get
        End Property

        Public Overridable ReadOnly Property Version() As String
            Get
                Return "Version"
            End Get
        End Property

        Public Overridable ReadOnly Property OperacionId() As String
            Get
                Return "OperacionId"
            End Get
        End Property

        Public Overridable ReadOnly Property OperacionBookId() As String
            Get
                Return "OperacionBookId"
            End Get
        End Property

        Public Overridable ReadOnly Property OperacionGenericId() As String
            Get
                Return "OperacionGenericId"
            End Get
        End Property
    End Class

    Public Class Fields
        Public Const ID As String = "NUM_DOC"
        Public Const Version As String = "Version"
        Public Const OperacionId As String = "OperacionId"
        Public Const OperacionBookId As String = "OperacionBookId"
        Public Const OperacionGenericId As String = "OperacionGenericId"
    End Class

#End Region
End Class
End Namespace
