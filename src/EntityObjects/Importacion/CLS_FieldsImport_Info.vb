' Describes one import definition: an ID, a Producto, source and destination book names, an
' internal destination book name and a Detalle list of field mappings. The scalar values pair with
' name strings in FieldNames. Detalle has no entry there, so name-based handling of the scalars
' does not cover it.
Namespace EntityObjects.Importacion
    Public Class CLS_FieldsImport_Info

        Private _ID As Integer
        Private _Producto As String
        Private _BookOrigen As String
        Private _BookDestino As String
        Private _BookDestinoInterno As String
        ''' <summary>
        ''' Detalle is Nothing after construction because the constructor does not create the list.
        ''' Callers must assign one before adding mappings, or Add throws NullReferenceException.
        ''' </summary>
        Private _Detalle As List(Of CLS_FieldsImportDetail_Info)

        Public Sub New()
        End Sub

        Public Class FieldNames
            ''' <summary>
            ''' ID pairs with NUM_DOC in upper case, matching CLS_FailsImport_Info.
            ''' </summary>
            Public Const ID As String = "NUM_DOC"
            Public Const Producto As String = "Producto"
            Public Const BookOrigen As String = "BookOrigen"
            Public Const BookDestino As String = "BookDestino"
            Public Const BookDestinoInterno As String = "BookDestinoInterno"
        End Class

        Public Property ID() As Integer
            Get
                ID = _ID
            End Get
            Set(ByVal value As Integer)
                _ID = value
            End Set
        End Property

        Public Property Producto() As String
            Get
                Producto = _Producto
            End Get
            Set(ByVal value As String)
                _Producto = value
            End Set
        End Property

        Public Property BookOrigen() As String
            Get
                BookOrigen = _BookOrigen
            End Get
            Set(ByVal value As String)
                _BookOrigen = value
            End Set
        End Property

        Public Property BookDestino() As String
            Get
                BookDestino = _BookDestino
            End Get
            Set(ByVal value As String)
                _BookDestino = value
            End Set
        End Property

        Public Property BookDestinoInterno() As String
            Get
                BookDestinoInterno = _BookDestinoInterno
            End Get
            Set(ByVal value As String)
                _BookDestinoInterno = value
            End Set
        End Property

        ''' <summary>
        ''' The setter stores the list reference passed in, so the caller and this object share one
        ''' list and later changes through either are seen by both.
        ''' </summary>
        Public Property Detalle As List(Of CLS_FieldsImportDetail_Info)
            Get
                Detalle = _Detalle
            End Get
            Set(value As List(Of CLS_FieldsImportDetail_Info))
                _Detalle = value
            End Set
        End Property
    End Class
End Namespace
