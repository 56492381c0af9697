Namespace EntityObjects
''' <summary>
''' Mutable record holder with no constructor logic. Every setter stores its value exactly as given,
''' with no validation, conversion or change notification. On a new instance, String properties are
''' Nothing, numbers are 0, Booleans are False and dates are Date.MinValue.
''' </summary>
Public Class CLS_gMaestraInfo
    ''' <summary>
    ''' BookName is a Public Const, so each assembly that reads it gets the text "gMaestra" copied
    ''' in when that assembly is built. A changed value reaches a caller only after the caller is
    ''' rebuilt.
    ''' </summary>
    Public Const BookName As String = "gMaestra"
    ''' <summary>
    ''' Holds the ID, starting at 0. Nothing in this class assigns it, so from this class alone a 0
    ''' cannot be told apart from an ID that was never set.
    ''' </summary>
    Private m_ID As Integer
    ''' <summary>
    ''' Date is a value type, so an unset date reads as Date.MinValue rather than Nothing. Assigning
    ''' Nothing to a Date property also stores Date.MinValue.
    ''' </summary>
    Private m_FechaPago As Date
    ''' <summary>
    ''' There is no Nullable wrapper, so the only in-class test for an unset FechaFacturacion is a
    ''' comparison with Date.MinValue. The same holds for FechaTimbrado, FechaCancelacion,
    ''' FechaCambioEstatus and FechaGeneracionPoliza.
    ''' </summary>
    Private m_FechaFacturacion As Date
    ''' <summary>
    ''' Free text, checked against no list of periodicities. Under the default Option Compare
    ''' Binary, "ABC" and "abc" are stored as two values and compare unequal with =.
    ''' </summary>
    Private m_PeriodicidadPago As String
    ''' <summary>
    ''' TipoNomina and ClaveNomina are separate strings. Setting one never changes the other, and
    ''' neither is compared with PeriodicidadPago here.
    ''' </summary>
    Private m_TipoNomina As String
    ''' <summary>
    ''' Starts False, so a new instance reads as not valid until a caller sets it.
    ''' </summary>
    Private m_IsValid As Boolean
    ''' <summary>
    ''' Cancelado, AcuseCancelado, FechaCancelacion and CanceladoContabilizado are separate values.
    ''' Setting Cancelado to True fills in none of the others.
    ''' </summary>
    Private m_Cancelado As Boolean
    ''' <summary>
    ''' Nothing on a new instance, not an empty string. Reading AcuseCancelado.Length before
    ''' anything is assigned throws, so test with String.IsNullOrEmpty, which covers both Nothing
    ''' and "".
    ''' </summary>
    Private m_AcuseCancelado As String
    ''' <summary>
    ''' Stored as given and checked against no currency list. No amount property, TipoDeCambio or
    ''' SeConvirtioMXN reads Moneda, so changing it leaves every stored amount as it was.
    ''' </summary>
    Private m_Moneda As String
    ''' <summary>
    ''' Spelled with a lower-case i while the property is Informacion. Visual Basic identifiers
    ''' ignore case, so a new field named m_Informacion would clash with this one in the same class.
    ''' </summary>
    Private m_informacion As String
    ''' <summary>
    ''' Año is Integer but Mes is String. The month is not range-checked and can hold any text.
    ''' </summary>
    Private m_Año As Integer
    ''' <summary>
    ''' Because Mes is a String, "3" and "03" are different values and sort as text, which puts "10"
    ''' before "9". Convert to a number before comparing or ordering months.
    ''' </summary>
    Private m_Mes As String
    ''' <summary>
    ''' An Integer that starts at 0. Nothing here checks that the group it names exists or ties it
    ''' to any other property.
    ''' </summary>
    Private m_AgrupacionId As Integer
    ''' <summary>
    ''' A String, not a TipoComprobanteFenreVik. The enum's names and numbers are never applied to
    ''' it here, so a caller storing an enum member must convert it, for example with ToString.
    ''' </summary>
    Private m_TipoComprobante As String
    ''' <summary>
    ''' Separate from FechaFacturacion and FechaPago. None of the three is derived from another, so
    ''' each must be set on its own.
    ''' </summary>
    Private m_FechaTimbrado As Date
    ''' <summary>
    ''' When testing this value, OrigenDatos.Exist ignores letter case but = under the default
    ''' Option Compare Binary does not. So "clientes" passes Exist yet is not equal to
    ''' OrigenDatos.Facturak.
    ''' </summary>
    Private m_Origen As String
    ''' <summary>
    ''' Kept as a String rather than a Guid, so letter case and surrounding braces are stored as
    ''' given. Two texts naming the same identifier in different case compare unequal with =. Its
    ''' column text "UUID" is shared with UUID_ECCombustible.
    ''' </summary>
    Private m_uuid As String
    ''' <summary>
    ''' Serie and Folio are both String, so a folio such as "007" keeps its leading zeros and does
    ''' not equal "7".
    ''' </summary>
    Private m_Serie As String
    Private m_Folio As String
    ''' <summary>
    ''' RFCEmisor and RFCReceptor are stored without trimming, case change or format check, so "abc"
    ''' and "ABC" are different values here.
    ''' </summary>
    Private m_RFCEmisor As String
    Private m_RFCReceptor As String
    ''' <summary>
    ''' Each name is independent of the matching RFC value. Changing RFCEmisor neither clears nor
    ''' updates RazonSocialEmisor, and the same holds for the Receptor pair.
    ''' </summary>
    Private m_RazonSocialEmisor As String
    Private m_RazonSocialReceptor As String
    ''' <summary>
    ''' Amounts are Double, so sums can pick up binary rounding: 0.1 + 0.2 gives
    ''' 0.30000000000000004. Round to the currency's decimals before comparing totals or testing for
    ''' zero.
    ''' </summary>
    Private m_Subtotal As Double
    ''' <summary>
    ''' Total is never computed from the parts. With Subtotal 100, Descuento 10 and Iva 14.4,
    ''' nothing here produces 104.4, and Total stays 0 until a caller sets it.
    ''' </summary>
    Private m_Descuento As Double
    ''' <summary>
    ''' Iva is one stored amount. It is not summed from IvaTraslado, TrasladoImporte or Iva_Mon_Doc,
    ''' and none of those is derived from it.
    ''' </summary>
    Private m_Iva As Double
    Private m_Total As Double
    ''' <summary>
    ''' Holds the whole XML text as one String in memory. Nothing here parses it or checks that it
    ''' agrees with uuid, Total or any other property.
    ''' </summary>
    Private m_XML As String
    ''' <summary>
    ''' An Integer starting at 0, so an instance with no PDF assigned and one holding id 0 look the
    ''' same here.
    ''' </summary>
    Private m_IdPDF As Integer
    ''' <summary>
    ''' Starts at 0, and because it is a Double, dividing by an unset rate throws nothing: 100 / 0
    ''' gives Double.PositiveInfinity and 0 / 0 gives Double.NaN. NaN is not equal to any value,
    ''' itself included.
    ''' </summary>
    Private m_TipoDeCambio As Double
    ''' <summary>
    ''' Free text. Nothing here checks it against TipoNomina or against any list.
    ''' </summary>
    Private m_ClaveNomina As String
    ''' <summary>
    ''' PolizaGenerada and FechaGeneracionPoliza are set independently. Marking the poliza as
    ''' generated does not fill in the date, which stays at Date.MinValue until assigned.
    ''' </summary>
    Private _PolizaGenerada As Boolean
    ''' <summary>
    ''' Setting PolizaGenerada back to False leaves this date as it was. A past generation date can
    ''' therefore remain on an instance that no longer reads as generated.
    ''' </summary>
    Private _FechaGeneracionPoliza As Date
    ''' <summary>
    ''' Separate from Cancelado. Setting it to True does not set Cancelado, so an instance can read
    ''' CanceladoContabilizado True while Cancelado is False.
    ''' </summary>
    Private m_CanceladoContabilizado As Boolean
    ''' <summary>
    ''' Stored as given, so its scale (whole number or fraction) is whatever the caller used.
    ''' Nothing here multiplies it by Subtotal or any other amount to fill ISHImporte.
    ''' </summary>
    Private m_ISHPorcentaje As Double
    Private m_ISHImporte As Double
    ''' <summary>
    ''' Uses an underscore prefix where most backing fields here use m_. Both styles appear in this
    ''' class, so search for both when looking for a property's backing field.
    ''' </summary>
    Private _Sucursal As Integer

    ''' <summary>
    ''' Assigning a Long here under Option Strict On needs CInt, which throws OverflowException for
    ''' values above Integer.MaxValue (2147483647).
    ''' </summary>
    Public Property ID As Integer
        Get
            Return m_ID
        End Get
        Set(ByVal value As Integer)
            m_ID = value
        End Set
    End Property
    ''' <summary>
    ''' A Date keeps any time of day it was given, so = between two FechaPago values also compares
    ''' times. Compare FechaPago.Date values to match whole days only.
    ''' </summary>
    Public Property FechaPago As Date
        Get
            Return m_FechaPago
        End Get
        Set(ByVal value As Date)
            m_FechaPago = value
        End Set
    End Property
    Public Property FechaFacturacion As Date
        Get
            Return m_FechaFacturacion
        End Get
        Set(ByVal value As Date)
            m_FechaFacturacion = value
        End Set
    End Property
    Public Property PeriodicidadPago As String
        Get
            Return m_PeriodicidadPago
        End Get
        Set(ByVal value As String)
            m_PeriodicidadPago = value
        End Set
    End Property
    Public Property TipoNomina As String
        Get
            Return m_TipoNomina
        End Get
        Set(ByVal value As String)
            m_TipoNomina = value
        End Set
    End Property
    Public Property IsValid As Boolean
        Get
            Return m_IsValid
        End Get
        Set(ByVal value As Boolean)
            m_IsValid = value
        End Set
    End Property
    Public Property Cancelado As Boolean
        Get
            Return m_Cancelado
        End Get
        Set(ByVal value As Boolean)
            m_Cancelado = value
        End Set
    End Property
    Public Property AcuseCancelado As String
        Get
            Return m_AcuseCancelado
        End Get
        Set(ByVal value As String)
            m_AcuseCancelado = value
        End Set
    End Property
    Public Property Moneda As String
        Get
            Return m_Moneda
        End Get
        Set(ByVal value As String)
            m_Moneda = value
        End Set
    End Property
    Public Property Informacion As String
        Get
            Return m_informacion
        End Get
        Set(ByVal value As String)
            m_informacion = value
        End Set
    End Property
    ''' <summary>
    ''' Accepts any Integer, including 0 and negative years, and a new instance reads 0. Only the
    ''' column text differs from the name, as noted on FieldNames.Año.
    ''' </summary>
    Public Property Año As Integer
        Get
            Return m_Año
        End Get
        Set(ByVal value As Integer)
            m_Año = value
        End Set
    End Property
    ''' <summary>
    ''' CInt(Mes) throws InvalidCastException for non-numeric text such as "Enero". Use
    ''' Integer.TryParse when the text may not be a number.
    ''' </summary>
    Public Property Mes As String
        Get
            Return m_Mes
        End Get
        Set(ByVal value As String)
            m_Mes = value
        End Set
    End Property
    Public Property AgrupacionId As Integer
        Get
            Return m_AgrupacionId
        End Get
        Set(ByVal value As Integer)
            m_AgrupacionId = value
        End Set
    End Property
    Public Property TipoComprobante As String
        Get
            Return m_TipoComprobante
        End Get
        Set(ByVal value As String)
            m_TipoComprobante = value
        End Set
    End Property
    Public Property FechaTimbrado As Date
        Get
            Return m_FechaTimbrado
        End Get
        Set(ByVal value As Date)
            m_FechaTimbrado = value
        End Set
    End Property
    ''' <summary>
    ''' Accepts any text. OrigenDatos.Exist is not applied in this setter, so an unknown origin is
    ''' stored as given.
    ''' </summary>
    Public Property Origen As String
        Get
            Return m_Origen
        End Get
        Set(ByVal value As String)
            m_Origen = value
        End Set
    End Property
    ''' <summary>
    ''' The property name is lower-case uuid while its column text is "UUID". A case-sensitive match
    ''' of property names to column names misses this pair.
    ''' </summary>
    Public Property uuid As String
        Get
            Return m_uuid
        End Get
        Set(ByVal value As String)
            m_uuid = value
        End Set
    End Property
    Public Property Serie As String
        Get
            Return m_Serie
        End Get
        Set(ByVal value As String)
            m_Serie = value
        End Set
    End Property
    Public Property Folio As String
        Get
            Return m_Folio
        End Get
        Set(ByVal value As String)
            m_Folio = value
        End Set
    End Property
    Public Property RFCEmisor As String
        Get
            Return m_RFCEmisor
        End Get
        Set(ByVal value As String)
            m_RFCEmisor = value
        End Set
    End Property
    Public Property RFCReceptor As String
        Get
            Return m_RFCReceptor
        End Get
        Set(ByVal value As String)
            m_RFCReceptor = value
        End Set
    End Property
    Public Property RazonSocialEmisor As String
        Get
            Return m_RazonSocialEmisor
        End Get
        Set(ByVal value As String)
            m_RazonSocialEmisor = value
        End Set
    End Property
    Public Property RazonSocialReceptor As String
        Get
            Return m_RazonSocialReceptor
        End Get
        Set(ByVal value As String)
            m_RazonSocialReceptor = value
        End Set
    End Property
    Public Property Subtotal As Double
        Get
            Return m_Subtotal
        End Get
        Set(ByVal value As Double)
            m_Subtotal = value
        End Set
    End Property
    Public Property Descuento As Double
        Get
            Return m_Descuento
        End Get
        Set(ByVal value As Double)
            m_Descuento = value
        End Set
    End Property
    Public Property Iva As Double
        Get
            Return m_Iva
        End Get
        Set(ByVal value As Double)
            m_Iva = value
        End Set
    End Property
    ''' <summary>
    ''' Reads 0 on a new instance, which cannot be told apart from a real zero total without other
    ''' information.
    ''' </summary>
    Public Property Total As Double
        Get
            Return m_Total
        End Get
        Set(ByVal value As Double)
            m_Total = value
        End Set
    End Property
    ''' <summary>
    ''' Setting XML does not update uuid, Serie, Folio or any amount. Each of those changes only
    ''' through its own setter.
    ''' </summary>
    Public Property XML As String
        Get
            Return m_XML
        End Get
        Set(ByVal value As String)
            m_XML = value
        End Set
    End Property
    Public Property IdPDF As Integer
        Get
            Return m_IdPDF
        End Get
        Set(ByVal value As Integer)
            m_IdPDF = value
        End Set
    End Property
    ''' <summary>
    ''' Converting 50 at a rate of 17.5 gives 875, but that multiplication happens outside this
    ''' class. This property only returns what was last set.
    ''' </summary>
    Public Property TipoDeCambio As Double
        Get
            Return m_TipoDeCambio
        End Get
        Set(ByVal value As Double)
            m_TipoDeCambio = value
        End Set
    End Property
    Public Property ClaveNomina As String
        Get
            Return m_ClaveNomina
        End Get
        Set(ByVal value As String)
            m_ClaveNomina = value
        End Set
    End Property
    Public Property PolizaGenerada As Boolean
        Get
            Return _PolizaGenerada
        End Get
        Set(ByVal value As Boolean)
            _PolizaGenerada = value
        End Set
    End Property
    Public Property FechaGeneracionPoliza As Date
        Get
            Return _FechaGeneracionPoliza
        End Get
        Set(ByVal value As Date)
            _FechaGeneracionPoliza = value
        End Set
    End Property
    Public Property CanceladoContabilizado As Boolean
        Get
            Return m_CanceladoContabilizado
        End Get
        Set(ByVal value As Boolean)
            m_CanceladoContabilizado = value
        End Set
    End Property
    Public Property ISHPorcentaje As Double
        Get
            Return m_ISHPorcentaje
        End Get
        Set(ByVal value As Double)
            m_ISHPorcentaje = value
        End Set
    End Property
    Public Property ISHImporte As Double
        Get
            Return m_ISHImporte
        End Get
        Set(ByVal value As Double)
            m_ISHImporte = value
        End Set
    End Property
    Public Property Sucursal As Integer
        Get
            Return _Sucursal
        End Get
        Set(ByVal value As Integer)
            _Sucursal = value
        End Set
    End Property

    ''' <summary>
    ''' This backing store is a private auto-implemented property rather than a field. Reflection
    ''' over non-public properties lists it together with the public ones.
    ''' </summary>
    Private Property m_VersionCFDI As String
    ''' <summary>
    ''' VersionCFDI and Version hold two separate strings in memory, though FieldNames maps both to
    ''' the one column "Version". A caller that fills only one of them from that column leaves the
    ''' other as Nothing.
    ''' </summary>
    Public Property VersionCFDI As String
        Get
            Return m_VersionCFDI
        End Get
        Set(ByVal value As String)
            m_VersionCFDI = value
        End Set
    End Property
    ''' <summary>
    ''' A private auto-implemented property that is read and written only through Version.
    ''' </summary>
    Private Property m_Version As String
    Public Property Version As String
        Get
            Return m_Version
        End Get
        Set(ByVal value As String)
            m_Version = value
        End Set
    End Property
    ''' <summary>
    ''' FormaDePago and MetodoDePago are separate strings. Neither is checked against the other or
    ''' against any list.
    ''' </summary>
    Private Property m_FormaDePago As String
    Public Property FormaDePago As String
        Get
            Return m_FormaDePago
        End Get
        Set(ByVal value As String)
            m_FormaDePago = value
        End Set
    End Property
    Private Property m_MetodoDePago As String
    Public Property MetodoDePago As String
        Get
            Return m_MetodoDePago
        End Get
        Set(ByVal value As String)
            m_MetodoDePago = value
        End Set
    End Property
    ''' <summary>
    ''' Free text. Changing it does not touch FechaCambioEstatus, Cancelado or FechaCancelacion.
    ''' </summary>
    Private m_EstatusSAT As String
    ''' <summary>
    ''' Unlike the other dates, FechaIniSAT and FechaUltSAT are kept as String. Nothing here parses
    ''' them or checks their format.
    ''' </summary>
    Private m_FechaIniSAT As String
    ''' <summary>
    ''' CDate or Date.Parse on these strings uses the current culture, so the same text can give a
    ''' different date, or fail, on a machine with other regional settings.
    ''' </summary>
    Private m_FechaUltSAT As String
    ''' <summary>
    ''' A Boolean that starts False. Its column text is DataBaseFieldName.Addenda.
    ''' </summary>
    Private m_Addenda As Boolean
    ''' <summary>
    ''' MontoPago is Decimal, while every other amount in this class is Double. Under Option Strict
    ''' On, assigning a Double to it needs an explicit CDec. Arithmetic that mixes it with a Double
    ''' gives a Double result.
    ''' </summary>
    Private m_MontoPago As Decimal
    ''' <summary>
    ''' Setting a date here does not set Cancelado to True, so an instance can hold a cancellation
    ''' date while Cancelado reads False.
    ''' </summary>
    Private m_FechaCancelacion As Date
    ''' <summary>
    ''' Changes only through its own setter. It is not updated when EstatusSAT or Cancelado changes.
    ''' </summary>
    Private m_FechaCambioEstatus As Date
    ''' <summary>
    ''' Free text with no format check. Its column text is DataBaseFieldName.LugarExpedicion.
    ''' </summary>
    Private _LugarExpedicion As String
    ''' <summary>
    ''' SeConvirtioMXN has no entry in DataBaseFieldName, so no column name for it is defined in
    ''' this class.
    ''' </summary>
    Private m_SeConvirtioMXN As Boolean

    ''' <summary>
    ''' Integer, so only whole quantities fit. CInt rounds half to even (CInt(2.5) is 2, CInt(3.5)
    ''' is 4), and an implicit conversion under Option Strict Off rounds the same way.
    ''' </summary>
    Private m_cantidad As Integer
    ''' <summary>
    ''' Arithmetic with cantidad widens the Integer to Double, so cantidad * valorUnitario is a
    ''' Double and carries Double rounding.
    ''' </summary>
    Private m_valorUnitario As Double
    ''' <summary>
    ''' Not computed from cantidad and valorUnitario. With cantidad 3 and valorUnitario 12.5,
    ''' Importe stays 0 until a caller stores 37.5.
    ''' </summary>
    Private m_Importe As Double
    ''' <summary>
    ''' TrasladoImporte is not derived from this rate. A base of 200 at 0.5 would be 100, but
    ''' nothing here multiplies them, so both must be set separately.
    ''' </summary>
    Private m_TrasladoTasaoCuota As Double
    Private m_TrasladoImporte As Double
    ''' <summary>
    ''' IvaTraslado and IEPSTraslado are independent, and TrasladoImporte is not computed as their
    ''' sum.
    ''' </summary>
    Private m_IvaTraslado As Double
    Private m_IEPSTraslado As Double
    ''' <summary>
    ''' The Retencion trio works like the Traslado one. With RetencionBase 1000 and
    ''' RetencionTasaoCuota 0.1, RetencionImporte stays 0 until a caller stores 100.
    ''' </summary>
    Private m_RetencionBase As Double
    Private m_RetencionTasaoCuota As Double
    Private m_RetencionImporte As Double

    ''' <summary>
    ''' The _Mon_Doc amounts are stored separately from Subtotal, Descuento, Iva and Total. Setting
    ''' one set leaves the other unchanged, and TipoDeCambio is not applied to either here.
    ''' </summary>
    Private m_SubTotal_Mon_Doc As Double
    ''' <summary>
    ''' Like SubTotal_Mon_Doc, each _Mon_Doc amount starts at 0 and is set only through its own
    ''' property.
    ''' </summary>
    Private m_Descuento_Mon_Doc As Double
    Private m_Iva_Mon_Doc As Double
    Private m_Total_Mon_Doc As Double

    ''' <summary>
    ''' TotalMovimiento and TotalMovimientoMXM are independent values, and neither is computed from
    ''' the other.
    ''' </summary>
    Private m_TotalMovimiento As Double
    Private m_TotalMovimientoMXM As Double
    ''' <summary>
    ''' A Double that starts at 0. Nothing here derives it from Descuento, RetencionImporte or any
    ''' other amount.
    ''' </summary>
    Private m_DeduccionImporteSAT As Double

    Public Property EstatusSAT As String
        Get
            Return m_EstatusSAT
        End Get
        Set(ByVal value As String)
            m_EstatusSAT = value
        End Set
    End Property
    ''' <summary>
    ''' Because this is a String, both Nothing and "" can stand for an empty value.
    ''' String.IsNullOrEmpty treats the two alike.
    ''' </summary>
    Public Property FechaIniSAT As String
        Get
            Return m_FechaIniSAT
        End Get
        Set(ByVal value As String)
            m_FechaIniSAT = value
        End Set
    End Property
    Public Property FechaUltSAT As String
        Get
            Return m_FechaUltSAT
        End Get
        Set(ByVal value As String)
            m_FechaUltSAT = value
        End Set
    End Property
    Public Property Addenda As Boolean
        Get
            Return m_Addenda
        End Get
        Set(ByVal value As Boolean)
            m_Addenda = value
        End Set
    End Property
    ''' <summary>
    ''' Decimal keeps 0.1 + 0.2 exactly equal to 0.3, unlike the Double amounts. Passing MontoPago
    ''' through CDbl can lose that exactness.
    ''' </summary>
    Public Property MontoPago As Decimal
        Get
            Return m_MontoPago
        End Get
        Set(ByVal value As Decimal)
            m_MontoPago = value
        End Set
    End Property
    Public Property FechaCancelacion As Date
        Get
            Return m_FechaCancelacion
        End Get
        Set(ByVal value As Date)
            m_FechaCancelacion = value
        End Set
    End Property
    Public Property FechaCambioEstatus As Date
        Get
            Return m_FechaCambioEstatus
        End Get
        Set(ByVal value As Date)
            m_FechaCambioEstatus = value
        End Set
    End Property
    Public Property LugarExpedicion As String
        Get
            Return _LugarExpedicion
        End Get
        Set(ByVal value As String)
            _LugarExpedicion = value
        End Set
    End Property
    ''' <summary>
    ''' Only a stored flag. Setting it converts no amounts and changes no other property.
    ''' </summary>
    Public Property SeConvirtioMXN As Boolean
        Get
            Return m_SeConvirtioMXN
        End Get
        Set(ByVal value As Boolean)
            m_SeConvirtioMXN = value
        End Set
    End Property
    ''' <summary>
    ''' Named with a lower-case c while DataBaseFieldName.Cantidad is "Cantidad". Visual Basic
    ''' treats the two spellings as one identifier, but a case-sensitive text match of property to
    ''' column misses them.
    ''' </summary>
    Public Property cantidad As Integer
        Get
            Return m_cantidad
        End Get
        Set(ByVal value As Integer)
            m_cantidad = value
        End Set
    End Property
    ''' <summary>
    ''' Its column text "valorUnitario" matches the property name exactly, letter case included.
    ''' </summary>
    Public Property valorUnitario As Double
        Get
            Return m_valorUnitario
        End Get
        Set(ByVal value As Double)
            m_valorUnitario = value
        End Set
    End Property
    Public Property Importe As Double
        Get
            Return m_Importe
        End Get
        Set(ByVal value As Double)
            m_Importe = value
        End Set
    End Property
    Public Property TrasladoTasaoCuota As Double
        Get
            Return m_TrasladoTasaoCuota
        End Get
        Set(ByVal value As Double)
            m_TrasladoTasaoCuota = value
        End Set
    End Property
    Public Property TrasladoImporte As Double
        Get
            Return m_TrasladoImporte
        End Get
        Set(ByVal value As Double)
            m_TrasladoImporte = value
        End Set
    End Property
    Public Property IvaTraslado As Double
        Get
            Return m_IvaTraslado
        End Get
        Set(ByVal value As Double)
            m_IvaTraslado = value
        End Set
    End Property
    Public Property IEPSTraslado As Double
        Get
            Return m_IEPSTraslado
        End Get
        Set(ByVal value As Double)
            m_IEPSTraslado = value
        End Set
    End Property
    Public Property RetencionBase As Double
        Get
            Return m_RetencionBase
        End Get
        Set(ByVal value As Double)
            m_RetencionBase = value
        End Set
    End Property
    Public Property RetencionTasaoCuota As Double
        Get
            Return m_RetencionTasaoCuota
        End Get
        Set(ByVal value As Double)
            m_RetencionTasaoCuota = value
        End Set
    End Property
    Public Property RetencionImporte As Double
        Get
            Return m_RetencionImporte
        End Get
        Set(ByVal value As Double)
            m_RetencionImporte = value
        End Set
    End Property
    ''' <summary>
    ''' "SubTotal_Mon_Doc" still differs from "Subtotal" by its suffix under a case-insensitive
    ''' lookup. So it does not collide the way SubTotal_ECCombustible does.
    ''' </summary>
    Public Property SubTotal_Mon_Doc As Double
        Get
            Return m_SubTotal_Mon_Doc
        End Get
        Set(ByVal value As Double)
            m_SubTotal_Mon_Doc = value
        End Set
    End Property
    Public Property Descuento_Mon_Doc As Double
        Get
            Return m_Descuento_Mon_Doc
        End Get
        Set(ByVal value As Double)
            m_Descuento_Mon_Doc = value
        End Set
    End Property
    Public Property Iva_Mon_Doc As Double
        Get
            Return m_Iva_Mon_Doc
        End Get
        Set(ByVal value As Double)
            m_Iva_Mon_Doc = value
        End Set
    End Property
    Public Property Total_Mon_Doc As Double
        Get
            Return m_Total_Mon_Doc
        End Get
        Set(ByVal value As Double)
            m_Total_Mon_Doc = value
        End Set
    End Property
    Public Property TotalMovimiento As Double
        Get
            Return m_TotalMovimiento
        End Get
        Set(ByVal value As Double)
            m_TotalMovimiento = value
        End Set
    End Property
    Public Property TotalMovimientoMXM As Double
        Get
            Return m_TotalMovimientoMXM
        End Get
        Set(ByVal value As Double)
            m_TotalMovimientoMXM = value
        End Set
    End Property
    Public Property DeduccionImporteSAT As Double
        Get
            Return m_DeduccionImporteSAT
        End Get
        Set(ByVal value As Double)
            m_DeduccionImporteSAT = value
        End Set
    End Property

    ''' <summary>
    ''' The three accepted document origins, with Exist to test a free-text value against them.
    ''' </summary>
    Public Class OrigenDatos
        ''' <summary>
        ''' These are Const, so their text is compiled into callers and a changed value needs those
        ''' callers rebuilt. Exist compares against exactly this text.
        ''' </summary>
        Public Const Facturak As String = "Clientes"
        ''' <summary>
        ''' Exist upper-cases this to "PROVEEDORES" on each call. The constant itself keeps its
        ''' mixed case.
        ''' </summary>
        Public Const ValidaNET As String = "Proveedores"
        ''' <summary>
        ''' The accented ó is part of the match. "Recibos de nómina" passes Exist, but "Recibos de
        ''' Nomina" without the accent returns False.
        ''' </summary>
        Public Const ReciboNET As String = "Recibos de Nómina"
        ''' <summary>
        ''' Returns True only for the three OrigenDatos constants, ignoring letter case. Spaces are
        ''' not trimmed, so " Clientes" returns False. The order of the Case branches does not
        ''' matter because every match returns True.
        ''' </summary>
        Public Shared Function Exist(ByVal Origen As String) As Boolean
            ' Origen must not be Nothing, because calling ToUpper on it throws a
            ' NullReferenceException before any Case is tried. Both sides are upper-cased with the
            ' current culture, so "clientes", "CLIENTES" and "Clientes" all match.
            Select Case Origen.ToUpper
                ' The Case expressions are evaluated in order at run time, each calling ToUpper on
                ' its constant, until one equals the upper-cased input. For "proveedores" the
                ' first two fail and the third matches.
                Case CLS_gMaestraInfo.OrigenDatos.Facturak.ToUpper
                    Return True
                Case CLS_gMaestraInfo.OrigenDatos.ReciboNET.ToUpper
                    Return True
                Case CLS_gMaestraInfo.OrigenDatos.ValidaNET.ToUpper
                    Return True
                Case Else
                    ' Reached for "" and for any other text, such as "Cliente", so an empty origin
                    ' reads as not existing.
                    Return False
            End Select
        End Function
    End Class
    ''' <summary>
    ''' A String, so an order number keeps leading zeros and any letters. Its column text is
    ''' "numOrden".
    ''' </summary>
    Private _numOrden As String
    ''' <summary>
    ''' Observaciones1 to Observaciones10 are ten independent strings. Nothing here joins them or
    ''' gives their numbering any meaning beyond the column each one maps to.
    ''' </summary>
    Private _Observaciones1 As String
    Private _Observaciones2 As String
    Private _Observaciones3 As String
    Private _Observaciones4 As String
    Private _Observaciones5 As String
    Private _Observaciones6 As String
    Private _Observaciones7 As String
    Private _Observaciones8 As String
    Private _Observaciones9 As String
    Private _Observaciones10 As String
    ''' <summary>
    ''' ExtraNumerico1 to ExtraNumerico10 are String. Nothing here checks that they hold a number,
    ''' and their unset value is Nothing.
    ''' </summary>
    Private _ExtraNumerico1 As String
    Private _ExtraNumerico2 As String
    Private _ExtraNumerico3 As String
    Private _ExtraNumerico4 As String
    Private _ExtraNumerico5 As String
    Private _ExtraNumerico6 As String
    Private _ExtraNumerico7 As String
    Private _ExtraNumerico8 As String
    Private _ExtraNumerico9 As String
    Private _ExtraNumerico10 As String
    ''' <summary>
    ''' ClaveProdServ and noIdentificacion are separate strings with no format check, and neither is
    ''' derived from Descripcion.
    ''' </summary>
    Private _ClaveProdServ As String
    Private _noIdentificacion As String
    Private _Descripcion As String
    ''' <summary>
    ''' unidad and ClaveUnidad are stored separately. Setting ClaveUnidad does not fill unidad, and
    ''' the reverse also holds.
    ''' </summary>
    Private _unidad As String
    Private _ClaveUnidad As String

    Public Property numOrden As String
        Get
            Return _numOrden
        End Get
        Set(ByVal value As String)
            _numOrden = value
        End Set
    End Property
    Public Property Observaciones1 As String
        Get
            Return _Observaciones1
        End Get
        Set(ByVal value As String)
            _Observaciones1 = value
        End Set
    End Property
    Public Property Observaciones2 As String
        Get
            Return _Observaciones2
        End Get
        Set(ByVal value As String)
            _Observaciones2 = value
        End Set
    End Property
    Public Property Observaciones3 As String
        Get
            Return _Observaciones3
        End Get
        Set(ByVal value As String)
            _Observaciones3 = value
        End Set
    End Property
    Public Property Observaciones4 As String
        Get
            Return _Observaciones4
        End Get
        Set(ByVal value As String)
            _Observaciones4 = value
        End Set
    End Property
    Public Property Observaciones5 As String
        Get
            Return _Observaciones5
        End Get
        Set(ByVal value As String)
            _Observaciones5 = value
        End Set
    End Property
    Public Property Observaciones6 As String
        Get
            Return _Observaciones6
        End Get
        Set(ByVal value As String)
            _Observaciones6 = value
        End Set
    End Property
    Public Property Observaciones7 As String
        Get
            Return _Observaciones7
        End Get
        Set(ByVal value As String)
            _Observaciones7 = value
        End Set
    End Property
    Public Property Observaciones8 As String
        Get
            Return _Observaciones8
        End Get
        Set(ByVal value As String)
            _Observaciones8 = value
        End Set
    End Property
    Public Property Observaciones9 As String
        Get
            Return _Observaciones9
        End Get
        Set(ByVal value As String)
            _Observaciones9 = value
        End Set
    End Property
    Public Property Observaciones10 As String
        Get
            Return _Observaciones10
        End Get
        Set(ByVal value As String)
            _Observaciones10 = value
        End Set
    End Property
    ''' <summary>
    ''' To use this as a number, parse it with Double.TryParse. The current culture decides the
    ''' decimal separator, so "1,5" and "1.5" can give different results on different machines.
    ''' </summary>
    Public Property ExtraNumerico1 As String
        Get
            Return _ExtraNumerico1
        End Get
        Set(ByVal value As String)
            _ExtraNumerico1 = value
        End Set
    End Property
    Public Property ExtraNumerico2 As String
        Get
            Return _ExtraNumerico2
        End Get
        Set(ByVal value As String)
            _ExtraNumerico2 = value
        End Set
    End Property
    Public Property ExtraNumerico3 As String
        Get
            Return _ExtraNumerico3
        End Get
        Set(ByVal value As String)
            _ExtraNumerico3 = value
        End Set
    End Property
    Public Property ExtraNumerico4 As String
        Get
            Return _ExtraNumerico4
        End Get
        Set(ByVal value As String)
            _ExtraNumerico4 = value
        End Set
    End Property
    Public Property ExtraNumerico5 As String
        Get
            Return _ExtraNumerico5
        End Get
        Set(ByVal value As String)
            _ExtraNumerico5 = value
        End Set
    End Property
    Public Property ExtraNumerico6 As String
        Get
            Return _ExtraNumerico6
        End Get
        Set(ByVal value As String)
            _ExtraNumerico6 = value
        End Set
    End Property
    Public Property ExtraNumerico7 As String
        Get
            Return _ExtraNumerico7
        End Get
        Set(ByVal value As String)
            _ExtraNumerico7 = value
        End Set
    End Property
    Public Property ExtraNumerico8 As String
        Get
            Return _ExtraNumerico8
        End Get
        Set(ByVal value As String)
            _ExtraNumerico8 = value
        End Set
    End Property
    Public Property ExtraNumerico9 As String
        Get
            Return _ExtraNumerico9
        End Get
        Set(ByVal value As String)
            _ExtraNumerico9 = value
        End Set
    End Property
    Public Property ExtraNumerico10 As String
        Get
            Return _ExtraNumerico10
        End Get
        Set(ByVal value As String)
            _ExtraNumerico10 = value
        End Set
    End Property
    Public Property ClaveProdServ As String
        Get
            Return _ClaveProdServ
        End Get
        Set(ByVal value As String)
            _ClaveProdServ = value
        End Set
    End Property
    Public Property noIdentificacion As String
        Get
            Return _noIdentificacion
        End Get
        Set(ByVal value As String)
            _noIdentificacion = value
        End Set
    End Property
    Public Property Descripcion As String
        Get
            Return _Descripcion
        End Get
        Set(ByVal value As String)
            _Descripcion = value
        End Set
    End Property
    ''' <summary>
    ''' A lower-case name like cantidad. Its column text "unidad" is lower-case too, so a
    ''' case-sensitive match finds it.
    ''' </summary>
    Public Property unidad As String
        Get
            Return _unidad
        End Get
        Set(ByVal value As String)
            _unidad = value
        End Set
    End Property
    Public Property ClaveUnidad As String
        Get
            Return _ClaveUnidad
        End Get
        Set(ByVal value As String)
            _ClaveUnidad = value
        End Set
    End Property

    ''' <summary>
    ''' Column names for the persisted properties. They are Const, so each value is compiled into
    ''' every caller. Changing one means rebuilding every assembly that uses it.
    ''' </summary>
    Public Class DataBaseFieldName
        ''' <summary>
        ''' The column for Id is "Num_Doc", not "Id". Other entries also differ from their property
        ''' names: Año is "Anio", TipoDeCambio is "TipoCambio" and FechaUltSAT is
        ''' "FechaActualizacionSAT". Always take a column name from here rather than deriving it
        ''' from the property name.
        ''' </summary>
        Public Const Id As String = "Num_Doc"
        ''' <summary>
        ''' Most constants here hold the same text as their own name. The differing ones are those
        ''' listed on Id, plus XML.
        ''' </summary>
        Public Const IdPDF As String = "IdPDF"
        Public Const AgrupacionId As String = "AgrupacionId"
        Public Const Año As String = "Anio"
        Public Const Mes As String = "Mes"
        Public Const Cancelado As String = "Cancelado"
        Public Const FechaTimbrado As String = "FechaTimbrado"
        Public Const FechaFacturacion As String = "FechaFacturacion"
        Public Const Origen As String = "Origen"
        Public Const uuid As String = "UUID"
        Public Const Serie As String = "Serie"
        Public Const Folio As String = "Folio"
        Public Const RFCEmisor As String = "RFCEmisor"
        Public Const RFCReceptor As String = "RFCReceptor"
        Public Const RazonSocialEmisor As String = "RazonSocialEmisor"
        Public Const RazonSocialReceptor As String = "RazonSocialReceptor"

        Public Const Subtotal As String = "Subtotal"
        Public Const Iva As String = "Iva"
        Public Const Total As String = "Total"
        ''' <summary>
        ''' "Xml" differs from the constant name XML only in letter case. A case-sensitive lookup by
        ''' constant name fails for it.
        ''' </summary>
        Public Const XML As String = "Xml"

        Public Const TipoComprobante As String = "TipoComprobante"
        Public Const Moneda As String = "Moneda"
        Public Const TipoDeCambio As String = "TipoCambio"
        Public Const Informacion As String = "Informacion"
        Public Const IsValid As String = "IsValid"
        Public Const ClaveNomina As String = "ClaveNomina"
        Public Const TipoNomina As String = "TipoNomina"
        Public Const PeriodicidadPago As String = "PeriodicidadPago"
        Public Const FechaPago As String = "FechaPago"
        Public Const PolizaGenerada As String = "PolizaGenerada"
        Public Const FechaGeneracionPoliza As String = "FechaGeneracionPoliza"
        Public Const CanceladoContabilizado As String = "CanceladoContabilizado"
        Public Const AcuseCancelado As String = "AcuseCancelado"
        Public Const Descuento As String = "Descuento"
        Public Const ISHPorcentaje As String = "ISHPorcentaje"
        Public Const ISHImporte As String = "ISHImporte"
        Public Const Sucursal As String = "Sucursal"
        ''' <summary>
        ''' FieldNames.Version and FieldNames.VersionCFDI both return this constant, so renaming
        ''' this column changes both.
        ''' </summary>
        Public Const Version As String = "Version"
        Public Const FormaDePago As String = "FormaDePago"
        Public Const MetodoDePago As String = "MetodoDePago"
        Public Const EstatusSAT As String = "EstatusSAT"
        Public Const FechaIniSAT As String = "FechaIniSAT"
        Public Const FechaUltSAT As String = "FechaActualizacionSAT"
        ''' <summary>
        ''' Addenda has a constant here but no matching property in FieldNames, so code that needs
        ''' its column reads DataBaseFieldName.Addenda directly.
        ''' </summary>
        Public Const Addenda As String = "Addenda"
        Public Const MontoPago As String = "MontoPago"
        Public Const FechaCancelacion As String = "FechaCancelacion"
        Public Const FechaCambioEstatus As String = "FechaCambioEstatus"
        Public Const LugarExpedicion As String = "LugarExpedicion"
        Public Const DeduccionImporteSAT As String = "DeduccionImporteSAT"
        ''' <summary>
        ''' The column texts keep the same lower-case start as the property names numOrden,
        ''' noIdentificacion, valorUnitario and unidad.
        ''' </summary>
        Public Const numOrden As String = "numOrden"
        Public Const Observaciones1 As String = "Observaciones1"
        Public Const Observaciones2 As String = "Observaciones2"
        Public Const Observaciones3 As String = "Observaciones3"
        Public Const Observaciones4 As String = "Observaciones4"
        Public Const Observaciones5 As String = "Observaciones5"
        Public Const Observaciones6 As String = "Observaciones6"
        Public Const Observaciones7 As String = "Observaciones7"
        Public Const Observaciones8 As String = "Observaciones8"
        Public Const Observaciones9 As String = "Observaciones9"
        Public Const Observaciones10 As String = "Observaciones10"
        Public Const ExtraNumerico1 As String = "ExtraNumerico1"
        Public Const ExtraNumerico2 As String = "ExtraNumerico2"
        Public Const ExtraNumerico3 As String = "ExtraNumerico3"
        Public Const ExtraNumerico4 As String = "ExtraNumerico4"
        Public Const ExtraNumerico5 As String = "ExtraNumerico5"
        Public Const ExtraNumerico6 As String = "ExtraNumerico6"
        Public Const ExtraNumerico7 As String = "ExtraNumerico7"
        Public Const ExtraNumerico8 As String = "ExtraNumerico8"
        Public Const ExtraNumerico9 As String = "ExtraNumerico9"
        Public Const ExtraNumerico10 As String = "ExtraNumerico10"
        Public Const ClaveProdServ As String = "ClaveProdServ"
        Public Const noIdentificacion As String = "noIdentificacion"
        Public Const Descripcion As String = "Descripcion"
        ''' <summary>
        ''' The constant is Cantidad while the property is cantidad. Both hold or read the text
        ''' "Cantidad".
        ''' </summary>
        Public Const Cantidad As String = "Cantidad"
        Public Const valorUnitario As String = "valorUnitario"
        Public Const Importe As String = "Importe"
        Public Const TrasladoTasaoCuota As String = "TrasladoTasaoCuota"
        Public Const TrasladoImporte As String = "TrasladoImporte"
        Public Const IvaTraslado As String = "IvaTraslado"
        Public Const IEPSTraslado As String = "IEPSTraslado"
        Public Const RetencionBase As String = "RetencionBase"
        Public Const RetencionTasaoCuota As String = "RetencionTasaoCuota"
        Public Const RetencionImporte As String = "RetencionImporte"
        Public Const unidad As String = "unidad"
        Public Const ClaveUnidad As String = "ClaveUnidad"

        ''' <summary>
        ''' Descuento_Mon_Doc is listed after Total_Mon_Doc. The order of these constants carries no
        ''' meaning, since each is read by name.
        ''' </summary>
        Public Const SubTotal_Mon_Doc As String = "SubTotal_Mon_Doc"
        Public Const Iva_Mon_Doc As String = "Iva_Mon_Doc"
        Public Const Total_Mon_Doc As String = "Total_Mon_Doc"
        Public Const Descuento_Mon_Doc As String = "Descuento_Mon_Doc"

        Public Const TotalMovimiento As String = "TotalMovimiento"
        Public Const TotalMovimientoMXM As String = "TotalMovimientoMXM"

        ''' <summary>
        ''' These three use the same column text as uuid, Subtotal and Total. "SubTotal" differs
        ''' from "Subtotal" only by letter case. A case-insensitive column lookup therefore cannot
        ''' tell the two sets apart.
        ''' </summary>
        Public Const UUID_ECCombustible As String = "UUID"
        ''' <summary>
        ''' These two column texts drop the _ECCombustible suffix, so "TipoOperacion" and
        ''' "NumeroDeCuenta" are the names looked up.
        ''' </summary>
        Public Const TipoOperacion_ECCombustible As String = "TipoOperacion"
        Public Const NumeroDeCuenta_ECCombustible As String = "NumeroDeCuenta"
        Public Const SubTotal_ECCombustible As String = "SubTotal"
        Public Const Total_ECCombustible As String = "Total"

        ''' <summary>
        ''' The RET_* constants and Descuento_MXN hold exactly their own names as text, upper case
        ''' included.
        ''' </summary>
        Public Const RET_ISR_ORIGINAL As String = "RET_ISR_ORIGINAL"
        Public Const RET_IVA_ORIGINAL As String = "RET_IVA_ORIGINAL"
        Public Const RET_ISR_MXM As String = "RET_ISR_MXM"
        Public Const RET_IVA_MXM As String = "RET_IVA_MXM"
        Public Const RET_IEPS_MXM As String = "RET_IEPS_MXM"
        Public Const Descuento_MXN As String = "Descuento_MXN"
    End Class

    ''' <summary>
    ''' Exposes each DataBaseFieldName constant through an Overridable read-only property. A derived
    ''' class can override a single property to use a different column for one field and inherit the
    ''' rest.
    ''' </summary>
    Public Class FieldNames
        Private m_EstatusSAT As String
        Private m_FechaIniSAT As String
        Private m_FechaUltSAT As String
        Private m_FechaPago As Date
        Private m_informacion As String
        Private m_RazonSocialReceptor As String
        Private m_TipoDeCambio As Double
        Private m_CanceladoContabilizado As Boolean
        Private m_LugarExpedicion As String

        Private m_numOrden As String
        Private m_Observaciones1 As String
        Private m_Observaciones2 As String
        Private m_Observaciones3 As String
        Private m_Observaciones4 As String
        Private m_Observaciones5 As String
        Private m_Observaciones6 As String
        Private m_Observaciones7 As String
        Private m_Observaciones8 As String
        Private m_Observaciones9 As String
        Private m_Observaciones10 As String
        Private m_ExtraNumerico1 As String
        Private m_ExtraNumerico2 As String
        Private m_ExtraNumerico3 As String
        Private m_ExtraNumerico4 As String
        Private m_ExtraNumerico5 As String
        Private m_ExtraNumerico6 As String
        Private m_ExtraNumerico7 As String
        Private m_ExtraNumerico8 As String
        Private m_ExtraNumerico9 As String
        Private m_ExtraNumerico10 As String
        Private m_ClaveProdServ As String
        Private m_noIdentificacion As String
        Private m_Descripcion As String
        Private m_Cantidad As String
        Private m_valorUnitario As String
        Private m_Importe As String
        Private m_TrasladoTasaoCuota As String
        Private m_TrasladoImporte As String
        Private m_IvaTraslado As String
        Private m_IEPSTraslado As String
        Private m_RetencionBase As String
        Private m_RetencionTasaoCuota As String
        Private m_RetencionImporte As String
        Private m_unidad As String
        Private m_ClaveUnidad As String

        ''' <summary>
        ''' These are instance properties, not Shared, so a FieldNames object is needed. Whichever
        ''' subclass instance a caller passes decides the column text returned for any overridden
        ''' field.
        ''' </summary>
        Public Overridable ReadOnly Property ID As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Id
            End Get
        End Property
        Public Overridable ReadOnly Property EstatusSAT As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.EstatusSAT
            End Get
        End Property
        Public Overridable ReadOnly Property FechaIniSAT As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.FechaIniSAT
            End Get
        End Property
        ''' <summary>
        ''' Returns "FechaActualizacionSAT", a name that does not match the property.
        ''' </summary>
        Public Overridable ReadOnly Property FechaUltSAT As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.FechaUltSAT
            End Get
        End Property
        Public Overridable ReadOnly Property FechaPago As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.FechaPago
            End Get
        End Property
        Public Overridable ReadOnly Property FechaFacturacion As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.FechaFacturacion
            End Get
        End Property
        Public Overridable ReadOnly Property PeriodicidadPago As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.PeriodicidadPago
            End Get
        End Property
        Public Overridable ReadOnly Property TipoNomina As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.TipoNomina
            End Get
        End Property
        Public Overridable ReadOnly Property IsValid As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.IsValid
            End Get
        End Property
        Public Overridable ReadOnly Property Cancelado As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Cancelado
            End Get
        End Property
        Public Overridable ReadOnly Property AcuseCancelado As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.AcuseCancelado
            End Get
        End Property
        Public Overridable ReadOnly Property Moneda As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Moneda
            End Get
        End Property
        Public Overridable ReadOnly Property Informacion As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Informacion
            End Get
        End Property
        Public Overridable ReadOnly Property Año As String
            Get
                ' Returns "Anio", which is spelled without the ñ used in the property name.
                Return CLS_gMaestraInfo.DataBaseFieldName.Año
            End Get
        End Property
        Public Overridable ReadOnly Property Mes As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Mes
            End Get
        End Property
        Public Overridable ReadOnly Property AgrupacionId As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.AgrupacionId
            End Get
        End Property
        Public Overridable ReadOnly Property TipoComprobante As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.TipoComprobante
            End Get
        End Property
        Public Overridable ReadOnly Property FechaTimbrado As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.FechaTimbrado
            End Get
        End Property
        Public Overridable ReadOnly Property Origen As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Origen
            End Get
        End Property
        ''' <summary>
        ''' Returns "UUID", the same text UUID_ECCombustible returns, so both properties address one
        ''' column.
        ''' </summary>
        Public Overridable ReadOnly Property uuid As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.uuid
            End Get
        End Property
        Public Overridable ReadOnly Property Serie As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Serie
            End Get
        End Property
        Public Overridable ReadOnly Property Folio As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Folio
            End Get
        End Property
        Public Overridable ReadOnly Property RFCEmisor As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.RFCEmisor
            End Get
        End Property
        Public Overridable ReadOnly Property RFCReceptor As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.RFCReceptor
            End Get
        End Property
        Public Overridable ReadOnly Property RazonSocialEmisor As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.RazonSocialEmisor
            End Get
        End Property
        Public Overridable ReadOnly Property RazonSocialReceptor As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.RazonSocialReceptor
            End Get
        End Property
        Public Overridable ReadOnly Property Subtotal As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Subtotal
            End Get
        End Property
        Public Overridable ReadOnly Property Descuento As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Descuento
            End Get
        End Property
        Public Overridable ReadOnly Property Iva As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Iva
            End Get
        End Property
        Public Overridable ReadOnly Property Total As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Total
            End Get
        End Property
        ''' <summary>
        ''' Returns "Xml", not "XML".
        ''' </summary>
        Public Overridable ReadOnly Property XML As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.XML
            End Get
        End Property
        Public Overridable ReadOnly Property IdPDF As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.IdPDF
            End Get
        End Property
        ''' <summary>
        ''' Returns "TipoCambio", a name that does not match the property.
        ''' </summary>
        Public Overridable ReadOnly Property TipoDeCambio As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.TipoDeCambio
            End Get
        End Property
        Public Overridable ReadOnly Property ClaveNomina As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.ClaveNomina
            End Get
        End Property

        Public Overridable ReadOnly Property PolizaGenerada As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.PolizaGenerada
            End Get
        End Property
        Public Overridable ReadOnly Property FechaGeneracionPoliza As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.FechaGeneracionPoliza
            End Get
        End Property
        Public Overridable ReadOnly Property CanceladoContabilizado As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.CanceladoContabilizado
            End Get
        End Property

        Public Overridable ReadOnly Property ISHPorcentaje As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.ISHPorcentaje
            End Get
        End Property

        Public Overridable ReadOnly Property ISHImporte As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.ISHImporte
            End Get
        End Property

        Public Overridable ReadOnly Property Sucursal As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Sucursal
            End Get
        End Property

        ''' <summary>
        ''' Returns the same column as Version, since DataBaseFieldName has no separate VersionCFDI
        ''' constant.
        ''' </summary>
        Public Overridable ReadOnly Property VersionCFDI As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Version
            End Get
        End Property
        ''' <summary>
        ''' Returns the same constant as VersionCFDI, so overriding only one of the two lets them
        ''' return different columns.
        ''' </summary>
        Public Overridable ReadOnly Property Version As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Version
            End Get
        End Property

        Public Overridable ReadOnly Property FormaDePago As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.FormaDePago
            End Get
        End Property

        Public Overridable ReadOnly Property MetodoDePago As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.MetodoDePago
            End Get
        End Property

        Public Overridable ReadOnly Property MontoPago As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.MontoPago
            End Get
        End Property
        Public Overridable ReadOnly Property FechaCancelacion As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.FechaCancelacion
            End Get
        End Property
        Public Overridable ReadOnly Property FechaCambioEstatus As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.FechaCambioEstatus
            End Get
        End Property

        Public Overridable ReadOnly Property LugarExpedicion As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.LugarExpedicion
            End Get
        End Property

        Public Overridable ReadOnly Property DeduccionImporteSAT As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.DeduccionImporteSAT
            End Get
        End Property
        Public Overridable ReadOnly Property numOrden As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.numOrden
            End Get
        End Property
        Public Overridable ReadOnly Property Observaciones1 As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Observaciones1
            End Get
        End Property
        Public Overridable ReadOnly Property Observaciones2 As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Observaciones2
            End Get
        End Property

        Public Overridable ReadOnly Property Observaciones3 As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Observaciones3
            End Get
        End Property
        Public Overridable ReadOnly Property Observaciones4 As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Observaciones4
            End Get
        End Property
        Public Overridable ReadOnly Property Observaciones5 As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Observaciones5
            End Get
        End Property
        Public Overridable ReadOnly Property Observaciones6 As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Observaciones6
            End Get
        End Property
        Public Overridable ReadOnly Property Observaciones7 As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Observaciones7
            End Get
        End Property
        Public Overridable ReadOnly Property Observaciones8 As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Observaciones8
            End Get
        End Property
        Public Overridable ReadOnly Property Observaciones9 As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Observaciones9
            End Get
        End Property
        Public Overridable ReadOnly Property Observaciones10 As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Observaciones10
            End Get
        End Property

        Public Overridable ReadOnly Property ExtraNumerico1 As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.ExtraNumerico1
            End Get
        End Property
        Public Overridable ReadOnly Property ExtraNumerico2 As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.ExtraNumerico2
            End Get
        End Property
        Public Overridable ReadOnly Property ExtraNumerico3 As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.ExtraNumerico3
            End Get
        End Property
        Public Overridable ReadOnly Property ExtraNumerico4 As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.ExtraNumerico4
            End Get
        End Property
        Public Overridable ReadOnly Property ExtraNumerico5 As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.ExtraNumerico5
            End Get
        End Property
        Public Overridable ReadOnly Property ExtraNumerico6 As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.ExtraNumerico6
            End Get
        End Property
        Public Overridable ReadOnly Property ExtraNumerico7 As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.ExtraNumerico7
            End Get
        End Property
        Public Overridable ReadOnly Property ExtraNumerico8 As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.ExtraNumerico8
            End Get
        End Property
        Public Overridable ReadOnly Property ExtraNumerico9 As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.ExtraNumerico9
            End Get
        End Property
        Public Overridable ReadOnly Property ExtraNumerico10 As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.ExtraNumerico10
            End Get
        End Property

        Public Overridable ReadOnly Property ClaveProdServ As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.ClaveProdServ
            End Get
        End Property
        Public Overridable ReadOnly Property noIdentificacion As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.noIdentificacion
            End Get
        End Property
        Public Overridable ReadOnly Property Descripcion As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Descripcion
            End Get
        End Property

        ''' <summary>
        ''' Returns "Cantidad" for the property spelled cantidad in the outer class.
        ''' </summary>
        Public Overridable ReadOnly Property Cantidad As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Cantidad
            End Get
        End Property
        Public Overridable ReadOnly Property valorUnitario As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.valorUnitario
            End Get
        End Property
        Public Overridable ReadOnly Property Importe As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Importe
            End Get
        End Property
        Public Overridable ReadOnly Property TrasladoTasaoCuota As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.TrasladoTasaoCuota
            End Get
        End Property
        Public Overridable ReadOnly Property TrasladoImporte As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.TrasladoImporte
            End Get
        End Property
        Public Overridable ReadOnly Property IvaTraslado As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.IvaTraslado
            End Get
        End Property
        Public Overridable ReadOnly Property IEPSTraslado As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.IEPSTraslado
            End Get
        End Property
        Public Overridable ReadOnly Property RetencionBase As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.RetencionBase
            End Get
        End Property
        Public Overridable ReadOnly Property RetencionTasaoCuota As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.RetencionTasaoCuota
            End Get
        End Property
        Public Overridable ReadOnly Property RetencionImporte As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.RetencionImporte
            End Get
        End Property
        Public Overridable ReadOnly Property unidad As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.unidad
            End Get
        End Property
        Public Overridable ReadOnly Property ClaveUnidad As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.ClaveUnidad
            End Get
        End Property

        ''' <summary>
        ''' Each _Mon_Doc property returns a column separate from the matching plain one:
        ''' "SubTotal_Mon_Doc" is not "Subtotal".
        ''' </summary>
        Public Overridable ReadOnly Property SubTotal_Mon_Doc As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.SubTotal_Mon_Doc
            End Get
        End Property

        Public Overridable ReadOnly Property Iva_Mon_Doc As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Iva_Mon_Doc
            End Get
        End Property
        Public Overridable ReadOnly Property Total_Mon_Doc As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Total_Mon_Doc
            End Get
        End Property
        Public Overridable ReadOnly Property Descuento_Mon_Doc As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Descuento_Mon_Doc
            End Get
        End Property

        Public Overridable ReadOnly Property TotalMovimiento As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.TotalMovimiento
            End Get
        End Property
        Public Overridable ReadOnly Property TotalMovimientoMXM As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.TotalMovimientoMXM
            End Get
        End Property

        Public Overridable ReadOnly Property UUID_ECCombustible As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.UUID_ECCombustible
            End Get
        End Property
        Public Overridable ReadOnly Property TipoOperacion_ECCombustible As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.TipoOperacion_ECCombustible
            End Get
        End Property
        Public Overridable ReadOnly Property NumeroDeCuenta_ECCombustible As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.NumeroDeCuenta_ECCombustible
            End Get
        End Property
        ''' <summary>
        ''' Returns "SubTotal", which differs from Subtotal's column only in the letter T.
        ''' </summary>
        Public Overridable ReadOnly Property SubTotal_ECCombustible As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.SubTotal_ECCombustible
            End Get
        End Property
        Public Overridable ReadOnly Property Total_ECCombustible As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Total_ECCombustible
            End Get
        End Property

        ''' <summary>
        ''' Each RET_* property returns its constant unchanged. Overriding one affects no other
        ''' RET_* column.
        ''' </summary>
        Public Overridable ReadOnly Property RET_ISR_ORIGINAL As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.RET_ISR_ORIGINAL
            End Get
        End Property
        Public Overridable ReadOnly Property RET_IVA_ORIGINAL As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.RET_IVA_ORIGINAL
            End Get
        End Property
        Public Overridable ReadOnly Property RET_ISR_MXM As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.RET_ISR_MXM
            End Get
        End Property
        Public Overridable ReadOnly Property RET_IVA_MXM As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.RET_IVA_MXM
            End Get
        End Property
        Public Overridable ReadOnly Property RET_IEPS_MXM As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.RET_IEPS_MXM
            End Get
        End Property
        ''' <summary>
        ''' This is a separate column from Descuento and Descuento_Mon_Doc.
        ''' </summary>
        Public Overridable ReadOnly Property Descuento_MXN As String
            Get
                Return CLS_gMaestraInfo.DataBaseFieldName.Descuento_MXN
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Members take the values 0, 1 and 2 in declaration order. If the numeric value is stored or
    ''' compared anywhere, adding or reordering members changes what existing values mean.
    ''' </summary>
    Public Enum FuncionesFenreVik
        ''' <summary>
        ''' ToString on a member gives its name, for example "UFN_GENERAR_REPORTE_PROVEEDOR".
        ''' Renaming a member therefore changes any text produced that way.
        ''' </summary>
        UFN_GENERAR_REPORTE_PROVEEDOR
        UFN_GENERAR_REPORTE_ACREEDOR
        UFN_GENERAR_REPORTE
    End Enum
    ''' <summary>
    ''' Values follow declaration order starting at 0, so reordering changes them.
    ''' </summary>
    Public Enum PaquetesFenreVik
        ''' <summary>
        ''' CInt(PaquetesFenreVik.PRVD_AUDITANET_CFDI) is 1, and ToString gives
        ''' "PRVD_AUDITANET_CFDI".
        ''' </summary>
        FACTELECI_AUDITANET_CFDI
        PRVD_AUDITANET_CFDI
    End Enum
    ''' <summary>
    ''' Values follow declaration order starting at 0, so reordering changes them.
    ''' </summary>
    Public Enum TipoComprobanteFenreVik
        ''' <summary>
        ''' CInt(TipoComprobanteFenreVik.CLIENTE) is 2, and its ToString is "CLIENTE". The String
        ''' property TipoComprobante would store that text only if a caller assigns it.
        ''' </summary>
        PROVEEDOR
        ACREEDOR
        CLIENTE
    End Enum

    ''' <summary>
    ''' Like VersionCFDI, these two backing stores are private auto-implemented properties rather
    ''' than fields.
    ''' </summary>
    Private Property m_UUID_ECCombustible As String
    ''' <summary>
    ''' Stored separately from uuid even though both map to the column "UUID". Setting one leaves
    ''' the other as it was.
    ''' </summary>
    Public Property UUID_ECCombustible As String
        Get
            Return m_UUID_ECCombustible
        End Get
        Set(value As String)
            m_UUID_ECCombustible = value
        End Set
    End Property
    ''' <summary>
    ''' Free text with no check. Its column text is "TipoOperacion".
    ''' </summary>
    Private Property m_TipoOperacion_ECCombustible As String
    Public Property TipoOperacion_ECCombustible As String
        Get
            Return m_TipoOperacion_ECCombustible
        End Get
        Set(value As String)
            m_TipoOperacion_ECCombustible = value
        End Set
    End Property
    ''' <summary>
    ''' A plain field, unlike the two auto-implemented backing properties above it, so it does not
    ''' show up when reflecting over non-public properties.
    ''' </summary>
    Private m_NumeroDeCuenta_ECCombustible As String
    Public Property NumeroDeCuenta_ECCombustible As String
        Get
            Return m_NumeroDeCuenta_ECCombustible
        End Get
        Set(value As String)
            m_NumeroDeCuenta_ECCombustible = value
        End Set
    End Property
    Private m_SubTotal_ECCombustible As Double
    ''' <summary>
    ''' Independent of Subtotal and SubTotal_Mon_Doc. Nothing here copies a value between the three.
    ''' </summary>
    Public Property SubTotal_ECCombustible As Double
        Get
            Return m_SubTotal_ECCombustible
        End Get
        Set(value As Double)
            m_SubTotal_ECCombustible = value
        End Set
    End Property
    Private m_Total_ECCombustible As Double
    ''' <summary>
    ''' Independent of Total and Total_Mon_Doc, and 0 until set.
    ''' </summary>
    Public Property Total_ECCombustible As Double
        Get
            Return m_Total_ECCombustible
        End Get
        Set(value As Double)
            m_Total_ECCombustible = value
        End Set
    End Property
    ''' <summary>
    ''' The RET_*_ORIGINAL and RET_*_MXM values and Descuento_MXN are stored as given. None of them
    ''' is derived here from RetencionImporte, Descuento or each other.
    ''' </summary>
    Private m_RET_ISR_ORIGINAL As Double
    Private m_RET_IVA_MXM As Double
    Private m_RET_ISR_MXM As Double
    Private m_RET_IVA_ORIGINAL As Double
    Private m_RET_IEPS_MXM As Double
    Private m_Descuento_MXN As Double

    ''' <summary>
    ''' RET_ISR_ORIGINAL and RET_ISR_MXM are separate values. Nothing here converts one into the
    ''' other with TipoDeCambio or checks that they agree.
    ''' </summary>
    Public Property RET_ISR_ORIGINAL As Double
        Get
            Return m_RET_ISR_ORIGINAL
        End Get
        Set(value As Double)
            m_RET_ISR_ORIGINAL = value
        End Set
    End Property
    Public Property RET_IVA_MXM As Double
        Get
            Return m_RET_IVA_MXM
        End Get
        Set(value As Double)
            m_RET_IVA_MXM = value
        End Set
    End Property
    Public Property RET_ISR_MXM As Double
        Get
            Return m_RET_ISR_MXM
        End Get
        Set(value As Double)
            m_RET_ISR_MXM = value
        End Set
    End Property
    ''' <summary>
    ''' Like RET_ISR_ORIGINAL, starts at 0 and changes only through this setter.
    ''' </summary>
    Public Property RET_IVA_ORIGINAL As Double
        Get
            Return m_RET_IVA_ORIGINAL
        End Get
        Set(value As Double)
            m_RET_IVA_ORIGINAL = value
        End Set
    End Property
    ''' <summary>
    ''' No RET_IEPS_ORIGINAL counterpart is declared in this class; only the _MXM value of this kind
    ''' is stored.
    ''' </summary>
    Public Property RET_IEPS_MXM As Double
        Get
            Return m_RET_IEPS_MXM
        End Get
        Set(value As Double)
            m_RET_IEPS_MXM = value
        End Set
    End Property
    ''' <summary>
    ''' A Double like Descuento and Descuento_Mon_Doc, but kept apart from both. Setting it changes
    ''' neither.
    ''' </summary>
    Public Property Descuento_MXN As Double
        Get
            Return m_Descuento_MXN
        End Get
        Set(value As Double)
            m_Descuento_MXN = value
        End Set
    End Property
End Class
End Namespace
