' Builds a flat CLS_gComprobanteInfo summary, with header fields and a list of detail lines, from
' a comprobante XML file in two variants: one for cfdv2_2 documents and one for an already
' deserialized cfdv3_2 document. Both variants read the raw file text and strip the Addenda and
' Complementos nodes from it. They then load what remains into a DataSet, which supplies the
' Concepto rows for the detail lines. Header values come from the typed object. The 3.2 variant
' also reads the TimbreFiscalDigital table, so that table must still exist after the node removal.
Imports System.Xml
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv2_2
Imports System.IO
Imports System.Data.DataColumn
Imports System.Xml.Schema
Imports System.Windows.Forms
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports ThoughtWorks.QRCode.Codec
Imports System.Drawing.Imaging
Imports System.Drawing

Namespace BusinessLayer
Partial Public Class CLS_IoXMLBAL

#Region "CREATE OBJECTS FROM XML"


    ''' <summary>
    ''' Takes header fields from a cfdv2_2.Comprobante loaded from FullFileName and records the
    ''' caller's Id as IdgMaestra. When gComprobanteInfo is Nothing a new object is created;
    ''' otherwise the passed object is filled in and returned.
    ''' </summary>
    Public Shared Function CreategComprobanteObject2_2(ByVal gComprobanteInfo As CLS_gComprobanteInfo, ByVal FullFileName As String, ByVal Id As Integer) As CLS_gComprobanteInfo
        Try
            Dim Comprobante As New CLS_ComprobanteInfo
            Dim CLS_IoXMLBAL As New CLS_IoXMLBAL
            Comprobante.CFDXML = CLS_IoXMLBAL.ReadTextFile(FullFileName, Nothing)
            ' The removals run before the StringReader is built, so any change they make to
            ' Comprobante.CFDXML is what the DataSet reads.
            CLS_IoXMLBAL.RemoveAddendaNode(Comprobante)
            CLS_IoXMLBAL.RemoveComplementosNode(Comprobante)
            Dim sr As StringReader = New StringReader(Comprobante.CFDXML)
            If gComprobanteInfo Is Nothing Then gComprobanteInfo = New CLS_gComprobanteInfo
            Dim XmlData As New System.Data.DataSet
            ' ReadXml infers a table per repeated element, so each Concepto element becomes a row
            ' of table "Concepto" and its attributes become columns. At least one Concepto must be
            ' present, because Tables("Concepto") returns Nothing for a table name that does not
            ' exist.
            XmlData.ReadXml(sr)
            ' The typed object is loaded from the original file path, not from the stripped text,
            ' so it is unaffected by the Addenda and Complementos removal.
            Dim Comprobante2_2 As cfdv2_2.Comprobante = cfdv2_2.Comprobante.LoadFromFile(FullFileName)
            Dim Detalle As New List(Of CLS_gComprobanteDetalleInfo)
            ' Normalising a missing serie to an empty string means .Serie below is never Nothing.
            If Comprobante2_2.serie Is Nothing Then
                Comprobante2_2.serie = String.Empty
            End If
            If gComprobanteInfo Is Nothing Then gComprobanteInfo = New CLS_gComprobanteInfo
            With gComprobanteInfo
                .CondicionesDePago = Comprobante2_2.condicionesDePago
                .Descuento = Convert.ToDouble(Comprobante2_2.descuento)
                .EmisorCalle = Comprobante2_2.Emisor.DomicilioFiscal.calle
                .EmisorCodigoPostal = Comprobante2_2.Emisor.DomicilioFiscal.codigoPostal
                .EmisorColonia = Comprobante2_2.Emisor.DomicilioFiscal.colonia
                .EmisorEstado = Comprobante2_2.Emisor.DomicilioFiscal.estado
                .EmisorMunicipio = Comprobante2_2.Emisor.DomicilioFiscal.municipio
                .EmisorNoExterior = Comprobante2_2.Emisor.DomicilioFiscal.noExterior
                .EmisorPais = Comprobante2_2.Emisor.DomicilioFiscal.pais
                .EmisorRazonSocial = Comprobante2_2.Emisor.nombre
                .EmisorRFC = Comprobante2_2.Emisor.rfc
                .InvoiceDate = Comprobante2_2.fecha
                ' This variant reads no stamp data, so the stamp date simply mirrors the issue
                ' date.
                .FechaTimbrado = .InvoiceDate
                .Folio = Comprobante2_2.folio
                .FormaDePago = Comprobante2_2.formaDePago
                .IdgMaestra = Id
                ' Only the first traslado's importe becomes Iva; for example, traslados of 16.00
                ' and 8.00 give Iva = 16.00. With no traslados, Iva keeps whatever value the
                ' passed-in object already had.
                If Comprobante2_2.Impuestos.Traslados.Count > 0 Then
                    .Iva = Convert.ToDouble(Comprobante2_2.Impuestos.Traslados(0).importe)
                End If
                .ReceptorCalle = Comprobante2_2.Receptor.Domicilio.calle
                .ReceptorCodigoPostal = Comprobante2_2.Receptor.Domicilio.codigoPostal
                .ReceptorColonia = Comprobante2_2.Receptor.Domicilio.colonia
                .ReceptorEstado = Comprobante2_2.Receptor.Domicilio.estado
                .ReceptorMunicipio = Comprobante2_2.Receptor.Domicilio.municipio
                .ReceptorNoExterior = Comprobante2_2.Receptor.Domicilio.noExterior
                .ReceptorPais = Comprobante2_2.Receptor.Domicilio.pais
                .ReceptorRazonSocial = Comprobante2_2.Receptor.nombre
                .ReceptorRFC = Comprobante2_2.Receptor.rfc
                .Serie = Comprobante2_2.serie
                .Subtotal = Convert.ToDouble(Comprobante2_2.subTotal)
                .Total = Convert.ToDouble(Comprobante2_2.total)
            End With
            ' Each Concepto row yields exactly one detail line, in document order.
            For Each Row As DataRow In XmlData.Tables("Concepto").Rows
                Dim Det As New CLS_gComprobanteDetalleInfo
                ' Contains returns a Boolean, and ToString turns it into "True" or "False", which
                ' VB converts back to a Boolean for the If. A column exists if any Concepto
                ' carried that attribute; a row lacking it yields DBNull, and ToString turns that
                ' into an empty string.
                If XmlData.Tables("Concepto").Columns.Contains("noIdentificacion").ToString Then
                    Det.NoIdentificacion = Row("noIdentificacion").ToString
                End If
                If XmlData.Tables("Concepto").Columns.Contains("cantidad").ToString Then
                    Det.Cantidad = Row("cantidad").ToString
                End If
                If XmlData.Tables("Concepto").Columns.Contains("descripcion").ToString Then
                    Det.Descripcion = Row("descripcion").ToString
                End If
                If XmlData.Tables("Concepto").Columns.Contains("importe").ToString Then
                    Det.Importe = Row("importe").ToString
                End If
                If XmlData.Tables("Concepto").Columns.Contains("unidad").ToString Then
                    Det.Unidad = Row("unidad").ToString
                End If
                If XmlData.Tables("Concepto").Columns.Contains("valorUnitario").ToString Then
                    Det.valorUnitario = Row("valorUnitario").ToString
                End If
                ' Per-line transfer and withholding tax fields are set to zero or empty text,
                ' because this variant does not read per-concept taxes.
                Det.Tras_Base = 0D
                Det.Tras_Impuesto = ""
                Det.Tras_TipoFactor = ""
                Det.Tras_TasaoCuota = 0D
                Det.Tras_Importe = 0D
                Det.Ret_Base = 0D
                Det.Ret_Impuesto = ""
                Det.Ret_TipoFactor = ""
                Det.Ret_TasaoCuota = 0D
                Det.Ret_Importe = 0D
                Detalle.Add(Det)
            Next
            gComprobanteInfo.Detalle = Detalle
            Return gComprobanteInfo
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Unlike the 2.2 variant, the caller supplies the deserialized cfdv3_2 object, and the file is
    ''' reread only for the stamp and the concept lines. IdgMaestra is always set to 0 here.
    ''' </summary>
    Public Shared Function CreategComprobanteObject(ByVal gComprobanteInfo As CLS_gComprobanteInfo, ByVal Comprobante As cfdv3_2.Comprobante, ByVal FullFileName As String) As CLS_gComprobanteInfo
        Try
            Dim Comprobante_ As New CLS_ComprobanteInfo
            Dim CLS_IoXMLBAL As New CLS_IoXMLBAL
            Comprobante_.CFDXML = CLS_IoXMLBAL.ReadTextFile(FullFileName, Nothing)
            CLS_IoXMLBAL.RemoveAddendaNode(Comprobante_)
            CLS_IoXMLBAL.RemoveComplementosNode(Comprobante_)
            Dim sr As StringReader = New StringReader(Comprobante_.CFDXML)
            If gComprobanteInfo Is Nothing Then gComprobanteInfo = New CLS_gComprobanteInfo
            Dim XmlData As New System.Data.DataSet
            XmlData.ReadXml(sr)
            ' IIf evaluates both branches and returns Object; the result is converted back to
            ' String on assignment.
            Comprobante.serie = IIf(Comprobante.serie IsNot Nothing, Comprobante.serie, String.Empty)
            If gComprobanteInfo Is Nothing Then gComprobanteInfo = New CLS_gComprobanteInfo
            With gComprobanteInfo
                .CondicionesDePago = Comprobante.condicionesDePago
                .Descuento = Convert.ToDouble(Comprobante.descuento)
                .EmisorCalle = Comprobante.Emisor.DomicilioFiscal.calle
                .EmisorCodigoPostal = Comprobante.Emisor.DomicilioFiscal.codigoPostal
                .EmisorColonia = Comprobante.Emisor.DomicilioFiscal.colonia
                .EmisorEstado = Comprobante.Emisor.DomicilioFiscal.estado
                .EmisorMunicipio = Comprobante.Emisor.DomicilioFiscal.municipio
                .EmisorNoExterior = Comprobante.Emisor.DomicilioFiscal.noExterior
                .EmisorPais = Comprobante.Emisor.DomicilioFiscal.pais
                .EmisorRazonSocial = Comprobante.Emisor.nombre
                .EmisorRFC = Comprobante.Emisor.rfc
                .InvoiceDate = Comprobante.fecha
                ' Every stamp field is taken from the first row of the TimbreFiscalDigital table.
                ' CDate parses the FechaTimbrado attribute text, so a malformed value throws and
                ' is rethrown by the Catch.
                .FechaTimbrado = CDate(XmlData.Tables("TimbreFiscalDigital").Rows(0)("FechaTimbrado").ToString())
                .Folio = Comprobante.folio
                .FormaDePago = Comprobante.formaDePago
                .IdgMaestra = 0
                ' As in the 2.2 variant, only the first traslado's importe is taken as Iva.
                If Comprobante.Impuestos.Traslados.Count > 0 Then
                    .Iva = Convert.ToDouble(Comprobante.Impuestos.Traslados(0).importe)
                End If
                .NoCertificadoSAT = XmlData.Tables("TimbreFiscalDigital").Rows(0)("noCertificadoSAT").ToString()
                .ReceptorCalle = Comprobante.Receptor.Domicilio.calle
                .ReceptorCodigoPostal = Comprobante.Receptor.Domicilio.codigoPostal
                .ReceptorColonia = Comprobante.Receptor.Domicilio.colonia
                .ReceptorEstado = Comprobante.Receptor.Domicilio.estado
                .ReceptorMunicipio = Comprobante.Receptor.Domicilio.municipio
                .ReceptorNoExterior = Comprobante.Receptor.Domicilio.noExterior
                .ReceptorPais = Comprobante.Receptor.Domicilio.pais
                .ReceptorRazonSocial = Comprobante.Receptor.nombre
                .ReceptorRFC = Comprobante.Receptor.rfc
                .SelloCFD = XmlData.Tables("TimbreFiscalDigital").Rows(0)("SelloCFD").ToString()
                .SelloSAT = XmlData.Tables("TimbreFiscalDigital").Rows(0)("SelloSAT").ToString()
                .Serie = Comprobante.serie
                .Subtotal = Convert.ToDouble(Comprobante.subTotal)
                .Total = Convert.ToDouble(Comprobante.total)
                .UUID = XmlData.Tables("TimbreFiscalDigital").Rows(0)("UUID").ToString()
            End With
            ' Detail lines built here leave the Tras_ and Ret_ fields at whatever
            ' CLS_gComprobanteDetalleInfo initialises them to, unlike the 2.2 variant, which sets
            ' them explicitly.
            Dim Detalle As New List(Of CLS_gComprobanteDetalleInfo)
            For Each Row As DataRow In XmlData.Tables("Concepto").Rows
                Dim Det As New CLS_gComprobanteDetalleInfo
                ' Each column check guards against attributes that no Concepto in the file
                ' carries; such a column would be missing from the inferred table.
                If XmlData.Tables("Concepto").Columns.Contains("noIdentificacion").ToString Then
                    Det.NoIdentificacion = Row("noIdentificacion").ToString
                End If
                If XmlData.Tables("Concepto").Columns.Contains("cantidad").ToString Then
                    Det.Cantidad = Row("cantidad").ToString
                End If
                If XmlData.Tables("Concepto").Columns.Contains("descripcion").ToString Then
                    Det.Descripcion = Row("descripcion").ToString
                End If
                If XmlData.Tables("Concepto").Columns.Contains("importe").ToString Then
                    Det.Importe = Row("importe").ToString
                End If
                If XmlData.Tables("Concepto").Columns.Contains("unidad").ToString Then
                    Det.Unidad = Row("unidad").ToString
                End If
                If XmlData.Tables("Concepto").Columns.Contains("valorUnitario").ToString Then
                    Det.valorUnitario = Row("valorUnitario").ToString
                End If
                Detalle.Add(Det)
            Next
            ' The detail list replaces any Detail list already on a passed-in object rather than
            ' appending to it.
            gComprobanteInfo.Detalle = Detalle
            Return gComprobanteInfo
        Catch ex As Exception
            ' Any failure in reading, parsing or mapping reaches the caller; no partial object is
            ' returned.
            Throw ex
        End Try
    End Function
#End Region

#Region "ADDENDA"


#End Region
End Class
End Namespace
