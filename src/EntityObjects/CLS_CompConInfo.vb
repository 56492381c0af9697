' Holds two strings, an RFC and a Conn value, both starting empty so reads return "" rather than
' Nothing until Nothing is assigned. The nested FieldNames and Fields classes give the same column
' names, once as overridable properties and once as constants.
Namespace EntityObjects
Public Class CLS_CompConInfo
    Private _RFC As String = ""
    Private _Conn As String = ""

    Public Property RFC() As String
        Get
            Return _RFC
        End Get
        Set(ByVal value As String)
            _RFC = value
        End Set
    End Property

    Public Property Conn() As String
        Get
            Return _Conn
        End Get
        Set(ByVal value As String)
            _Conn = value
        End Set
    End Property

    ''' <summary>
    ''' These names are Overridable, so a subclass can rename a column, but the constants in Fields
    ''' cannot follow such an override.
    ''' </summary>
    Public Class FieldNames
        Public Overridable ReadOnly Property RFC() As String
            Get
                Return "RFC"
            End Get
        End Property

        Public Overridable ReadOnly Property Conn() As String
            Get
                Return "Conn"
            End Get
        End Property

    End Class

    Public Class Fields
        Public Const RFC As String = "RFC"
        Public Const Conn As String = "Conn"
    End Class

End Class
End Namespace
