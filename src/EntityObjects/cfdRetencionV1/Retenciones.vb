Imports System.Xml.Serialization

Namespace EntityObjects.cfdRetencionV1
    ''' <summary>
    ''' CFDI de retenciones e información de pagos 1.0, the parts the module reads.
    ''' </summary>
    <XmlRoot("Retenciones", Namespace:="http://www.sat.gob.mx/esquemas/retencionpago/1"),
     XmlType(AnonymousType:=True, Namespace:="http://www.sat.gob.mx/esquemas/retencionpago/1")>
    Public Class Retenciones
        Inherits CfdiXmlRoot(Of Retenciones)

        <XmlAttribute> Public Property FolioInt As String
    End Class
End Namespace
