Namespace EntityObjects.DIOT
''' <summary>
''' General data of one declaration. Its identifying columns are named PatenteAduanal and
''' NumeroPedimento, whereas the guarantee records use Patente and Pedimento. Matching these records
''' by column name needs those names mapped. Properties store values without any check.
''' </summary>
Public Class CLS_DatosGenerales_Info

#Region "Variables Privadas"
    ''' <summary>
    ''' Defaults to 0 until assigned, so an instance that was never loaded reports Id 0 rather than
    ''' an empty value.
    ''' </summary>
    Private _Id As Integer
    ''' <summary>
    ''' Every String field in this class starts as Nothing until it is set, so callers that call
    ''' String methods on a field must allow for Nothing first.
    ''' </summary>
    Private _Clave As String
    ''' <summary>
    ''' Held as text exactly as given, so spacing or padding in the source value is kept and takes
    ''' part in any text comparison.
    ''' </summary>
    Private _PatenteAduanal As String
    ''' <summary>
    ''' As a String, the declaration number keeps any leading zeros, which a numeric field would
    ''' drop.
    ''' </summary>
    Private _NumeroPedimento As String
    ''' <summary>
    ''' SeccionAduanera is a String, while SecciónAduaneraEntrada is a Double, so comparing the two
    ''' section values needs an explicit conversion of one side.
    ''' </summary>
    Private _SeccionAduanera As String
    ''' <summary>
    ''' Code fields typed Double lose leading zeros, e.g. "01" is held as 1. Numeric comparison
    ''' against such codes must use numbers, not text.
    ''' </summary>
    Private _ClaveTipoOperacion As Double
    ''' <summary>
    ''' ClaveDocumento is text, unlike ClaveTipoOperacion, so it keeps its exact characters and
    ''' compares as a string.
    ''' </summary>
    Private _ClaveDocumento As String
    ''' <summary>
    ''' Several identifiers and column texts here contain accented letters (Sección, País,
    ''' Mercancía, Código). A column spelled without the accent is a different name and will not
    ''' match these constants.
    ''' </summary>
    Private _SecciónAduaneraEntrada As Double
    ''' <summary>
    ''' The CURP and RFC values are stored as given, with no length or format check.
    ''' </summary>
    Private _CURPContribuyente As String
    Private _RFC As String
    Private _CURPAgenteAduanal As String
    ''' <summary>
    ''' TipoCambio and the totals are Double, so decimal values such as 17.1234 are not held exactly
    ''' in binary. Amounts derived from them need rounding before they are compared or reported.
    ''' </summary>
    Private _TipoCambio As Double
    ''' <summary>
    ''' Each total defaults to 0.0, so a total that was never loaded cannot be told apart from a
    ''' real zero amount.
    ''' </summary>
    Private _TotalFletes As Double
    Private _TotalSeguros As Double
    Private _TotalEmbalajes As Double
    Private _TotalOtrosIncrementales As Double
    Private _TotalOtrosDeducibles As Double
    ''' <summary>
    ''' The gross weight shares the Double behaviour of the totals: it defaults to 0.0, and
    ''' fractional values are approximations.
    ''' </summary>
    Private _PesoBrutoMercancia As Double
    ''' <summary>
    ''' The transport, destination and section codes are Doubles, so an unset code reads 0, the same
    ''' as a code whose value is zero.
    ''' </summary>
    Private _ClaveMedioTransporteSalida As Double
    Private _ClaveMedioTransporteArribo As Double
    Private _ClaveMedioTransporteEntradaSalidaPaís As Double
    Private _ClaveDestinoMercancía As Double
    ''' <summary>
    ''' Name and address fields are free text and start as Nothing, so a missing part of the address
    ''' is Nothing, not blank.
    ''' </summary>
    Private _NombreContribuyente As String
    Private _CalleDomicilioContribuyente As String
    ''' <summary>
    ''' House numbers are kept as String, so values with letters or leading zeros pass through
    ''' unchanged.
    ''' </summary>
    Private _NoInteriorDomicilioContribuyente As String
    Private _NoExteriorDomicilioContribuyente As String
    ''' <summary>
    ''' The postal code is a String, so a leading zero is preserved, e.g. "01000" stays five
    ''' characters.
    ''' </summary>
    Private _CódigoPostalContribuyente As String
    Private _MunicipioCiudadContribuyente As String
    ''' <summary>
    ''' The state and country codes are Strings, unlike the transport codes, so leading zeros and
    ''' letters are kept and comparisons are textual.
    ''' </summary>
    Private _ClaveEntidadFederativaContribuyente As String
    Private _ClavePaísContribuyente As String
    ''' <summary>
    ''' ClaveTipoPedimento is text and is compared by its exact characters, case included, under
    ''' ordinary String equality.
    ''' </summary>
    Private _ClaveTipoPedimento As String
    ''' <summary>
    ''' An unset date stays at Date.MinValue (1 Jan 0001), never Nothing, so a declaration with no
    ''' reception or payment date carries that value.
    ''' </summary>
    Private _FechaRecepcionPedimento As Date
    Private _FechaPagoReal As Date
#End Region

#Region "Campos"
    ''' <summary>
    ''' The nested class holds only constants giving the column name for each property, so loading
    ''' code can refer to columns through these names instead of literal strings.
    ''' </summary>
    Public Class FieldNames
        ''' <summary>
        ''' The Id property maps to the "Num_Doc" column, not to a column named "Id", as in the
        ''' other records.
        ''' </summary>
        Public Const Id As String = "Num_Doc"
        Public Const Clave As String = "Clave"
        ''' <summary>
        ''' Here the column name equals the property name, so renaming the property alone leaves
        ''' this constant, and the column it names, unchanged.
        ''' </summary>
        Public Const PatenteAduanal As String = "PatenteAduanal"
        Public Const NumeroPedimento As String = "NumeroPedimento"
        Public Const SeccionAduanera As String = "SeccionAduanera"
        Public Const ClaveTipoOperacion As String = "ClaveTipoOperacion"
        Public Const ClaveDocumento As String = "ClaveDocumento"
        ''' <summary>
        ''' The constant text, including its accent, is the column name. The property name can
        ''' change without touching it.
        ''' </summary>
        Public Const SecciónAduaneraEntrada As String = "SecciónAduaneraEntrada"
        Public Const CURPContribuyente As String = "CURPContribuyente"
        Public Const RFC As String = "RFC"
        Public Const CURPAgenteAduanal As String = "CURPAgenteAduanal"
        Public Const TipoCambio As String = "TipoCambio"
        Public Const TotalFletes As String = "TotalFletes"
        Public Const TotalSeguros As String = "TotalSeguros"
        Public Const TotalEmbalajes As String = "TotalEmbalajes"
        ''' <summary>
        ''' This constant and the ones after it have no As clause, while the constants above declare
        ''' As String; each still holds the literal text shown.
        ''' </summary>
        Public Const TotalOtrosIncrementales = "TotalOtrosIncrementales"
        Public Const TotalOtrosDeducibles = "TotalOtrosDeducibles"
        Public Const PesoBrutoMercancia = "PesoBrutoMercancia"
        Public Const ClaveMedioTransporteSalida = "ClaveMedioTransporteSalida"
        Public Const ClaveMedioTransporteArribo = "ClaveMedioTransporteArribo "
        Public Const ClaveMedioTransporteEntradaSalidaPaís = "ClaveMedioTransporteEntradaSalidaPaís"
        Public Const ClaveDestinoMercancía = "ClaveDestinoMercancía"
        Public Const NombreContribuyente = "NombreContribuyente"
        Public Const CalleDomicilioContribuyente = "CalleDomicilioContribuyente"
        Public Const NoInteriorDomicilioContribuyente = "NoInteriorDomicilioContribuyente"
        Public Const NoExteriorDomicilioContribuyente = "NoExteriorDomicilioContribuyente"
        Public Const CódigoPostalContribuyente = "CódigoPostalContribuyente"
        Public Const MunicipioCiudadContribuyente = "MunicipioCiudadContribuyente "
        Public Const ClaveEntidadFederativaContribuyente = "ClaveEntidadFederativaContribuyente"
        Public Const ClavePaísContribuyente = "ClavePaísContribuyente"
        ''' <summary>
        ''' The column name matches the property name one to one, as for most constants in this
        ''' class.
        ''' </summary>
        Public Const ClaveTipoPedimento = "ClaveTipoPedimento"
        ''' <summary>
        ''' The two date columns map to properties typed Date, so the values loaded through these
        ''' names must convert to Date.
        ''' </summary>
        Public Const FechaRecepcionPedimento = "FechaRecepcionPedimento"
        Public Const FechaPagoReal = "FechaPagoReal"
    End Class
#End Region

#Region "Propiedades"
    ''' <summary>
    ''' Each property reads and writes its backing field directly, with no conversion and no change
    ''' notification, so the value read back is always the last value assigned.
    ''' </summary>
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
        End Set
    End Property

    Public Property Clave() As String
        Get
            Return _Clave
        End Get
        Set(ByVal value As String)
            _Clave = value
        End Set
    End Property

    ''' <summary>
    ''' Because the matching properties are plain Strings, two instances compare equal on this key
    ''' only if their texts match exactly, including padding.
    ''' </summary>
    Public Property PatenteAduanal() As String
        Get
            Return _PatenteAduanal
        End Get
        Set(ByVal value As String)
            _PatenteAduanal = value
        End Set
    End Property
    Public Property NumeroPedimento() As String
        Get
            Return _NumeroPedimento
        End Get
        Set(ByVal value As String)
            _NumeroPedimento = value
        End Set
    End Property
    Public Property SeccionAduanera() As String
        Get
            Return _SeccionAduanera
        End Get
        Set(ByVal value As String)
            _SeccionAduanera = value
        End Set
    End Property
    ''' <summary>
    ''' Any Double can be assigned, including fractional values such as 1.5, because nothing rounds
    ''' the value to a whole code.
    ''' </summary>
    Public Property ClaveTipoOperacion() As Double
        Get
            Return _ClaveTipoOperacion
        End Get
        Set(ByVal value As Double)
            _ClaveTipoOperacion = value
        End Set
    End Property

    Public Property ClaveDocumento() As String
        Get
            Return _ClaveDocumento
        End Get
        Set(ByVal value As String)
            _ClaveDocumento = value
        End Set
    End Property

    ''' <summary>
    ''' Reading this returns the numeric code, so a source value of "03" comes back as 3.
    ''' </summary>
    Public Property SecciónAduaneraEntrada() As Double
        Get
            Return _SecciónAduaneraEntrada
        End Get
        Set(ByVal value As Double)
            _SecciónAduaneraEntrada = value
        End Set
    End Property
    Public Property CURPContribuyente() As String
        Get
            Return _CURPContribuyente
        End Get
        Set(ByVal value As String)
            _CURPContribuyente = value
        End Set
    End Property
    Public Property RFC() As String
        Get
            Return _RFC
        End Get
        Set(ByVal value As String)
            _RFC = value
        End Set
    End Property
    Public Property CURPAgenteAduanal() As String
        Get
            Return _CURPAgenteAduanal
        End Get
        Set(ByVal value As String)
            _CURPAgenteAduanal = value
        End Set
    End Property
    ''' <summary>
    ''' The exchange rate is returned exactly as stored, and no conversion of amounts happens inside
    ''' this class.
    ''' </summary>
    Public Property TipoCambio() As Double
        Get
            Return _TipoCambio
        End Get
        Set(ByVal value As Double)
            _TipoCambio = value
        End Set
    End Property

    ''' <summary>
    ''' The totals are independent fields; nothing here sums them or keeps them consistent with one
    ''' another.
    ''' </summary>
    Public Property TotalFletes() As Double
        Get
            Return _TotalFletes
        End Get
        Set(ByVal value As Double)
            _TotalFletes = value
        End Set
    End Property

    Public Property TotalSeguros() As Double
        Get
            Return _TotalSeguros
        End Get
        Set(ByVal value As Double)
            _TotalSeguros = value
        End Set
    End Property

    Public Property TotalEmbalajes() As Double
        Get
            Return _TotalEmbalajes
        End Get
        Set(ByVal value As Double)
            _TotalEmbalajes = value
        End Set
    End Property

    Public Property TotalOtrosIncrementales() As Double
        Get
            Return _TotalOtrosIncrementales
        End Get
        Set(ByVal value As Double)
            _TotalOtrosIncrementales = value
        End Set
    End Property

    ''' <summary>
    ''' Deductible amounts are stored with whatever sign they are given; nothing forces them to be
    ''' positive or negative.
    ''' </summary>
    Public Property TotalOtrosDeducibles() As Double
        Get
            Return _TotalOtrosDeducibles
        End Get
        Set(ByVal value As Double)
            _TotalOtrosDeducibles = value
        End Set
    End Property
    Public Property PesoBrutoMercancia() As Double
        Get
            Return _PesoBrutoMercancia
        End Get
        Set(ByVal value As Double)
            _PesoBrutoMercancia = value
        End Set
    End Property

    ''' <summary>
    ''' An unloaded instance returns 0 from each transport-code property.
    ''' </summary>
    Public Property ClaveMedioTransporteSalida() As Double
        Get
            Return _ClaveMedioTransporteSalida
        End Get
        Set(ByVal value As Double)
            _ClaveMedioTransporteSalida = value
        End Set
    End Property
    Public Property ClaveMedioTransporteArribo() As Double
        Get
            Return _ClaveMedioTransporteArribo
        End Get
        Set(ByVal value As Double)
            _ClaveMedioTransporteArribo = value
        End Set
    End Property
    Public Property ClaveMedioTransporteEntradaSalidaPaís() As Double
        Get
            Return _ClaveMedioTransporteEntradaSalidaPaís
        End Get
        Set(ByVal value As Double)
            _ClaveMedioTransporteEntradaSalidaPaís = value
        End Set
    End Property
    Public Property ClaveDestinoMercancía() As Double
        Get
            Return _ClaveDestinoMercancía
        End Get
        Set(ByVal value As Double)
            _ClaveDestinoMercancía = value
        End Set
    End Property
    Public Property NombreContribuyente() As String
        Get
            Return _NombreContribuyente
        End Get
        Set(ByVal value As String)
            _NombreContribuyente = value
        End Set
    End Property
    Public Property CalleDomicilioContribuyente() As String
        Get
            Return _CalleDomicilioContribuyente
        End Get
        Set(ByVal value As String)
            _CalleDomicilioContribuyente = value
        End Set
    End Property
    ''' <summary>
    ''' An interior number such as "2B" or "004" is returned unchanged, because nothing converts or
    ''' trims the value.
    ''' </summary>
    Public Property NoInteriorDomicilioContribuyente() As String
        Get
            Return _NoInteriorDomicilioContribuyente
        End Get
        Set(ByVal value As String)
            _NoInteriorDomicilioContribuyente = value
        End Set
    End Property
    Public Property NoExteriorDomicilioContribuyente() As String
        Get
            Return _NoExteriorDomicilioContribuyente
        End Get
        Set(ByVal value As String)
            _NoExteriorDomicilioContribuyente = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the text as stored, with no padding, so a code stored as "1000" is not
    ''' widened to five characters.
    ''' </summary>
    Public Property CódigoPostalContribuyente() As String
        Get
            Return _CódigoPostalContribuyente
        End Get
        Set(ByVal value As String)
            _CódigoPostalContribuyente = value
        End Set
    End Property
    Public Property MunicipioCiudadContribuyente() As String
        Get
            Return _MunicipioCiudadContribuyente
        End Get
        Set(ByVal value As String)
            _MunicipioCiudadContribuyente = value
        End Set
    End Property
    Public Property ClaveEntidadFederativaContribuyente() As String
        Get
            Return _ClaveEntidadFederativaContribuyente
        End Get
        Set(ByVal value As String)
            _ClaveEntidadFederativaContribuyente = value
        End Set
    End Property
    ''' <summary>
    ''' The country code is returned exactly as set, with no case change, so "mex" and "MEX" stay
    ''' distinct values.
    ''' </summary>
    Public Property ClavePaísContribuyente() As String
        Get
            Return _ClavePaísContribuyente
        End Get
        Set(ByVal value As String)
            _ClavePaísContribuyente = value
        End Set
    End Property
    Public Property ClaveTipoPedimento() As String
        Get
            Return _ClaveTipoPedimento
        End Get
        Set(ByVal value As String)
            _ClaveTipoPedimento = value
        End Set
    End Property
    ''' <summary>
    ''' Assigning Nothing to this Date property stores Date.MinValue, because Date is a value type
    ''' in Visual Basic.
    ''' </summary>
    Public Property FechaRecepcionPedimento() As Date
        Get
            Return _FechaRecepcionPedimento
        End Get
        Set(ByVal value As Date)
            _FechaRecepcionPedimento = value
        End Set
    End Property
    ''' <summary>
    ''' The Date keeps whatever time of day and Kind it was given; nothing strips the time or
    ''' converts between time zones.
    ''' </summary>
    Public Property FechaPagoReal() As Date
        Get
            Return _FechaPagoReal
        End Get
        Set(ByVal value As Date)
            _FechaPagoReal = value
        End Set
    End Property

#End Region

End Class
End Namespace
