Namespace EntityObjects
    ''' <summary>
    ''' One payroll receipt row of the gRecibos book (Nomina complement data of a CFDI).
    ''' </summary>
    Public Class CLS_ReciboInfo
        ''' <summary>
        ''' Id is written to the NUM_DOC column given by FieldNames.Id, not to a column named Id.
        ''' </summary>
        Public Property Id As Integer
        ''' <summary>
        ''' ComprobanteId and ComprobanteBookId are plain integers with no CLS_ComprobanteInfo
        ''' reference. The link to the CFDI header is kept only by matching these values.
        ''' </summary>
        Public Property ComprobanteId As Integer
        Public Property ComprobanteBookId As Integer
        Public Property IdBitacora As Integer
        Public Property IdOperation As Integer
        ''' <summary>
        ''' Sucursal is an Integer here, but CLS_ComprobanteInfo.Sucursal and
        ''' CLS_UserSucursalInfo.Sucursal are Strings. Comparing across them needs a conversion.
        ''' </summary>
        Public Property Sucursal As Integer
        Public Property CompensacionAnio As Integer
        ''' <summary>
        ''' DiasHorasExtra, DiasIncapacidad and HorasExtra hold whole numbers only. NumDiasPagados
        ''' further down is Decimal, so fractional days fit only there.
        ''' </summary>
        Public Property DiasHorasExtra As Integer
        Public Property DiasIncapacidad As Integer
        Public Property HorasExtra As Integer
        Public Property SeparacionNumAniosServicio As Integer
        ''' <summary>
        ''' Antiguedad is kept as text, not as a number or date, so no arithmetic can be done on it
        ''' without parsing.
        ''' </summary>
        Public Property Antiguedad As String
        Public Property Banco As String
        Public Property CLABE As String
        ''' <summary>
        ''' None of the String members from here to Version has an initializer, so each starts as
        ''' Nothing, not an empty string.
        ''' </summary>
        Public Property CURP As String
        Public Property Calle As String
        Public Property Clave As String
        Public Property ClaveEntFed As String
        Public Property ClaveNomina As String
        Public Property CodigoPostal As String
        Public Property Colonia As String
        Public Property Concepto As String
        Public Property ConceptoPago As String
        Public Property CondicionesDePago As String
        Public Property CuentaBancaria As String
        Public Property Departamento As String
        Public Property Email As String
        Public Property EmisorCurp As String
        ''' <summary>
        ''' ErrorMessage is mapped to its own column like the data fields, so a failure text travels
        ''' with the receipt row.
        ''' </summary>
        Public Property ErrorMessage As String
        Public Property Estado As String
        ''' <summary>
        ''' Folio, Serie and Series_Folios are three separate text members. Nothing here builds one
        ''' from the others.
        ''' </summary>
        Public Property Folio As String
        Public Property FormaPago As String
        Public Property Localidad As String
        Public Property MetodoPago As String
        Public Property Moneda As String
        Public Property Municipio As String
        Public Property NoControl As String
        Public Property NoExterior As String
        Public Property NoInterior As String
        Public Property NumEmpleado As String
        Public Property NumSeguridadSocial As String
        Public Property OrigenRecurso As String
        Public Property OtroPagoClave As String
        Public Property OtroPagoConcepto As String
        Public Property Pais As String
        Public Property PeriodicidadPago As String
        Public Property Puesto As String
        Public Property RFC As String
        Public Property RazonSocial As String
        Public Property Referencia As String
        Public Property RegistroPatronal As String
        Public Property RfcPatronOrigen As String
        Public Property RiesgoPuesto As String
        Public Property Serie As String
        Public Property Series_Folios As String
        Public Property Sindicalizado As String
        Public Property SubRFCLabora As String
        Public Property TipoContrato As String
        Public Property TipoHorasExtra As String
        Public Property TipoIncapacidad As String
        Public Property TipoJornada As String
        Public Property TipoMovimiento As String
        Public Property TipoNomina As String
        Public Property TipoOtroPago As String
        ''' <summary>
        ''' TipoPercepcion_Deduccion keeps its underscore in both the property and its column name.
        ''' </summary>
        Public Property TipoPercepcion_Deduccion As String
        Public Property TipoRegimen As String
        Public Property Version As String
        ''' <summary>
        ''' The four dates start as Date.MinValue when unset. FechaInicioRelLaboral is kept apart
        ''' from the pay-period dates.
        ''' </summary>
        Public Property FechaPago As Date
        Public Property FechaInicialPago As Date
        Public Property FechaFinalPago As Date
        Public Property FechaInicioRelLaboral As Date
        ''' <summary>
        ''' Decimal amounts start at 0. The class derives none of them, so Subtotal and Total are
        ''' never checked against the percepcion, deduccion or other-payment amounts.
        ''' </summary>
        Public Property AccionPrecioAlOtorgarse As Decimal
        Public Property AccionValorMercado As Decimal
        Public Property CompensacionRemanenteSalFav As Decimal
        Public Property CompensacionSaldoAFavor As Decimal
        Public Property DeduccionImporte As Decimal
        Public Property DescuentoIncapacidad As Decimal
        Public Property ImporteExento As Decimal
        Public Property ImporteGravado As Decimal
        Public Property ImporteMonetario As Decimal
        Public Property ImportePagadoHorasExtra As Decimal
        Public Property IVAImporte As Decimal
        Public Property JubilacionIngresoAcumulable As Decimal
        Public Property JubilacionIngresoNoAcumulable As Decimal
        Public Property JubilacionMontoDiario As Decimal
        Public Property JubilacionTotalPacialidad As Decimal
        Public Property JubilacionTotalPagado As Decimal
        Public Property MontoRecursoPropio As Decimal
        Public Property NumDiasPagados As Decimal
        Public Property OtroPagoImporte As Decimal
        Public Property OtroPagoSubsidioCausado As Decimal
        Public Property SalarioBaseCotApor As Decimal
        Public Property SalarioDiarioIntegrado As Decimal
        Public Property SeparacionIngresoAcumulable As Decimal
        Public Property SeparacionIngresoNoAcumulable As Decimal
        Public Property SeparacionTotalPagado As Decimal
        Public Property SeparacionUltimoSueldoMensOrd As Decimal
        Public Property SubPorcentajeTiempo As Decimal
        Public Property Subtotal As Decimal
        Public Property TipodeCambio As Decimal
        Public Property Total As Decimal
        ''' <summary>
        ''' IsCanceled, IsInGuardata and Procesado default to False. IsCanceled is spelled with one
        ''' l, unlike IsCancelled in CLS_ComprobanteInfo, so searches must use this spelling.
        ''' </summary>
        Public Property IsCanceled As Boolean
        Public Property IsInGuardata As Boolean
        Public Property Procesado As Boolean

        ''' <summary>
        ''' Column of each property; Id is NUM_DOC, Jubilacion*/Separacion* are Jub*/Sep*.
        ''' </summary>
        Public Class FieldNames
            ''' <summary>
            ''' Each constant names the column for the property of the same member name, so code can
            ''' pair FieldNames.X with property X. As Const values they are copied into callers at
            ''' compile time, so any assembly that uses them must be rebuilt after a value changes.
            ''' </summary>
            Public Const Id As String = "NUM_DOC"
            Public Const ComprobanteId As String = "ComprobanteId"
            Public Const ComprobanteBookId As String = "ComprobanteBookId"
            Public Const IdBitacora As String = "IdBitacora"
            Public Const IdOperation As String = "IdOperation"
            Public Const Sucursal As String = "Sucursal"
            Public Const CompensacionAnio As String = "CompensacionAnio"
            Public Const DiasHorasExtra As String = "DiasHorasExtra"
            Public Const DiasIncapacidad As String = "DiasIncapacidad"
            Public Const HorasExtra As String = "HorasExtra"
            Public Const SeparacionNumAniosServicio As String = "SepNumAniosServicio"
            ''' <summary>
            ''' From here on, each value matches its member name exactly except the Jub/Sep entries.
            ''' For example, Antiguedad maps to "Antiguedad".
            ''' </summary>
            Public Const Antiguedad As String = "Antiguedad"
            Public Const Banco As String = "Banco"
            Public Const CLABE As String = "CLABE"
            Public Const CURP As String = "CURP"
            Public Const Calle As String = "Calle"
            Public Const Clave As String = "Clave"
            Public Const ClaveEntFed As String = "ClaveEntFed"
            Public Const ClaveNomina As String = "ClaveNomina"
            Public Const CodigoPostal As String = "CodigoPostal"
            Public Const Colonia As String = "Colonia"
            Public Const Concepto As String = "Concepto"
            Public Const ConceptoPago As String = "ConceptoPago"
            Public Const CondicionesDePago As String = "CondicionesDePago"
            Public Const CuentaBancaria As String = "CuentaBancaria"
            Public Const Departamento As String = "Departamento"
            Public Const Email As String = "Email"
            Public Const EmisorCurp As String = "EmisorCurp"
            Public Const ErrorMessage As String = "ErrorMessage"
            Public Const Estado As String = "Estado"
            Public Const Folio As String = "Folio"
            Public Const FormaPago As String = "FormaPago"
            Public Const Localidad As String = "Localidad"
            Public Const MetodoPago As String = "MetodoPago"
            Public Const Moneda As String = "Moneda"
            Public Const Municipio As String = "Municipio"
            Public Const NoControl As String = "NoControl"
            Public Const NoExterior As String = "NoExterior"
            Public Const NoInterior As String = "NoInterior"
            Public Const NumEmpleado As String = "NumEmpleado"
            Public Const NumSeguridadSocial As String = "NumSeguridadSocial"
            Public Const OrigenRecurso As String = "OrigenRecurso"
            Public Const OtroPagoClave As String = "OtroPagoClave"
            Public Const OtroPagoConcepto As String = "OtroPagoConcepto"
            Public Const Pais As String = "Pais"
            Public Const PeriodicidadPago As String = "PeriodicidadPago"
            Public Const Puesto As String = "Puesto"
            Public Const RFC As String = "RFC"
            Public Const RazonSocial As String = "RazonSocial"
            Public Const Referencia As String = "Referencia"
            Public Const RegistroPatronal As String = "RegistroPatronal"
            Public Const RfcPatronOrigen As String = "RfcPatronOrigen"
            Public Const RiesgoPuesto As String = "RiesgoPuesto"
            Public Const Serie As String = "Serie"
            Public Const Series_Folios As String = "Series_Folios"
            Public Const Sindicalizado As String = "Sindicalizado"
            Public Const SubRFCLabora As String = "SubRFCLabora"
            Public Const TipoContrato As String = "TipoContrato"
            Public Const TipoHorasExtra As String = "TipoHorasExtra"
            Public Const TipoIncapacidad As String = "TipoIncapacidad"
            Public Const TipoJornada As String = "TipoJornada"
            Public Const TipoMovimiento As String = "TipoMovimiento"
            Public Const TipoNomina As String = "TipoNomina"
            Public Const TipoOtroPago As String = "TipoOtroPago"
            Public Const TipoPercepcion_Deduccion As String = "TipoPercepcion_Deduccion"
            Public Const TipoRegimen As String = "TipoRegimen"
            Public Const Version As String = "Version"
            ''' <summary>
            ''' These constants hold only names, with no type or format, so whoever reads the row
            ''' must convert these columns to Date.
            ''' </summary>
            Public Const FechaPago As String = "FechaPago"
            Public Const FechaInicialPago As String = "FechaInicialPago"
            Public Const FechaFinalPago As String = "FechaFinalPago"
            Public Const FechaInicioRelLaboral As String = "FechaInicioRelLaboral"
            Public Const AccionPrecioAlOtorgarse As String = "AccionPrecioAlOtorgarse"
            Public Const AccionValorMercado As String = "AccionValorMercado"
            Public Const CompensacionRemanenteSalFav As String = "CompensacionRemanenteSalFav"
            Public Const CompensacionSaldoAFavor As String = "CompensacionSaldoAFavor"
            Public Const DeduccionImporte As String = "DeduccionImporte"
            Public Const DescuentoIncapacidad As String = "DescuentoIncapacidad"
            Public Const ImporteExento As String = "ImporteExento"
            Public Const ImporteGravado As String = "ImporteGravado"
            Public Const ImporteMonetario As String = "ImporteMonetario"
            Public Const ImportePagadoHorasExtra As String = "ImportePagadoHorasExtra"
            Public Const IVAImporte As String = "IVAImporte"
            Public Const JubilacionIngresoAcumulable As String = "JubIngresoAcumulable"
            Public Const JubilacionIngresoNoAcumulable As String = "JubIngresoNoAcumulable"
            Public Const JubilacionMontoDiario As String = "JubMontoDiario"
            ''' <summary>
            ''' The property is JubilacionTotalPacialidad, while this column value is
            ''' JubTotalParcialidad. Search each spelling separately when tracing the field.
            ''' </summary>
            Public Const JubilacionTotalPacialidad As String = "JubTotalParcialidad"
            Public Const JubilacionTotalPagado As String = "JubTotalPagado"
            Public Const MontoRecursoPropio As String = "MontoRecursoPropio"
            Public Const NumDiasPagados As String = "NumDiasPagados"
            Public Const OtroPagoImporte As String = "OtroPagoImporte"
            Public Const OtroPagoSubsidioCausado As String = "OtroPagoSubsidioCausado"
            Public Const SalarioBaseCotApor As String = "SalarioBaseCotApor"
            Public Const SalarioDiarioIntegrado As String = "SalarioDiarioIntegrado"
            Public Const SeparacionIngresoAcumulable As String = "SepIngresoAcumulable"
            Public Const SeparacionIngresoNoAcumulable As String = "SepIngresoNoAcumulable"
            Public Const SeparacionTotalPagado As String = "SepTotalPagado"
            Public Const SeparacionUltimoSueldoMensOrd As String = "SepUltimoSueldoMensOrd"
            Public Const SubPorcentajeTiempo As String = "SubPorcentajeTiempo"
            Public Const Subtotal As String = "Subtotal"
            Public Const TipodeCambio As String = "TipodeCambio"
            Public Const Total As String = "Total"
            ''' <summary>
            ''' The column keeps the same one-l spelling as the property.
            ''' </summary>
            Public Const IsCanceled As String = "IsCanceled"
            Public Const IsInGuardata As String = "IsInGuardata"
            Public Const Procesado As String = "Procesado"
        End Class
    End Class
End Namespace
