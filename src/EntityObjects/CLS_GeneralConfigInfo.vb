' Holds one set of general import and export settings as plain in-memory values, with no logic
' beyond storing and returning what is assigned. The nested DataBaseFieldName class pairs each
' setting with the column name used to read or write it, and several of those names differ from
' the property names, so mappings must go through the constants. Several settings use two stacked
' public properties: the unprefixed property calls an m_-prefixed property, which wraps the
' underscore field, so both names read and write the same value. Unassigned fields keep their type
' defaults: 0, False or Nothing.
Namespace EntityObjects

    Public Class CLS_GeneralConfigInfo

#Region "Miembros de Clase"
        ''' <summary>
        ''' Backs Id, whose column constant is "Num_Doc" rather than "Id".
        ''' </summary>
        Private m_Id As Integer
        Private m_TipoFecha As String
        Private m_ImportXmlPath As String
        ''' <summary>
        ''' Backs ImportProcesedPath, whose column constant is "ProcesedPath", so property name and
        ''' column name do not match.
        ''' </summary>
        Private m_ProcesedPath As String
        Private m_ImportErrorPath As String
        'Cuentas por Cobrar y Pagar
        Private _CtaIvaXPagar As String
        Private _CtaIvaXCobrar As String
        ''' <summary>
        ''' These three fields sit behind two property layers each, an m_-prefixed property and an
        ''' unprefixed one that calls it, so either name reaches the same flag.
        ''' </summary>
        Private _m_MostrarImpuestosSum As Boolean
        Private _m_MostrarImpuestosDet As Boolean
        Private _m_MostrarImpuestos As Boolean
        ''' <summary>
        ''' Plain Integer rather than OriginImportSource, so any number is accepted and stored; only
        ''' 0 and 1 have enum names.
        ''' </summary>
        Private _ImportSource As Integer

        ''' <summary>
        ''' Each auto-import flag starts False, and its column constant uses a lowercase,
        ''' differently worded name such as "importClient".
        ''' </summary>
        Private _AutoImportClient As Boolean
        Private _AutoImportSupplier As Boolean
        Private _AutoImportTrabajador As Boolean
        Private _AutoImportProducts As Boolean
        Private _AutoImportSupplierProducts As Boolean
        Private _AutoImportTrabajadorProducts As Boolean

        ''' <summary>
        ''' Like the MostrarImpuestos fields, these two are reached through both an m_-prefixed and
        ''' an unprefixed property.
        ''' </summary>
        Private _m_ImportarEspirit As Boolean
        Private _m_IDProyEspirit As String
        Private m_ExportNameFormat As String
        Private _ValidarEstatusSAT As Boolean
        ''' <summary>
        ''' No enum is declared for LayoutToUse or TipoMigracion, so their numeric meanings are not
        ''' defined here; both default to 0.
        ''' </summary>
        Private _LayoutToUse As Integer
        Private _TipoMigracion As Integer

        Private _m_EstadoDeCuentaCombustible As Boolean
#End Region

#Region "Inicializacion de Clase"
        ''' <summary>
        ''' Column names are Const values, which are compiled into referencing code, so renaming one
        ''' requires rebuilding every caller that uses it.
        ''' </summary>
        Public Class DataBaseFieldName
            Public Const Id As String = "Num_Doc"
            Public Const ImportXmlPath As String = "ImportXmlPath"
            Public Const ImportProcesedPath As String = "ProcesedPath"
            Public Const ImportErrorPath As String = "ImportErrorPath"
            Public Const CtaIvaXPagar As String = "CtaIvaXPagar"
            Public Const CtaIvaXCobrar As String = "CtaIvaXCobrar"
            Public Const TipoFecha As String = "TipoFecha"
            Public Const MostrarImpuestosSum As String = "MostrarImpuestosSum"
            Public Const MostrarImpuestosDet As String = "MostrarImpuestosDet"
            Public Const MostrarImpuestos As String = "MostrarImpuestos"
            Public Const ImportSource As String = "ImportSource"

            ''' <summary>
            ''' These names are lowercase and singular, for example "importProduct" for
            ''' AutoImportProducts, so a lookup built from the property name would not find them.
            ''' </summary>
            Public Const AutoImportClient As String = "importClient"
            Public Const AutoImportSupplier As String = "importSupplier"
            Public Const AutoImportTrabajador As String = "importTrabajador"
            Public Const AutoImportProducts As String = "importProduct"
            Public Const AutoImportSupplierProducts As String = "importSupplierProduct"
            Public Const AutoImportTrabajadorProducts As String = "importTrabajadorProduct"

            Public Const ImportarEspirit As String = "ImportarEspirit"
            Public Const IDProyEspirit As String = "IDProyEspirit"
            Public Const ExportNameFormat As String = "ExportNameFormat"

            Public Const ValidarEstatusSAT As String = "ValidarEstatusSAT"
            Public Const LayoutToUse As String = "LayoutToUse"
            Public Const TipoMigracion As String = "TipoMigracion"

            Public Const EstadoDeCuentaCombustible As String = "EstadoDeCuentaCombustible"

        End Class

#End Region

#Region "Enumeraciones"

        ''' <summary>
        ''' No member is declared for 0, so an unassigned eCFDVersion variable holds a value with no
        ''' name; no property in this class uses this enum.
        ''' </summary>
        Public Enum eCFDVersion
            v3_2 = 2
            v3_3 = 3
        End Enum

        ''' <summary>
        ''' Gives names to the integers stored in ImportSource:
        ''' CInt(OriginImportSource.TXT_Estándar) yields 1, and XML is 0, which is also the default
        ''' value of ImportSource.
        ''' </summary>
        Public Enum OriginImportSource
            XML = 0
            TXT_Estándar = 1
        End Enum

#End Region

#Region "Propiedades de Clase"

        Public Property Id() As Integer
            Get
                Return m_Id
            End Get
            Set(ByVal Value As Integer)
                m_Id = Value
            End Set
        End Property

        Public Property TipoFecha() As String
            Get
                Return m_TipoFecha
            End Get
            Set(ByVal Value As String)
                m_TipoFecha = Value
            End Set
        End Property

        Public Property ImportXmlPath() As String
            Get
                Return m_ImportXmlPath
            End Get
            Set(ByVal Value As String)
                m_ImportXmlPath = Value
            End Set
        End Property

        Public Property ImportProcesedPath() As String
            Get
                Return m_ProcesedPath
            End Get
            Set(ByVal Value As String)
                m_ProcesedPath = Value
            End Set
        End Property
        Public Property ImportErrorPath() As String
            Get
                Return m_ImportErrorPath
            End Get
            Set(ByVal Value As String)
                m_ImportErrorPath = Value
            End Set
        End Property

        Public Property CtaIvaXPagar() As String
            Get
                Return _CtaIvaXPagar
            End Get
            Set(ByVal Value As String)
                _CtaIvaXPagar = Value
            End Set
        End Property

        Public Property CtaIvaXCobrar() As String
            Get
                Return _CtaIvaXCobrar
            End Get
            Set(ByVal Value As String)
                _CtaIvaXCobrar = Value
            End Set
        End Property

        ''' <summary>
        ''' Public despite its m_ prefix; this is the inner layer that touches the field directly.
        ''' </summary>
        Public Property m_MostrarImpuestosSum() As Boolean
            Get
                Return _m_MostrarImpuestosSum
            End Get
            Set(ByVal Value As Boolean)
                _m_MostrarImpuestosSum = Value
            End Set
        End Property

        ''' <summary>
        ''' Goes through m_MostrarImpuestosSum rather than the field, so setting MostrarImpuestosSum
        ''' = True makes m_MostrarImpuestosSum return True as well, and any logic added to the inner
        ''' property would apply here too.
        ''' </summary>
        Public Property MostrarImpuestosSum() As Boolean
            Get
                Return m_MostrarImpuestosSum
            End Get
            Set(ByVal Value As Boolean)
                m_MostrarImpuestosSum = Value
            End Set
        End Property

        ''' <summary>
        ''' Inner layer over _m_MostrarImpuestosDet, shared with MostrarImpuestosDet.
        ''' </summary>
        Public Property m_MostrarImpuestosDet() As Boolean
            Get
                Return _m_MostrarImpuestosDet
            End Get
            Set(ByVal Value As Boolean)
                _m_MostrarImpuestosDet = Value
            End Set
        End Property

        Public Property MostrarImpuestosDet() As Boolean
            Get
                Return m_MostrarImpuestosDet
            End Get
            Set(ByVal Value As Boolean)
                m_MostrarImpuestosDet = Value
            End Set
        End Property

        ''' <summary>
        ''' Inner layer over _m_MostrarImpuestos, shared with MostrarImpuestos.
        ''' </summary>
        Public Property m_MostrarImpuestos() As Boolean
            Get
                Return _m_MostrarImpuestos
            End Get
            Set(ByVal Value As Boolean)
                _m_MostrarImpuestos = Value
            End Set
        End Property

        ''' <summary>
        ''' Delegates to m_MostrarImpuestos, so both names always report the same flag.
        ''' </summary>
        Public Property MostrarImpuestos() As Boolean
            Get
                Return m_MostrarImpuestos
            End Get
            Set(ByVal Value As Boolean)
                m_MostrarImpuestos = Value
            End Set
        End Property

        ''' <summary>
        ''' Compare against CInt of an OriginImportSource member, or convert with CType, because no
        ''' enum type is enforced here.
        ''' </summary>
        Public Property ImportSource() As Integer

            Get
                Return _ImportSource
            End Get
            Set(ByVal Value As Integer)
                _ImportSource = Value
            End Set
        End Property

        Public Property AutoImportClient() As Boolean
            Get
                Return _AutoImportClient
            End Get
            Set(ByVal Value As Boolean)
                _AutoImportClient = Value
            End Set
        End Property

        Public Property AutoImportSupplier() As Boolean
            Get
                Return _AutoImportSupplier
            End Get
            Set(ByVal Value As Boolean)
                _AutoImportSupplier = Value
            End Set
        End Property


        Public Property AutoImportTrabajador() As Boolean
            Get
                Return _AutoImportTrabajador
            End Get
            Set(ByVal Value As Boolean)
                _AutoImportTrabajador = Value
            End Set
        End Property

        Public Property AutoImportProducts() As Boolean
            Get
                Return _AutoImportProducts
            End Get
            Set(ByVal Value As Boolean)
                _AutoImportProducts = Value
            End Set
        End Property

        Public Property AutoImportSupplierProducts() As Boolean
            Get
                Return _AutoImportSupplierProducts
            End Get
            Set(ByVal Value As Boolean)
                _AutoImportSupplierProducts = Value
            End Set
        End Property
        Public Property AutoImportTrabajadorProducts() As Boolean
            Get
                Return _AutoImportTrabajadorProducts
            End Get
            Set(ByVal Value As Boolean)
                _AutoImportTrabajadorProducts = Value
            End Set
        End Property


        ''' <summary>
        ''' Inner layer over _m_ImportarEspirit; ImportarEspirit calls it.
        ''' </summary>
        Public Property m_ImportarEspirit() As Boolean
            Get
                Return _m_ImportarEspirit
            End Get
            Set(ByVal Value As Boolean)
                _m_ImportarEspirit = Value
            End Set
        End Property

        Public Property ImportarEspirit() As Boolean
            Get
                Return m_ImportarEspirit
            End Get
            Set(ByVal Value As Boolean)
                m_ImportarEspirit = Value
            End Set
        End Property
        ''' <summary>
        ''' Inner layer over _m_IDProyEspirit; IDProyEspirit calls it, and it stays Nothing until
        ''' one of the two is set.
        ''' </summary>
        Public Property m_IDProyEspirit() As String
            Get
                Return _m_IDProyEspirit
            End Get
            Set(ByVal Value As String)
                _m_IDProyEspirit = Value
            End Set
        End Property

        Public Property IDProyEspirit() As String
            Get
                Return m_IDProyEspirit
            End Get
            Set(ByVal Value As String)
                m_IDProyEspirit = Value
            End Set
        End Property

        ''' <summary>
        ''' Stored as given; no pattern is applied or checked here.
        ''' </summary>
        Public Property ExportNameFormat() As String
            Get
                Return m_ExportNameFormat
            End Get
            Set(ByVal Value As String)
                m_ExportNameFormat = Value
            End Set
        End Property
        ''' <summary>
        ''' Only a stored flag; no status check happens in this class.
        ''' </summary>
        Public Property ValidarEstatusSAT() As Boolean
            Get
                Return _ValidarEstatusSAT
            End Get
            Set(ByVal Value As Boolean)
                _ValidarEstatusSAT = Value
            End Set
        End Property

        Public Property LayoutToUse() As Integer
            Get
                Return _LayoutToUse
            End Get
            Set(ByVal Value As Integer)
                _LayoutToUse = Value
            End Set
        End Property
        Public Property TipoMigracion() As Integer
            Get
                Return _TipoMigracion
            End Get
            Set(ByVal Value As Integer)
                _TipoMigracion = Value
            End Set
        End Property

        ''' <summary>
        ''' Inner layer over _m_EstadoDeCuentaCombustible, shared with EstadoDeCuentaCombustible.
        ''' </summary>
        Public Property m_EstadoDeCuentaCombustible() As Boolean
            Get
                Return _m_EstadoDeCuentaCombustible
            End Get
            Set(ByVal Value As Boolean)
                _m_EstadoDeCuentaCombustible = Value
            End Set
        End Property
        ''' <summary>
        ''' Delegates to m_EstadoDeCuentaCombustible, so either property changes the same field.
        ''' </summary>
        Public Property EstadoDeCuentaCombustible() As Boolean

            Get
                Return m_EstadoDeCuentaCombustible
            End Get
            Set(ByVal Value As Boolean)
                m_EstadoDeCuentaCombustible = Value
            End Set
        End Property
#End Region

    End Class

End Namespace
