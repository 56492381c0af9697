' Reads retention taxes and header data from CFDI invoice XML files on disk and maps them into
' CLS_gRetencionesInfo lists and CLS_gComprobanteInfo objects. ImpuestosRetencionesComprobante,
' when given a version string, picks one of three readers. Each reader loads the file through its
' own typed Comprobante class and turns each retention into one list entry.
' CreategComprobanteObject3_3 reads the same file twice. The first read takes the text, cleans it
' and loads it into a DataSet for the TimbreFiscalDigital stamp fields and the concept lines. The
' second goes through the 3.3 typed class for the remaining header fields.
Imports System.ServiceModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports System.Xml
Imports MinetraData.v5._3._0._0.CLS_DataHelper
Imports MinetraLogic.v5._3._0._0
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv2_2
Imports System.IO
Namespace BusinessLayer
Partial Public Class CLS_IoXMLBAL

    ''' <summary>
    ''' Dispatches on the exact version text: "2.2" and "3.2" go to their own readers, and any other
    ''' value falls through to the 3.3 reader.
    ''' </summary>
    Public Shared Function ImpuestosRetencionesComprobante(FullFileName As String, Id As Integer, version_comprobante As String) As List(Of CLS_gRetencionesInfo)
        If version_comprobante = "2.2" Then
            Return ImpuestosRetencionesComprobante2_2(Nothing, FullFileName, Id)
        ElseIf version_comprobante = "3.2" Then
            ' The DirectCast gives Nothing the CLS_gComprobanteInfo type, so the call binds to the
            ' three-argument overload that reads 3.2 files rather than back to this one.
            Return ImpuestosRetencionesComprobante(DirectCast(Nothing, CLS_gComprobanteInfo), FullFileName, Id)
        Else
            Return ImpuestosRetencionesComprobante3_3(Nothing, FullFileName, Id)
        End If
    End Function
    ''' <summary>
    ''' Permite leer los impuestos del comprobante
    ''' </summary>
    ''' <param name="gComprobanteInfo">Datos del comprobante</param>
    ''' <param name="FullFileName">Ruta del XML</param>
    ''' <param name="Id">Identificar del Comprobante</param>
    ''' <returns>Lista de impuestos</returns>
    Public Shared Function ImpuestosRetencionesComprobante(gComprobanteInfo As CLS_gComprobanteInfo, FullFileName As String, Id As Integer) As List(Of CLS_gRetencionesInfo)
        Try
            Dim gRetencionesInfo As New CLS_gRetencionesInfo
            Dim rts As New List(Of CLS_gRetencionesInfo)
            Dim comprobante As cfdv3_2.Comprobante = cfdv3_2.Comprobante.LoadFromFile(FullFileName)
            ' An empty Retenciones collection makes the loop run zero times, so an empty list is
            ' returned.
            For y = 0 To comprobante.Impuestos.Retenciones.Count - 1
                ' A fresh object per retention is needed; reusing the object created before the
                ' loop would fill the list with references to one object holding only the last
                ' retention.
                gRetencionesInfo = New CLS_gRetencionesInfo
                With gRetencionesInfo
                    Dim impuesto As String = String.Empty
                    Dim importe As Double
                    ' Accepts both the numeric code and the name, so "002" and "IVA" both map to
                    ' "IVA"; any other value leaves impuesto as an empty string.
                    Select Case comprobante.Impuestos.Retenciones(y).impuesto.ToString
                        Case "001", "ISR" : impuesto = "ISR"
                        Case "002", "IVA" : impuesto = "IVA"
                        Case "003", "IEPS" : impuesto = "IEPS"
                    End Select

                    ' The amount goes through its string form and Double.Parse, so an importe of
                    ' 150.00 is stored as 150.0.
                    importe = Double.Parse(comprobante.Impuestos.Retenciones(y).importe.ToString())
                    .IdComprobante = Id
                    ' The 3.2 reader stores no tax code, only the mapped name.
                    .Clave_Impuesto = ""
                    .impuesto = impuesto
                    .importe = importe
                    rts.Add(gRetencionesInfo)
                End With
            Next
            Return rts
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Applies the same mapping as the 3.2 reader but over the cfdv2_2 classes, and Clave_Impuesto
    ''' also stays empty here.
    ''' </summary>
    Public Shared Function ImpuestosRetencionesComprobante2_2(gComprobanteInfo As CLS_gComprobanteInfo, FullFileName As String, Id As Integer) As List(Of CLS_gRetencionesInfo)
        Try
            Dim gRetencionesInfo As New CLS_gRetencionesInfo
            Dim rts As New List(Of CLS_gRetencionesInfo)
            Dim comprobante As cfdv2_2.Comprobante = cfdv2_2.Comprobante.LoadFromFile(FullFileName)
            For y = 0 To comprobante.Impuestos.Retenciones.Count - 1
                gRetencionesInfo = New CLS_gRetencionesInfo
                With gRetencionesInfo
                    Dim impuesto As String = String.Empty
                    Dim importe As Double
                    Select Case comprobante.Impuestos.Retenciones(y).impuesto.ToString
                        Case "001", "ISR" : impuesto = "ISR"
                        Case "002", "IVA" : impuesto = "IVA"
                        Case "003", "IEPS" : impuesto = "IEPS"
                    End Select

                    importe = Double.Parse(comprobante.Impuestos.Retenciones(y).importe.ToString())
                    .IdComprobante = Id
                    .Clave_Impuesto = ""
                    .impuesto = impuesto
                    .importe = importe
                    rts.Add(gRetencionesInfo)
                End With
            Next
            Return rts
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Reads retentions from a 3.3 file, where the Impuesto and Importe members are capitalized,
    ''' and keeps the raw tax code alongside the mapped name.
    ''' </summary>
    Public Shared Function ImpuestosRetencionesComprobante3_3(gComprobanteInfo As CLS_gComprobanteInfo, FullFileName As String, Id As Integer) As List(Of CLS_gRetencionesInfo)
        Try
            Dim gRetencionesInfo As New CLS_gRetencionesInfo
            Dim rts As New List(Of CLS_gRetencionesInfo)
            Dim comprobante As LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.cfdv3_3.Comprobante = cfdv3_3.Comprobante.LoadFromFile(FullFileName)
            For y = 0 To comprobante.Impuestos.Retenciones.Count - 1
                gRetencionesInfo = New CLS_gRetencionesInfo
                With gRetencionesInfo
                    Dim impuesto As String = String.Empty
                    Dim importe As Double
                    ' Only the numeric codes are mapped here; a name such as "IVA" leaves impuesto
                    ' empty.
                    Select Case comprobante.Impuestos.Retenciones(y).Impuesto.ToString
                        Case "001" : impuesto = "ISR"
                        Case "002" : impuesto = "IVA"
                        Case "003" : impuesto = "IEPS"
                    End Select

                    importe = Double.Parse(comprobante.Impuestos.Retenciones(y).Importe.ToString())
                    .IdComprobante = Id
                    ' Unlike the older readers, this keeps the raw code, so a "002" retention ends
                    ' with Clave_Impuesto "002" and impuesto "IVA".
                    .Clave_Impuesto = comprobante.Impuestos.Retenciones(y).Impuesto.ToString()
                    .impuesto = impuesto
                    .importe = importe
                    rts.Add(gRetencionesInfo)
                End With
            Next
            Return rts
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Permite crear un objeto <c>CLS_gComprobanteInfo</c> con los datos del XML
    ''' </summary>
    ''' <param name="gComprobanteInfo">Comprobante</param>
    ''' <param name="FullFileName">Ruta del archivo XML</param>
    ''' <param name="Id">Identificador del comprobante</param>
    ''' <param name="_ConnectionString">Cadena de conexion</param>
    ''' <returns>Objeto CLS_gComprobanteInfo</returns>
    Public Shared Function CreategComprobanteObject3_3(ByVal gComprobanteInfo As CLS_gComprobanteInfo, ByVal FullFileName As String, ByVal Id As Integer, Optional _ConnectionString As String = "") As CLS_gComprobanteInfo
        Try
            ' An omitted or empty connection string falls back to the global system connection
            ' string before the helper instance is built with it.
            If String.IsNullOrEmpty(_ConnectionString) Then
                _ConnectionString = LORVAVEX.PROCNASA.[GLOBAL].CONFIG.SystemConnectionString
            End If
            Dim ComprobanteInfo As CLS_ComprobanteInfo = New CLS_ComprobanteInfo
            Dim iobal As New CLS_IoXMLBAL With {.ConnectionString = _ConnectionString}
            ' Two multi-character sequences are replaced with ü and Ü before the text is stored in
            ' CFDXML, which is what the node removals and the DataSet then work on.
            ComprobanteInfo.CFDXML = iobal.ReadTextFile(FullFileName, Nothing).Replace("Ã¼", "ü").Replace("Ãœ", "Ü")
            ' Both removals run on ComprobanteInfo before the StringReader is built, so the
            ' DataSet sees only the text they leave behind.
            iobal.RemoveAddendaNode(ComprobanteInfo)
            iobal.RemoveComplementosNode(ComprobanteInfo)
            Dim SR = New StringReader(ComprobanteInfo.CFDXML)
            If gComprobanteInfo Is Nothing Then
                gComprobanteInfo = New CLS_gComprobanteInfo
            End If

            Dim ds As New DataSet()
            ' ReadXml flattens the XML into tables named after elements; every stamp field below
            ' reads Rows(0) of the TimbreFiscalDigital table, so a file without that element
            ' throws and the exception propagates to the caller.
            ds.ReadXml(SR)
            ' Declared as Object, so the member accesses below are late-bound and resolved at run
            ' time; this loads the file from disk, not the cleaned CFDXML text.
            Dim leerObjetoComprobante As Object = cfdv3_3.Comprobante.LoadFromFile(FullFileName)
            Dim gDetalles As New List(Of CLS_gComprobanteDetalleInfo)()
            ' A missing Serie is turned into an empty string so the later assignment to .Serie
            ' never carries Nothing.
            If leerObjetoComprobante.[Serie] Is Nothing Then
                leerObjetoComprobante.[Serie] = String.Empty
            End If
            If gComprobanteInfo Is Nothing Then
                gComprobanteInfo = New CLS_gComprobanteInfo()
            End If
            With gComprobanteInfo
                .CondicionesDePago = leerObjetoComprobante.[CondicionesDePago]
                .Descuento = leerObjetoComprobante.[Descuento]
                .EmisorRazonSocial = leerObjetoComprobante.[Emisor].[Nombre]
                .EmisorRFC = leerObjetoComprobante.[Emisor].[Rfc]
                .InvoiceDate = leerObjetoComprobante.[Fecha]
                .FechaTimbrado = ds.Tables("TimbreFiscalDigital").Rows(0).Item("FechaTimbrado").ToString
                .Folio = leerObjetoComprobante.[Folio]
                .FormaDePago = leerObjetoComprobante.[FormaPago]
                .IdgMaestra = Id

                ' Adds each transferred tax with code "002" to Iva on top of whatever Iva the
                ' passed-in object already held; transfers of 16.00 and 8.00 raise Iva by 24.0,
                ' and other codes are ignored.
                If leerObjetoComprobante.[Impuestos].[Traslados].Count > 0 Then
                    For Each gtraslado As cfdv3_3.ComprobanteImpuestosTraslado In leerObjetoComprobante.[Impuestos].[Traslados]
                        Select Case gtraslado.[Impuesto]
                            Case "002"
                                gComprobanteInfo.Iva += Convert.ToDouble(gtraslado.[Importe])
                                Exit Select
                        End Select
                    Next
                End If
                .NoCertificadoSAT = ds.Tables("TimbreFiscalDigital").Rows(0).Item("noCertificadoSAT").ToString
                .Confirmacion = leerObjetoComprobante.[Confirmacion]

                .CfdiRelacionadoTipoRelacion = leerObjetoComprobante.[CfdiRelacionados].[TipoRelacion]
                ' The related UUIDs are joined with commas and no trailing separator, so three
                ' UUIDs A, B and C give "A,B,C"; with none, CfdiRelacionadoUUID keeps its previous
                ' value.
                Dim _DrelacionadoCount As Object = leerObjetoComprobante.[CfdiRelacionados].[CfdiRelacionado].Count
                If _DrelacionadoCount > 0 Then
                    Dim r As String = ""
                    For U As Integer = 0 To _DrelacionadoCount - 1
                        r += leerObjetoComprobante.[CfdiRelacionados].[CfdiRelacionado](U).[UUID] + IIf(U < _DrelacionadoCount - 1, ",", "")
                    Next U
                    .CfdiRelacionadoUUID = r
                End If
                .ReceptorRazonSocial = leerObjetoComprobante.[Receptor].[Nombre]
                .ReceptorRFC = leerObjetoComprobante.[Receptor].[Rfc]
                .ReceptorResidenciafiscal = leerObjetoComprobante.[Receptor].[ResidenciaFiscal]
                .ReceptorNumregidtrib = leerObjetoComprobante.[Receptor].[NumRegIdTrib]
                .ReceptorUsoCFDI = leerObjetoComprobante.[Receptor].[UsoCFDI]
                .SelloCFD = ds.Tables("TimbreFiscalDigital").Rows(0).Item("SelloCFD").ToString
                .SelloSAT = ds.Tables("TimbreFiscalDigital").Rows(0).Item("SelloSAT").ToString

                .Serie = leerObjetoComprobante.[Serie]
                .Subtotal = leerObjetoComprobante.[SubTotal]
                .Total = leerObjetoComprobante.[Total]
                .UUID = ds.Tables("TimbreFiscalDigital").Rows(0).Item("UUID").ToString
                ' Concept lines are built from the same DataSet as the stamp fields, so they
                ' reflect the cleaned text rather than the typed object.
                .Detalle = GetConceptos3_3(ds)
                Return gComprobanteInfo
            End With
        Catch ex As Exception
            Throw ex
        End Try
    End Function
End Class
End Namespace
