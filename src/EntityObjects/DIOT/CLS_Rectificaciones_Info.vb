' Holds sixteen values for one record as a mutable object, with a read-write property for each
' field that returns and stores it unchanged, and a string key per property in FieldNames. Without
' a declared constructor, numbers start at 0, strings at Nothing, and the three Date fields at
' Date.MinValue. Related-looking fields differ in type: Patente and Pedimento are Strings, while
' PatenteAnterior, PedimentoAnterior and PedimentoOriginal are Doubles and PatenteAduanalOrig is a
' String again. Copying between those pairs therefore needs an explicit conversion.
Namespace EntityObjects.DIOT

    ''' <summary>
    ''' Instances compare by reference, because Equals is not overridden.
    ''' </summary>
    Public Class CLS_Rectificaciones_Info
#Region " Private Members "

        Private _Id As Integer
        Private _Clave As String
        Private _Patente As String
        Private _Pedimento As String
        Private _SeccionAduanera As String
        Private _ClaveDocumento As String
        Private _FechaPago As Date
        ''' <summary>
        ''' _PedimentoAnterior and _PatenteAnterior are Doubles, so a value assigned from text keeps
        ''' only its number; the string "0123" parsed into one of them reads back as 123.
        ''' </summary>
        Private _PedimentoAnterior As Double
        Private _PatenteAnterior As Double
        Private _SeccionAduaneraAnterior As String
        Private _DocumentoAnterior As String
        ''' <summary>
        ''' _FechaOperacionAnterior, like _FechaPago and _FechaPagoReal, reads Date.MinValue until
        ''' it is set.
        ''' </summary>
        Private _FechaOperacionAnterior As Date
        ''' <summary>
        ''' _PedimentoOriginal is a Double as well, while the next two fields are Strings.
        ''' </summary>
        Private _PedimentoOriginal As Double
        Private _PatenteAduanalOrig As String
        Private _SeccionAduaneraDespOrig As String
        Private _FechaPagoReal As Date

#End Region

#Region " Constructors "


#End Region

#Region " Public Properties "

        ''' <summary>
        ''' The properties below are pass-throughs: Set stores Value unchanged and Get returns it,
        ''' with no checks on Nothing, empty text or negative numbers.
        ''' </summary>
        Public Property Id() As Integer
            Get
                Return _Id
            End Get
            Set(ByVal Value As Integer)
                _Id = Value
            End Set
        End Property

        Public Property Clave() As String
            Get
                Return _Clave
            End Get
            Set(ByVal Value As String)
                _Clave = Value
            End Set
        End Property

        Public Property Patente() As String
            Get
                Return _Patente
            End Get
            Set(ByVal Value As String)
                _Patente = Value
            End Set
        End Property

        Public Property Pedimento() As String
            Get
                Return _Pedimento
            End Get
            Set(ByVal Value As String)
                _Pedimento = Value
            End Set
        End Property

        Public Property SeccionAduanera() As String
            Get
                Return _SeccionAduanera
            End Get
            Set(ByVal Value As String)
                _SeccionAduanera = Value
            End Set
        End Property

        Public Property ClaveDocumento() As String
            Get
                Return _ClaveDocumento
            End Get
            Set(ByVal Value As String)
                _ClaveDocumento = Value
            End Set
        End Property

        ''' <summary>
        ''' FechaPago is kept apart from FechaPagoReal; setting one leaves the other unchanged.
        ''' </summary>
        Public Property FechaPago() As Date
            Get
                Return _FechaPago
            End Get
            Set(ByVal Value As Date)
                _FechaPago = Value
            End Set
        End Property

        Public Property PedimentoAnterior() As Double
            Get
                Return _PedimentoAnterior
            End Get
            Set(ByVal Value As Double)
                _PedimentoAnterior = Value
            End Set
        End Property

        ''' <summary>
        ''' PatenteAnterior is typed Double, unlike Patente, so comparing the two requires
        ''' converting one side first.
        ''' </summary>
        Public Property PatenteAnterior() As Double
            Get
                Return _PatenteAnterior
            End Get
            Set(ByVal Value As Double)
                _PatenteAnterior = Value
            End Set
        End Property

        Public Property SeccionAduaneraAnterior() As String
            Get
                Return _SeccionAduaneraAnterior
            End Get
            Set(ByVal Value As String)
                _SeccionAduaneraAnterior = Value
            End Set
        End Property

        Public Property DocumentoAnterior() As String
            Get
                Return _DocumentoAnterior
            End Get
            Set(ByVal Value As String)
                _DocumentoAnterior = Value
            End Set
        End Property

        Public Property FechaOperacionAnterior() As Date
            Get
                Return _FechaOperacionAnterior
            End Get
            Set(ByVal Value As Date)
                _FechaOperacionAnterior = Value
            End Set
        End Property

        Public Property PedimentoOriginal() As Double
            Get
                Return _PedimentoOriginal
            End Get
            Set(ByVal Value As Double)
                _PedimentoOriginal = Value
            End Set
        End Property

        Public Property PatenteAduanalOrig() As String
            Get
                Return _PatenteAduanalOrig
            End Get
            Set(ByVal Value As String)
                _PatenteAduanalOrig = Value
            End Set
        End Property

        Public Property SeccionAduaneraDespOrig() As String
            Get
                Return _SeccionAduaneraDespOrig
            End Get
            Set(ByVal Value As String)
                _SeccionAduaneraDespOrig = Value
            End Set
        End Property

        Public Property FechaPagoReal() As Date
            Get
                Return _FechaPagoReal
            End Get
            Set(ByVal Value As Date)
                _FechaPagoReal = Value
            End Set
        End Property

#End Region

#Region " Public Constants "

        ''' <summary>
        ''' Each constant matches its property's name, and all but Id match its text too. Because
        ''' Const values are inlined into callers when they compile, an edit here reaches other
        ''' assemblies only when those are rebuilt.
        ''' </summary>
        Public Class FieldNames
            ''' <summary>
            ''' The key is "Num_Doc" rather than "Id", as in the other classes of this namespace.
            ''' </summary>
            Public Const Id As String = "Num_Doc"
            Public Const Clave As String = "Clave"
            Public Const Patente As String = "Patente"
            Public Const Pedimento As String = "Pedimento"
            Public Const SeccionAduanera As String = "SeccionAduanera"
            Public Const ClaveDocumento As String = "ClaveDocumento"
            Public Const FechaPago As String = "FechaPago"
            Public Const PedimentoAnterior As String = "PedimentoAnterior"
            Public Const PatenteAnterior As String = "PatenteAnterior"
            Public Const SeccionAduaneraAnterior As String = "SeccionAduaneraAnterior"
            Public Const DocumentoAnterior As String = "DocumentoAnterior"
            Public Const FechaOperacionAnterior As String = "FechaOperacionAnterior"
            Public Const PedimentoOriginal As String = "PedimentoOriginal"
            Public Const PatenteAduanalOrig As String = "PatenteAduanalOrig"
            Public Const SeccionAduaneraDespOrig As String = "SeccionAduaneraDespOrig"
            Public Const FechaPagoReal As String = "FechaPagoReal"
        End Class

#End Region

    End Class

End Namespace
