' Holds three text settings named Directorio_Entrada, Procesados and Errores, plus an Id. Each is
' a plain property over a private field, and FieldNames gives their string names.
Namespace EntityObjects.DIOT
Public Class CLS_DirectorioImportar_Info

#Region "Declaraciones"
    Private _Id As Int32

    ''' <summary>
    ''' Stored exactly as given; nothing here checks that the text names an existing folder or ends
    ''' with a path separator.
    ''' </summary>
    Private _Directorio_Entrada As String
    Private _Procesados As String
    Private _Errores As String

#End Region 'End Region

#Region "Propiedades"

    Public Property Id() As Int32
        Get
            Return _Id
        End Get
        Set(ByVal value As Int32)
            _Id = value
        End Set
    End Property

#Region "Propiedades de las Entradas de Pedimentos"

    Public Property Directorio_Entrada() As String
        Get
            Return _Directorio_Entrada
        End Get
        Set(ByVal value As String)
            _Directorio_Entrada = value
        End Set
    End Property

    Public Property Procesados() As String
        Get
            Return _Procesados
        End Get
        Set(ByVal value As String)
            _Procesados = value
        End Set
    End Property

    Public Property Errores() As String
        Get
            Return _Errores
        End Get
        Set(ByVal value As String)
            _Errores = value
        End Set
    End Property

#End Region

#End Region 'End Region

#Region "Clase"
    Public Class FieldNames

        ''' <summary>
        ''' As in the sibling record classes, Id is named "Num_Doc" rather than "Id".
        ''' </summary>
        Public Const Id As String = "Num_Doc"

#Region "Informacion de las entradas"

        Public Const Directorio_Entrada As String = "Directorio_Entrada"
        Public Const Procesados As String = "Procesados"
        Public Const Errores As String = "Errores"

#End Region

    End Class
#End Region

End Class
End Namespace
