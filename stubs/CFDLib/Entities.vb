' Stands in for the maker's CFDI library CFDLib: the payroll, payment-complement and CFDI 3.3 entities, only the members the module uses.
Namespace CFDLib.Entities
    ''' <summary>A payroll complement (1.1 or 1.2) as read from a CFDI.</summary>
    Public Class NominaEntity
        Public Property Emisor As New Complementos.Nomina12.NominaEmisor
        Public Property Receptor As New Complementos.Nomina12.NominaReceptor
        Public Property PercepcionesEntity As New PercepcionesEntity
        Public Property DeduccionesEntity As New DeduccionesEntity
        Public Property HorasExtraEntity As New List(Of HoraExtraEntity)
        Public Property IncapacidadEntity As New List(Of IncapacidadEntity)
    End Class
    Public Class PercepcionesEntity
        Public Property PersepcionEntity As New List(Of PercepcionEntity)
    End Class
    Public Class DeduccionesEntity
        Public Property DeduccionEntity As New List(Of DeduccionEntity)
    End Class
    Public Class PercepcionEntity
        Public Property Clave As String
        Public Property Concepto As String
    End Class
    Public Class DeduccionEntity
        Public Property Clave As String
        Public Property Concepto As String
    End Class
    Public Class HoraExtraEntity
        Public Property TipoHoras As String
    End Class
    Public Class IncapacidadEntity
        Public Property TipoIncapacidad As String
    End Class
End Namespace

Namespace CFDLib.Entities.Complementos.Nomina12
    Public Class NominaEntity
        Public Property Emisor As New NominaEmisor
        Public Property Receptor As New NominaReceptor
    End Class
    Public Class NominaEmisor
        Public Property RegistroPatronal As String
    End Class
    Public Class NominaReceptor
        Public Property Curp As String
        Public Property NumEmpleado As String
        Public Property Departamento As String
        Public Property Puesto As String
        Public Property Antigüedad As String
        Public Property NumSeguridadSocial As String
        Public Property RiesgoPuesto As String
        Public Property TipoRegimen As String
        Public Property TipoJornada As String
        Public Property TipoContrato As String
        Public Property Sindicalizado As String
        Public Property PeriodicidadPago As String
        Public Property SalarioBaseCotApor As String
        Public Property SalarioDiarioIntegrado As String
        Public Property CuentaBancaria As String
        Public Property Banco As String
        Public Property ClaveEntFed As String
        Public Property FechaInicioRelLaboral As Date
    End Class
End Namespace

Namespace CFDLib.Entities.Complementos.RecepcionPagos
    Public Class CLS_Pago
        Public Property FechaPago As String
        Public Property FormaDePagoP As String
        Public Property MonedaP As String
        Public Property TipoCambioP As String
        Public Property Monto As String
        Public Property NumOperacion As String
        Public Property RfcEmisorCtaOrd As String
        Public Property NomBancoOrdExt As String
        Public Property CtaOrdenante As String
        Public Property RfcEmisorCtaBen As String
        Public Property CtaBeneficiario As String
        Public Property TipoCadPago As String
        Public Property CertPago As String
        Public Property CadPago As String
        Public Property SelloPago As String
        Public Property Documentos As New List(Of CLS_DoctoRelacionado)
        Public Property Impuestos As New List(Of CLS_Impuestos)
    End Class
    Public Class CLS_DoctoRelacionado
        Public Property IdDocumento As String
        Public Property Serie As String
        Public Property Folio As String
        Public Property MonedaDR As String
        Public Property TipoCambioDR As String
        Public Property MetodoDePagoDR As String
        Public Property NumParcialidad As String
        Public Property ImpSaldoAnt As Decimal
        Public Property ImpPagado As Decimal
        Public Property ImpSaldoInsoluto As Decimal
    End Class
    Public Class CLS_Impuestos
        Public Property TotalImpuestosRetenidos As String
        Public Property TotalImpuestosTrasladados As String
        Public Property Retenciones As New List(Of CLS_Retencion)
        Public Property Traslados As New List(Of CLS_Traslado)
    End Class
    Public Class CLS_Retencion
        Public Property Impuesto As String
        Public Property Importe As String
    End Class
    Public Class CLS_Traslado
        Public Property Impuesto As String
        Public Property TipoFactor As String
        Public Property TasaOCuota As String
        Public Property Importe As String
    End Class
End Namespace

Namespace CFDLib.Entities.Cfd33
    Public Class Comprobante
        Public Property Version As String = "3.3"
        Public Property Fecha As Date
        Public Property SubTotal As Decimal
        Public Property Total As Decimal
        Public Property Moneda As String
        Public Property TipoDeComprobante As String
        Public Property LugarExpedicion As String
        Public Property CfdiRelacionados As CfdiRelacionados
        Public Property Emisor As Emisor
        Public Property Receptor As Receptor
        Public Property Conceptos As Conceptos
        Public Property Impuestos As Object
    End Class
    Public Class CfdiRelacionados
        Public Property TipoRelacion As String
        Public Property CfdiRelacionado As List(Of CfdiRelacionado)
    End Class
    Public Class CfdiRelacionado
        Public Property UUID As String
    End Class
    Public Class Emisor
        Public Property Rfc As String
        Public Property Nombre As String
        Public Property RegimenFiscal As String
    End Class
    Public Class Receptor
        Public Property Rfc As String
        Public Property Nombre As String
        Public Property ResidenciaFiscal As String
        Public Property NumRegIdTrib As String
        Public Property UsoCFDI As String
    End Class
    Public Class Conceptos
        Public Property Concepto As List(Of Concepto)
    End Class
    Public Class Concepto
        Public Property ClaveProdServ As String
        Public Property ClaveUnidad As String
        Public Property Descripcion As String
        Public Property Cantidad As Decimal
        Public Property ValorUnitario As Decimal
        Public Property Importe As Decimal
    End Class
End Namespace
