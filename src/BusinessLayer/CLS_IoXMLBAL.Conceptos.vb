' Turns stamped invoice XML into the business layer's invoice and line-item objects.
' GetConceptos3_3 works on a DataSet already read from XML and walks the Concepto rows. It follows
' the id columns Concepto_Id, Impuestos_Id, Traslados_Id and Retenciones_Id down to each
' transferred and withheld tax, so every line item gets flat tax fields and a list of tax entries.
' CreategComprobanteObject reads one invoice file two ways: edited text loaded into a DataSet for
' the stamp data and line items, and a typed Comprobante for header, issuer and receiver data. It
' does not call GetConceptos3_3, so its line items carry only basic fields with tax fields zeroed.
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_2
Imports ThoughtWorks.QRCode
Namespace BusinessLayer
Partial Public Class CLS_IoXMLBAL


    ''' <summary>
    ''' Returns Nothing when the DataSet has no Concepto table, and an empty list when that table
    ''' has no rows. One detail object is built per Concepto row, in row order. A column is read
    ''' only when it exists, so a missing column leaves that property at its default. A present but
    ''' empty cantidad, importe or valorUnitario makes CDbl fail, while Descuento falls back to 0.
    ''' </summary>
    Public Shared Function GetConceptos3_3(ByVal ds As DataSet) As List(Of CLS_gComprobanteDetalleInfo)
        Try
            Dim Lista As New List(Of CLS_gComprobanteDetalleInfo)

            Dim TrasImpuestos As String = String.Empty
            Dim RetImpuestos As String = String.Empty
            Dim Impuestos As String = String.Empty

            If ds.Tables.Contains("Concepto") Then
                For Each row As DataRow In ds.Tables("Concepto").Rows
                    Dim c As New CLS_gComprobanteDetalleInfo

                    ' Columns.Contains returns a Boolean. ToString makes it the text True or
                    ' False, and the If turns that back into a Boolean, so each of these lines
                    ' assigns only when the column exists.
                    If ds.Tables("Concepto").Columns.Contains("noIdentificacion").ToString Then c.NoIdentificacion = row("noIdentificacion").ToString
                    If ds.Tables("Concepto").Columns.Contains("cantidad").ToString Then c.Cantidad = CDbl(row("cantidad").ToString)
                    If ds.Tables("Concepto").Columns.Contains("descripcion").ToString Then c.Descripcion = row("descripcion").ToString
                    If ds.Tables("Concepto").Columns.Contains("importe").ToString Then c.Importe = CDbl(row("importe").ToString)
                    If ds.Tables("Concepto").Columns.Contains("unidad").ToString Then c.Unidad = row("unidad").ToString
                    If ds.Tables("Concepto").Columns.Contains("valorUnitario").ToString Then c.valorUnitario = CDbl(row("valorUnitario").ToString)
                    If ds.Tables("Concepto").Columns.Contains("ClaveProdServ").ToString Then c.ClaveProdServ = row("ClaveProdServ").ToString
                    If ds.Tables("Concepto").Columns.Contains("ClaveUnidad").ToString Then c.ClaveUnidad = row("ClaveUnidad").ToString
                    ' An empty Descuento becomes 0 instead of failing the decimal conversion. For
                    ' example, "" gives 0 and "12.50" gives 12.5.
                    If ds.Tables("Concepto").Columns.Contains("Descuento").ToString Then c.DescuentoC = CDec(IIf(row("Descuento").ToString = "", 0, row("Descuento").ToString))
                    'Tabla Impuestos
                    If ds.Tables.Contains("Impuestos") AndAlso ds.Tables("Impuestos").Rows.Count > 0 AndAlso ds.Tables("Concepto").Columns.Contains("Concepto_Id") AndAlso ds.Tables("Impuestos").Columns.Contains("Concepto_Id") Then
                        ' Taxes are linked only when Impuestos has rows and both tables carry
                        ' Concepto_Id. The filter compares against the quoted id, which picks out
                        ' this concepto's Impuestos rows; several rows can match.
                        Dim rows() As DataRow = ds.Tables("Impuestos").Select(String.Format("Concepto_Id = '{0}'", row("Concepto_Id")))
                        If rows IsNot Nothing AndAlso rows.Count > 0 Then
                            ' Collects every transfer and withholding entry for this concepto
                            ' across all of its matching Impuestos rows. It is attached to c only
                            ' when at least one Impuestos row matched.
                            Dim ImpProdList As New List(Of CLS_ImpuestoProducto_Info)
                            'TRASLADOS
                            If ds.Tables.Contains("Traslados") AndAlso ds.Tables("Traslados").Rows.Count > 0 Then
                                ' Transferred taxes are found through a three-level chain:
                                ' Impuestos row, then Traslados rows by Impuestos_Id, then
                                ' Traslado rows by Traslados_Id. Each level is skipped when its
                                ' table is missing or empty.
                                For Each rowim As DataRow In rows
                                    Dim rowsTras() As DataRow = ds.Tables("Traslados").Select(String.Format("Impuestos_Id = '{0}'", rowim("Impuestos_Id")))
                                    If rowsTras IsNot Nothing AndAlso rowsTras.Count > 0 Then
                                        If ds.Tables.Contains("Traslado") AndAlso ds.Tables("Traslado").Rows.Count > 0 Then
                                            For Each rowtras As DataRow In rowsTras
                                                Dim rowtra() As DataRow = ds.Tables("Traslado").Select(String.Format("Traslados_Id = '{0}'", rowtras("Traslados_Id")))
                                                If rowtra IsNot Nothing AndAlso rowtra.Count > 0 Then
                                                    For Each rwtras As DataRow In rowtra
                                                        ' Each Traslado row overwrites the flat Tras_
                                                        ' fields, so with several rows they end up holding
                                                        ' the last row's values. ImpProdList keeps one entry
                                                        ' per row.
                                                        If ds.Tables("Traslado").Columns.Contains("Base") Then c.Tras_Base = CDec(If(rwtras("Base").ToString = "", 0, rwtras("Base").ToString))
                                                        If ds.Tables("Traslado").Columns.Contains("Impuesto").ToString Then c.Tras_Impuesto = rwtras("Impuesto").ToString
                                                        If ds.Tables("Traslado").Columns.Contains("TipoFactor").ToString Then c.Tras_TipoFactor = rwtras("TipoFactor").ToString
                                                        If ds.Tables("Traslado").Columns.Contains("TasaOCuota").ToString Then c.Tras_TasaoCuota = CDec(If(rwtras("TasaOCuota").ToString = "", 0, rwtras("TasaOCuota").ToString))
                                                        If ds.Tables("Traslado").Columns.Contains("Importe").ToString Then
                                                            c.Tras_Importe = CDec(If(rwtras("Importe").ToString = "", 0, rwtras("Importe").ToString))
                                                            ' Impuesto code 002 or the name IVA sends the amount
                                                            ' to Tras_Iva, and 003 or IEPS sends it to
                                                            ' Tras_IEPS; any other value only sets Tras_Importe.
                                                            ' Example: rows IVA 16.00 then IEPS 8.00 leave
                                                            ' Tras_Iva 16, Tras_IEPS 8 and Tras_Importe 8.
                                                            If rwtras("Impuesto") IsNot DBNull.Value Then
                                                                Select Case rwtras("Impuesto")
                                                                    Case "002", "IVA"
                                                                        c.Tras_Iva = CDec(If(rwtras("Importe") IsNot DBNull.Value, rwtras("Importe"), 0))
                                                                    Case "003", "IEPS"
                                                                        c.Tras_IEPS = CDec(If(rwtras("Importe") IsNot DBNull.Value, rwtras("Importe"), 0))
                                                                End Select
                                                            End If
                                                        End If
                                                        ' Each Traslado row also becomes its own tax entry
                                                        ' tagged Traslado. Base, Impuesto and TipoFactor are
                                                        ' read here without a column check, so the Traslado
                                                        ' table must contain those columns.
                                                        Dim imp As New CLS_ImpuestoProducto_Info
                                                        With imp
                                                            If Not IsDBNull(rwtras("Base")) Then .Base = If(rwtras("Base") Is DBNull.Value, Convert.ToDecimal(0), Convert.ToDecimal(rwtras("Base").ToString))
                                                            If ds.Tables("Traslado").Columns.Contains("Importe") AndAlso Not IsDBNull(rwtras("Importe")) Then .Importe = If(rwtras("Importe") Is DBNull.Value, Convert.ToDecimal(0), Convert.ToDecimal(rwtras("Importe").ToString))
                                                            If Not IsDBNull(rwtras("Impuesto")) Then .Impuesto = If(rwtras("Impuesto") Is DBNull.Value, String.Empty, rwtras("Impuesto").ToString)
                                                            If ds.Tables("Traslado").Columns.Contains("TasaOCuota") AndAlso Not IsDBNull(rwtras("TasaOCuota")) Then .TasaOCuota = If(rwtras("TasaOCuota") Is DBNull.Value, Convert.ToDecimal(0), Convert.ToDecimal(rwtras("TasaOCuota").ToString))
                                                            .Tipo = "Traslado"
                                                            If Not IsDBNull(rwtras("TipoFactor")) Then .TipoFactor = If(rwtras("TipoFactor") Is DBNull.Value, String.Empty, rwtras("TipoFactor").ToString)
                                                        End With
                                                        ImpProdList.Add(imp)
                                                    Next
                                                End If
                                            Next
                                        End If
                                    End If
                                Next
                            End If
                            'RETENCIONES
                            If ds.Tables.Contains("Retenciones") AndAlso ds.Tables("Retenciones").Rows.Count > 0 Then
                                ' Withholdings follow the same chain through Retenciones and
                                ' Retencion, using Impuestos_Id and Retenciones_Id. They are
                                ' appended to the same list after all of this concepto's
                                ' transfers.
                                For Each rowim As DataRow In rows
                                    Dim rowsTras() As DataRow = ds.Tables("Retenciones").Select(String.Format("Impuestos_Id = '{0}'", rowim("Impuestos_Id")))
                                    If rowsTras IsNot Nothing AndAlso rowsTras.Count > 0 Then
                                        If ds.Tables.Contains("Retencion") AndAlso ds.Tables("Retencion").Rows.Count > 0 Then
                                            For Each rowtras As DataRow In rowsTras
                                                Dim rowtra() As DataRow = ds.Tables("Retencion").Select(String.Format("Retenciones_Id = '{0}'", rowtras("Retenciones_Id")))
                                                If rowtra IsNot Nothing AndAlso rowtra.Count > 0 Then
                                                    For Each rwtras As DataRow In rowtra
                                                        ' As with transfers, the flat Ret_ fields keep the
                                                        ' last Retencion row's values. Unlike transfers, no
                                                        ' per-tax split such as Tras_Iva is made.
                                                        If ds.Tables("Retencion").Columns.Contains("Base").ToString Then c.Ret_Base = CDec(If(rwtras("Base").ToString = "", 0, rwtras("Base").ToString))
                                                        If ds.Tables("Retencion").Columns.Contains("Impuesto").ToString Then c.Ret_Impuesto = rwtras("Impuesto").ToString
                                                        If ds.Tables("Retencion").Columns.Contains("TipoFactor").ToString Then c.Ret_TipoFactor = rwtras("TipoFactor").ToString
                                                        If ds.Tables("Retencion").Columns.Contains("TasaoCuota").ToString Then c.Ret_TasaoCuota = CDec(If(rwtras("TasaoCuota").ToString = "", 0, rwtras("TasaoCuota").ToString))
                                                        If ds.Tables("Retencion").Columns.Contains("Importe").ToString Then c.Ret_Importe = CDec(If(rwtras("Importe").ToString = "", 0, rwtras("Importe").ToString))
                                                        Dim imp As New CLS_ImpuestoProducto_Info
                                                        With imp
                                                            If Not IsDBNull(rwtras("Base")) Then .Base = If(rwtras("Base") Is DBNull.Value, Convert.ToDecimal(0), Convert.ToDecimal(rwtras("Base").ToString))
                                                            If ds.Tables("Retencion").Columns.Contains("Importe") AndAlso Not IsDBNull(rwtras("Importe")) Then .Importe = If(rwtras("Importe") Is DBNull.Value, Convert.ToDecimal(0), Convert.ToDecimal(rwtras("Importe").ToString))
                                                            If Not IsDBNull(rwtras("Impuesto")) Then .Impuesto = If(rwtras("Impuesto") Is DBNull.Value, String.Empty, rwtras("Impuesto").ToString)
                                                            If ds.Tables("Retencion").Columns.Contains("TasaOCuota") AndAlso Not IsDBNull(rwtras("TasaOCuota")) Then .TasaOCuota = If(rwtras("TasaOCuota") Is DBNull.Value, Convert.ToDecimal(0), Convert.ToDecimal(rwtras("TasaOCuota").ToString))
                                                            ' The Tipo tag is the only thing that tells
                                                            ' withholding entries apart from transfer entries in
                                                            ' the shared list.
                                                            .Tipo = "Retencion"
                                                            If Not IsDBNull(rwtras("TipoFactor")) Then .TipoFactor = If(rwtras("TipoFactor") Is DBNull.Value, String.Empty, rwtras("TipoFactor").ToString)
                                                        End With
                                                        ImpProdList.Add(imp)
                                                    Next
                                                End If
                                            Next
                                        End If
                                    End If
                                Next
                            End If
                            ' Assigned whenever matching Impuestos rows exist. If none of them led
                            ' to a Traslado or Retencion row, the list is empty rather than
                            ' Nothing.
                            c.Impuesto = ImpProdList
                        End If
                    End If
                    ' Every concepto is added, whether or not any taxes were found for it.
                    Lista.Add(c)
                Next
                Return Lista
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' Any failure is rethrown as a plain Exception whose message is prefixed with the
            ' method name, for example a non-numeric cantidad or a missing Base column.
            Throw New Exception(String.Format("GetConceptos3_3:{0}", ex.Message))
        End Try
    End Function

    ''' <summary>
    ''' Fills gComprobanteInfo, or a new object when Nothing is passed, from the invoice file at
    ''' FullFileName, and stores Id as IdgMaestra. The file must yield a TimbreFiscalDigital table
    ''' with at least one row, an issuer DomicilioFiscal and a receiver Domicilio, because all of
    ''' these are read without checks.
    ''' </summary>
    Public Shared Function CreategComprobanteObject(ByVal gComprobanteInfo As CLS_gComprobanteInfo, ByVal FullFileName As String, ByVal Id As Integer) As CLS_gComprobanteInfo
        Try
            Dim CLS_ComprobanteInfo As New CLS_ComprobanteInfo
            Dim BAL As New CLS_IoXMLBAL
            ' The file text goes into the holder's CFDXML, and two mis-encoded sequences are
            ' replaced with ü and Ü before parsing, so text in the DataSet shows the intended
            ' letters.
            CLS_ComprobanteInfo.CFDXML = BAL.ReadTextFile(FullFileName, Nothing).Replace("Ã¼", "ü").Replace("Ãœ", "Ü")
            ' Both removals act on the holder's CFDXML before the StringReader is created, so the
            ' DataSet is built from the edited text.
            BAL.RemoveAddendaNode(CLS_ComprobanteInfo)
            BAL.RemoveComplementosNode(CLS_ComprobanteInfo)
            Dim reader As New System.IO.StringReader(CLS_ComprobanteInfo.CFDXML)

            If gComprobanteInfo Is Nothing Then gComprobanteInfo = New CLS_gComprobanteInfo()

            Dim ds2 As New DataSet()
            ' ReadXml infers tables from element names; this is where the TimbreFiscalDigital and
            ' Concepto tables used below come from.
            ds2.ReadXml(reader)

            ' The typed object is loaded from the file itself, not from the edited text. Header,
            ' issuer and receiver fields therefore come from the file as stored.
            Dim myComprobante As Comprobante = Comprobante.LoadFromFile(FullFileName)

            Dim DetalleList As New List(Of CLS_gComprobanteDetalleInfo)

            ' A missing serie becomes an empty string, so Serie below is never Nothing.
            If myComprobante.serie Is Nothing Then myComprobante.serie = String.Empty

            If gComprobanteInfo Is Nothing Then gComprobanteInfo = New CLS_gComprobanteInfo

            With gComprobanteInfo
                .CondicionesDePago = myComprobante.condicionesDePago
                .Descuento = Convert.ToDouble(myComprobante.descuento)
                .EmisorCalle = myComprobante.Emisor.DomicilioFiscal.calle
                .EmisorCodigoPostal = myComprobante.Emisor.DomicilioFiscal.codigoPostal
                .EmisorColonia = myComprobante.Emisor.DomicilioFiscal.colonia
                .EmisorEstado = myComprobante.Emisor.DomicilioFiscal.estado
                .EmisorMunicipio = myComprobante.Emisor.DomicilioFiscal.municipio
                .EmisorNoExterior = myComprobante.Emisor.DomicilioFiscal.noExterior
                .EmisorPais = myComprobante.Emisor.DomicilioFiscal.pais
                .EmisorRazonSocial = myComprobante.Emisor.nombre
                .EmisorRFC = myComprobante.Emisor.rfc
                .InvoiceDate = myComprobante.fecha
                ' All stamp values (FechaTimbrado, noCertificadoSAT, SelloCFD, SelloSAT, UUID)
                ' come from the first TimbreFiscalDigital row only.
                .FechaTimbrado = ds2.Tables("TimbreFiscalDigital").Rows(0)("FechaTimbrado").ToString
                .Folio = myComprobante.folio
                .FormaDePago = myComprobante.formaDePago
                .IdgMaestra = Id

                'recepcion de Iva en XML
                If myComprobante.Impuestos.Traslados.Count > 0 Then
                    ' Only the first transfer's importe is used. With IVA 16 listed before IEPS 8,
                    ' Iva becomes 16. When there are no transfers, Iva keeps whatever value the
                    ' passed object already had.
                    .Iva = Convert.ToDouble(myComprobante.Impuestos.Traslados(0).importe)
                End If
                .NoCertificadoSAT = ds2.Tables("TimbreFiscalDigital").Rows(0)("noCertificadoSAT").ToString
                .ReceptorCalle = myComprobante.Receptor.Domicilio.calle
                .ReceptorCodigoPostal = myComprobante.Receptor.Domicilio.codigoPostal
                .ReceptorColonia = myComprobante.Receptor.Domicilio.colonia
                .ReceptorEstado = myComprobante.Receptor.Domicilio.estado
                .ReceptorMunicipio = myComprobante.Receptor.Domicilio.municipio
                .ReceptorNoExterior = myComprobante.Receptor.Domicilio.noExterior
                .ReceptorPais = myComprobante.Receptor.Domicilio.pais
                .ReceptorRazonSocial = myComprobante.Receptor.nombre
                .ReceptorRFC = myComprobante.Receptor.rfc
                .SelloCFD = ds2.Tables("TimbreFiscalDigital").Rows(0)("SelloCFD").ToString
                .SelloSAT = ds2.Tables("TimbreFiscalDigital").Rows(0)("SelloSAT").ToString
                .Serie = myComprobante.serie
                .Subtotal = Convert.ToDouble(myComprobante.subTotal)
                .Total = Convert.ToDouble(myComprobante.total)
                .UUID = ds2.Tables("TimbreFiscalDigital").Rows(0)("UUID").ToString

                ' Line items are rebuilt here instead of through GetConceptos3_3. Only six basic
                ' fields are copied, and the loop needs a Concepto table in the DataSet.
                For Each row As DataRow In ds2.Tables("Concepto").Rows
                    Dim c As New CLS_gComprobanteDetalleInfo
                    If ds2.Tables("Concepto").Columns.Contains("noIdentificacion").ToString Then c.NoIdentificacion = row("noIdentificacion").ToString
                    If ds2.Tables("Concepto").Columns.Contains("cantidad").ToString Then c.Cantidad = CDbl(row("cantidad").ToString)
                    If ds2.Tables("Concepto").Columns.Contains("descripcion").ToString Then c.Descripcion = row("descripcion").ToString
                    If ds2.Tables("Concepto").Columns.Contains("importe").ToString Then c.Importe = CDbl(row("importe").ToString)
                    If ds2.Tables("Concepto").Columns.Contains("unidad").ToString Then c.Unidad = row("unidad").ToString
                    If ds2.Tables("Concepto").Columns.Contains("valorUnitario").ToString Then c.valorUnitario = CDbl(row("valorUnitario").ToString)

                    '########### NUEVOS ########################'
                    c.Tras_Base = 0
                    ' Tax fields are set explicitly to zero or empty, so line items built on this
                    ' path carry no tax detail even when the file has some.
                    c.Tras_Impuesto = ""
                    c.Tras_TipoFactor = ""
                    c.Tras_TasaoCuota = 0
                    c.Tras_Importe = 0

                    c.Ret_Base = 0
                    c.Ret_Impuesto = ""
                    c.Ret_TipoFactor = ""
                    c.Ret_TasaoCuota = 0
                    c.Ret_Importe = 0
                    '########### FIN ###########################'

                    DetalleList.Add(c)

                Next
                ' Replaces any Detalle list that the passed object already held.
                .Detalle = DetalleList
            End With

            Return gComprobanteInfo
        Catch ex As Exception
            ' Failures reach the caller with their original exception type and message.
            Throw ex
        End Try

    End Function
End Class
End Namespace
