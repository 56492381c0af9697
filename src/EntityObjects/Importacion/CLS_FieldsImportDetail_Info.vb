' Describes one field mapping as four strings: a source field, a destination field, a field type
' kept as text and a parameter. Instances are gathered in the Detalle list of
' CLS_FieldsImport_Info, and the class has no ID of its own.
Namespace EntityObjects.Importacion
    Public Class CLS_FieldsImportDetail_Info

        Private _CampoOrigen As String
        Private _CampoDestino As String
        ''' <summary>
        ''' TipoCampo is a String rather than a Type, unlike FieldValue.FieldType, so any conversion
        ''' from this text to a type is left to the code that reads it.
        ''' </summary>
        Private _TipoCampo As String
        Private _Parametro As String

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Every constant equals its property name, and there is no NUM_DOC entry because the class
        ''' has no ID.
        ''' </summary>
        Public Class FieldNames
            Public Const CampoOrigen As String = "CampoOrigen"
            Public Const CampoDestino As String = "CampoDestino"
            Public Const TipoCampo As String = "TipoCampo"
            Public Const Parametro As String = "Parametro"
        End Class

        Public Property CampoOrigen() As String
            Get
                CampoOrigen = _CampoOrigen
            End Get
            Set(ByVal value As String)
                _CampoOrigen = value
            End Set
        End Property

        Public Property CampoDestino() As String
            Get
                CampoDestino = _CampoDestino
            End Get
            Set(ByVal value As String)
                _CampoDestino = value
            End Set
        End Property

        Public Property TipoCampo() As String
            Get
                TipoCampo = _TipoCampo
            End Get
            Set(ByVal value As String)
                _TipoCampo = value
            End Set
        End Property

        Public Property Parametro() As String
            Get
                Parametro = _Parametro
            End Get
            Set(ByVal value As String)
                _Parametro = value
            End Set
        End Property

    End Class
End Namespace
