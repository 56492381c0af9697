Namespace EntityObjects.Complementos

    ''' <summary>
    ''' Recipient address for the foreign-trade details. Every text field starts as String.Empty, so
    ''' an address that was never filled reads as empty strings rather than Nothing. The setters
    ''' still accept Nothing.
    ''' </summary>
    Public Class CLS_DomicilioReceptor

        ''' <summary>
        ''' Column names carry the "Receptor" prefix because the addressee address has the same
        ''' property names. Without the prefix, both addresses would map to identical names such as
        ''' "Calle".
        ''' </summary>
        Public Class Fields
            ''' <summary>
            ''' Each constant is "Receptor" followed by the matching property name of this class,
            ''' for example Calle gives "ReceptorCalle". A new address part added here should follow
            ''' the same pattern, or its name will no longer line up with
            ''' CLS_DomicilioDestinatario.Fields, which uses the same suffixes after "Destinatario".
            ''' </summary>
            Public Const Calle As String = "ReceptorCalle"
            Public Const NumeroExterior As String = "ReceptorNumeroExterior"
            Public Const NumeroInterior As String = "ReceptorNumeroInterior"
            Public Const Colonia As String = "ReceptorColonia"
            Public Const Localidad As String = "ReceptorLocalidad"
            Public Const Referencia As String = "ReceptorReferencia"
            Public Const Municipio As String = "ReceptorMunicipio"
            Public Const Estado As String = "ReceptorEstado"
            Public Const Pais As String = "ReceptorPais"
            ''' <summary>
            ''' The postal code is held as text under this name, so a value such as "01000" keeps
            ''' its leading zero, where a numeric property would hold it as 1000.
            ''' </summary>
            Public Const CodigoPostal As String = "ReceptorCodigoPostal"
        End Class

        ''' <summary>
        ''' Instance counterpart of Fields. Each property is Overridable and returns the matching
        ''' constant, so a derived class can map a property to another column name. Code that reads
        ''' Fields directly does not see such an override. Const values are copied into calling code
        ''' when it compiles, so changing a string in Fields needs callers in other assemblies
        ''' rebuilt. Reading through these properties picks up the new value at run time.
        ''' </summary>
        Public Class FieldNames
            ''' <summary>
            ''' FieldNames declares no constructor, so it gets the default public one and can be
            ''' created directly. A plain instance returns the same names as Fields, and only a
            ''' derived class changes them.
            ''' </summary>
            Public Overridable ReadOnly Property Calle As String
                Get
                    Return CLS_DomicilioReceptor.Fields.Calle
                End Get
            End Property

            Public Overridable ReadOnly Property NumeroExterior As String
                Get
                    Return CLS_DomicilioReceptor.Fields.NumeroExterior
                End Get
            End Property

            Public Overridable ReadOnly Property NumeroInterior As String
                Get
                    Return CLS_DomicilioReceptor.Fields.NumeroInterior
                End Get
            End Property

            Public Overridable ReadOnly Property Colonia As String
                Get
                    Return CLS_DomicilioReceptor.Fields.Colonia
                End Get
            End Property

            Public Overridable ReadOnly Property Localidad As String
                Get
                    Return CLS_DomicilioReceptor.Fields.Localidad
                End Get
            End Property

            Public Overridable ReadOnly Property Referencia As String
                Get
                    Return CLS_DomicilioReceptor.Fields.Referencia
                End Get
            End Property

            Public Overridable ReadOnly Property Municipio As String
                Get
                    Return CLS_DomicilioReceptor.Fields.Municipio
                End Get
            End Property

            Public Overridable ReadOnly Property Estado As String
                Get
                    Return CLS_DomicilioReceptor.Fields.Estado
                End Get
            End Property

            Public Overridable ReadOnly Property Pais As String
                Get
                    Return CLS_DomicilioReceptor.Fields.Pais
                End Get
            End Property

            ''' <summary>
            ''' This is the last of ten properties, one for each constant in Fields. A constant
            ''' added without a matching property here can be reached only through Fields, where a
            ''' derived class cannot remap it.
            ''' </summary>
            Public Overridable ReadOnly Property CodigoPostal As String
                Get
                    Return CLS_DomicilioReceptor.Fields.CodigoPostal
                End Get
            End Property

        End Class

#Region "ATRIBUTOS"
        ''' <summary>
        ''' A field that a caller has set to Nothing reads back as Nothing, so code that calls
        ''' string methods such as Trim on a value read back must allow for it. Only untouched
        ''' fields are sure to be empty strings.
        ''' </summary>
        Private _Calle As String = String.Empty
        Private _NumeroExterior As String = String.Empty
        Private _NumeroInterior As String = String.Empty
        Private _Colonia As String = String.Empty
        Private _Localidad As String = String.Empty
        Private _Referencia As String = String.Empty
        Private _Municipio As String = String.Empty
        Private _Estado As String = String.Empty
        Private _Pais As String = String.Empty
        Private _CodigoPostal As String = String.Empty
#End Region

#Region "PROPIEDADES"
        ''' <summary>
        ''' Each property passes the value straight through, with no trimming, length limit or
        ''' format check. For example, "  Reforma " is stored and read back with its spaces.
        ''' </summary>
        Public Property Calle As String
            Get
                Return _Calle
            End Get
            Set(ByVal value As String)
                ' Storing the reference is enough because String is immutable, so later
                ' assignments to the caller's variable cannot alter the value held here.
                _Calle = value
            End Set
        End Property

        ''' <summary>
        ''' NumeroExterior and NumeroInterior are text, so a number with letters, such as "12-B", is
        ''' stored as given.
        ''' </summary>
        Public Property NumeroExterior As String
            Get
                Return _NumeroExterior
            End Get
            Set(ByVal value As String)
                _NumeroExterior = value
            End Set
        End Property

        Public Property NumeroInterior As String
            Get
                Return _NumeroInterior
            End Get
            Set(ByVal value As String)
                _NumeroInterior = value
            End Set
        End Property

        Public Property Colonia As String
            Get
                Return _Colonia
            End Get
            Set(ByVal value As String)
                _Colonia = value
            End Set
        End Property

        Public Property Localidad As String
            Get
                Return _Localidad
            End Get
            Set(ByVal value As String)
                _Localidad = value
            End Set
        End Property

        Public Property Referencia As String
            Get
                Return _Referencia
            End Get
            Set(ByVal value As String)
                _Referencia = value
            End Set
        End Property

        Public Property Municipio As String
            Get
                Return _Municipio
            End Get
            Set(ByVal value As String)
                _Municipio = value
            End Set
        End Property

        Public Property Estado As String
            Get
                Return _Estado
            End Get
            Set(ByVal value As String)
                _Estado = value
            End Set
        End Property

        ''' <summary>
        ''' Pais is free text with no check against any list of countries.
        ''' </summary>
        Public Property Pais As String
            Get
                Return _Pais
            End Get
            Set(ByVal value As String)
                _Pais = value
            End Set
        End Property

        Public Property CodigoPostal As String
            Get
                Return _CodigoPostal
            End Get
            Set(ByVal value As String)
                ' Nothing here relates CodigoPostal to Pais or Estado, so any combination is kept
                ' as given.
                _CodigoPostal = value
            End Set
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Addressee of the goods. The constructor creates an empty address, so Domicilio is not
    ''' Nothing on a new instance unless a caller assigns Nothing later.
    ''' </summary>
    Public Class CLS_Destinatario

        ''' <summary>
        ''' Column names for the addressee's own data only. The address columns come from
        ''' CLS_DomicilioDestinatario.Fields.
        ''' </summary>
        Public Class Fields
            ''' <summary>
            ''' These names share the "Destinatario" prefix with CLS_DomicilioDestinatario.Fields
            ''' and stay distinct only because the suffixes differ. A property such as Calle added
            ''' here with the same pattern would give "DestinatarioCalle", the name the address
            ''' street already uses.
            ''' </summary>
            Public Const NumRegIdTrib As String = "DestinatarioNumRegIdTrib"
            Public Const Rfc As String = "DestinatarioRfc"
            Public Const Curp As String = "DestinatarioCurp"
            ''' <summary>
            ''' Nombre becomes "DestinatarioNombre". No other class in this namespace uses that
            ''' name, unlike the shared "NUM_DOC" and "OperacionId".
            ''' </summary>
            Public Const Nombre As String = "DestinatarioNombre"
        End Class

        ''' <summary>
        ''' Covers the four scalar properties only. There is no entry for Domicilio, so renaming an
        ''' address column goes through CLS_DomicilioDestinatario.FieldNames instead.
        ''' </summary>
        Public Class FieldNames
            ''' <summary>
            ''' Overridable like the address classes, so a derived FieldNames can return another
            ''' name for one property and inherit the rest.
            ''' </summary>
            Public Overridable ReadOnly Property NumRegIdTrib As String
                Get
                    Return CLS_Destinatario.Fields.NumRegIdTrib
                End Get
            End Property

            Public Overridable ReadOnly Property Rfc As String
                Get
                    Return CLS_Destinatario.Fields.Rfc
                End Get
            End Property

            Public Overridable ReadOnly Property Curp As String
                Get
                    Return CLS_Destinatario.Fields.Curp
                End Get
            End Property

            Public Overridable ReadOnly Property Nombre As String
                Get
                    Return CLS_Destinatario.Fields.Nombre
                End Get
            End Property

        End Class

#Region "ATRIBUTOS"
        ''' <summary>
        ''' The four text fields start empty like the address fields, so a new addressee holds no
        ''' Nothing values until a caller assigns one.
        ''' </summary>
        Private _NumRegIdTrib As String = String.Empty
        Private _Rfc As String = String.Empty
        Private _Curp As String = String.Empty
        Private _Nombre As String = String.Empty
        ''' <summary>
        ''' Declared without an initializer, so it is Nothing only until the constructor body runs,
        ''' which happens after the string fields above get their initial values.
        ''' </summary>
        Private _Domicilio As CLS_DomicilioDestinatario
#End Region

#Region "PROPIEDADES"

        ''' <summary>
        ''' NumRegIdTrib, Rfc and Curp are stored with no check of length or characters, and nothing
        ''' checks which of them is filled. All three may be empty, or all three set together.
        ''' </summary>
        Public Property NumRegIdTrib As String
            Get
                Return _NumRegIdTrib
            End Get
            Set(ByVal value As String)
                _NumRegIdTrib = value
            End Set
        End Property

        Public Property Rfc As String
            Get
                Return _Rfc
            End Get
            Set(ByVal value As String)
                _Rfc = value
            End Set
        End Property

        Public Property Curp As String
            Get
                Return _Curp
            End Get
            Set(ByVal value As String)
                _Curp = value
            End Set
        End Property

        ''' <summary>
        ''' Nombre has no length limit and is stored as given, Nothing included.
        ''' </summary>
        Public Property Nombre As String
            Get
                Return _Nombre
            End Get
            Set(ByVal value As String)
                _Nombre = value
            End Set
        End Property

        ''' <summary>
        ''' The setter stores the reference passed. Two addressees given the same
        ''' CLS_DomicilioDestinatario instance therefore share every later edit to it.
        ''' </summary>
        Public Property Domicilio As CLS_DomicilioDestinatario
            Get
                ' Returns the stored instance, not a copy, so setting Domicilio.Calle on the
                ' result changes this addressee's address directly.
                Return _Domicilio
            End Get
            Set(ByVal value As CLS_DomicilioDestinatario)
                ' Assigning Nothing is allowed. After that, reading Domicilio.Calle throws a
                ' NullReferenceException, and the empty address the constructor made is not
                ' restored.
                _Domicilio = value
            End Set
        End Property

        ''' <summary>
        ''' Creating the address here lets callers set Domicilio.Calle and the other parts right
        ''' after New, without a null check.
        ''' </summary>
        Public Sub New()
            ' Runs on each New, so every addressee starts with its own address instance. None is
            ' shared unless a caller assigns the same one through the setter.
            _Domicilio = New CLS_DomicilioDestinatario
        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Addressee address. It has the same fields and empty-string defaults as
    ''' CLS_DomicilioReceptor, but is a separate type so that each maps to its own prefixed column
    ''' names.
    ''' </summary>
    Public Class CLS_DomicilioDestinatario

        ''' <summary>
        ''' The "Destinatario" prefix keeps these column names distinct from the recipient address
        ''' names, which share every suffix.
        ''' </summary>
        Public Class Fields
            ''' <summary>
            ''' The suffixes match CLS_DomicilioReceptor.Fields one for one. For example, Colonia
            ''' gives "DestinatarioColonia" here and "ReceptorColonia" there.
            ''' </summary>
            Public Const Calle As String = "DestinatarioCalle"
            Public Const NumeroExterior As String = "DestinatarioNumeroExterior"
            Public Const NumeroInterior As String = "DestinatarioNumeroInterior"
            Public Const Colonia As String = "DestinatarioColonia"
            Public Const Localidad As String = "DestinatarioLocalidad"
            Public Const Referencia As String = "DestinatarioReferencia"
            Public Const Municipio As String = "DestinatarioMunicipio"
            Public Const Estado As String = "DestinatarioEstado"
            Public Const Pais As String = "DestinatarioPais"
            Public Const CodigoPostal As String = "DestinatarioCodigoPostal"
        End Class

        ''' <summary>
        ''' Same override pattern as CLS_DomicilioReceptor.FieldNames. Overriding a property here
        ''' changes only the name seen through this class.
        ''' </summary>
        Public Class FieldNames
            ''' <summary>
            ''' Returns the Destinatario constant, never the Receptor one, even though both address
            ''' classes expose a Calle property of the same name.
            ''' </summary>
            Public Overridable ReadOnly Property Calle As String
                Get
                    Return CLS_DomicilioDestinatario.Fields.Calle
                End Get
            End Property

            Public Overridable ReadOnly Property NumeroExterior As String
                Get
                    Return CLS_DomicilioDestinatario.Fields.NumeroExterior
                End Get
            End Property

            Public Overridable ReadOnly Property NumeroInterior As String
                Get
                    Return CLS_DomicilioDestinatario.Fields.NumeroInterior
                End Get
            End Property

            Public Overridable ReadOnly Property Colonia As String
                Get
                    Return CLS_DomicilioDestinatario.Fields.Colonia
                End Get
            End Property

            Public Overridable ReadOnly Property Localidad As String
                Get
                    Return CLS_DomicilioDestinatario.Fields.Localidad
                End Get
            End Property

            Public Overridable ReadOnly Property Referencia As String
                Get
                    Return CLS_DomicilioDestinatario.Fields.Referencia
                End Get
            End Property

            Public Overridable ReadOnly Property Municipio As String
                Get
                    Return CLS_DomicilioDestinatario.Fields.Municipio
                End Get
            End Property

            Public Overridable ReadOnly Property Estado As String
                Get
                    Return CLS_DomicilioDestinatario.Fields.Estado
                End Get
            End Property

            Public Overridable ReadOnly Property Pais As String
                Get
                    Return CLS_DomicilioDestinatario.Fields.Pais
                End Get
            End Property

            Public Overridable ReadOnly Property CodigoPostal As String
                Get
                    ' The ten properties again match the ten constants. A derived class that
                    ' overrides only some of them keeps the base names for the rest.
                    Return CLS_DomicilioDestinatario.Fields.CodigoPostal
                End Get
            End Property

        End Class

#Region "ATRIBUTOS"
        ''' <summary>
        ''' Defaults match CLS_DomicilioReceptor field for field, so a fresh address of either type
        ''' reads the same apart from its column names.
        ''' </summary>
        Private _Calle As String = String.Empty
        Private _NumeroExterior As String = String.Empty
        Private _NumeroInterior As String = String.Empty
        Private _Colonia As String = String.Empty
        Private _Localidad As String = String.Empty
        Private _Referencia As String = String.Empty
        Private _Municipio As String = String.Empty
        Private _Estado As String = String.Empty
        Private _Pais As String = String.Empty
        Private _CodigoPostal As String = String.Empty
#End Region

#Region "PROPIEDADES"
        ''' <summary>
        ''' A plain pass-through like the recipient address: the value is neither trimmed nor
        ''' checked, and Nothing is stored as Nothing.
        ''' </summary>
        Public Property Calle As String
            Get
                Return _Calle
            End Get
            Set(ByVal value As String)
                _Calle = value
            End Set
        End Property

        Public Property NumeroExterior As String
            Get
                Return _NumeroExterior
            End Get
            Set(ByVal value As String)
                _NumeroExterior = value
            End Set
        End Property

        Public Property NumeroInterior As String
            Get
                Return _NumeroInterior
            End Get
            Set(ByVal value As String)
                _NumeroInterior = value
            End Set
        End Property

        Public Property Colonia As String
            Get
                Return _Colonia
            End Get
            Set(ByVal value As String)
                _Colonia = value
            End Set
        End Property

        Public Property Localidad As String
            Get
                Return _Localidad
            End Get
            Set(ByVal value As String)
                _Localidad = value
            End Set
        End Property

        Public Property Referencia As String
            Get
                Return _Referencia
            End Get
            Set(ByVal value As String)
                _Referencia = value
            End Set
        End Property

        Public Property Municipio As String
            Get
                Return _Municipio
            End Get
            Set(ByVal value As String)
                _Municipio = value
            End Set
        End Property

        Public Property Estado As String
            Get
                Return _Estado
            End Get
            Set(ByVal value As String)
                _Estado = value
            End Set
        End Property

        Public Property Pais As String
            Get
                Return _Pais
            End Get
            Set(ByVal value As String)
                _Pais = value
            End Set
        End Property

        Public Property CodigoPostal As String
            Get
                Return _CodigoPostal
            End Get
            Set(ByVal value As String)
                _CodigoPostal = value
            End Set
        End Property

#End Region

    End Class

    ''' <summary>
    ''' One line of goods. Quantity and values start at 0, so an unset amount reads as 0 rather than
    ''' as missing. Nothing here derives ValorDolares: for example, CantidadAduana 3 and
    ''' ValorUnitarioAduana 12.50 leave ValorDolares at 0 until it is set.
    ''' </summary>
    Public Class CLS_Mercancia

        ''' <summary>
        ''' Id uses the "NUM_DOC" column name, which CLS_RecepcionPagosInfo and
        ''' CLS_DescripcionEspecifica also use. The column name alone does not tell these records
        ''' apart.
        ''' </summary>
        Public Class Fields
            ''' <summary>
            ''' The other constants equal their property names, but Id maps to "NUM_DOC". Code that
            ''' builds column names from property names would therefore miss this one.
            ''' </summary>
            Public Const Id As String = "NUM_DOC"
            Public Const NoIdentificacion As String = "NoIdentificacion"
            Public Const FraccionArancelaria As String = "FraccionArancelaria"
            Public Const CantidadAduana As String = "CantidadAduana"
            Public Const UnidadAduana As String = "UnidadAduana"
            Public Const ValorUnitarioAduana As String = "ValorUnitarioAduana"
            Public Const ValorDolares As String = "ValorDolares"
            ''' <summary>
            ''' "OperacionId" is shared with CLS_DescripcionEspecifica. These goods names carry no
            ''' prefix, unlike the address and addressee names.
            ''' </summary>
            Public Const OperacionId As String = "OperacionId"
        End Class

        ''' <summary>
        ''' Follows the same pattern as the other FieldNames classes, so Id here returns "NUM_DOC",
        ''' not "Id".
        ''' </summary>
        Public Class FieldNames
            ''' <summary>
            ''' Overriding Id in a derived class changes only this class's name.
            ''' CLS_DescripcionEspecifica.FieldNames.Id still returns "NUM_DOC".
            ''' </summary>
            Public Overridable ReadOnly Property Id As String
                Get
                    Return CLS_Mercancia.Fields.Id
                End Get
            End Property

            Public Overridable ReadOnly Property NoIdentificacion As String
                Get
                    Return CLS_Mercancia.Fields.NoIdentificacion
                End Get
            End Property

            Public Overridable ReadOnly Property FraccionArancelaria As String
                Get
                    Return CLS_Mercancia.Fields.FraccionArancelaria
                End Get
            End Property

            Public Overridable ReadOnly Property CantidadAduana As String
                Get
                    Return CLS_Mercancia.Fields.CantidadAduana
                End Get
            End Property

            Public Overridable ReadOnly Property UnidadAduana As String
                Get
                    Return CLS_Mercancia.Fields.UnidadAduana
                End Get
            End Property

            Public Overridable ReadOnly Property ValorUnitarioAduana As String
                Get
                    Return CLS_Mercancia.Fields.ValorUnitarioAduana
                End Get
            End Property

            Public Overridable ReadOnly Property ValorDolares As String
                Get
                    Return CLS_Mercancia.Fields.ValorDolares
                End Get
            End Property

            Public Overridable ReadOnly Property OperacionId As String
                Get
                    Return CLS_Mercancia.Fields.OperacionId
                End Get
            End Property

        End Class

#Region "ATRIBUTOS"
        ''' <summary>
        ''' Integer keys read 0 until set, and their range is that of Integer, up to 2,147,483,647.
        ''' </summary>
        Private _Id As Integer = 0
        Private _NoIdentificacion As String = String.Empty
        ''' <summary>
        ''' FraccionArancelaria is text, so a code with leading zeros or dots keeps them exactly as
        ''' entered.
        ''' </summary>
        Private _FraccionArancelaria As String = String.Empty
        ''' <summary>
        ''' Decimal keeps base-10 amounts exact. For example, 0.1 + 0.2 is exactly 0.3 here, which
        ''' Double would not give.
        ''' </summary>
        Private _CantidadAduana As Decimal = 0
        ''' <summary>
        ''' UnidadAduana is free text with no check against any list of units.
        ''' </summary>
        Private _UnidadAduana As String = String.Empty
        ''' <summary>
        ''' Decimal also keeps the scale of the value given, so 12.50 is stored and read back as
        ''' 12.50, not 12.5.
        ''' </summary>
        Private _ValorUnitarioAduana As Decimal = 0
        ''' <summary>
        ''' Stored on its own and not recomputed when CantidadAduana or ValorUnitarioAduana change,
        ''' so it can disagree with them.
        ''' </summary>
        Private _ValorDolares As Decimal = 0
        ''' <summary>
        ''' Starts as an empty list so descriptions can be added straight away. The setter accepts
        ''' any list, including Nothing.
        ''' </summary>
        Private _DescripcionesEspecificas As New List(Of CLS_DescripcionEspecifica)
        ''' <summary>
        ''' OperacionId has the same type and default as in CLS_DescripcionEspecifica, but neither
        ''' class keeps the two in step.
        ''' </summary>
        Private _OperacionId As Integer = 0

#End Region

#Region "PROPIEDADES"
        ''' <summary>
        ''' Id accepts any Integer, including 0 and negatives, with no uniqueness check across
        ''' goods.
        ''' </summary>
        Public Property Id As Integer
            Get
                Return _Id
            End Get
            Set(ByVal value As Integer)
                _Id = value
            End Set
        End Property

        Public Property NoIdentificacion As String
            Get
                Return _NoIdentificacion
            End Get
            Set(ByVal value As String)
                _NoIdentificacion = value
            End Set
        End Property

        Public Property FraccionArancelaria As String
            Get
                Return _FraccionArancelaria
            End Get
            Set(ByVal value As String)
                _FraccionArancelaria = value
            End Set
        End Property

        ''' <summary>
        ''' Any Decimal is stored without a range check, negative or zero quantities included.
        ''' </summary>
        Public Property CantidadAduana As Decimal
            Get
                Return _CantidadAduana
            End Get
            Set(ByVal value As Decimal)
                _CantidadAduana = value
            End Set
        End Property

        Public Property UnidadAduana As String
            Get
                Return _UnidadAduana
            End Get
            Set(ByVal value As String)
                _UnidadAduana = value
            End Set
        End Property

        Public Property ValorUnitarioAduana As Decimal
            Get
                Return _ValorUnitarioAduana
            End Get
            Set(ByVal value As Decimal)
                _ValorUnitarioAduana = value
            End Set
        End Property

        Public Property ValorDolares As Decimal
            Get
                Return _ValorDolares
            End Get
            Set(ByVal value As Decimal)
                _ValorDolares = value
            End Set
        End Property

        ''' <summary>
        ''' The getter returns the list itself, so Add on the result changes this good's
        ''' descriptions. The setter replaces the reference, so one list assigned to two goods is
        ''' shared by both.
        ''' </summary>
        Public Property DescripcionesEspecificas As List(Of CLS_DescripcionEspecifica)
            Get
                Return _DescripcionesEspecificas
            End Get
            Set(ByVal Value As List(Of CLS_DescripcionEspecifica))
                ' Visual Basic names are not case-sensitive, so Value in the parameter list and
                ' value here are the same parameter.
                _DescripcionesEspecificas = value
            End Set
        End Property

        Public Property OperacionId As Integer
            Get
                Return _OperacionId
            End Get
            Set(ByVal Value As Integer)
                _OperacionId = Value
            End Set
        End Property

#End Region

    End Class

    ''' <summary>
    ''' Specific description (brand, model, submodel, serial number) of one good. It keeps its own
    ''' Id and OperacionId and holds no reference to its CLS_Mercancia. The only link from a good to
    ''' its descriptions is the Mercancia's list.
    ''' </summary>
    Public Class CLS_DescripcionEspecifica

        ''' <summary>
        ''' Id and OperacionId use the same column names as CLS_Mercancia ("NUM_DOC" and
        ''' "OperacionId"). Renaming either one in only one class makes the two records store
        ''' differently.
        ''' </summary>
        Public Class Fields
            ''' <summary>
            ''' Marca, Modelo, SubModelo and NumeroSerie have no prefix. None of those names appears
            ''' in any other class here, so they need none to stay distinct.
            ''' </summary>
            Public Const Id As String = "NUM_DOC"
            Public Const Marca As String = "Marca"
            Public Const Modelo As String = "Modelo"
            Public Const SubModelo As String = "SubModelo"
            Public Const NumeroSerie As String = "NumeroSerie"
            Public Const OperacionId As String = "OperacionId"
        End Class

        ''' <summary>
        ''' Six overridable names, one per constant. Overriding Id or OperacionId here does not
        ''' change CLS_Mercancia.FieldNames, so the two records could then map to different names.
        ''' </summary>
        Public Class FieldNames
            Public Overridable ReadOnly Property Id As String
                Get
                    Return CLS_DescripcionEspecifica.Fields.Id
                End Get
            End Property

            Public Overridable ReadOnly Property Marca As String
                Get
                    Return CLS_DescripcionEspecifica.Fields.Marca
                End Get
            End Property

            Public Overridable ReadOnly Property Modelo As String
                Get
                    Return CLS_DescripcionEspecifica.Fields.Modelo
                End Get
            End Property

            Public Overridable ReadOnly Property SubModelo As String
                Get
                    Return CLS_DescripcionEspecifica.Fields.SubModelo
                End Get
            End Property

            Public Overridable ReadOnly Property NumeroSerie As String
                Get
                    Return CLS_DescripcionEspecifica.Fields.NumeroSerie
                End Get
            End Property

            Public Overridable ReadOnly Property OperacionId As String
                Get
                    ' In the base classes this returns the same string as
                    ' CLS_Mercancia.FieldNames.OperacionId.
                    Return CLS_DescripcionEspecifica.Fields.OperacionId
                End Get
            End Property

        End Class

#Region "ATRIBUTOS"
        ''' <summary>
        ''' Text fields start as String.Empty and the integers as 0, so an unfilled description
        ''' reads as empty rather than Nothing.
        ''' </summary>
        Private _Id As Integer = 0
        ''' <summary>
        ''' The text parts of a description have no length or format check, and an unfilled one
        ''' reads as an empty string.
        ''' </summary>
        Private _Marca As String = String.Empty
        Private _Modelo As String = String.Empty
        Private _SubModelo As String = String.Empty
        Private _NumeroSerie As String = String.Empty
        Private _OperacionId As Integer = 0
#End Region

#Region "PROPIEDADES"

        ''' <summary>
        ''' Id is set apart from the parent good's Id. Nothing here copies CLS_Mercancia.Id into it
        ''' when a description is added to DescripcionesEspecificas.
        ''' </summary>
        Public Property Id As Integer
            Get
                Return _Id
            End Get
            Set(ByVal value As Integer)
                _Id = value
            End Set
        End Property

        Public Property Marca As String
            Get
                Return _Marca
            End Get
            Set(ByVal value As String)
                _Marca = value
            End Set
        End Property

        Public Property Modelo As String
            Get
                Return _Modelo
            End Get
            Set(ByVal value As String)
                _Modelo = value
            End Set
        End Property

        Public Property SubModelo As String
            Get
                Return _SubModelo
            End Get
            Set(ByVal value As String)
                _SubModelo = value
            End Set
        End Property

        ''' <summary>
        ''' NumeroSerie is text, so a serial such as "000123" keeps its leading zeros.
        ''' </summary>
        Public Property NumeroSerie As String
            Get
                Return _NumeroSerie
            End Get
            Set(ByVal value As String)
                _NumeroSerie = value
            End Set
        End Property

        ''' <summary>
        ''' As with Id, a caller that wants this to match the good's OperacionId must set it,
        ''' because adding the description to a good's list does not.
        ''' </summary>
        Public Property OperacionId As Integer
            Get
                Return _OperacionId
            End Get
            Set(ByVal Value As Integer)
                _OperacionId = Value
            End Set
        End Property

#End Region

    End Class

End Namespace
