Imports System.Xml
Imports System.Xml.Serialization

Namespace EntityObjects.cfdv3_3
    ''' <summary>
    ''' CFDI 3.3 (http://www.sat.gob.mx/cfd/3), the parts the module reads. Optional nodes start
    ''' filled, so a document without them reads as empty parts rather than Nothing.
    ''' </summary>
    <XmlRoot("Comprobante", Namespace:=Comprobante.Ns), XmlType(AnonymousType:=True, Namespace:=Comprobante.Ns)>
    Public Class Comprobante
        Inherits CfdiXmlRoot(Of Comprobante)
        ''' <summary>
        ''' This is the same URI as CFDI 3.2, so a 3.2 document is not rejected. Its lowercase
        ''' attributes (rfc, total, ...) do not match these names and read as Nothing or 0, and the
        ''' Version attribute is not read, so the two cannot be told apart here.
        ''' </summary>
        Friend Const Ns As String = "http://www.sat.gob.mx/cfd/3"

        ''' <summary>
        ''' This node starts with an empty CfdiRelacionado list, so a document without relations
        ''' reads as TipoRelacion Nothing with no UUIDs.
        ''' </summary>
        Public Property CfdiRelacionados As New ComprobanteCfdiRelacionados
        Public Property Emisor As New ComprobanteEmisor
        Public Property Receptor As New ComprobanteReceptor
        <XmlArrayItem("Concepto")> Public Property Conceptos As New List(Of ComprobanteConcepto)
        Public Property Impuestos As New ComprobanteImpuestos
        Public Property Complemento As New ComprobanteComplemento
        ''' <summary>
        ''' Unlike the other nodes, Addenda is not pre-created. It stays Nothing when the document
        ''' has none, so it must be checked before use.
        ''' </summary>
        Public Property Addenda As ComprobanteAddenda
        <XmlAttribute> Public Property Serie As String
        <XmlAttribute> Public Property Folio As String
        ''' <summary>
        ''' Text that is not in xs:dateTime form makes Deserialize throw. An absent value leaves
        ''' Date's default.
        ''' </summary>
        <XmlAttribute> Public Property Fecha As Date
        <XmlAttribute> Public Property FormaPago As String
        <XmlAttribute> Public Property CondicionesDePago As String
        <XmlAttribute> Public Property SubTotal As Decimal
        ''' <summary>
        ''' A missing Descuento reads as 0, so a document without a discount and one with
        ''' Descuento="0.00" look the same.
        ''' </summary>
        <XmlAttribute> Public Property Descuento As Decimal
        <XmlAttribute> Public Property Moneda As String
        ''' <summary>
        ''' Unlike 2.2 and 3.2, the rate is a Decimal here: TipoCambio="18.5000" gives 18.5000. An
        ''' absent rate reads as 0, not 1, so multiplying amounts by it gives 0 for a document that
        ''' omits it.
        ''' </summary>
        <XmlAttribute> Public Property TipoCambio As Decimal
        <XmlAttribute> Public Property Total As Decimal
        <XmlAttribute> Public Property TipoDeComprobante As String
        <XmlAttribute> Public Property MetodoPago As String
        <XmlAttribute> Public Property LugarExpedicion As String
        <XmlAttribute> Public Property Confirmacion As String
    End Class

    <XmlType(AnonymousType:=True, Namespace:=Comprobante.Ns)>
    Public Class ComprobanteCfdiRelacionados
        ''' <summary>
        ''' XmlElement without a wrapper means each CfdiRelacionado sits directly under
        ''' CfdiRelacionados, read in document order. For example, two relation elements give a list
        ''' of two UUIDs.
        ''' </summary>
        <XmlElement("CfdiRelacionado")> Public Property CfdiRelacionado As New List(Of ComprobanteCfdiRelacionadosCfdiRelacionado)
        <XmlAttribute> Public Property TipoRelacion As String
    End Class

    <XmlType(AnonymousType:=True, Namespace:=Comprobante.Ns)>
    Public Class ComprobanteCfdiRelacionadosCfdiRelacionado
        <XmlAttribute> Public Property UUID As String
    End Class

    <XmlType(AnonymousType:=True, Namespace:=Comprobante.Ns)>
    Public Class ComprobanteEmisor
        <XmlAttribute> Public Property Rfc As String
        <XmlAttribute> Public Property Nombre As String
    End Class

    <XmlType(AnonymousType:=True, Namespace:=Comprobante.Ns)>
    Public Class ComprobanteReceptor
        <XmlAttribute> Public Property Rfc As String
        <XmlAttribute> Public Property Nombre As String
        <XmlAttribute> Public Property ResidenciaFiscal As String
        <XmlAttribute> Public Property NumRegIdTrib As String
        <XmlAttribute> Public Property UsoCFDI As String
    End Class

    <XmlType(AnonymousType:=True, Namespace:=Comprobante.Ns)>
    Public Class ComprobanteConcepto
        ''' <summary>
        ''' This is not pre-created, so a Concepto without an Impuestos element leaves it Nothing.
        ''' Code that sums concept taxes has to skip those rows.
        ''' </summary>
        Public Property Impuestos As ComprobanteConceptoImpuestos
        <XmlAttribute> Public Property ClaveProdServ As String
        <XmlAttribute> Public Property NoIdentificacion As String
        <XmlAttribute> Public Property Cantidad As Decimal
        <XmlAttribute> Public Property ClaveUnidad As String
        <XmlAttribute> Public Property Unidad As String
        <XmlAttribute> Public Property Descripcion As String
        <XmlAttribute> Public Property ValorUnitario As Decimal
        <XmlAttribute> Public Property Importe As Decimal
        ''' <summary>
        ''' This is the per-concept discount, and an absent attribute reads as 0.
        ''' </summary>
        <XmlAttribute> Public Property Descuento As Decimal
    End Class

    <XmlType(AnonymousType:=True, Namespace:=Comprobante.Ns)>
    Public Class ComprobanteConceptoImpuestos
        <XmlArrayItem("Traslado")> Public Property Traslados As New List(Of ComprobanteConceptoImpuestosTraslado)
        <XmlArrayItem("Retencion")> Public Property Retenciones As New List(Of ComprobanteConceptoImpuestosRetencion)
    End Class

    <XmlType(AnonymousType:=True, Namespace:=Comprobante.Ns)>
    Public Class ComprobanteConceptoImpuestosTraslado
        <XmlAttribute> Public Property Base As Decimal
        <XmlAttribute> Public Property Impuesto As String
        <XmlAttribute> Public Property TipoFactor As String
        ''' <summary>
        ''' TasaOCuota is a fraction in 3.3, so "0.160000" means 16 percent and keeps its scale. A
        ''' traslado with TipoFactor Exento omits the rate and amount, and both then read as 0.
        ''' </summary>
        <XmlAttribute> Public Property TasaOCuota As Decimal
        <XmlAttribute> Public Property Importe As Decimal
    End Class

    <XmlType(AnonymousType:=True, Namespace:=Comprobante.Ns)>
    Public Class ComprobanteConceptoImpuestosRetencion
        <XmlAttribute> Public Property Base As Decimal
        <XmlAttribute> Public Property Impuesto As String
        <XmlAttribute> Public Property TipoFactor As String
        <XmlAttribute> Public Property TasaOCuota As Decimal
        <XmlAttribute> Public Property Importe As Decimal
    End Class

    <XmlType(AnonymousType:=True, Namespace:=Comprobante.Ns)>
    Public Class ComprobanteImpuestos
        <XmlArrayItem("Retencion")> Public Property Retenciones As New List(Of ComprobanteImpuestosRetencion)
        <XmlArrayItem("Traslado")> Public Property Traslados As New List(Of ComprobanteImpuestosTraslado)
        <XmlAttribute> Public Property TotalImpuestosRetenidos As Decimal
    End Class

    <XmlType(AnonymousType:=True, Namespace:=Comprobante.Ns)>
    Public Class ComprobanteImpuestosRetencion
        <XmlAttribute> Public Property Impuesto As String
        <XmlAttribute> Public Property Importe As Decimal
    End Class

    <XmlType(AnonymousType:=True, Namespace:=Comprobante.Ns)>
    Public Class ComprobanteImpuestosTraslado
        <XmlAttribute> Public Property Impuesto As String
        <XmlAttribute> Public Property TipoFactor As String
        ''' <summary>
        ''' This uses the same 3.3 fraction form as the concept-level rate, and document-level
        ''' traslados carry no Base.
        ''' </summary>
        <XmlAttribute> Public Property TasaOCuota As Decimal
        <XmlAttribute> Public Property Importe As Decimal
    End Class

    ''' <summary>
    ''' The complements (TimbreFiscalDigital, pagos, nómina, ...) stay as raw elements.
    ''' </summary>
    <XmlType(AnonymousType:=True, Namespace:=Comprobante.Ns)>
    Public Class ComprobanteComplemento
        ''' <summary>
        ''' This collects every child of Complemento whatever its namespace; for example,
        ''' tfd:TimbreFiscalDigital and a pagos node become two XmlElement entries. Names are not
        ''' checked, so finding a complement means matching LocalName and NamespaceURI.
        ''' </summary>
        <XmlAnyElement> Public Property Any As New List(Of XmlElement)
    End Class
End Namespace
