' Holds eight summary values for one record as a mutable object whose properties store and return
' their fields unchanged, with FieldNames supplying a string key for each. Fields start at 0,
' Nothing or Date.MinValue. Nothing in the class computes the totals or checks the date range.
Namespace EntityObjects.DIOT

    Public Class CLS_Resumen_Info

#Region " Private Members "

        Private _Id As Integer
        Private _NumFolio As String
        Private _RFCoPatenteAduanal As String
        ''' <summary>
        ''' _FechaInicial and _FechaFinal are independent, and nothing requires the first to be
        ''' earlier; a range with FechaInicial after FechaFinal is stored as given.
        ''' </summary>
        Private _FechaInicial As Date
        Private _FechaFinal As Date
        Private _FechaEjecucion As Date
        ''' <summary>
        ''' _TotalFracciones is a Double, so a count such as 12 is held as 12.0. Neither total is
        ''' derived from other records inside this class.
        ''' </summary>
        Private _TotalFracciones As Double
        Private _TotalContribuciones As Double

#End Region

#Region " Constructors "

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Like every property here, Id stores and returns its field with no validation.
        ''' </summary>
        Public Property Id() As Integer
            Get
                Return _Id
            End Get
            Set(ByVal Value As Integer)
                _Id = Value
            End Set
        End Property

        Public Property NumFolio() As String
            Get
                Return _NumFolio
            End Get
            Set(ByVal Value As String)
                _NumFolio = Value
            End Set
        End Property

        Public Property RFCoPatenteAduanal() As String
            Get
                Return _RFCoPatenteAduanal
            End Get
            Set(ByVal Value As String)
                _RFCoPatenteAduanal = Value
            End Set
        End Property

        Public Property FechaInicial() As Date
            Get
                Return _FechaInicial
            End Get
            Set(ByVal Value As Date)
                _FechaInicial = Value
            End Set
        End Property

        Public Property FechaFinal() As Date
            Get
                Return _FechaFinal
            End Get
            Set(ByVal Value As Date)
                _FechaFinal = Value
            End Set
        End Property

        Public Property FechaEjecucion() As Date
            Get
                Return _FechaEjecucion
            End Get
            Set(ByVal Value As Date)
                _FechaEjecucion = Value
            End Set
        End Property

        Public Property TotalFracciones() As Double
            Get
                Return _TotalFracciones
            End Get
            Set(ByVal Value As Double)
                _TotalFracciones = Value
            End Set
        End Property

        Public Property TotalContribuciones() As Double
            Get
                Return _TotalContribuciones
            End Get
            Set(ByVal Value As Double)
                _TotalContribuciones = Value
            End Set
        End Property

#End Region


#Region " Public Constants "

        ''' <summary>
        ''' Id's key is "Num_Doc" here too, and unlike the other classes in this namespace there is
        ''' no FechaPagoReal key.
        ''' </summary>
        Public Class FieldNames
            Public Const Id As String = "Num_Doc"
            Public Const NumFolio As String = "NumFolio"
            Public Const RFCoPatenteAduanal As String = "RFCoPatenteAduanal"
            Public Const FechaInicial As String = "FechaInicial"
            Public Const FechaFinal As String = "FechaFinal"
            Public Const FechaEjecucion As String = "FechaEjecucion"
            Public Const TotalFracciones As String = "TotalFracciones"
            Public Const TotalContribuciones As String = "TotalContribuciones"
        End Class

#End Region

    End Class

End Namespace
