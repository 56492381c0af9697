' Holds one postal-code catalogue row. It keeps the code and its estado, municipio and localidad
' keys as Strings, plus the Boolean EstimuloFranjaFronteriza flag, each behind a get/set property
' with no validation. Nested DBField and FormField classes pair every property, by identical
' member name, with a key string and a Spanish caption.
Namespace EntityObjects.CatalogoSAT

    Public Class CLS_CodigoPostalInfo

#Region "Atributos"
        Private _Id As Integer
        ''' <summary>
        ''' Codes are Strings, so a value such as "01000" keeps its leading zero, which an Integer
        ''' would drop.
        ''' </summary>
        Private _C_CodigoPostal As String
        Private _C_Estado As String
        Private _C_Municipio As String
        Private _C_Localidad As String
        ''' <summary>
        ''' A plain Boolean, so a row whose flag was never set reads False and cannot be told from
        ''' one explicitly set False.
        ''' </summary>
        Private _EstimuloFranjaFronteriza As Boolean

#End Region

#Region "Propiedades"
        Public Property Id As Integer
            Get
                Return _Id
            End Get
            Set(value As Integer)
                _Id = value
            End Set
        End Property

        Public Property C_CodigoPostal() As String
            Get
                Return _C_CodigoPostal
            End Get
            Set(value As String)
                _C_CodigoPostal = value
            End Set
        End Property

        Public Property C_Estado() As String
            Get
                Return _C_Estado
            End Get
            Set(value As String)
                _C_Estado = value
            End Set
        End Property

        Public Property C_Municipio() As String
            Get
                Return _C_Municipio
            End Get
            Set(value As String)
                _C_Municipio = value
            End Set
        End Property

        Public Property C_Localidad() As String
            Get
                Return _C_Localidad
            End Get
            Set(value As String)
                _C_Localidad = value
            End Set
        End Property

        Public Property EstimuloFranjaFronteriza() As Boolean
            Get
                Return _EstimuloFranjaFronteriza
            End Get
            Set(value As Boolean)
                _EstimuloFranjaFronteriza = value
            End Set
        End Property
#End Region

        Public Class DBField
            ''' <summary>
            ''' Id maps to "NUM_DOC", as in the other entity classes, while the remaining keys keep
            ''' the mixed-case "c_" form, so any case-sensitive comparison needs the exact casing.
            ''' </summary>
            Public Const Id As String = "NUM_DOC"
            Public Const C_CodigoPostal As String = "c_CodigoPostal"
            Public Const C_Estado As String = "c_Estado"
            Public Const C_Municipio As String = "c_Municipio"
            Public Const C_Localidad As String = "c_Localidad"
            Public Const EstimuloFranjaFronteriza As String = "EstimuloFranjaFronteriza"
        End Class

        Public Class FormField

            Public Const Id As String = "ID"
            Public Const C_CodigoPostal As String = "Codigo Postal"
            Public Const C_Estado As String = "Nombre clave Entidad Federativa"
            Public Const C_Municipio As String = "Nombre clave Municipio"
            Public Const C_Localidad As String = "Nombre clave Localidad"
            Public Const EstimuloFranjaFronteriza As String = "Con Estimulo Franja Fronteriza"
        End Class
    End Class
End Namespace
