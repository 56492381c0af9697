' Holds one delivery address record as plain strings plus an integer Id, with a FieldName class
' giving the column names used to read it from a row. The constructor sets every string property
' to "" through its setter, so a new instance returns no Nothing for any of them until a caller
' assigns Nothing; Id is left at 0. The setters store values unchanged. Unlike CLS_DomicilioInfo,
' an empty street or country stays empty rather than being replaced by a placeholder.
Imports LORVAVEX.MINETRA.Sistema.Core

Namespace EntityObjects
    Public Class CLS_DeliveryInfo

#Region "    -   Field Names"

        Public Class FieldName
            ''' <summary>
            ''' Id reads the num_doc column, so lookups must use this constant, not the property
            ''' name.
            ''' </summary>
            Public Const Id As String = "num_doc"
            ''' <summary>
            ''' Each remaining constant's string equals its property name.
            ''' </summary>
            Public Const RFC As String = "RFC"
            Public Const Clave As String = "Clave"
            Public Const NombreSucursal As String = "NombreSucursal"
            Public Const Calle As String = "Calle"
            Public Const NumeroExterior As String = "NumeroExterior"
            Public Const NumeroInterior As String = "NumeroInterior"
            Public Const Colonia As String = "Colonia"
            Public Const CodigoPostal As String = "CodigoPostal"
            Public Const Ciudad As String = "Ciudad"
            Public Const Estado As String = "Estado"
            Public Const Pais As String = "Pais"
        End Class

#End Region

#Region "    -   Variables privadas"

        ''' <summary>
        ''' The strings are filled with "" by the constructor; m_Id is not assigned there and starts
        ''' at 0.
        ''' </summary>
        Private m_Id As Integer
        Private m_RFC As String
        Private m_Clave As String
        Private m_NombreSucursal As String
        Private m_Calle As String
        Private m_NumeroExterior As String
        Private m_NumeroInterior As String
        Private m_Colonia As String
        Private m_CodigoPostal As String
        Private m_Ciudad As String
        Private m_Estado As String
        Private m_Pais As String

#End Region

#Region "    -   Propiedades públicas"

        Public Property Id() As Integer
            Get
                Return m_Id
            End Get
            Set(ByVal value As Integer)
                m_Id = value
            End Set
        End Property

        ''' <summary>
        ''' Kept as text of any length; no format check is applied here.
        ''' </summary>
        Public Property RFC() As String
            Get
                Return m_RFC
            End Get
            Set(ByVal value As String)
                m_RFC = value
            End Set
        End Property

        Public Property Clave() As String
            Get
                Return m_Clave
            End Get
            Set(ByVal value As String)
                m_Clave = value
            End Set
        End Property

        Public Property NombreSucursal() As String
            Get
                Return m_NombreSucursal
            End Get
            Set(ByVal value As String)
                m_NombreSucursal = value
            End Set
        End Property

        Public Property Calle() As String
            Get
                Return m_Calle
            End Get
            Set(ByVal value As String)
                m_Calle = value
            End Set
        End Property

        Public Property NumeroExterior() As String
            Get
                Return m_NumeroExterior
            End Get
            Set(ByVal value As String)
                m_NumeroExterior = value
            End Set
        End Property

        Public Property NumeroInterior() As String
            Get
                Return m_NumeroInterior
            End Get
            Set(ByVal value As String)
                m_NumeroInterior = value
            End Set
        End Property

        Public Property Colonia() As String
            Get
                Return m_Colonia
            End Get
            Set(ByVal value As String)
                m_Colonia = value
            End Set
        End Property

        ''' <summary>
        ''' Held as text, so leading zeros survive; nothing checks its length or digits.
        ''' </summary>
        Public Property CodigoPostal() As String
            Get
                Return m_CodigoPostal
            End Get
            Set(ByVal value As String)
                m_CodigoPostal = value
            End Set
        End Property

        Public Property Ciudad() As String
            Get
                Return m_Ciudad
            End Get
            Set(ByVal value As String)
                m_Ciudad = value
            End Set
        End Property

        Public Property Estado() As String
            Get
                Return m_Estado
            End Get
            Set(ByVal value As String)
                m_Estado = value
            End Set
        End Property

        Public Property Pais() As String
            Get
                Return m_Pais
            End Get
            Set(ByVal value As String)
                m_Pais = value
            End Set
        End Property

#End Region

#Region "    - Metodos publicos"

        ''' <summary>
        ''' Assigns through the public properties rather than the fields, so any logic later added
        ''' to a setter also runs for these starting values. For example, New CLS_DeliveryInfo()
        ''' gives Calle = "", Pais = "" and Id = 0.
        ''' </summary>
        Public Sub New()
            Calle = ""
            Ciudad = ""
            Clave = ""
            CodigoPostal = ""
            Colonia = ""
            Estado = ""
            NombreSucursal = ""
            NumeroExterior = ""
            NumeroInterior = ""
            Pais = ""
            RFC = ""
        End Sub

#End Region

    End Class
End Namespace
