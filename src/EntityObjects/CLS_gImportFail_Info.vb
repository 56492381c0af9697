' Records one document that failed to import: its UUID, series, folio and a message, keyed by Id.
' FieldName supplies the column names and stores values as given, with no checks on UUID format or
' empty text.
Namespace EntityObjects


    Public Class CLS_gImportFail_Info

#Region "Miembros de Clase"
        Private _Id As Integer
        Private _UUID As String
        Private _Serie As String
        Private _Folio As String
        Private _Mensaje As String

#End Region

#Region "Inicializacion de clase"
        Public Class FieldName
            ''' <summary>
            ''' Spelled "NUM_DOC" here but "Num_Doc" in the other configuration classes, so any
            ''' case-sensitive column lookup treats them as different names.
            ''' </summary>
            Public Const Id As String = "NUM_DOC"
            Public Const UUID As String = "UUID"
            Public Const Serie As String = "Serie"
            Public Const Folio As String = "Folio"
            Public Const Mensaje As String = "Mensaje"

        End Class
#End Region

#Region "Propiedades de Clase"

        Public Property Id() As Integer
            Get
                Return _Id
            End Get
            Set(ByVal Value As Integer)
                _Id = Value
            End Set
        End Property

        ''' <summary>
        ''' Kept as text, so no format or length is enforced; an empty or Nothing value is stored
        ''' unchanged.
        ''' </summary>
        Public Property UUID() As String

            Get
                Return _UUID
            End Get
            Set(ByVal Value As String)
                _UUID = Value
            End Set
        End Property

        Public Property Serie() As String
            Get
                Return _Serie
            End Get
            Set(ByVal Value As String)
                _Serie = Value
            End Set
        End Property

        Public Property Folio() As String

            Get
                Return _Folio
            End Get
            Set(ByVal Value As String)
                _Folio = Value
            End Set
        End Property

        ''' <summary>
        ''' Holds the failure description for this document; it stays Nothing until set.
        ''' </summary>
        Public Property Mensaje() As String

            Get
                Return _Mensaje
            End Get
            Set(ByVal Value As String)
                _Mensaje = Value
            End Set
        End Property




#End Region

    End Class


End Namespace
