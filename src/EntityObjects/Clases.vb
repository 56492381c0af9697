Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

Namespace EntityObjects

    ''' <summary>
    ''' This is the invoice header. It holds issuer and receiver data, totals, both seals,
    ''' periodicity, and the list of line items in Detalle.
    ''' </summary>
    Public Class CLS_gComprobanteInfo

#Region "Propiedades"

        ''' <summary>
        ''' Id is the header's key, persisted under the Num_Doc column. As an Integer it starts at 0
        ''' on a new instance, so this class cannot tell 0 apart from an unset key. A line item
        ''' refers back to this value through its ComprobanteId.
        ''' </summary>
        Private m_Id As Integer
        ''' <summary>
        ''' IdgMaestra is another Integer that starts at 0. Nothing in this class links it to Id or
        ''' checks its value. It is only read and written through its pass-through property.
        ''' </summary>
        Private m_IdgMaestra As Integer

        ''' <summary>
        ''' Serie and Folio are kept as text, so leading zeros or letters survive exactly as given.
        ''' Like the other String fields of this class, each starts as Nothing rather than an empty
        ''' string. Calling a string method on one before it is set throws NullReferenceException.
        ''' </summary>
        Private m_Serie As String
        Private m_Folio As String
        ''' <summary>
        ''' UUID is stored as a String exactly as the setter receives it, with no format, case or
        ''' length check. CfdiRelacionadoUUID further down is a separate field, and the two are
        ''' never compared here.
        ''' </summary>
        Private m_UUID As String
        ''' <summary>
        ''' NoCertificadoSAT is plain text kept beside the seal strings but independent of them.
        ''' Setting one leaves the others as they were.
        ''' </summary>
        Private m_NoCertificadoSAT As String
        ''' <summary>
        ''' Date fields that are never set hold Date.MinValue rather than Nothing, so a missing date
        ''' has to be checked against that value.
        ''' </summary>
        Private m_InvoiceDate As Date
        ''' <summary>
        ''' FechaTimbrado is set independently of InvoiceDate. The class imposes no order between
        ''' the two dates, so a stamping date earlier than the invoice date is accepted as given.
        ''' </summary>
        Private m_FechaTimbrado As Date
        ''' <summary>
        ''' Confirmacion is a free string with no link to any other field in this class.
        ''' </summary>
        Private m_Confirmacion As String

        ''' <summary>
        ''' There is one relation type and one UUID, so this holder records at most one related CFDI
        ''' per invoice.
        ''' </summary>
        Private m_CfdiRelacionadoTipoRelacion As String
        ''' <summary>
        ''' The two related-CFDI fields have separate setters, so a relation type can be stored
        ''' without a UUID, or a UUID without a type. A caller that needs both present has to check
        ''' both.
        ''' </summary>
        Private m_CfdiRelacionadoUUID As String

        ''' <summary>
        ''' The issuer block holds nine text fields. Each has a column constant in DataBaseFieldName
        ''' whose value equals the property name, so none of these columns needs renaming when read
        ''' or written.
        ''' </summary>
        Private m_EmisorRFC As String
        Private m_EmisorRazonSocial As String
        Private m_EmisorCalle As String
        Private m_EmisorNoExterior As String
        Private m_EmisorColonia As String
        Private m_EmisorCodigoPostal As String
        Private m_EmisorMunicipio As String
        Private m_EmisorEstado As String
        Private m_EmisorPais As String

        ''' <summary>
        ''' The receiver block here holds ten text fields. ReceptorNumRegIdTrib and ReceptorUsoCFDI
        ''' are not part of it; they are stored through the private properties and Dim fields
        ''' declared lower in the class.
        ''' </summary>
        Private m_ReceptorRFC As String
        Private m_ReceptorRazonSocial As String
        Private m_ReceptorCalle As String
        Private m_ReceptorNoExterior As String
        Private m_ReceptorColonia As String
        Private m_ReceptorCodigoPostal As String
        Private m_ReceptorMunicipio As String
        Private m_ReceptorEstado As String
        Private m_ReceptorPais As String
        ''' <summary>
        ''' ReceptorResidenciafiscal keeps a lowercase f in the field, the property and its column
        ''' constant alike. A case-sensitive lookup must use that exact spelling.
        ''' </summary>
        Private m_ReceptorResidenciafiscal As String

        ''' <summary>
        ''' CondicionesDePago and FormaDePago are free text, and this class enforces no list of
        ''' allowed values for either.
        ''' </summary>
        Private m_CondicionesDePago As String
        Private m_FormaDePago As String
        ''' <summary>
        ''' CantidadConLetra is stored text, not computed from Total. If Total changes from 116 to
        ''' 232, the wording still reads whatever was last assigned here.
        ''' </summary>
        Private m_CantidadConLetra As String

        ''' <summary>
        ''' Header amounts are Double, while the line-item discount and tax fields are Decimal.
        ''' Moving values between them converts type, and Double cannot hold most cent amounts
        ''' exactly: 0.1 + 0.2 gives 0.30000000000000004.
        ''' </summary>
        Private m_Subtotal As Double
        ''' <summary>
        ''' The header Descuento is not derived from the line items. If two lines carry DescuentoC
        ''' values of 5 and 7, this field still reads 0 until a caller assigns 12 to it.
        ''' </summary>
        Private m_Descuento As Double
        ''' <summary>
        ''' Iva is stored directly. It is not summed from the Tras_Iva values of the items in
        ''' Detalle.
        ''' </summary>
        Private m_Iva As Double
        ''' <summary>
        ''' Total is independent of the three fields above. With Subtotal 100, Descuento 10 and Iva
        ''' 14.4, the class does not produce 104.4: Total keeps the value last assigned, which is 0
        ''' by default.
        ''' </summary>
        Private m_Total As Double

        ''' <summary>
        ''' Both seals are opaque strings to this class, which neither builds nor checks them.
        ''' Either one may be Nothing while the other is set.
        ''' </summary>
        Private m_SelloCFD As String
        Private m_SelloSAT As String

        ''' <summary>
        ''' PeriodicidadSAT is text stored as given, with no allowed-value check in this class.
        ''' </summary>
        Private m_PeriodicidadSAT As String
        ''' <summary>
        ''' Meses is kept as text and is never parsed. Nothing here compares it with Anio or
        ''' PeriodicidadSAT.
        ''' </summary>
        Private m_Meses As String
        ''' <summary>
        ''' Anio is an Integer and reads 0 when never set. Meses is kept as text.
        ''' </summary>
        Private m_Anio As Integer

        ''' <summary>
        ''' Exportacion is plain text with no allowed-value check here.
        ''' </summary>
        Private m_Exportacion As String

        ''' <summary>
        ''' EmisorFacAtrAdquerente is spelled the same way in the field, the property, the column
        ''' constant and the FieldNames entry. A rename has to change all four together.
        ''' </summary>
        Private m_EmisorFacAtrAdquerente As String
        ''' <summary>
        ''' DomicilioFiscalReceptor and RegimenFiscalReceptor end with Receptor instead of starting
        ''' with it. Code that picks receiver columns by a Receptor prefix would skip them.
        ''' </summary>
        Private m_DomicilioFiscalReceptor As String
        Private m_RegimenFiscalReceptor As String

        ''' <summary>
        ''' This list is not initialized, so Detalle is Nothing on a new instance until a list is
        ''' assigned. Calling Add on it before that throws NullReferenceException.
        ''' </summary>
        Private m_Detalle As Generic.List(Of CLS_gComprobanteDetalleInfo)


        ''' <summary>
        ''' Id and every other property below that has no access keyword are Public by VB default.
        ''' Each getter and setter only passes the value through, with no validation, no change
        ''' notification and no side effects.
        ''' </summary>
        Property Id() As Integer
            Get
                Return m_Id
            End Get
            Set(ByVal Value As Integer)
                m_Id = Value
            End Set
        End Property
        ''' <summary>
        ''' IdgMaestra needs no column rename: its constant and its FieldNames entry both equal the
        ''' property name.
        ''' </summary>
        Property IdgMaestra() As Integer
            Get
                Return m_IdgMaestra
            End Get
            Set(ByVal Value As Integer)
                m_IdgMaestra = Value
            End Set
        End Property
        ''' <summary>
        ''' Serie stores Nothing and an empty string as distinct values. The getter returns whatever
        ''' was stored, without trimming.
        ''' </summary>
        Property Serie() As String
            Get
                Return m_Serie
            End Get
            Set(ByVal Value As String)
                m_Serie = Value
            End Set
        End Property
        Property Folio() As String
            Get
                Return m_Folio
            End Get
            Set(ByVal Value As String)
                m_Folio = Value
            End Set
        End Property
        ''' <summary>
        ''' UUID round-trips unchanged, so a value set in lower case reads back in lower case.
        ''' </summary>
        Property UUID() As String
            Get
                Return m_UUID
            End Get
            Set(ByVal Value As String)
                m_UUID = Value
            End Set
        End Property
        Property NoCertificadoSAT() As String
            Get
                Return m_NoCertificadoSAT
            End Get
            Set(ByVal Value As String)
                m_NoCertificadoSAT = Value
            End Set
        End Property
        ''' <summary>
        ''' A Date also carries a time of day, and any time part assigned here is kept. An equality
        ''' test against a date-only value can therefore fail.
        ''' </summary>
        Property InvoiceDate() As Date
            Get
                Return m_InvoiceDate
            End Get
            Set(ByVal Value As Date)
                m_InvoiceDate = Value
            End Set
        End Property
        ''' <summary>
        ''' FechaTimbrado likewise keeps any time part it is given.
        ''' </summary>
        Property FechaTimbrado() As Date
            Get
                Return m_FechaTimbrado
            End Get
            Set(ByVal Value As Date)
                m_FechaTimbrado = Value
            End Set
        End Property
        Property Confirmacion() As String
            Get
                Return m_Confirmacion
            End Get
            Set(ByVal Value As String)
                m_Confirmacion = Value
            End Set
        End Property

        Property CfdiRelacionadoTipoRelacion() As String
            Get
                Return m_CfdiRelacionadoTipoRelacion
            End Get
            Set(ByVal Value As String)
                m_CfdiRelacionadoTipoRelacion = Value
            End Set
        End Property
        Property CfdiRelacionadoUUID() As String
            Get
                Return m_CfdiRelacionadoUUID
            End Get
            Set(ByVal Value As String)
                m_CfdiRelacionadoUUID = Value
            End Set
        End Property

        ''' <summary>
        ''' EmisorRFC is stored without trimming or upper-casing, so two RFCs that differ only in
        ''' case or spacing stay distinct here.
        ''' </summary>
        Property EmisorRFC() As String
            Get
                Return m_EmisorRFC
            End Get
            Set(ByVal Value As String)
                m_EmisorRFC = Value
            End Set
        End Property
        Property EmisorRazonSocial() As String
            Get
                Return m_EmisorRazonSocial
            End Get
            Set(ByVal Value As String)
                m_EmisorRazonSocial = Value
            End Set
        End Property
        Property EmisorCalle() As String
            Get
                Return m_EmisorCalle
            End Get
            Set(ByVal Value As String)
                m_EmisorCalle = Value
            End Set
        End Property
        Property EmisorNoExterior() As String
            Get
                Return m_EmisorNoExterior
            End Get
            Set(ByVal Value As String)
                m_EmisorNoExterior = Value
            End Set
        End Property
        Property EmisorColonia() As String
            Get
                Return m_EmisorColonia
            End Get
            Set(ByVal Value As String)
                m_EmisorColonia = Value
            End Set
        End Property
        Property EmisorCodigoPostal() As String
            Get
                Return m_EmisorCodigoPostal
            End Get
            Set(ByVal Value As String)
                m_EmisorCodigoPostal = Value
            End Set
        End Property
        Property EmisorMunicipio() As String
            Get
                Return m_EmisorMunicipio
            End Get
            Set(ByVal Value As String)
                m_EmisorMunicipio = Value
            End Set
        End Property
        Property EmisorEstado() As String
            Get
                Return m_EmisorEstado
            End Get
            Set(ByVal Value As String)
                m_EmisorEstado = Value
            End Set
        End Property
        Property EmisorPais() As String
            Get
                Return m_EmisorPais
            End Get
            Set(ByVal Value As String)
                m_EmisorPais = Value
            End Set
        End Property

        ''' <summary>
        ''' ReceptorRFC behaves like EmisorRFC. It is not normalized and is not compared with the
        ''' issuer RFC.
        ''' </summary>
        Property ReceptorRFC() As String
            Get
                Return m_ReceptorRFC
            End Get
            Set(ByVal Value As String)
                m_ReceptorRFC = Value
            End Set
        End Property
        Property ReceptorRazonSocial() As String
            Get
                Return m_ReceptorRazonSocial
            End Get
            Set(ByVal Value As String)
                m_ReceptorRazonSocial = Value
            End Set
        End Property
        Property ReceptorCalle() As String
            Get
                Return m_ReceptorCalle
            End Get
            Set(ByVal Value As String)
                m_ReceptorCalle = Value
            End Set
        End Property
        Property ReceptorNoExterior() As String
            Get
                Return m_ReceptorNoExterior
            End Get
            Set(ByVal Value As String)
                m_ReceptorNoExterior = Value
            End Set
        End Property
        Property ReceptorColonia() As String
            Get
                Return m_ReceptorColonia
            End Get
            Set(ByVal Value As String)
                m_ReceptorColonia = Value
            End Set
        End Property
        Property ReceptorCodigoPostal() As String
            Get
                Return m_ReceptorCodigoPostal
            End Get
            Set(ByVal Value As String)
                m_ReceptorCodigoPostal = Value
            End Set
        End Property
        Property ReceptorMunicipio() As String
            Get
                Return m_ReceptorMunicipio
            End Get
            Set(ByVal Value As String)
                m_ReceptorMunicipio = Value
            End Set
        End Property
        Property ReceptorEstado() As String
            Get
                Return m_ReceptorEstado
            End Get
            Set(ByVal Value As String)
                m_ReceptorEstado = Value
            End Set
        End Property
        Property ReceptorPais() As String
            Get
                Return m_ReceptorPais
            End Get
            Set(ByVal Value As String)
                m_ReceptorPais = Value
            End Set
        End Property
        Property ReceptorResidenciafiscal() As String
            Get
                Return m_ReceptorResidenciafiscal
            End Get
            Set(ByVal Value As String)
                m_ReceptorResidenciafiscal = Value
            End Set
        End Property

        ''' <summary>
        ''' This private property carries an m_ prefix, like a field, but is a property. It wraps
        ''' the field _m_ReceptorNumRegIdTrib declared further down. The public ReceptorNumregidtrib
        ''' reads and writes through it, so renaming the backing field means changing both places.
        ''' </summary>
        Private Property m_ReceptorNumRegIdTrib As String
            Get
                ' The getter returns the Dim field directly, so a read through this private
                ' property and a read of the field always agree.
                Return _m_ReceptorNumRegIdTrib
            End Get
            Set(ByVal Value As String)
                ' The setter writes only the backing field. The public property reaches this same
                ' storage, so there is one value, not two copies.
                _m_ReceptorNumRegIdTrib = Value
            End Set
        End Property

        ''' <summary>
        ''' The public name is spelled ReceptorNumregidtrib, while the column constant uses
        ''' ReceptorNumRegIdTrib. VB treats both spellings as one identifier, but an ordinal string
        ''' comparison between property names and column names does not.
        ''' </summary>
        Property ReceptorNumregidtrib() As String
            Get
                ' A read goes from the public property to the private property to the field, with
                ' no transformation at either step. The value comes back exactly as set.
                Return m_ReceptorNumRegIdTrib
            End Get
            Set(ByVal Value As String)
                ' A write follows the same two steps in reverse. Assigning Nothing stores Nothing.
                m_ReceptorNumRegIdTrib = Value
            End Set
        End Property

        ''' <summary>
        ''' This follows the same pattern as m_ReceptorNumRegIdTrib. The public ReceptorUsoCFDI goes
        ''' through this private property to reach _m_ReceptorUsoCFDI.
        ''' </summary>
        Private Property m_ReceptorUsoCFDI As String
            Get
                ' This returns _m_ReceptorUsoCFDI unchanged, so ReceptorUsoCFDI reads Nothing
                ' until a value is assigned.
                Return _m_ReceptorUsoCFDI
            End Get
            Set(ByVal Value As String)
                _m_ReceptorUsoCFDI = Value
            End Set
        End Property


        ''' <summary>
        ''' Dim at class level declares Private fields. VB resolves members regardless of where they
        ''' are declared, so these can sit after the properties that use them.
        ''' </summary>
        Dim _m_ReceptorNumRegIdTrib As String
        ''' <summary>
        ''' In this file _m_ReceptorUsoCFDI is touched only by the private property
        ''' m_ReceptorUsoCFDI. Like the field above it, it starts as Nothing.
        ''' </summary>
        Dim _m_ReceptorUsoCFDI As String


        ''' <summary>
        ''' ReceptorUsoCFDI matches its column constant letter for letter, unlike
        ''' ReceptorNumregidtrib. A name-based mapping finds it with either case-sensitive or
        ''' case-insensitive comparison.
        ''' </summary>
        Property ReceptorUsoCFDI() As String
            Get
                Return m_ReceptorUsoCFDI
            End Get
            Set(ByVal Value As String)
                m_ReceptorUsoCFDI = Value
            End Set
        End Property

        Property CondicionesDePago() As String
            Get
                Return m_CondicionesDePago
            End Get
            Set(ByVal Value As String)
                m_CondicionesDePago = Value
            End Set
        End Property
        Property FormaDePago() As String
            Get
                Return m_FormaDePago
            End Get
            Set(ByVal Value As String)
                m_FormaDePago = Value
            End Set
        End Property
        Property CantidadConLetra() As String
            Get
                Return m_CantidadConLetra
            End Get
            Set(ByVal Value As String)
                m_CantidadConLetra = Value
            End Set
        End Property

        ''' <summary>
        ''' Subtotal accepts any Double, including negative values, NaN and infinity; nothing here
        ''' rejects them.
        ''' </summary>
        Property Subtotal() As Double
            Get
                Return m_Subtotal
            End Get
            Set(ByVal Value As Double)
                m_Subtotal = Value
            End Set
        End Property
        ''' <summary>
        ''' Descuento is not capped by Subtotal, so a discount larger than the subtotal is stored as
        ''' given.
        ''' </summary>
        Property Descuento() As Double
            Get
                Return m_Descuento
            End Get
            Set(ByVal Value As Double)
                m_Descuento = Value
            End Set
        End Property
        Property Iva() As Double
            Get
                Return m_Iva
            End Get
            Set(ByVal Value As Double)
                m_Iva = Value
            End Set
        End Property
        Property Total() As Double
            Get
                Return m_Total
            End Get
            Set(ByVal Value As Double)
                m_Total = Value
            End Set
        End Property

        ''' <summary>
        ''' SelloCFD and SelloSAT have no length limit in this class, and long values are kept
        ''' whole.
        ''' </summary>
        Property SelloCFD() As String
            Get
                Return m_SelloCFD
            End Get
            Set(ByVal Value As String)
                m_SelloCFD = Value
            End Set
        End Property
        Property SelloSAT() As String
            Get
                Return m_SelloSAT
            End Get
            Set(ByVal Value As String)
                m_SelloSAT = Value
            End Set
        End Property

        Property PeriodicidadSAT() As String
            Get
                Return m_PeriodicidadSAT
            End Get
            Set(ByVal Value As String)
                m_PeriodicidadSAT = Value
            End Set
        End Property
        Property Meses() As String
            Get
                Return m_Meses
            End Get
            Set(ByVal Value As String)
                m_Meses = Value
            End Set
        End Property
        ''' <summary>
        ''' Anio accepts any Integer, including 0 and negative numbers.
        ''' </summary>
        Property Anio() As Integer
            Get
                Return m_Anio
            End Get
            Set(ByVal Value As Integer)
                m_Anio = Value
            End Set
        End Property

        Property Exportacion() As String
            Get
                Return m_Exportacion
            End Get
            Set(ByVal Value As String)
                m_Exportacion = Value
            End Set
        End Property

        Property EmisorFacAtrAdquerente() As String
            Get
                Return m_EmisorFacAtrAdquerente
            End Get
            Set(ByVal Value As String)
                m_EmisorFacAtrAdquerente = Value
            End Set
        End Property

        Property DomicilioFiscalReceptor() As String
            Get
                Return m_DomicilioFiscalReceptor
            End Get
            Set(ByVal Value As String)
                m_DomicilioFiscalReceptor = Value
            End Set
        End Property
        Property RegimenFiscalReceptor() As String
            Get
                Return m_RegimenFiscalReceptor
            End Get
            Set(ByVal Value As String)
                m_RegimenFiscalReceptor = Value
            End Set
        End Property

        ''' <summary>
        ''' The getter and setter pass the same List instance in and out. Items a caller adds or
        ''' removes afterwards show up in this invoice.
        ''' </summary>
        Property Detalle() As Generic.List(Of CLS_gComprobanteDetalleInfo)
            Get
                ' The getter hands back the stored reference itself. Assigning a new list through
                ' the setter replaces the whole set of line items at once, while holders of the
                ' old list keep the old items.
                Return m_Detalle
            End Get
            Set(ByVal Value As Generic.List(Of CLS_gComprobanteDetalleInfo))
                ' Nothing may be assigned here, and later reads then return Nothing.
                m_Detalle = Value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' These are column names as compile-time constants, usable in Select Case and attribute
        ''' arguments. Every property except Detalle has one here. Line items carry their own
        ''' constants in CLS_gComprobanteDetalleInfo.DataBaseFieldName.
        ''' </summary>
        Class DataBaseFieldName
            ''' <summary>
            ''' Id is stored in the column Num_Doc, not Id. Detail rows point back to it through
            ''' NUM_DOC, which differs only in letter case.
            ''' </summary>
            Public Const Id As String = "Num_Doc"
            ''' <summary>
            ''' Const values are copied into each assembly that uses them at compile time. Changing
            ''' a column name here reaches those assemblies only after they are rebuilt.
            ''' </summary>
            Public Const IdgMaestra As String = "IdgMaestra"
            Public Const Serie As String = "Serie"
            Public Const Folio As String = "Folio"
            Public Const UUID As String = "UUID"
            Public Const NoCertificadoSAT As String = "NoCertificadoSAT"
            ''' <summary>
            ''' InvoiceDate keeps its English name as the column name, while the other date column,
            ''' FechaTimbrado, is Spanish. Both equal their property names.
            ''' </summary>
            Public Const InvoiceDate As String = "InvoiceDate"
            Public Const FechaTimbrado As String = "FechaTimbrado"
            Public Const Confirmacion As String = "Confirmacion"

            ''' <summary>
            ''' The property and column names differ here: CfdiRelacionadoTipoRelacion is stored as
            ''' TipoRelacion.
            ''' </summary>
            Public Const CfdiRelacionadoTipoRelacion As String = "TipoRelacion"
            ''' <summary>
            ''' Unlike its partner TipoRelacion, CfdiRelacionadoUUID keeps the full property name as
            ''' its column.
            ''' </summary>
            Public Const CfdiRelacionadoUUID As String = "CfdiRelacionadoUUID"

            Public Const EmisorRFC As String = "EmisorRFC"
            Public Const EmisorRazonSocial As String = "EmisorRazonSocial"
            Public Const EmisorCalle As String = "EmisorCalle"
            Public Const EmisorNoExterior As String = "EmisorNoExterior"
            Public Const EmisorColonia As String = "EmisorColonia"
            Public Const EmisorCodigoPostal As String = "EmisorCodigoPostal"
            Public Const EmisorMunicipio As String = "EmisorMunicipio"
            Public Const EmisorEstado As String = "EmisorEstado"
            Public Const EmisorPais As String = "EmisorPais"

            Public Const ReceptorRFC As String = "ReceptorRFC"
            Public Const ReceptorRazonSocial As String = "ReceptorRazonSocial"
            Public Const ReceptorCalle As String = "ReceptorCalle"
            Public Const ReceptorNoExterior As String = "ReceptorNoExterior"
            Public Const ReceptorColonia As String = "ReceptorColonia"
            Public Const ReceptorCodigoPostal As String = "ReceptorCodigoPostal"
            Public Const ReceptorMunicipio As String = "ReceptorMunicipio"
            Public Const ReceptorEstado As String = "ReceptorEstado"
            Public Const ReceptorPais As String = "ReceptorPais"
            Public Const ReceptorResidenciafiscal As String = "ReceptorResidenciafiscal"
            Public Const ReceptorNumRegIdTrib As String = "ReceptorNumRegIdTrib"
            Public Const ReceptorUsoCFDI As String = "ReceptorUsoCFDI"

            Public Const CondicionesDePago As String = "CondicionesDePago"
            Public Const FormaDePago As String = "FormaDePago"
            Public Const CantidadConLetra As String = "CantidadConLetra"

            ''' <summary>
            ''' The amount columns share the property names, and the values read from them go into
            ''' Double properties.
            ''' </summary>
            Public Const Subtotal As String = "Subtotal"
            Public Const Descuento As String = "Descuento"
            Public Const Iva As String = "Iva"
            Public Const Total As String = "Total"

            Public Const SelloCFD As String = "SelloCFD"
            Public Const SelloSAT As String = "SelloSAT"

            ''' <summary>
            ''' The periodicity columns keep their property names. Anio maps to an Integer property
            ''' while Meses maps to a String one.
            ''' </summary>
            Public Const PeriodicidadSAT As String = "PeriodicidadSAT"
            Public Const Meses As String = "Meses"
            Public Const Anio As String = "Anio"

            Public Const Exportacion As String = "Exportacion"

            Public Const EmisorFacAtrAdquerente As String = "EmisorFacAtrAdquerente"
            Public Const DomicilioFiscalReceptor As String = "DomicilioFiscalReceptor"
            Public Const RegimenFiscalReceptor As String = "RegimenFiscalReceptor"

        End Class

        ''' <summary>
        ''' These are Overridable instance properties, so a subclass can rename a column, which the
        ''' Const values in DataBaseFieldName cannot do. Reading one needs an instance, as in New
        ''' CLS_gComprobanteInfo.FieldNames().Id. The same names appear in both lists, so a column
        ''' rename has to be made in both.
        ''' </summary>
        Class FieldNames

            ''' <summary>
            ''' Each getter returns a string literal equal to the matching constant. Id gives
            ''' Num_Doc, the same as DataBaseFieldName.Id.
            ''' </summary>
            Overridable ReadOnly Property Id() As String
                Get
                    Return "Num_Doc"
                End Get
            End Property
            ''' <summary>
            ''' Until a subclass overrides a property, FieldNames and DataBaseFieldName give the
            ''' same strings, so a caller can use either one.
            ''' </summary>
            Overridable ReadOnly Property IdgMaestra() As String
                Get
                    Return "IdgMaestra"
                End Get
            End Property
            Overridable ReadOnly Property Serie() As String
                Get
                    Return "Serie"
                End Get
            End Property
            Overridable ReadOnly Property Folio() As String
                Get
                    Return "Folio"
                End Get
            End Property
            Overridable ReadOnly Property UUID() As String
                Get
                    Return "UUID"
                End Get
            End Property
            Overridable ReadOnly Property NoCertificadoSAT() As String
                Get
                    Return "NoCertificadoSAT"
                End Get
            End Property
            Overridable ReadOnly Property InvoiceDate() As String
                Get
                    Return "InvoiceDate"
                End Get
            End Property
            Overridable ReadOnly Property FechaTimbrado() As String
                Get
                    Return "FechaTimbrado"
                End Get
            End Property
            Overridable ReadOnly Property Confirmacion() As String
                Get
                    Return "Confirmacion"
                End Get
            End Property


            ''' <summary>
            ''' CfdiRelacionadoTipoRelacion returns TipoRelacion here too, which keeps the rename
            ''' consistent with the constant.
            ''' </summary>
            Overridable ReadOnly Property CfdiRelacionadoTipoRelacion() As String
                Get
                    Return "TipoRelacion"
                End Get
            End Property
            Overridable ReadOnly Property CfdiRelacionadoUUID() As String
                Get
                    Return "CfdiRelacionadoUUID"
                End Get
            End Property

            Overridable ReadOnly Property EmisorRFC() As String
                Get
                    Return "EmisorRFC"
                End Get
            End Property
            Overridable ReadOnly Property EmisorRazonSocial() As String
                Get
                    Return "EmisorRazonSocial"
                End Get
            End Property
            Overridable ReadOnly Property EmisorCalle() As String
                Get
                    Return "EmisorCalle"
                End Get
            End Property
            Overridable ReadOnly Property EmisorNoExterior() As String
                Get
                    Return "EmisorNoExterior"
                End Get
            End Property
            Overridable ReadOnly Property EmisorColonia() As String
                Get
                    Return "EmisorColonia"
                End Get
            End Property
            Overridable ReadOnly Property EmisorCodigoPostal() As String
                Get
                    Return "EmisorCodigoPostal"
                End Get
            End Property
            Overridable ReadOnly Property EmisorMunicipio() As String
                Get
                    Return "EmisorMunicipio"
                End Get
            End Property
            Overridable ReadOnly Property EmisorEstado() As String
                Get
                    Return "EmisorEstado"
                End Get
            End Property
            Overridable ReadOnly Property EmisorPais() As String
                Get
                    Return "EmisorPais"
                End Get
            End Property


            Overridable ReadOnly Property ReceptorRFC() As String
                Get
                    Return "ReceptorRFC"
                End Get
            End Property
            Overridable ReadOnly Property ReceptorRazonSocial() As String
                Get
                    Return "ReceptorRazonSocial"
                End Get
            End Property
            Overridable ReadOnly Property ReceptorCalle() As String
                Get
                    Return "ReceptorCalle"
                End Get
            End Property
            Overridable ReadOnly Property ReceptorNoExterior() As String
                Get
                    Return "ReceptorNoExterior"
                End Get
            End Property
            Overridable ReadOnly Property ReceptorColonia() As String
                Get
                    Return "ReceptorColonia"
                End Get
            End Property
            Overridable ReadOnly Property ReceptorCodigoPostal() As String
                Get
                    Return "ReceptorCodigoPostal"
                End Get
            End Property
            Overridable ReadOnly Property ReceptorMunicipio() As String
                Get
                    Return "ReceptorMunicipio"
                End Get
            End Property
            Overridable ReadOnly Property ReceptorEstado() As String
                Get
                    Return "ReceptorEstado"
                End Get
            End Property
            Overridable ReadOnly Property ReceptorPais() As String
                Get
                    Return "ReceptorPais"
                End Get
            End Property
            Overridable ReadOnly Property ReceptorResidenciafiscal() As String
                Get
                    Return "ReceptorResidenciafiscal"
                End Get
            End Property

            ''' <summary>
            ''' This entry spells NumRegIdTrib like the constant, not like the public property
            ''' ReceptorNumregidtrib.
            ''' </summary>
            Overridable ReadOnly Property ReceptorNumRegIdTrib() As String
                Get
                    Return "ReceptorNumRegIdTrib"
                End Get
            End Property

            Overridable ReadOnly Property ReceptorUsoCFDI() As String
                Get
                    Return "ReceptorUsoCFDI"
                End Get
            End Property

            Overridable ReadOnly Property CondicionesDePago() As String
                Get
                    Return "CondicionesDePago"
                End Get
            End Property
            Overridable ReadOnly Property FormaDePago() As String
                Get
                    Return "FormaDePago"
                End Get
            End Property
            Overridable ReadOnly Property CantidadConLetra() As String
                Get
                    Return "CantidadConLetra"
                End Get
            End Property

            ''' <summary>
            ''' Overriding Subtotal in a subclass changes only what that subclass returns. The Const
            ''' value of the same name is unaffected.
            ''' </summary>
            Overridable ReadOnly Property Subtotal() As String
                Get
                    Return "Subtotal"
                End Get
            End Property
            Overridable ReadOnly Property Descuento() As String
                Get
                    Return "Descuento"
                End Get
            End Property
            Overridable ReadOnly Property Iva() As String
                Get
                    Return "Iva"
                End Get
            End Property
            Overridable ReadOnly Property Total() As String
                Get
                    Return "Total"
                End Get
            End Property

            Overridable ReadOnly Property SelloCFD() As String
                Get
                    Return "SelloCFD"
                End Get
            End Property
            Overridable ReadOnly Property SelloSAT() As String
                Get
                    Return "SelloSAT"
                End Get
            End Property

            Overridable ReadOnly Property PeriodicidadSAT() As String
                Get
                    Return "PeriodicidadSAT"
                End Get
            End Property
            Overridable ReadOnly Property Meses() As String
                Get
                    Return "Meses"
                End Get
            End Property
            ''' <summary>
            ''' Anio returns the column name as text, not a year. It is unrelated to the Integer
            ''' stored in the Anio property of the outer class.
            ''' </summary>
            Overridable ReadOnly Property Anio() As String
                Get
                    Return "Anio"
                End Get
            End Property

            Overridable ReadOnly Property Exportacion() As String
                Get
                    Return "Exportacion"
                End Get
            End Property

            Overridable ReadOnly Property EmisorFacAtrAdquerente() As String
                Get
                    Return "EmisorFacAtrAdquerente"
                End Get
            End Property

            Overridable ReadOnly Property DomicilioFiscalReceptor() As String
                Get
                    Return "DomicilioFiscalReceptor"
                End Get
            End Property

            ''' <summary>
            ''' RegimenFiscalReceptor is the last entry. A new header property needs an entry here
            ''' and one in DataBaseFieldName.
            ''' </summary>
            Overridable ReadOnly Property RegimenFiscalReceptor() As String
                Get
                    Return "RegimenFiscalReceptor"
                End Get
            End Property
        End Class

    End Class

    ''' <summary>
    ''' This is one line item of an invoice. It is linked to its header through ComprobanteId and
    ''' carries both transferred and withheld tax data.
    ''' </summary>
    Public Class CLS_gComprobanteDetalleInfo

#Region "Propiedades"

        ''' <summary>
        ''' The detail key is an Integer that starts at 0 and is stored under the IdDet column. It
        ''' is separate from ComprobanteId, so a line has its own Id and still points to its header.
        ''' </summary>
        Private m_Id As Integer
        ''' <summary>
        ''' ComprobanteId is not set when a detail is added to a header's Detalle list. The caller
        ''' must copy the header Id in; otherwise it stays 0.
        ''' </summary>
        Private m_ComprobanteId As Integer
        ''' <summary>
        ''' Importe, Cantidad and valorUnitario are Double, but the discount and tax fields below
        ''' are Decimal. Arithmetic that mixes the two converts between types.
        ''' </summary>
        Private m_Importe As Double
        ''' <summary>
        ''' Importe is not computed from Cantidad and valorUnitario. With Cantidad 3 and
        ''' valorUnitario 2.5, a caller expecting 7.5 must set Importe itself; left alone it reads
        ''' 0.
        ''' </summary>
        Private m_Cantidad As Double
        Private m_Descripcion As String
        ''' <summary>
        ''' NoIdentificacion is free text, separate from Clave and ClaveProdServ, and no field here
        ''' is derived from another.
        ''' </summary>
        Private m_NoIdentificacion As String
        Private m_Unidad As String
        ''' <summary>
        ''' The field and property start with a lowercase v. The column constant is named
        ''' ValorUnitario with a capital V, but its value is valorUnitario.
        ''' </summary>
        Private m_valorUnitario As Double
        ''' <summary>
        ''' Clave, ClaveProdServ and ClaveUnidad are three independent strings; setting one never
        ''' fills another.
        ''' </summary>
        Private m_Clave As String
        Private m_ClaveProdServ As String
        Private m_ClaveUnidad As String

        ''' <summary>
        ''' DescuentoC is a per-line discount that starts at 0. The header's Descuento is never
        ''' updated from it.
        ''' </summary>
        Private m_DescuentoC As Decimal

        ''' <summary>
        ''' These fields hold the transferred tax: base, tax code, factor type, rate or fee, and
        ''' amount. Tras_Iva and Tras_IEPS keep separate per-tax amounts alongside Tras_Importe.
        ''' </summary>
        Private m_Tras_Base As Decimal
        ''' <summary>
        ''' Tras_Impuesto and Tras_TipoFactor are text codes stored as given. The class does not
        ''' check them against the rate or the amount.
        ''' </summary>
        Private m_Tras_Impuesto As String
        Private m_Tras_TipoFactor As String
        ''' <summary>
        ''' Tras_Importe is not computed from Tras_Base and Tras_TasaoCuota. A base of 100 and a
        ''' rate of 0.16 give 16 only if the caller stores 16; otherwise Tras_Importe stays 0.
        ''' </summary>
        Private m_Tras_TasaoCuota As Decimal
        Private m_Tras_Importe As Decimal
        ''' <summary>
        ''' No check ties Tras_Iva plus Tras_IEPS to Tras_Importe. Values of 16 and 8 can sit beside
        ''' a Tras_Importe of 0.
        ''' </summary>
        Private m_Tras_Iva As Decimal
        Private m_Tras_IEPS As Decimal

        ''' <summary>
        ''' The withheld tax group mirrors the Tras_ group, but without a per-tax breakdown.
        ''' </summary>
        Private m_Ret_Base As Decimal
        ''' <summary>
        ''' Ret_Impuesto and Ret_TipoFactor are text, like their Tras_ counterparts.
        ''' </summary>
        Private m_Ret_Impuesto As String
        Private m_Ret_TipoFactor As String
        Private m_Ret_TasaoCuota As Decimal
        ''' <summary>
        ''' Ret_Importe is likewise stored as assigned, not derived from Ret_Base and
        ''' Ret_TasaoCuota.
        ''' </summary>
        Private m_Ret_Importe As Decimal

        ''' <summary>
        ''' Like the header's Detalle, Impuesto starts as Nothing until a list is assigned.
        ''' </summary>
        Private m_Impuesto As Generic.List(Of CLS_ImpuestoProducto_Info)

        ''' <summary>
        ''' ObjetoImp is text. Nothing here compares it with whether any tax fields are filled.
        ''' </summary>
        Private m_ObjetoImp As String

        ''' <summary>
        ''' ClaveGuidDet is a String, not a Guid, so it accepts any text. It is not generated on
        ''' construction and reads Nothing until set.
        ''' </summary>
        Private m_ClaveGuidDet As String
        ''' <summary>
        ''' NumeroPedimento is free text stored under a column of the same name.
        ''' </summary>
        Private m_NumeroPedimento As String

        ''' <summary>
        ''' As in the header, properties without an access keyword are Public and only pass values
        ''' through.
        ''' </summary>
        Property Id() As Integer
            Get
                Return m_Id
            End Get
            Set(ByVal Value As Integer)
                m_Id = Value
            End Set
        End Property
        Property ComprobanteId() As Integer
            Get
                Return m_ComprobanteId
            End Get
            Set(ByVal Value As Integer)
                m_ComprobanteId = Value
            End Set
        End Property

        ''' <summary>
        ''' Importe accepts any Double, including negative values.
        ''' </summary>
        Property Importe() As Double
            Get
                Return m_Importe
            End Get
            Set(ByVal Value As Double)
                m_Importe = Value
            End Set
        End Property
        Property Cantidad() As Double
            Get
                Return m_Cantidad
            End Get
            Set(ByVal Value As Double)
                m_Cantidad = Value
            End Set
        End Property
        Property Descripcion() As String
            Get
                Return m_Descripcion
            End Get
            Set(ByVal Value As String)
                m_Descripcion = Value
            End Set
        End Property
        Property NoIdentificacion() As String
            Get
                Return m_NoIdentificacion
            End Get
            Set(ByVal Value As String)
                m_NoIdentificacion = Value
            End Set
        End Property
        Property Unidad() As String
            Get
                Return m_Unidad
            End Get
            Set(ByVal Value As String)
                m_Unidad = Value
            End Set
        End Property

        ''' <summary>
        ''' The setter parameter is a lowercase value here and in the two Clave properties below. VB
        ''' is case-insensitive, so this changes nothing.
        ''' </summary>
        Property valorUnitario() As Double
            Get
                Return m_valorUnitario
            End Get
            Set(ByVal value As Double)
                m_valorUnitario = value
            End Set
        End Property

        Property Clave() As String
            Get
                Return m_Clave
            End Get
            Set(ByVal Value As String)
                m_Clave = Value
            End Set
        End Property
        Property ClaveProdServ() As String
            Get
                Return m_ClaveProdServ
            End Get
            Set(ByVal value As String)
                m_ClaveProdServ = value
            End Set
        End Property
        Property ClaveUnidad() As String
            Get
                Return m_ClaveUnidad
            End Get
            Set(ByVal value As String)
                m_ClaveUnidad = value
            End Set
        End Property


        ''' <summary>
        ''' Assigning a Double to DescuentoC converts the value to Decimal. Under Option Strict On
        ''' that narrowing conversion has to be written explicitly.
        ''' </summary>
        Property DescuentoC() As Decimal
            Get
                Return m_DescuentoC
            End Get
            Set(ByVal Value As Decimal)
                m_DescuentoC = Value
            End Set
        End Property


        ''' <summary>
        ''' The transferred-tax properties read and write their fields with no cross-checks, so the
        ''' group can be partly filled.
        ''' </summary>
        Property Tras_Base() As Decimal
            Get
                Return m_Tras_Base
            End Get
            Set(ByVal Value As Decimal)
                m_Tras_Base = Value
            End Set
        End Property
        Property Tras_Impuesto() As String
            Get
                Return m_Tras_Impuesto
            End Get
            Set(ByVal Value As String)
                m_Tras_Impuesto = Value
            End Set
        End Property
        Property Tras_TipoFactor() As String
            Get
                Return m_Tras_TipoFactor
            End Get
            Set(ByVal Value As String)
                m_Tras_TipoFactor = Value
            End Set
        End Property
        Property Tras_TasaoCuota() As Decimal
            Get
                Return m_Tras_TasaoCuota
            End Get
            Set(ByVal Value As Decimal)
                m_Tras_TasaoCuota = Value
            End Set
        End Property
        Property Tras_Importe() As Decimal
            Get
                Return m_Tras_Importe
            End Get
            Set(ByVal Value As Decimal)
                m_Tras_Importe = Value
            End Set
        End Property
        Property Tras_Iva() As Decimal
            Get
                Return m_Tras_Iva
            End Get
            Set(ByVal Value As Decimal)
                m_Tras_Iva = Value
            End Set
        End Property
        Property Tras_IEPS() As Decimal
            Get
                Return m_Tras_IEPS
            End Get
            Set(ByVal Value As Decimal)
                m_Tras_IEPS = Value
            End Set
        End Property


        ''' <summary>
        ''' The withheld-tax properties behave the same way and start at 0 or Nothing.
        ''' </summary>
        Property Ret_Base() As Decimal
            Get
                Return m_Ret_Base
            End Get
            Set(ByVal Value As Decimal)
                m_Ret_Base = Value
            End Set
        End Property
        Property Ret_Impuesto() As String
            Get
                Return m_Ret_Impuesto
            End Get
            Set(ByVal Value As String)
                m_Ret_Impuesto = Value
            End Set
        End Property
        Property Ret_TipoFactor() As String
            Get
                Return m_Ret_TipoFactor
            End Get
            Set(ByVal Value As String)
                m_Ret_TipoFactor = Value
            End Set
        End Property
        Property Ret_TasaoCuota() As Decimal
            Get
                Return m_Ret_TasaoCuota
            End Get
            Set(ByVal Value As Decimal)
                m_Ret_TasaoCuota = Value
            End Set
        End Property
        Property Ret_Importe() As Decimal
            Get
                Return m_Ret_Importe
            End Get
            Set(ByVal Value As Decimal)
                m_Ret_Importe = Value
            End Set
        End Property
        ''' <summary>
        ''' Impuesto holds a list of CLS_ImpuestoProducto_Info next to the flat Tras_ and Ret_
        ''' fields. Nothing in this class keeps the two in step, so a change in one is not reflected
        ''' in the other.
        ''' </summary>
        Property Impuesto() As Generic.List(Of CLS_ImpuestoProducto_Info)
            Get
                Return m_Impuesto
            End Get
            Set(ByVal Value As Generic.List(Of CLS_ImpuestoProducto_Info))
                ' The setter stores the reference it is given, so the list is shared with the
                ' caller.
                m_Impuesto = Value
            End Set
        End Property

        ''' <summary>
        ''' ObjetoImp passes through unchanged, with no check against a list of allowed values.
        ''' </summary>
        Property ObjetoImp() As String
            Get
                Return m_ObjetoImp
            End Get
            Set(ByVal Value As String)
                m_ObjetoImp = Value
            End Set
        End Property


        Property ClaveGuidDet() As String
            Get
                Return m_ClaveGuidDet
            End Get
            Set(ByVal Value As String)
                m_ClaveGuidDet = Value
            End Set
        End Property
        Property NumeroPedimento() As String
            Get
                Return m_NumeroPedimento
            End Get
            Set(ByVal Value As String)
                m_NumeroPedimento = Value
            End Set
        End Property

#End Region


        ''' <summary>
        ''' These are the detail column names as Const values. Several differ from the property
        ''' names, so mapping by property name alone would miss them.
        ''' </summary>
        Class DataBaseFieldName
            ''' <summary>
            ''' The detail row's own key is IdDet, distinct from NUM_DOC, which links it to the
            ''' header.
            ''' </summary>
            Public Const Id As String = "IdDet"
            ''' <summary>
            ''' ComprobanteId holds the owning header's Id. Its column NUM_DOC matches the header's
            ''' Num_Doc apart from letter case.
            ''' </summary>
            Public Const ComprobanteId As String = "NUM_DOC"
            ''' <summary>
            ''' Importe, Cantidad and Descripcion keep their property names as column names.
            ''' </summary>
            Public Const Importe As String = "Importe"
            Public Const Cantidad As String = "Cantidad"
            Public Const Descripcion As String = "Descripcion"
            ''' <summary>
            ''' The columns noIdentificacion and unidad start with a lowercase letter. Use these
            ''' constants rather than retyping the names from the property names.
            ''' </summary>
            Public Const NoIdentificacion As String = "noIdentificacion"
            Public Const Unidad As String = "unidad"
            ''' <summary>
            ''' An ordinal comparison of this value with the constant's own name, ValorUnitario,
            ''' fails because only the first letter differs in case.
            ''' </summary>
            Public Const ValorUnitario As String = "valorUnitario"
            ''' <summary>
            ''' Clave is stored as ClaveProducto. ClaveProdServ is a separate column.
            ''' </summary>
            Public Const Clave As String = "ClaveProducto"
            ''' <summary>
            ''' ClaveProdServ and ClaveUnidad keep their property names, unlike Clave just above.
            ''' </summary>
            Public Const ClaveProdServ As String = "ClaveProdServ"
            Public Const ClaveUnidad As String = "ClaveUnidad"

            ''' <summary>
            ''' DescuentoC is stored as DescuentoConcepto.
            ''' </summary>
            Public Const DescuentoC As String = "DescuentoConcepto"

            ''' <summary>
            ''' The transferred-tax columns replace the Tras_ prefix with Traslado, so Tras_Base
            ''' maps to TrasladoBase.
            ''' </summary>
            Public Const Tras_Base As String = "TrasladoBase"
            Public Const Tras_Impuesto As String = "TrasladoImpuesto"
            Public Const Tras_TipoFactor As String = "TrasladoTipoFactor"
            Public Const Tras_TasaoCuota As String = "TrasladoTasaoCuota"
            Public Const Tras_Importe As String = "TrasladoImporte"
            ''' <summary>
            ''' The word order flips for these two: IvaTraslado and IEPSTraslado, unlike the
            ''' Traslado prefix on the columns above.
            ''' </summary>
            Public Const Tras_Iva As String = "IvaTraslado"
            Public Const Tras_IEPS As String = "IEPSTraslado"

            ''' <summary>
            ''' The withheld-tax columns replace Ret_ with Retencion, so Ret_Importe maps to
            ''' RetencionImporte.
            ''' </summary>
            Public Const Ret_Base As String = "RetencionBase"
            Public Const Ret_Impuesto As String = "RetencionImpuesto"
            Public Const Ret_TipoFactor As String = "RetencionTipoFactor"
            Public Const Ret_TasaoCuota As String = "RetencionTasaoCuota"
            Public Const Ret_Importe As String = "RetencionImporte"

            ''' <summary>
            ''' ObjetoImp, ClaveGuidDet and NumeroPedimento keep their property names.
            ''' </summary>
            Public Const ObjetoImp As String = "ObjetoImp"

            Public Const ClaveGuidDet As String = "ClaveGuidDet"

            Public Const NumeroPedimento As String = "NumeroPedimento"
        End Class
        ''' <summary>
        ''' This mirrors DataBaseFieldName above value for value. Overriding a property here changes
        ''' only lookups made through an instance of this class.
        ''' </summary>
        Class FieldNames
            ''' <summary>
            ''' Id returns IdDet, the detail's own key column, matching the constant.
            ''' </summary>
            Overridable ReadOnly Property Id() As String
                Get
                    Return "IdDet"
                End Get
            End Property

            ''' <summary>
            ''' ComprobanteId returns NUM_DOC. Only a case-insensitive comparison makes it equal the
            ''' header's Num_Doc.
            ''' </summary>
            Overridable ReadOnly Property ComprobanteId() As String
                Get
                    Return "NUM_DOC"
                End Get
            End Property

            Overridable ReadOnly Property Importe() As String
                Get
                    Return "Importe"
                End Get
            End Property
            Overridable ReadOnly Property Cantidad() As String
                Get
                    Return "Cantidad"
                End Get
            End Property
            Overridable ReadOnly Property Descripcion() As String
                Get
                    Return "Descripcion"
                End Get
            End Property
            ''' <summary>
            ''' NoIdentificacion and Unidad return their column names with a lowercase first letter.
            ''' </summary>
            Overridable ReadOnly Property NoIdentificacion() As String
                Get
                    Return "noIdentificacion"
                End Get
            End Property
            Overridable ReadOnly Property Unidad() As String
                Get
                    Return "unidad"
                End Get
            End Property
            Overridable ReadOnly Property ValorUnitario() As String
                Get
                    Return "valorUnitario"
                End Get
            End Property
            ''' <summary>
            ''' Clave returns ClaveProducto, matching the constant rather than the property name.
            ''' </summary>
            Overridable ReadOnly Property Clave() As String
                Get
                    Return "ClaveProducto"
                End Get
            End Property
            Overridable ReadOnly Property ClaveProdServ() As String
                Get
                    Return "ClaveProdServ"
                End Get
            End Property
            Overridable ReadOnly Property ClaveUnidad() As String
                Get
                    Return "ClaveUnidad"
                End Get
            End Property


            ''' <summary>
            ''' DescuentoC returns DescuentoConcepto.
            ''' </summary>
            Overridable ReadOnly Property DescuentoC() As String
                Get
                    Return "DescuentoConcepto"
                End Get
            End Property

            ''' <summary>
            ''' The Tras_ entries return the Traslado-prefixed names, and Tras_Iva and Tras_IEPS
            ''' return the reversed-order ones, all matching the constants.
            ''' </summary>
            Overridable ReadOnly Property Tras_Base() As String
                Get
                    Return "TrasladoBase"
                End Get
            End Property
            Overridable ReadOnly Property Tras_Impuesto() As String
                Get
                    Return "TrasladoImpuesto"
                End Get
            End Property
            Overridable ReadOnly Property Tras_TipoFactor() As String
                Get
                    Return "TrasladoTipoFactor"
                End Get
            End Property
            Overridable ReadOnly Property Tras_TasaoCuota() As String
                Get
                    Return "TrasladoTasaoCuota"
                End Get
            End Property
            Overridable ReadOnly Property Tras_Importe() As String
                Get
                    Return "TrasladoImporte"
                End Get
            End Property
            Overridable ReadOnly Property Tras_Iva() As String
                Get
                    Return "IvaTraslado"
                End Get
            End Property
            Overridable ReadOnly Property Tras_IEPS() As String
                Get
                    Return "IEPSTraslado"
                End Get
            End Property


            ''' <summary>
            ''' The Ret_ entries return the Retencion-prefixed names.
            ''' </summary>
            Overridable ReadOnly Property Ret_Base() As String
                Get
                    Return "RetencionBase"
                End Get
            End Property
            Overridable ReadOnly Property Ret_Impuesto() As String
                Get
                    Return "RetencionImpuesto"
                End Get
            End Property
            Overridable ReadOnly Property Ret_TipoFactor() As String
                Get
                    Return "RetencionTipoFactor"
                End Get
            End Property
            Overridable ReadOnly Property Ret_TasaoCuota() As String
                Get
                    Return "RetencionTasaoCuota"
                End Get
            End Property
            Overridable ReadOnly Property Ret_Importe() As String
                Get
                    Return "RetencionImporte"
                End Get
            End Property

            Overridable ReadOnly Property ObjetoImp() As String
                Get
                    Return "ObjetoImp"
                End Get
            End Property


            Overridable ReadOnly Property ClaveGuidDet() As String
                Get
                    Return "ClaveGuidDet"
                End Get
            End Property
            ''' <summary>
            ''' NumeroPedimento is the last detail entry. A new detail property needs one entry here
            ''' and one in DataBaseFieldName.
            ''' </summary>
            Overridable ReadOnly Property NumeroPedimento() As String
                Get
                    Return "NumeroPedimento"
                End Get
            End Property
        End Class

    End Class

    ''' <summary>
    ''' This holds settings for one company: RFC, RazonSocial, a project id and a directory.
    ''' </summary>
    Public Class CLS_gConfigMultiempresa_Info

        ''' <summary>
        ''' Id is an Integer key stored under NUM_DOC, and it starts at 0.
        ''' </summary>
        Private _Id As Integer
        ''' <summary>
        ''' IdProject is another Integer that reads 0 until set.
        ''' </summary>
        Private _IdProject As Integer
        ''' <summary>
        ''' RFC and RazonSocial are stored as given, without trimming or case changes.
        ''' </summary>
        Private _RFC As String
        Private _RazonSocial As String
        ''' <summary>
        ''' Directory is plain text. No existence or format check is made when it is set.
        ''' </summary>
        Private _Directory As String

        ''' <summary>
        ''' Each property of this class only passes its value through, with no validation.
        ''' </summary>
        Property Id() As Integer
            Get
                Return _Id
            End Get

            Set(ByVal value As Integer)
                _Id = value
            End Set
        End Property
        Property IdProject() As Integer
            Get
                Return _IdProject
            End Get

            Set(ByVal value As Integer)
                _IdProject = value
            End Set
        End Property
        Property RFC() As String
            Get
                Return _RFC
            End Get

            Set(ByVal value As String)
                _RFC = value
            End Set
        End Property
        Property RazonSocial() As String
            Get
                Return _RazonSocial
            End Get

            Set(ByVal value As String)
                _RazonSocial = value
            End Set
        End Property
        ''' <summary>
        ''' The property is spelled Directory but its column is not, so matching properties to
        ''' columns by name fails for this member.
        ''' </summary>
        Property Directory() As String
            Get
                Return _Directory
            End Get

            Set(ByVal value As String)
                _Directory = value
            End Set
        End Property

        ''' <summary>
        ''' This class is named FieldName, singular, unlike FieldNames elsewhere, and holds
        ''' constants only. Id again maps to NUM_DOC.
        ''' </summary>
        Class FieldName
            ''' <summary>
            ''' NUM_DOC is the same text the detail ComprobanteId column uses.
            ''' </summary>
            Public Const Id As String = "NUM_DOC"
            Public Const IdProject As String = "IdProject"
            Public Const RFC As String = "RFC"
            Public Const RazonSocial As String = "RazonSocial"
            ''' <summary>
            ''' The column text is Diretory, not Directory. Lookups must use this constant as
            ''' written.
            ''' </summary>
            Public Const Directory As String = "Diretory"
        End Class

    End Class

    ''' <summary>
    ''' This holds the stamping web-service settings: user name, password, URL and the two strings
    ''' wsSing and wsOption.
    ''' </summary>
    Public Class CLS_gConfiguracionWS_Info
        ''' <summary>
        ''' Id is an Integer key stored under NUM_DOC.
        ''' </summary>
        Private _Id As Integer
        Private _UserName As String
        ''' <summary>
        ''' Password is kept as a String and returned unchanged by its getter. It is neither encoded
        ''' nor masked in this class.
        ''' </summary>
        Private _Password As String
        ''' <summary>
        ''' URL is a plain String, not a Uri, so malformed text is accepted and stored.
        ''' </summary>
        Private _URL As String
        ''' <summary>
        ''' wsSing and wsOption are free text with no allowed-value check.
        ''' </summary>
        Private _wsSing As String
        Private _wsOption As String

        ''' <summary>
        ''' Each property of this class passes its value through unchanged.
        ''' </summary>
        Property Id() As Integer
            Get
                Return _Id
            End Get

            Set(ByVal value As Integer)
                _Id = value
            End Set
        End Property

        Property UserName() As String
            Get
                Return _UserName
            End Get

            Set(ByVal value As String)
                _UserName = value
            End Set
        End Property

        Property Password() As String
            Get
                Return _Password
            End Get

            Set(ByVal value As String)
                _Password = value
            End Set
        End Property

        Property URL() As String
            Get
                Return _URL
            End Get

            Set(ByVal value As String)
                _URL = value
            End Set
        End Property

        Property wsSing() As String
            Get
                Return _wsSing
            End Get

            Set(ByVal value As String)
                _wsSing = value
            End Set
        End Property

        Property wsOption() As String
            Get
                Return _wsOption
            End Get

            Set(ByVal value As String)
                _wsOption = value
            End Set
        End Property

        ''' <summary>
        ''' Id maps to NUM_DOC here as well. The other constants repeat the property names exactly.
        ''' </summary>
        Class FieldName
            ''' <summary>
            ''' Use these constants for column lookups. Their values equal the property names for
            ''' every member except Id.
            ''' </summary>
            Public Const Id As String = "NUM_DOC"
            Public Const UserName As String = "UserName"
            Public Const Password As String = "Password"
            Public Const URL As String = "URL"
            Public Const wsSing As String = "wsSing"
            Public Const wsOption As String = "wsOption"

        End Class

    End Class

    ''' <summary>
    ''' This is one import mapping entry, pairing an origin field with a destination field.
    ''' </summary>
    Public Class CLS_gConf_ImportVirtualDETInfo

        ''' <summary>
        ''' Id is 0 until set and maps to NUM_DOC.
        ''' </summary>
        Private _Id As Integer
        ''' <summary>
        ''' Destination_Field and Origin_Field are independent strings. Nothing stops both from
        ''' holding the same name, or either from being Nothing.
        ''' </summary>
        Private _Destination_Field As String
        Private _Origin_Field As String

        ''' <summary>
        ''' These properties pass values through with no validation.
        ''' </summary>
        Property Id() As Integer
            Get
                Return _Id
            End Get

            Set(ByVal value As Integer)
                _Id = value
            End Set
        End Property

        Property Destination_Field() As String
            Get
                Return _Destination_Field
            End Get

            Set(ByVal value As String)
                _Destination_Field = value
            End Set
        End Property

        Property Origin_Field() As String
            Get
                Return _Origin_Field
            End Get

            Set(ByVal value As String)
                _Origin_Field = value
            End Set
        End Property

        ''' <summary>
        ''' Unlike the invoice classes, FieldNames here holds Const values, not Overridable
        ''' properties, so subclasses cannot rename these columns.
        ''' </summary>
        Class FieldNames
            ''' <summary>
            ''' Id maps to NUM_DOC again, while the two mapping columns keep their property names.
            ''' </summary>
            Public Const Id As String = "NUM_DOC"
            Public Const Destination_Field As String = "Destination_Field"
            Public Const Origin_Field As String = "Origin_Field"
        End Class


    End Class


End Namespace
