' Holds one record made of three integer ids (Id, GruposNombreId, gMaestraId), a UUID string, a
' month as text, a year as an Integer, an RFC string and a Double Monto. It also names the table
' column for each value. Values move only through plain get/set properties with no checks, so an
' unset String stays Nothing and an unset number stays 0. Column names are given twice: as
' constants in DataBaseFieldName and as overridable properties in FieldNames. Both sets currently
' return identical strings, so data-access code gets the same column from either.
Namespace EntityObjects
Public Class CLS_GruposComprobantesInfo
    Private m_Id As Integer
    Private m_GruposNombreId As Integer
    Private m_UUID As String
    Private m_gMaestraId As Integer
    ''' <summary>
    ''' Mes is text while Año is an Integer, so code that compares or sorts periods has to convert
    ''' Mes. The group record in CLS_GruposNombresInfo keeps its month as an Integer instead.
    ''' </summary>
    Private m_Mes As String
    Private m_Año As Integer
    Private m_RFC As String
    Private m_Monto As Double

    ''' <summary>
    ''' Constants need no instance and VB inlines their values where they are used, so changing one
    ''' means recompiling every assembly that reads it. Note that the Id property is stored in a
    ''' column named NUM_DOC, not Id.
    ''' </summary>
    Public Class DataBaseFieldName

        '''<summary>    Este campo representa la columna  Id  </summary>
        Public Const Id As String = "NUM_DOC"
        Public Const UUID As String = "UUID"
        Public Const gMaestraId As String = "gMaestraId"
        Public Const GruposNombreId As String = "GruposNombreId"
        Public Const Año As String = "Año"
        Public Const Mes As String = "Mes"
        Public Const RFC As String = "RFC"
        Public Const Monto As String = "Monto"

    End Class

    Public Property Id() As Integer
        Get
            Return Me.m_Id
        End Get
        Set(ByVal value As Integer)
            Me.m_Id = value
        End Set
    End Property

    Public Property GruposNombreId() As Integer
        Get
            Return Me.m_GruposNombreId
        End Get
        Set(ByVal value As Integer)
            Me.m_GruposNombreId = value
        End Set
    End Property
    Public Property UUID() As String
        Get
            Return Me.m_UUID
        End Get
        Set(ByVal value As String)
            Me.m_UUID = value
        End Set
    End Property
    Public Property gMaestraId() As Integer
        Get
            Return Me.m_gMaestraId
        End Get
        Set(ByVal value As Integer)
            Me.m_gMaestraId = value
        End Set
    End Property
    Public Property Mes() As String
        Get
            Return Me.m_Mes
        End Get
        Set(ByVal value As String)
            Me.m_Mes = value
        End Set
    End Property
    Public Property Año() As Integer
        Get
            Return Me.m_Año
        End Get
        Set(ByVal value As Integer)
            Me.m_Año = value
        End Set
    End Property

    Public Property RFC() As String
        Get
            Return Me.m_RFC
        End Get
        Set(ByVal value As String)
            Me.m_RFC = value
        End Set
    End Property
    Public Property Monto() As Double
        Get
            Return Me.m_Monto
        End Get
        Set(ByVal value As Double)
            Me.m_Monto = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike DataBaseFieldName, these are Overridable instance properties: a caller needs an
    ''' instance, and a derived class can return other column names. Keep each string equal to the
    ''' matching constant above, or code that mixes the two lookups will address different columns.
    ''' </summary>
    Public Class FieldNames

        '''<summary>    Este campo representa la columna  Id  </summary>
        Public Overridable ReadOnly Property Id() As String
            Get
                ' Same NUM_DOC mapping as DataBaseFieldName.Id; renaming the key column means
                ' changing both places.
                Return "NUM_DOC"
            End Get
        End Property
        Public Overridable ReadOnly Property GruposNombreId() As String
            Get
                Return "GruposNombreId"
            End Get
        End Property
        Public Overridable ReadOnly Property UUID() As String
            Get
                Return "UUID"
            End Get
        End Property
        Public Overridable ReadOnly Property gMaestraId() As String
            Get
                Return "gMaestraId"
            End Get
        End Property
        Public Overridable ReadOnly Property Mes() As String
            Get
                Return "Mes"
            End Get
        End Property
        Public Overridable ReadOnly Property Año() As String
            Get
                Return "Año"
            End Get
        End Property

        Public Overridable ReadOnly Property RFC() As String
            Get
                Return "RFC"
            End Get
        End Property
        Public Overridable ReadOnly Property Monto() As String
            Get
                Return "Monto"
            End Get
        End Property
    End Class
End Class
End Namespace
