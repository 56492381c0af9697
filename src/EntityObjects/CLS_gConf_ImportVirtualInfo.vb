' Describes one import link between an origin book and a destination book, each known by a name
' and a Double ID, together with a procedure name and a list of detail entries. FieldNames holds
' column names for the scalar values only, so Detalle is not a column and must be filled
' separately. The class stores values as assigned and does no checks.
Namespace EntityObjects


    Public Class CLS_gConf_ImportVirtualInfo

#Region "Miembros de Clase"
        Private _Id As Integer
        Private _Destination_Book As String
        ''' <summary>
        ''' The book IDs are Double, so code that compares or converts them to whole-number keys
        ''' must handle that type.
        ''' </summary>
        Private _Book_ID_Destino As Double
        Private _Origin_Book As String
        Private _Book_ID_Origin As Double
        Private _Procedure_Name As String

        ''' <summary>
        ''' Nothing until assigned; the class never creates it, so callers must set a list before
        ''' adding to Detalle.
        ''' </summary>
        Private _Detalle As List(Of CLS_gConf_ImportVirtualDETInfo)


#End Region

#Region "Inicializacion de clase"
        ''' <summary>
        ''' Id again maps to "Num_Doc", and there is no entry for Detalle.
        ''' </summary>
        Public Class FieldNames
            Public Const Id As String = "Num_Doc"
            Public Const Destination_Book As String = "Destination_Book"
            Public Const Book_ID_Destino As String = "Book_ID_Destino"
            Public Const Origin_Book As String = "Origin_Book"
            Public Const Book_ID_Origin As String = "Book_ID_Origin"
            Public Const Procedure_Name As String = "Procedure_Name"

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

        Public Property Destination_Book() As String

            Get
                Return _Destination_Book
            End Get
            Set(ByVal Value As String)
                _Destination_Book = Value
            End Set
        End Property

        Public Property Book_ID_Destino() As Double
            Get
                Return _Book_ID_Destino
            End Get
            Set(ByVal Value As Double)
                _Book_ID_Destino = Value
            End Set
        End Property

        Public Property Origin_Book() As String

            Get
                Return _Origin_Book
            End Get
            Set(ByVal Value As String)
                _Origin_Book = Value
            End Set
        End Property

        Public Property Book_ID_Origin() As Double
            Get
                Return _Book_ID_Origin
            End Get
            Set(ByVal Value As Double)
                _Book_ID_Origin = Value
            End Set
        End Property

        Public Property Procedure_Name() As String

            Get
                Return _Procedure_Name
            End Get
            Set(ByVal Value As String)
                _Procedure_Name = Value
            End Set
        End Property

        ''' <summary>
        ''' The setter keeps the given list reference, so later changes made through the caller's
        ''' list appear here too.
        ''' </summary>
        Public Property Detalle() As List(Of CLS_gConf_ImportVirtualDETInfo)
            Get
                Return _Detalle
            End Get
            Set(ByVal Value As List(Of CLS_gConf_ImportVirtualDETInfo))
                _Detalle = Value
            End Set
        End Property


#End Region

    End Class


End Namespace
