Namespace EntityObjects
    ''' <summary>
    ''' A CFDI header row of the comprobantes books, with its XML, stamp, cancellation and payment
    ''' state. Strings start as Nothing, numbers as 0 and dates as Date.MinValue.
    ''' </summary>
    Public Class CLS_ComprobanteInfo
        ''' <summary>Issued or received; stored as 0, 1, 2.</summary>
        Public Enum eCFDDirection
            ''' <summary>
            ''' The values are fixed because the direction is stored as 0, 1 or 2. Renumbering them
            ''' would misread rows already saved.
            ''' </summary>
            FacturasEmitidas = 0
            FacturasRecibidas = 1
            RecibosEmitidos = 2
        End Enum

        ''' <summary>
        ''' Id starts at 0, so a 0 here is what a header not yet read or assigned looks like.
        ''' </summary>
        Public Property Id As Integer
        Public Property ComprobanteBookId As Integer
        Public Property Version As String
        Public Property FolioApprovalNumber As Integer
        ''' <summary>
        ''' The approval number and year are Integer, while FolioSeries and FolioNumber are String.
        ''' A folio number with leading zeros or letters therefore keeps its exact text.
        ''' </summary>
        Public Property FolioApprovalYear As Integer
        Public Property FolioSeries As String
        Public Property FolioNumber As String
        Public Property SerieId As Integer
        Public Property OperationType As Integer
        Public Property OperationBookId As Integer
        Public Property OperationId As Integer
        Public Property AgrupacionId As Integer
        Public Property IDCliente As Integer
        Public Property ClaveCliente As String
        Public Property NumeroControl As String
        Public Property NumeroOrden As String
        Public Property NumeroRemision As String
        Public Property Pedimento As String
        ''' <summary>
        ''' FechaPedimento is a String, unlike the Date members. It starts as Nothing rather than
        ''' Date.MinValue and is never parsed here.
        ''' </summary>
        Public Property FechaPedimento As String
        Public Property Aduana As String
        Public Property Departamento As String
        Public Property Sucursal As String
        Public Property LugarExpedicion As String
        ''' <summary>
        ''' Unset Date members hold Date.MinValue, so test against Date.MinValue to tell an unset
        ''' date from a real one.
        ''' </summary>
        Public Property InvoiceDate As Date
        Public Property CreatedOn As Date
        Public Property FechaTimbrado As Date
        Public Property CertificateSerialNumber As String
        Public Property OriginalString As String
        Public Property DigitalSeal As String
        Public Property CertificadoSAT As String
        Public Property TimbreDigital As String
        Public Property UUID As String
        Public Property CFDXML As String
        Public Property PDFFile As String
        Public Property PSECFDI As String
        ''' <summary>
        ''' PSECFDICAN is an Integer, while PSECFDI beside it is a String. The class attaches no
        ''' meaning to either value.
        ''' </summary>
        Public Property PSECFDICAN As Integer
        Public Property EmisorClave As String
        Public Property EmisorRFC As String
        Public Property EmisorName As String
        Public Property ReceptorRfc As String
        Public Property ReceptorName As String
        Public Property ReceptorResponse As String
        Public Property Email As String
        Public Property Moneda As String
        ''' <summary>
        ''' Decimal amounts start at 0, so a Paridad of 0 cannot be told apart from one never read.
        ''' The class computes none of these totals from the others.
        ''' </summary>
        Public Property Paridad As Decimal
        Public Property SubTotal As Decimal
        Public Property Descuento As Decimal
        Public Property TasaIVA As Decimal
        Public Property Iva As Decimal
        Public Property IvaRetenido As Decimal
        Public Property IsrRetenido As Decimal
        Public Property Total As Decimal
        Public Property TotalEnLetras As String
        Public Property IsSent As Boolean
        Public Property SendToHub As Boolean
        Public Property IsValid As Boolean
        Public Property IsInGuardata As Boolean
        ''' <summary>
        ''' Cancellation is tracked by three separate flags: IsCancelled with CancelledOn,
        ''' isCancelledSAT with CancelledOnSAT, and IsCancelledInGuardata with no date. Nothing here
        ''' keeps them in step.
        ''' </summary>
        Public Property IsCancelled As Boolean
        Public Property CancelledOn As Date
        Public Property isCancelledSAT As Boolean
        Public Property CancelledOnSAT As Date
        Public Property IsCancelledInGuardata As Boolean
        Public Property AcuseCancelado As String
        Public Property FolioCancelacion As String
        Public Property EstatusCancelacion As Integer
        Public Property EstatusSAT As String
        Public Property EstatusRelacion As Boolean
        Public Property FechaActualizacionSAT As Date
        Public Property IsProgramado As Boolean
        ''' <summary>
        ''' IsPaid, PaidOn and EstadoPagado have the same names and types as in CLS_OperacionInfo. A
        ''' copy between the two classes must carry all three.
        ''' </summary>
        Public Property IsPaid As Boolean
        Public Property PaidOn As Date
        Public Property EstadoPagado As Integer
    End Class
End Namespace
