Imports System.Xml.Serialization

Namespace EntityObjects.cfdv2_2
    ''' <summary>
    ''' CFD 2.2 (http://www.sat.gob.mx/cfd/2), the parts the module reads. Optional nodes start
    ''' filled, so a document without them reads as empty parts rather than Nothing.
    ''' </summary>
    <XmlRoot("Comprobante", Namespace:=Comprobante.Ns), XmlType(AnonymousType:=True, Namespace:=Comprobante.Ns)>
    Public Class Comprobante
        Inherits CfdiXmlRoot(Of Comprobante)
        ''' <summary>
        ''' Every XmlRoot and XmlType in this file uses this namespace, so elements are matched only
        ''' in it. A CFDI 3.x document has its root in the cfd/3 namespace, so Deserialize throws on
        ''' it rather than reading it as empty.
        ''' </summary>
        Friend Const Ns As String = "http://www.sat.gob.mx/cfd/2"

        Public Property Emisor As New ComprobanteEmisor
        Public Property Receptor As New ComprobanteReceptor
        Public Property Impuestos As New ComprobanteImpuestos
        ''' <summary>
        ''' A string attribute that is absent, such as serie or folio, stays Nothing, not an empty
        ''' string.
        ''' </summary>
        <XmlAttribute> Public Property serie As String
        <XmlAttribute> Public Property folio As String
        ''' <summary>
        ''' fecha must be in xs:dateTime form, for example 2010-03-15T10:20:30. Any other text makes
        ''' Deserialize throw, and an absent attribute leaves Date's default value.
        ''' </summary>
        <XmlAttribute> Public Property fecha As Date
        <XmlAttribute> Public Property formaDePago As String
        <XmlAttribute> Public Property condicionesDePago As String
        ''' <summary>
        ''' Decimal attributes are read in the XML number format: "1500.50" gives 1500.50, while
        ''' "1,500.50" makes Deserialize throw. A missing descuento reads as 0, the same as an
        ''' explicit zero.
        ''' </summary>
        <XmlAttribute> Public Property subTotal As Decimal
        <XmlAttribute> Public Property descuento As Decimal
        ''' <summary>
        ''' TipoCambio is kept as raw text, so an absent rate reads as Nothing and callers parse it
        ''' themselves.
        ''' </summary>
        <XmlAttribute> Public Property TipoCambio As String
        <XmlAttribute> Public Property Moneda As String
        <XmlAttribute> Public Property total As Decimal
        <XmlAttribute> Public Property tipoDeComprobante As String
        <XmlAttribute> Public Property metodoDePago As String
    End Class

    <XmlType(AnonymousType:=True, Namespace:=Comprobante.Ns)>
    Public Class ComprobanteEmisor
        Public Property DomicilioFiscal As New t_Ubicacion
        <XmlAttribute> Public Property rfc As String
        <XmlAttribute> Public Property nombre As String
    End Class

    <XmlType(AnonymousType:=True, Namespace:=Comprobante.Ns)>
    Public Class ComprobanteReceptor
        Public Property Domicilio As New t_Ubicacion
        <XmlAttribute> Public Property rfc As String
        <XmlAttribute> Public Property nombre As String
    End Class

    ''' <summary>
    ''' Address; also read for Emisor/DomicilioFiscal (t_UbicacionFiscal has the same attributes).
    ''' </summary>
    <XmlType(Namespace:=Comprobante.Ns)>
    Public Class t_Ubicacion
        <XmlAttribute> Public Property calle As String
        <XmlAttribute> Public Property noExterior As String
        <XmlAttribute> Public Property colonia As String
        <XmlAttribute> Public Property municipio As String
        <XmlAttribute> Public Property estado As String
        <XmlAttribute> Public Property pais As String
        <XmlAttribute> Public Property codigoPostal As String
    End Class

    <XmlType(AnonymousType:=True, Namespace:=Comprobante.Ns)>
    Public Class ComprobanteImpuestos
        ''' <summary>
        ''' XmlArrayItem expects a wrapper element named after the property (Retenciones) that holds
        ''' Retencion children. A Retencion placed directly under Impuestos is an unknown element
        ''' and is skipped.
        ''' </summary>
        <XmlArrayItem("Retencion")> Public Property Retenciones As New List(Of ComprobanteImpuestosRetencion)
        <XmlArrayItem("Traslado")> Public Property Traslados As New List(Of ComprobanteImpuestosTraslado)
    End Class

    <XmlType(AnonymousType:=True, Namespace:=Comprobante.Ns)>
    Public Class ComprobanteImpuestosRetencion
        <XmlAttribute> Public Property impuesto As String
        <XmlAttribute> Public Property importe As Decimal
    End Class

    <XmlType(AnonymousType:=True, Namespace:=Comprobante.Ns)>
    Public Class ComprobanteImpuestosTraslado
        <XmlAttribute> Public Property impuesto As String
        ''' <summary>
        ''' tasa is taken as written in the CFD 2.2 schema, where 16 percent appears as 16.00, not
        ''' 0.16.
        ''' </summary>
        <XmlAttribute> Public Property tasa As Decimal
        <XmlAttribute> Public Property importe As Decimal
    End Class
End Namespace
