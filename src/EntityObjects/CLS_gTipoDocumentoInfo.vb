' Holds one document type record: an Id, a key in TypeDocument, a Description and two free String
' values, with their column names in FieldName. Properties store values unchanged. The lowercase
' value1 and value2 properties line up with the Value1 and Value2 columns.
Namespace EntityObjects
Public Class CLS_gTipoDocumentoInfo


#Region "Innerclass SQL"
    Public Class FieldName

        ''' <summary>
        ''' Id maps to NUM_DOC, as in the other entity classes; the other constants keep their
        ''' property names.
        ''' </summary>
        Public Const Id As String = "NUM_DOC"
        Public Const TypeDocument As String = "TypeDocument"
        Public Const Description As String = "Description"
        Public Const Value1 As String = "Value1"
        Public Const Value2 As String = "Value2"

    End Class
#End Region

#Region "Atributos"

    Private _Id As Integer
    Private _TypeDocument As String       'Es la clave 
    Private _Description As String       'Es la descripcion del documento
    Private _value1 As String
    Private _value2 As String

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

    Public Property TypeDocument() As String
        Get
            Return Me._TypeDocument
        End Get
        Set(ByVal Value As String)
            Me._TypeDocument = Value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return Me._Description
        End Get
        Set(ByVal Value As String)
            Me._Description = Value
        End Set
    End Property

    ''' <summary>
    ''' VB identifiers ignore case, so value1 and FieldName.Value1 read as the same name in code.
    ''' The column string itself is Value1 with a capital V.
    ''' </summary>
    Public Property value1() As String
        Get
            Return Me._value1
        End Get
        Set(ByVal Value As String)
            Me._value1 = Value
        End Set
    End Property

    Public Property value2() As String
        Get
            Return Me._value2
        End Get
        Set(ByVal Value As String)
            Me._value2 = Value
        End Set
    End Property

#End Region
End Class
End Namespace
