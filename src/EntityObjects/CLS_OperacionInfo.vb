Namespace EntityObjects
    ''' <summary>
    ''' An operation (the business document behind a CFDI), with its receiver, totals and the CFDI
    ''' it produced.
    ''' </summary>
    Public Class CLS_OperacionInfo
        Public Property Id As Integer
        Public Property BookId As Integer
        ''' <summary>
        ''' TipoComprobante, Receptor and ExpedidoEn have no initializer, so they are Nothing until
        ''' assigned. Only Detalle is created with the object.
        ''' </summary>
        Public Property TipoComprobante As CLS_TipoComprobanteInfo
        Public Property IsGenerated As Boolean
        Public Property IsCancelled As Boolean
        Public Property IsProgramado As Boolean
        Public Property IsPaid As Boolean
        Public Property PaidOn As Date
        Public Property EstadoPagado As Integer
        Public Property FechaFactura As Date
        Public Property FolioSerie As String
        Public Property FolioNumber As String
        Public Property UUID As String
        ''' <summary>
        ''' CfdId and CfdBookId stay 0 until the produced CFDI's ids are set. They are plain
        ''' integers, not a reference to a CLS_ComprobanteInfo.
        ''' </summary>
        Public Property CfdId As Integer
        Public Property CfdBookId As Integer
        Public Property FormaPago As String
        Public Property MetodoPago As String
        Public Property Moneda As String
        Public Property Paridad As Decimal
        Public Property Subtotal As Decimal
        Public Property TotalImporte As Decimal
        Public Property UsoCFDI As String
        Public Property ResidenciaFiscal As String
        Public Property NumRegIdTrib As String
        ''' <summary>
        ''' This one relation type covers every UUID listed in UUIDCFDIRelacionado. For example, the
        ''' text "A,B" gives two related CFDIs under the same type.
        ''' </summary>
        Public Property TipoRelacionCFDIRelacionado As String
        ''' <summary>Comma-separated UUIDs of the related CFDIs.</summary>
        Public Property UUIDCFDIRelacionado As String
        Public Property Receptor As CLS_CompaniaInfo
        Public Property ExpedidoEn As CLS_DomicilioInfo
        ''' <summary>
        ''' Detalle is created with each instance, so lines can be added without a null check unless
        ''' a caller replaces the list.
        ''' </summary>
        Public Property Detalle As New List(Of CLS_gComprobanteDetalleInfo)
    End Class
End Namespace
