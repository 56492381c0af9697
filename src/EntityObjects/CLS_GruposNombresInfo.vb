' Carries one record with an Id, a Nombre, a Descripcion, and a month and year kept as Integers,
' plus the column name for each. Properties store values as given. A fresh instance reports
' MesGrupo and AnioGrupo as 0 and both strings as Nothing until they are set. Column names are
' offered both as constants and as overridable instance properties with identical values.
Namespace EntityObjects
Public Class CLS_GruposNombresInfo
    Private m_Id As Integer
    Private m_Nombre As String
    Private m_Descripcion As String
    ''' <summary>
    ''' The month is an Integer here, whereas CLS_GruposComprobantesInfo.Mes is a String, so
    ''' matching the two needs a conversion, for example parsing "3" into 3.
    ''' </summary>
    Private m_MesGrupo As Integer
    Private m_AnioGrupo As Integer

    ''' <summary>
    ''' As in the other entity classes here, Id lives in the NUM_DOC column rather than one named
    ''' Id.
    ''' </summary>
    Public Class DataBaseFieldName

        '''<summary>    Este campo representa la columna  Id  </summary>
        Public Const Id As String = "NUM_DOC"
        Public Const Nombre As String = "Nombre"
        Public Const Descripcion As String = "Descripcion"
        Public Const MesGrupo As String = "MesGrupo"
        Public Const AnioGrupo As String = "AnioGrupo"
    End Class

    Public Property Id() As Integer
        Get
            Return Me.m_Id
        End Get
        Set(ByVal value As Integer)
            Me.m_Id = value
        End Set
    End Property
    Public Property Nombre() As String
        Get
            Return Me.m_Nombre
        End Get
        Set(ByVal value As String)
            Me.m_Nombre = value
        End Set
    End Property
    Public Property Descripcion() As String
        Get
            Return Me.m_Descripcion
        End Get
        Set(ByVal value As String)
            Me.m_Descripcion = value
        End Set
    End Property
    Public Property MesGrupo() As Integer
        Get
            Return Me.m_MesGrupo
        End Get
        Set(ByVal value As Integer)
            Me.m_MesGrupo = value
        End Set
    End Property
    Public Property AnioGrupo() As Integer
        Get
            Return Me.m_AnioGrupo
        End Get
        Set(ByVal value As Integer)
            Me.m_AnioGrupo = value
        End Set
    End Property

    ''' <summary>
    ''' These return the same strings as DataBaseFieldName but are read through an instance; keep
    ''' both in step when a column is renamed.
    ''' </summary>
    Public Class FieldNames

        '''<summary>    Este campo representa la columna  Id  </summary>
        Public Overridable ReadOnly Property Id() As String
            Get
                Return "NUM_DOC"
            End Get
        End Property
        Public Overridable ReadOnly Property Nombre() As String
            Get
                Return "Nombre"
            End Get
        End Property
        Public Overridable ReadOnly Property Descripcion() As String
            Get
                Return "Descripcion"
            End Get
        End Property
        Public Overridable ReadOnly Property MesGrupo() As String
            Get
                Return "MesGrupo"
            End Get
        End Property
        Public Overridable ReadOnly Property AnioGrupo() As String
            Get
                Return "AnioGrupo"
            End Get
        End Property
    End Class
End Class
End Namespace
