' Builds the CLS_gComprobanteInfo summary of an invoice, either from a CFDI 3.3 XML file or from
' master-record data. The file-based method reads the raw text, repairs two mis-encoded letters
' and runs the addenda and complementos removal calls. It then loads the remaining XML into an
' untyped DataSet. Header fields come from the already-deserialized Comprobante argument, while
' the fiscal stamp values and per-concept lines and taxes are read from the DataSet tables. The
' string-based overload saves its XML to a temporary file and passes it to the overload taking a
' file name, an id and a version. The master-based overload fills the header from CLS_gMaestraInfo
' and adds one placeholder detail line.
Imports System.IO
Imports System.Data
Imports System.Web
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports CFDLib
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_3

Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer.GCORE.FacturasService
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.BusinessLayer.ServiceSave


Namespace BusinessLayer
    Partial Public Class CLS_IoXMLBAL

        ''' <summary>
        ''' Needs both the parsed Comprobante and the path of the same XML, because the stamp
        ''' attributes and the concept rows are read from the file text, not from the object. A
        ''' Nothing gComprobanteInfo is replaced with a new instance, which is then filled and
        ''' returned.
        ''' </summary>
        Public Function CreategComprobanteObject3_3(ByVal gComprobanteInfo As LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.CLS_gComprobanteInfo, ByVal Comprobante As cfdv3_3.Comprobante, ByVal FullFileName As String) _
            As LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.CLS_gComprobanteInfo

            Try


                Dim nComprobanteInfo As New CLS_ComprobanteInfo

                ' The two Replace calls turn the two-character sequences, produced when UTF-8 text
                ' is read as single-byte text, back into ü and Ü before any parsing.
                nComprobanteInfo.CFDXML = ReadTextFile(FullFileName, Nothing).Replace("Ã¼", "ü").Replace("Ãœ", "Ü")

                ' Both removal calls run before the StringReader below is created from CFDXML, so
                ' any change they make to that text is what the DataSet reads.
                RemoveAddendaNode(nComprobanteInfo)
                Dim libx As New CLS_IoXMLBAL()

                libx.RemoveComplementosNode(nComprobanteInfo)

                '2.- Definiendo el contenedor del arbol XML del nuevo CFDI (4.FI)
                Dim strRnd = New StringReader(nComprobanteInfo.CFDXML)

                If gComprobanteInfo Is Nothing Then gComprobanteInfo = New CLS_gComprobanteInfo

                Dim dsXmlObj As New DataSet, ex As Exception
                Try
                    '3.- Cargando el contenedor del arbol xml
                    dsXmlObj = New DataSet

                    ' ReadXml infers a schema from the document: each element name becomes a
                    ' table, attributes become columns, and nesting is kept through generated *_Id
                    ' columns. The concept and tax lookups further down depend on those columns.
                    dsXmlObj.ReadXml(strRnd)
                Catch ex
                    ' A StringReader can be consumed only once, so the retry builds a fresh reader
                    ' and DataSet from the same CFDXML text. It resets cont and attaches
                    ' Tables_CollectionChanging before reading again; if this second read fails,
                    ' the exception goes to the outer Catch.
                    cont = 0

                    strRnd = New StringReader(nComprobanteInfo.CFDXML)
                    dsXmlObj = New DataSet
                    AddHandler dsXmlObj.Tables.CollectionChanging, AddressOf Tables_CollectionChanging
                    dsXmlObj.ReadXml(strRnd)

                End Try
                Comprobante.Serie = IIf(Not (nComprobanteInfo Is Nothing), Comprobante.Serie, String.Empty)
                '------------------------CREACION DEL OBJETO COMPROBANTE (4.FI)-------------------------------
                If gComprobanteInfo Is Nothing Then gComprobanteInfo = New CLS_gComprobanteInfo

                With gComprobanteInfo
                    .CondicionesDePago = Comprobante.CondicionesDePago
                    .Descuento = Comprobante.Descuento

                    .EmisorRazonSocial = Comprobante.Emisor.Nombre
                    .EmisorRFC = Comprobante.Emisor.Rfc

                    .InvoiceDate = Comprobante.Fecha
                    ' Only the first TimbreFiscalDigital row is used. If the stamp table or the
                    ' column is absent, the lookup throws and the outer Catch rethrows it to the
                    ' caller. CDate parses the text with the current culture's rules.
                    .FechaTimbrado = CDate(dsXmlObj.Tables("TimbreFiscalDigital").Rows(0)("FechaTimbrado").ToString())
                    .Folio = Comprobante.Folio
                    .FormaDePago = Comprobante.FormaPago
                    .IdgMaestra = Nothing 'Sin ID de la gMaestra, es invocado sin referencia de maestra previa.

                    ' Sums the transferred taxes with code "002" (IVA) only. Impuestos and
                    ' Traslados must not be Nothing.
                    If Comprobante.Impuestos.Traslados.Count > 0 Then
                        ' Example: traslados of 002 for 16.00, 002 for 8.00 and 003 for 5.00 give
                        ' Iva = 24.00. With no traslados, Iva keeps whatever the incoming object
                        ' already held.
                        .Iva = CType(Comprobante.Impuestos.Traslados.Where(Function(t) t.Impuesto = "002").Sum(Function(t) t.Importe), Double)
                    End If

                    .NoCertificadoSAT = dsXmlObj.Tables("TimbreFiscalDigital").Rows(0)("noCertificadoSAT").ToString()

                    .Confirmacion = Comprobante.Confirmacion

                    ' CfdiRelacionados must not be Nothing here, even for invoices with no related
                    ' CFDIs.
                    .CfdiRelacionadoTipoRelacion = Comprobante.CfdiRelacionados.TipoRelacion
                    Dim ilen As Integer = Comprobante.CfdiRelacionados.CfdiRelacionado.Count
                    If ilen > 0 Then
                        Dim sUUids As String = ""
                        ' Joins the related UUIDs with commas and no trailing separator, stripping
                        ' line feeds. For example, UUIDs A, B and C produce "A,B,C". With zero
                        ' related entries, CfdiRelacionadoUUID is left unchanged.
                        For index = 0 To ilen - 1
                            'Store the values in result string
                            sUUids = sUUids + Comprobante.CfdiRelacionados.CfdiRelacionado(index).UUID.Replace(vbLf, String.Empty) + IIf(index < ilen - 1, ",", "")
                        Next
                        .CfdiRelacionadoUUID = sUUids
                    End If

                    .ReceptorRazonSocial = Comprobante.Receptor.Nombre
                    .ReceptorRFC = Comprobante.Receptor.Rfc
                    .ReceptorResidenciafiscal = Comprobante.Receptor.ResidenciaFiscal
                    .ReceptorNumregidtrib = Comprobante.Receptor.NumRegIdTrib
                    .ReceptorUsoCFDI = Comprobante.Receptor.UsoCFDI

                    .SelloCFD = dsXmlObj.Tables("TimbreFiscalDigital").Rows(0)("SelloCFD").ToString()
                    .SelloSAT = dsXmlObj.Tables("TimbreFiscalDigital").Rows(0)("SelloSAT").ToString()
                    .Serie = Comprobante.Serie

                    ' SubTotal and Total are converted to Double for the summary object, while the
                    ' per-tax values below are kept as Decimal.
                    .Subtotal = CType(Comprobante.SubTotal, Double)
                    .Total = CType(Comprobante.Total, Double)

                    .UUID = dsXmlObj.Tables("TimbreFiscalDigital").Rows(0)("UUID").ToString()


                    Dim sCondicionesDePago As String = String.Empty
                    Dim sFormaDePago As String = String.Empty
                    Dim sMetodoDePago As String = String.Empty

                    ' With no Concepto table, Detalle is not assigned, so a reused
                    ' gComprobanteInfo keeps any previous detail list.
                    If dsXmlObj.Tables.Contains("Concepto") Then
                        Dim lstDetalle As New List(Of CLS_gComprobanteDetalleInfo)
                        For Each cRow As DataRow In dsXmlObj.Tables("Concepto").Rows

                            Dim pRow = New CLS_gComprobanteDetalleInfo()
                            ' Each optional attribute is copied only when ReadXml created a column
                            ' for it. Column lookups on a DataColumnCollection ignore case.
                            If dsXmlObj.Tables("Concepto").Columns.Contains("noIdentificacion").ToString() Then
                                pRow.NoIdentificacion = cRow("noIdentificacion").ToString()
                            End If
                            If dsXmlObj.Tables("Concepto").Columns.Contains("cantidad").ToString() Then
                                pRow.Cantidad = cRow("cantidad").ToString()
                            End If
                            If dsXmlObj.Tables("Concepto").Columns.Contains("descripcion").ToString() Then
                                pRow.Descripcion = cRow("descripcion").ToString()
                            End If
                            If dsXmlObj.Tables("Concepto").Columns.Contains("importe").ToString() Then
                                pRow.Importe = cRow("importe").ToString()
                            End If
                            If dsXmlObj.Tables("Concepto").Columns.Contains("unidad").ToString() Then
                                pRow.Unidad = cRow("unidad").ToString()
                            End If
                            If dsXmlObj.Tables("Concepto").Columns.Contains("valorUnitario").ToString() Then
                                pRow.valorUnitario = cRow("valorUnitario").ToString()
                            End If
                            If dsXmlObj.Tables("Concepto").Columns.Contains("ClaveProdServ").ToString() Then
                                pRow.ClaveProdServ = cRow("ClaveProdServ").ToString()
                            End If
                            If dsXmlObj.Tables("Concepto").Columns.Contains("ClaveUnidad").ToString() Then
                                pRow.ClaveUnidad = cRow("ClaveUnidad").ToString()
                            End If
                            If dsXmlObj.Tables("Concepto").Columns.Contains("Descuento").ToString() Then
                                ' An empty Descuento attribute becomes 0 rather than an empty
                                ' string.
                                pRow.DescuentoC = IIf(cRow("Descuento").ToString() = "", 0, cRow("Descuento").ToString())
                            End If

                            ' The Impuestos table can hold rows for both concept-level and
                            ' invoice-level Impuestos elements. Filtering on Concepto_Id keeps
                            ' only the rows nested under the current concept.
                            If Not (dsXmlObj Is Nothing) AndAlso dsXmlObj.Tables.Contains("Impuestos") AndAlso dsXmlObj.Tables("Impuestos").Rows.Count > 0 Then
                                Dim dtImpuestos As DataTable = dsXmlObj.Tables("Impuestos")
                                If dtImpuestos.Columns.Contains("Concepto_Id") Then
                                    ' The filter is built as text, for example "Concepto_Id=3".
                                    ' This relies on Concepto_Id being the numeric key that
                                    ' ReadXml generates.
                                    Dim dtImpuestosDeConcepto() As DataRow = dtImpuestos.Select(String.Format("Concepto_Id={0}", cRow("Concepto_Id").ToString()))
                                    If Not (dtImpuestosDeConcepto Is Nothing) AndAlso dtImpuestosDeConcepto.Length > 0 Then
                                        Dim impuestosProducto As New List(Of CLS_ImpuestoProducto_Info)
                                        For Each oRow As DataRow In dtImpuestosDeConcepto
                                            If Not (dsXmlObj Is Nothing) AndAlso dsXmlObj.Tables.Contains("Traslados") AndAlso dsXmlObj.Tables("Traslados").Rows.Count > 0 Then
                                                ' Walks down the nesting chain Impuestos, Traslados
                                                ' and Traslado, matching each level through the
                                                ' parent's generated Id column.
                                                Dim dtTraslados() As DataRow = dsXmlObj.Tables("Traslados").Select(String.Format("Impuestos_Id={0}", oRow("Impuestos_Id").ToString()))
                                                If Not (dtTraslados Is Nothing) AndAlso dtTraslados.Length > 0 Then
                                                    For Each tRow As DataRow In dtTraslados
                                                        ' The Traslado table is indexed directly, so it must
                                                        ' exist whenever Traslados has matching rows.
                                                        Dim dtTraslado() As DataRow = dsXmlObj.Tables("Traslado").Select(String.Format("Traslados_Id={0}", tRow("Traslados_Id").ToString()))
                                                        If Not (dtTraslado Is Nothing) AndAlso dtTraslado.Length > 0 Then
                                                            ' When a concept has several traslados, each pass
                                                            ' overwrites the Tras_ fields on pRow, so pRow ends
                                                            ' with the last one's values. The full set is kept
                                                            ' as separate entries in impuestosProducto.
                                                            For Each dT As DataRow In dtTraslado
                                                                If Not IsDBNull(dT("Base")) Then
                                                                    pRow.Tras_Base = IIf(dT("Base").ToString() = "", 0, dT("Base").ToString())
                                                                End If
                                                                If Not IsDBNull(dT("Impuesto")) Then
                                                                    pRow.Tras_Impuesto = dT("Impuesto").ToString()
                                                                End If
                                                                If Not IsDBNull(dT("TipoFactor")) Then
                                                                    pRow.Tras_TipoFactor = dT("TipoFactor").ToString()
                                                                End If
                                                                ' This name check also matches the TasaOCuota column
                                                                ' because the lookup ignores case.
                                                                If dsXmlObj.Tables("Traslado").Columns.Contains("TasaoCuota") Then
                                                                    If Not IsDBNull(dT("TasaOCuota")) Then
                                                                        pRow.Tras_TasaoCuota = IIf(dT("TasaOCuota").ToString() = "", 0, dT("TasaOCuota").ToString())
                                                                    End If
                                                                End If
                                                                If dsXmlObj.Tables("Traslado").Columns.Contains("Importe") Then
                                                                    If Not IsDBNull(dT("Importe")) Then
                                                                        pRow.Tras_Importe = IIf(dT("Importe").ToString() = "", 0, dT("Importe").ToString())
                                                                        If Not IsDBNull(dT("Impuesto")) Then

                                                                            ' The tax code selects the field: "002" or "IVA"
                                                                            ' sets Tras_Iva, and "003" or "IEPS" sets Tras_IEPS.
                                                                            ' Any other code, such as "001", sets neither field,
                                                                            ' although Tras_Importe was still set above.
                                                                            Select Case dT("Impuesto")
                                                                                Case "002", "IVA" : pRow.Tras_Iva = IIf(Not IsDBNull(dT("Importe")), dT("Importe"), 0)
                                                                                Case "003", "IEPS" : pRow.Tras_IEPS = IIf(Not IsDBNull(dT("Importe")), dT("Importe"), 0)
                                                                            End Select
                                                                        End If
                                                                    End If
                                                                End If
                                                                ' Each traslado becomes one
                                                                ' CLS_ImpuestoProducto_Info. Numeric attributes are
                                                                ' parsed from text with Convert.ToDecimal, which
                                                                ' uses the current culture. A column that is DBNull
                                                                ' leaves the matching property at its default.
                                                                Dim ipi = New CLS_ImpuestoProducto_Info
                                                                With ipi
                                                                    If Not IsDBNull(dT("Base")) Then .Base = If(dT("Base") Is DBNull.Value, Convert.ToDecimal(0), Convert.ToDecimal(dT("Base").ToString()))
                                                                    If dsXmlObj.Tables("Traslado").Columns.Contains("Importe") Then
                                                                        If Not IsDBNull(dT("Importe")) Then .Importe = If(dT("Importe") Is DBNull.Value, Convert.ToDecimal(0), Convert.ToDecimal(dT("Importe").ToString()))
                                                                    End If
                                                                    If Not IsDBNull(dT("Impuesto")) Then .Impuesto = If(dT("Impuesto") Is DBNull.Value, String.Empty, dT("Impuesto").ToString())
                                                                    If dsXmlObj.Tables("Traslado").Columns.Contains("TasaOCuota") Then
                                                                        If Not IsDBNull(dT("TasaOCuota")) Then .TasaOCuota = If(dT("TasaOCuota") Is DBNull.Value, Convert.ToDecimal(0), Convert.ToDecimal(dT("TasaOCuota").ToString()))
                                                                    End If
                                                                    ' Tipo tells transferred and withheld taxes apart,
                                                                    ' because both kinds go into the same list.
                                                                    .Tipo = "Traslado"
                                                                    If Not IsDBNull(dT("TipoFactor")) Then .TipoFactor = If(dT("TipoFactor") Is DBNull.Value, String.Empty, dT("TipoFactor").ToString())

                                                                End With
                                                                impuestosProducto.Add(ipi)

                                                            Next

                                                        End If
                                                    Next

                                                End If
                                            End If

                                            ' Withholdings follow the same three-level walk as
                                            ' traslados, through Retenciones and Retencion linked
                                            ' by Retenciones_Id. They fill the Ret_ fields, which
                                            ' again hold the last withholding's values.
                                            If Not (dsXmlObj Is Nothing) AndAlso dsXmlObj.Tables.Contains("Retenciones") AndAlso dsXmlObj.Tables("Retenciones").Rows.Count > 0 Then
                                                Dim dtRetenciones() As DataRow = dsXmlObj.Tables("Retenciones").Select(String.Format("Impuestos_Id={0}", oRow("Impuestos_Id").ToString()))
                                                If Not (dtRetenciones Is Nothing) AndAlso dtRetenciones.Length > 0 Then
                                                    For Each tRow As DataRow In dtRetenciones
                                                        ' The Retencion table is indexed directly, so it
                                                        ' must exist whenever Retenciones has matching rows.
                                                        Dim dtRetencion() As DataRow = dsXmlObj.Tables("Retencion").Select(String.Format("Retenciones_Id={0}", tRow("Retenciones_Id").ToString()))
                                                        If Not (dtRetencion Is Nothing) AndAlso dtRetencion.Length > 0 Then
                                                            For Each dT As DataRow In dtRetencion
                                                                If Not IsDBNull(dT("Base")) Then
                                                                    pRow.Ret_Base = IIf(dT("Base").ToString() = "", 0, dT("Base").ToString())
                                                                End If
                                                                If Not IsDBNull(dT("Impuesto")) Then
                                                                    pRow.Ret_Impuesto = dT("Impuesto").ToString()
                                                                End If
                                                                If Not IsDBNull(dT("TipoFactor")) Then
                                                                    pRow.Ret_TipoFactor = dT("TipoFactor").ToString()
                                                                End If
                                                                If dsXmlObj.Tables("Retencion").Columns.Contains("TasaoCuota") Then
                                                                    If Not IsDBNull(dT("TasaoCuota")) Then
                                                                        pRow.Ret_TasaoCuota = IIf(dT("TasaoCuota").ToString() = "", 0, dT("TasaoCuota").ToString())
                                                                    End If
                                                                End If
                                                                If dsXmlObj.Tables("Retencion").Columns.Contains("Importe") Then
                                                                    If Not IsDBNull(dT("Importe")) Then
                                                                        pRow.Ret_Importe = IIf(dT("Importe").ToString() = "", 0, dT("Importe").ToString())
                                                                    End If
                                                                End If

                                                                ' The entry is built the same way as for traslados;
                                                                ' only Tipo differs.
                                                                Dim ipi = New CLS_ImpuestoProducto_Info
                                                                With ipi
                                                                    If Not IsDBNull(dT("Base")) Then .Base = If(dT("Base") Is DBNull.Value, Convert.ToDecimal(0), Convert.ToDecimal(dT("Base").ToString()))
                                                                    If dsXmlObj.Tables("Retencion").Columns.Contains("Importe") Then
                                                                        If Not IsDBNull(dT("Importe")) Then .Importe = If(dT("Importe") Is DBNull.Value, Convert.ToDecimal(0), Convert.ToDecimal(dT("Importe").ToString()))
                                                                    End If
                                                                    If Not IsDBNull(dT("Impuesto")) Then .Impuesto = If(dT("Impuesto") Is DBNull.Value, String.Empty, dT("Impuesto").ToString())
                                                                    If dsXmlObj.Tables("Retencion").Columns.Contains("TasaOCuota") Then
                                                                        If Not IsDBNull(dT("TasaOCuota")) Then .TasaOCuota = If(dT("TasaOCuota") Is DBNull.Value, Convert.ToDecimal(0), Convert.ToDecimal(dT("TasaOCuota").ToString()))
                                                                    End If
                                                                    ' Marks the entry as withheld so it can be told
                                                                    ' apart from traslados in the shared list.
                                                                    .Tipo = "Retencion"
                                                                    If Not IsDBNull(dT("TipoFactor")) Then .TipoFactor = If(dT("TipoFactor") Is DBNull.Value, String.Empty, dT("TipoFactor").ToString())
                                                                End With
                                                                impuestosProducto.Add(ipi)

                                                            Next

                                                        End If
                                                    Next
                                                End If
                                            End If

                                        Next
                                        ' Impuesto is assigned only when at least one Impuestos
                                        ' row matched the concept. The list can still be empty if
                                        ' that row had neither traslados nor retenciones.
                                        pRow.Impuesto = impuestosProducto
                                    End If
                                End If
                            End If
                            ' Every Concepto row yields exactly one detail entry, whether or not
                            ' taxes were found for it.
                            lstDetalle.Add(pRow)
                        Next
                        .Detalle = lstDetalle
                    End If

                End With

                Return gComprobanteInfo

            Catch ex As Exception
                ' Any failure is passed back to the caller, including a missing
                ' TimbreFiscalDigital table, an unparsable number or a Nothing section on
                ' Comprobante.
                Throw ex
            End Try

        End Function
        Public Shared Function CreategComprobanteObject(ByVal Id As Integer, ByVal xml As String) As CLS_gComprobanteInfo
            ' LoadXml rejects malformed text before any file is written.
            Dim doc = New XmlDocument()
            doc.LoadXml(xml)
            ' The temporary name comes from Rnd(), a Single in the range [0, 1), so it looks like
            ' "0.7055475.xml" in the current directory.
            Dim filename = Path.Combine(Directory.GetCurrentDirectory(), String.Format("{0}.xml", Rnd()))
            doc.Save(filename)
            ' Concatenating both attribute spellings yields whichever one is present, because
            ' GetAttribute returns an empty string for a missing attribute. For example, "3.3" &
            ' "" gives "3.3".
            Dim obj = CreategComprobanteObject(filename, Id, doc.DocumentElement.GetAttribute("Version") & doc.DocumentElement.GetAttribute("version"))
            ' The temporary file is removed once the parse returns normally.
            If File.Exists(filename) Then
                File.Delete(filename)
            End If
            Return obj
        End Function

        ''' <summary>
        ''' Used when no XML is available. Header values are copied from the master record, and
        ''' IdgMaestra is set to the given Id.
        ''' </summary>
        Public Shared Function CreategComprobanteObject(ByVal gComprobanteInfo As CLS_gComprobanteInfo, ByVal gMaestraInfo As CLS_gMaestraInfo, ByVal Id As Integer) As CLS_gComprobanteInfo
            Try

                If gComprobanteInfo Is Nothing Then gComprobanteInfo = New CLS_gComprobanteInfo

                Dim detalle As New List(Of CLS_gComprobanteDetalleInfo)

                With gComprobanteInfo
                    ' The master record carries no discount or tax breakdown, so Descuento and Iva
                    ' are set to zero.
                    .Descuento = 0.0

                    .EmisorRazonSocial = gMaestraInfo.RazonSocialEmisor
                    .EmisorRFC = gMaestraInfo.RFCEmisor

                    .InvoiceDate = gMaestraInfo.FechaFacturacion
                    ' CDate converts the master's FechaTimbrado with the current culture's rules;
                    ' a value that cannot be converted throws, and the Catch rethrows it.
                    .FechaTimbrado = CDate(gMaestraInfo.FechaTimbrado)
                    .IdgMaestra = Id
                    .Iva = 0.0

                    .ReceptorRazonSocial = gMaestraInfo.RazonSocialReceptor
                    .ReceptorRFC = gMaestraInfo.RFCReceptor
                    .Subtotal = gMaestraInfo.Subtotal
                    .Total = gMaestraInfo.Total
                    .UUID = gMaestraInfo.uuid

                    'Nota: Producto Unitario dummy.
                    Dim pRw As New CLS_gComprobanteDetalleInfo()
                    ' The placeholder line has quantity 1, with both unit value and amount equal
                    ' to the Subtotal, so 1 × Subtotal equals the line amount. For example, a
                    ' Subtotal of 500 gives one line of 1 × 500 = 500.
                    pRw.NoIdentificacion = "XXXX"
                    pRw.Cantidad = 1
                    pRw.Descripcion = "Producto Creado automaticamente."
                    pRw.Importe = gMaestraInfo.Subtotal
                    pRw.Unidad = "N/A"
                    pRw.valorUnitario = gMaestraInfo.Subtotal

                    'Inicializamos el producto dummy en el comproante
                    If .Detalle Is Nothing Then .Detalle = New List(Of CLS_gComprobanteDetalleInfo)
                    .Detalle.Add(pRw)
                End With

                Return gComprobanteInfo

            Catch ex As Exception
                ' Errors, such as a Nothing gMaestraInfo, are passed back to the caller unchanged
                ' in type.
                Throw ex
            End Try

        End Function
    End Class
End Namespace
