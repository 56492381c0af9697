' Holds one comprobante record. It covers identification (VERSION, TIPO_COMPROBANTE, SERIE,
' FACTURA, UUID, ORIGEN), issuer and receiver names and RFCs, two dates, payment and currency
' fields, four amounts, payroll fields and two XML strings. FieldNames gives the column name for
' each property as a constant, so a reader can index a data row by that name and assign into the
' matching property. Every property is a plain wrapper over its field, so the object keeps
' whatever the caller assigns, including Nothing strings and unset dates. Vistas lists three
' numbered values for callers to pass around.
Namespace EntityObjects
Public Class CLS_ImportTHFromView_Info

#Region " Nombre de los Campos "
    ''' <summary>
    ''' Here the column names are constants inside FieldNames rather than overridable properties as
    ''' in the other entity classes, so they are read as CLS_ImportTHFromView_Info.FieldNames.UUID
    ''' with no instance.
    ''' </summary>
    Public Class FieldNames
        ''' <remarks>Descripcion del campo: Identificador Unico del registro como llave primaria</remarks>
        Public Const Id As String = "Num_Doc"
        ''' <summary>
        ''' The Id constant above is spelled Num_Doc, while the other classes use NUM_DOC; a
        ''' case-sensitive name lookup would treat these as different columns. Every other constant
        ''' matches its property name exactly.
        ''' </summary>
        Public Const VERSION As String = "VERSION"
        Public Const TIPO_COMPROBANTE As String = "TIPO_COMPROBANTE"
        Public Const FACTURA As String = "FACTURA"
        Public Const SERIE As String = "SERIE"
        Public Const UUID As String = "UUID"
        Public Const ORIGEN As String = "ORIGEN"
        Public Const FECHA_TIMBRADO As String = "FECHA_TIMBRADO"
        Public Const NOMBRE_EMISOR As String = "NOMBRE_EMISOR"
        Public Const NOMBRE_RECEPTOR As String = "NOMBRE_RECEPTOR"
        Public Const RFC_EMISOR As String = "RFC_EMISOR"
        Public Const RFC_RECEPTOR As String = "RFC_RECEPTOR"
        Public Const FECHA_FACTURACION As String = "FECHA_FACTURACION"
        Public Const FORMA_PAGO As String = "FORMA_PAGO"
        Public Const METODO_PAGO As String = "METODO_PAGO"
        Public Const MONEDA As String = "MONEDA"

        ''' <summary>
        ''' TIPO_CAMBIO, SUBTOTAL, IVA and TOTAL are stored independently as Double. Nothing in the
        ''' class derives TOTAL from SUBTOTAL and IVA, so callers must set each one.
        ''' </summary>
        Public Const TIPO_CAMBIO As String = "TIPO_CAMBIO"

        Public Const SUBTOTAL As String = "SUBTOTAL"

        Public Const IVA As String = "IVA"

        Public Const TOTAL As String = "TOTAL"

        ''' <summary>
        ''' CANCELADO maps to an Integer property and APLICADO to a Double, not to Boolean, so code
        ''' reading them compares numbers.
        ''' </summary>
        Public Const CANCELADO As String = "CANCELADO"
        Public Const CLAVE_NOMINA As String = "CLAVE_NOMINA"
        Public Const TIPO_NOMINA As String = "TIPO_NOMINA"
        Public Const PERIODICIDAD_PAGO As String = "PERIODICIDAD_PAGO"
        Public Const PERIODICIDAD_NOMINA As String = "PERIODICIDAD_NOMINA"
        Public Const USO_CFDI As String = "USO_CFDI"
        ''' <summary>
        ''' Both XML columns map to plain String properties; the class neither parses nor checks
        ''' their content.
        ''' </summary>
        Public Const XML_CADENA As String = "XML_CADENA"

        Public Const XML_VALUE As String = "XML_VALUE"

        Public Const APLICADO As String = "APLICADO"

    End Class

    ''' <summary>
    ''' Members carry explicit values 1 to 3, so an integer from storage converts directly: CType(2,
    ''' Vistas) gives Recibidos. An unassigned Vistas variable holds 0, which has no name here, so
    ''' callers have to handle it themselves.
    ''' </summary>
    Public Enum Vistas
        Emitidos = 1
        Recibidos = 2
        Recibos = 3
    End Enum
#End Region

#Region " Atributos "
    ''' <summary>
    ''' Each backing field pairs with exactly one FieldNames constant. A fresh instance reads 0 for
    ''' numbers, Nothing for strings and DateTime.MinValue for dates until assigned.
    ''' </summary>
    Private _Id As Integer
    Private _VERSION As String
    Private _TIPO_COMPROBANTE As String
    Private _FACTURA As String
    Private _SERIE As String
    Private _UUID As String
    Private _ORIGEN As String
    ''' <summary>
    ''' DateTime is a value type, so this field cannot hold a database null. A missing date has to
    ''' be replaced before assignment, and an unset one reads as DateTime.MinValue.
    ''' </summary>
    Private _FECHA_TIMBRADO As DateTime
    Private _NOMBRE_EMISOR As String
    Private _NOMBRE_RECEPTOR As String
    Private _RFC_EMISOR As String

    Private _RFC_RECEPTOR As String
    Private _FECHA_FACTURACION As DateTime
    Private _FORMA_PAGO As String
    Private _METODO_PAGO As String
    Private _MONEDA As String
    Private _TIPO_CAMBIO As Double
    Private _SUBTOTAL As Double
    Private _IVA As Double
    Private _TOTAL As Double
    Private _CANCELADO As Integer
    Private _CLAVE_NOMINA As String
    Private _TIPO_NOMINA As String
    Private _PERIODICIDAD_PAGO As String
    Private _PERIODICIDAD_NOMINA As String
    Private _USO_CFDI As String
    ''' <summary>
    ''' Both XML strings are kept whole in memory, one per record, so loading many rows keeps every
    ''' XML text alive as long as the objects are.
    ''' </summary>
    Private _XML_CADENA As String
    Private _XML_VALUE As String
    Private _APLICADO As Double

#End Region

#Region "Propiedades"

    Public Property Id() As Integer
        Get
            Return Me._Id
        End Get
        Set(ByVal value As Integer)
            Me._Id = value
        End Set
    End Property

    Public Property VERSION() As String
        Get
            Return Me._VERSION
        End Get
        Set(ByVal value As String)
            Me._VERSION = value
        End Set
    End Property

    Public Property TIPO_COMPROBANTE() As String
        Get
            Return Me._TIPO_COMPROBANTE
        End Get
        Set(ByVal value As String)
            Me._TIPO_COMPROBANTE = value
        End Set
    End Property


    Public Property FACTURA() As String
        Get
            Return Me._FACTURA
        End Get
        Set(ByVal value As String)
            Me._FACTURA = value
        End Set
    End Property

    Public Property SERIE() As String
        Get
            Return Me._SERIE
        End Get
        Set(ByVal value As String)
            Me._SERIE = value
        End Set
    End Property

    Public Property UUID() As String
        Get
            Return Me._UUID
        End Get
        Set(ByVal value As String)
            Me._UUID = value
        End Set
    End Property


    Public Property ORIGEN() As String
        Get
            Return Me._ORIGEN
        End Get
        Set(ByVal value As String)
            Me._ORIGEN = value
        End Set
    End Property

    Public Property FECHA_TIMBRADO() As DateTime
        Get
            Return Me._FECHA_TIMBRADO
        End Get
        Set(ByVal value As DateTime)
            Me._FECHA_TIMBRADO = value
        End Set

    End Property

    Public Property NOMBRE_EMISOR() As String
        Get
            Return Me._NOMBRE_EMISOR
        End Get
        Set(ByVal value As String)
            Me._NOMBRE_EMISOR = value
        End Set
    End Property

    Public Property NOMBRE_RECEPTOR() As String
        Get
            Return Me._NOMBRE_RECEPTOR
        End Get
        Set(ByVal value As String)
            Me._NOMBRE_RECEPTOR = value
        End Set
    End Property


    Public Property RFC_EMISOR() As String
        Get
            Return Me._RFC_EMISOR
        End Get
        Set(ByVal value As String)
            Me._RFC_EMISOR = value
        End Set
    End Property

    Public Property RFC_RECEPTOR() As String
        Get
            Return Me._RFC_RECEPTOR
        End Get
        Set(ByVal value As String)
            Me._RFC_RECEPTOR = value
        End Set
    End Property

    ''' <summary>
    ''' FECHA_FACTURACION is stored separately from FECHA_TIMBRADO. Both are full DateTime values,
    ''' so equality or range tests on them include the time part.
    ''' </summary>
    Public Property FECHA_FACTURACION() As DateTime
        Get
            Return Me._FECHA_FACTURACION
        End Get
        Set(ByVal value As DateTime)
            Me._FECHA_FACTURACION = value
        End Set
    End Property

    Public Property FORMA_PAGO() As String
        Get
            Return Me._FORMA_PAGO
        End Get
        Set(ByVal value As String)
            Me._FORMA_PAGO = value
        End Set
    End Property


    Public Property METODO_PAGO() As String
        Get
            Return Me._METODO_PAGO
        End Get
        Set(ByVal value As String)
            Me._METODO_PAGO = value
        End Set
    End Property


    Public Property MONEDA() As String
        Get
            Return Me._MONEDA
        End Get
        Set(ByVal value As String)
            Me._MONEDA = value
        End Set
    End Property

    ''' <summary>
    ''' TIPO_CAMBIO is 0 until set. A caller that multiplies an amount by it before assigning it
    ''' gets 0, for example 100 * 0 = 0, so it must be set explicitly when used.
    ''' </summary>
    Public Property TIPO_CAMBIO() As Double
        Get
            Return Me._TIPO_CAMBIO
        End Get
        Set(ByVal value As Double)
            Me._TIPO_CAMBIO = value
        End Set
    End Property

    Public Property SUBTOTAL() As Double
        Get
            Return Me._SUBTOTAL
        End Get
        Set(ByVal value As Double)
            Me._SUBTOTAL = value
        End Set
    End Property

    Public Property IVA() As Double
        Get
            Return Me._IVA
        End Get
        Set(ByVal value As Double)
            Me._IVA = value
        End Set
    End Property

    Public Property TOTAL() As Double
        Get
            Return Me._TOTAL
        End Get
        Set(ByVal value As Double)
            Me._TOTAL = value
        End Set
    End Property


    ''' <summary>
    ''' Any Integer passes through unchanged, so 0, 1 or any other code the source writes is kept as
    ''' is and must be compared by exact value.
    ''' </summary>
    Public Property CANCELADO() As Integer
        Get
            Return Me._CANCELADO
        End Get
        Set(ByVal value As Integer)
            Me._CANCELADO = value
        End Set
    End Property

    Public Property CLAVE_NOMINA() As String
        Get
            Return Me._CLAVE_NOMINA
        End Get
        Set(ByVal value As String)
            Me._CLAVE_NOMINA = value
        End Set
    End Property


    Public Property TIPO_NOMINA() As String
        Get
            Return Me._TIPO_NOMINA
        End Get
        Set(ByVal value As String)
            Me._TIPO_NOMINA = value
        End Set
    End Property

    Public Property PERIODICIDAD_PAGO() As String
        Get
            Return Me._PERIODICIDAD_PAGO
        End Get
        Set(ByVal value As String)
            Me._PERIODICIDAD_PAGO = value
        End Set
    End Property


    Public Property PERIODICIDAD_NOMINA() As String
        Get
            Return Me._PERIODICIDAD_NOMINA
        End Get
        Set(ByVal value As String)
            Me._PERIODICIDAD_NOMINA = value
        End Set
    End Property

    Public Property USO_CFDI() As String
        Get
            Return Me._USO_CFDI
        End Get
        Set(ByVal value As String)
            Me._USO_CFDI = value
        End Set
    End Property

    Public Property XML_CADENA() As String
        Get
            Return Me._XML_CADENA
        End Get
        Set(ByVal value As String)
            Me._XML_CADENA = value
        End Set
    End Property

    Public Property XML_VALUE() As String
        Get
            Return Me._XML_VALUE
        End Get
        Set(ByVal value As String)
            Me._XML_VALUE = value
        End Set
    End Property


    ''' <summary>
    ''' APLICADO is stored on its own and is not tied to TOTAL: setting TOTAL to 500 leaves APLICADO
    ''' at whatever was last assigned, or 0.
    ''' </summary>
    Public Property APLICADO() As Double

        Get
            Return Me._APLICADO
        End Get
        Set(ByVal value As Double)
            Me._APLICADO = value
        End Set
    End Property

#End Region

End Class
End Namespace
