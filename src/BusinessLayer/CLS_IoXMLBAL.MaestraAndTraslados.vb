' Turns stored invoice data into business objects: database rows become master records, with dates
' normalized, one-letter voucher types spelled out and a default grouping looked up. CFDI XML
' files of versions 2.2, 3.2 and 3.3 are read into lists of transferred-tax records. The version
' dispatchers compare the version string exactly, and any value other than "2.2" or "3.2" takes
' the 3.3 path. The DataRow overloads only read the "FullFileName" column and pass it to the
' file-path overloads. Exceptions from parsing, casting or loading reach the caller.
Imports ThoughtWorks.QRCode.Codec
Imports CFDLib.xsdcore.v4_0
Imports MinetraStorage.XmlStoreBAL
Imports System.Security.Cryptography
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

Namespace BusinessLayer
    Partial Public Class CLS_IoXMLBAL
        ''' <summary>
        ''' Returns the Spanish month name for the date's month, so a date in month 3 gives "Marzo".
        ''' </summary>
        Public Function GetMonthName(ByVal FechaPago As Date) As String
            Select Case FechaPago.Month
                Case 1
                    Return "Enero"
                Case 2
                    Return "Febrero"
                Case 3
                    Return "Marzo"
                Case 4
                    Return "Abril"
                Case 5
                    Return "Mayo"
                Case 6
                    Return "Junio"
                Case 7
                    Return "Julio"
                Case 8
                    Return "Agosto"
                Case 9
                    Return "Septiembre"
                Case 10
                    Return "Octubre"
                Case 11
                    Return "Noviembre"
                Case 12
                    Return "Diciembre"
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Builds a master record from a row using a grouping component created without a
        ''' connection string. When Row is Nothing the Try block skips the If and the function
        ''' returns Nothing. Text columns tolerate DBNull here, but numeric and boolean columns must
        ''' hold convertible values or the cast exception reaches the caller.
        ''' </summary>
        Public Shared Function CreategMaestraObject(ByVal Row As DataRow) As CLS_gMaestraInfo
            Try
                If Not Row Is Nothing Then
                    Dim gMaestraObj As New CLS_gMaestraInfo
                    Dim _AgrupacionBAL As New CLS_AgrupacionesBAL
                    With gMaestraObj
                        ' A DBNull folio becomes an empty string rather than failing the
                        ' conversion.
                        .Folio = If(Row("Folio") Is DBNull.Value, "", Row("Folio").ToString.Trim)
                        ' The "%K" format gives an empty string only when the parsed date has no
                        ' time zone. If the text carries a zone, it is parsed again as a
                        ' DateTimeOffset (current culture, because the provider is Nothing) and
                        ' stored in UTC, so 10:00 at -06:00 becomes 16:00. Text without a zone is
                        ' stored exactly as parsed.
                        If Not String.IsNullOrEmpty(Date.Parse(CStr(Row("FechaTimbrado"))).ToString("%K")) Then
                            .FechaTimbrado = DateTimeOffset.Parse(CStr(Row("FechaTimbrado")), Nothing).UtcDateTime
                        Else
                            .FechaTimbrado = Date.Parse(CStr(Row("FechaTimbrado")))
                        End If
                        If Not String.IsNullOrEmpty(Date.Parse(CStr(Row("FechaFacturacion"))).ToString("%K")) Then
                            .FechaFacturacion = DateTimeOffset.Parse(CStr(Row("FechaFacturacion")), Nothing).UtcDateTime
                        Else
                            .FechaFacturacion = Date.Parse(CStr(Row("FechaFacturacion")))
                        End If
                        ' Iva, Subtotal and Total have no DBNull guard, so these columns must
                        ' contain numbers.
                        .Iva = CDbl(Row("Iva"))
                        .Origen = CStr(Row("Origen"))
                        .RazonSocialEmisor = Row("RazonSocialEmisor").ToString.Trim
                        .RazonSocialReceptor = Row("RazonSocialReceptor").ToString.Trim
                        .RFCEmisor = Row("RFCEmisor").ToString.Trim
                        .RFCReceptor = Row("RFCReceptor").ToString.Trim
                        ' Serie is not trimmed, unlike Folio and uuid, so surrounding spaces in
                        ' the column are kept.
                        .Serie = If(Row("Serie") Is DBNull.Value, "", Row("Serie").ToString)
                        .Subtotal = CDbl(Row("Subtotal"))
                        .Total = CDbl(Row("Total"))
                        .uuid = If(Row("uuid") Is DBNull.Value, "", Row("uuid").ToString.Trim)
                        .XML = Row("XML").ToString
                        .VersionCFDI = Row("Version").ToString
                        ' The letter is trimmed before comparison, so " I " still maps to
                        ' "ingreso". The spelled-out value is later used as the key for the
                        ' grouping lookup.
                        If CStr(Trim(Row("TipoComprobante"))) = "I" Then
                            .TipoComprobante = "ingreso"
                        ElseIf CStr(Trim(Row("TipoComprobante"))) = "E" Then
                            .TipoComprobante = "egreso"
                        ElseIf CStr(Trim(Row("TipoComprobante"))) = "T" Then
                            .TipoComprobante = "traslado"
                        ElseIf CStr(Trim(Row("TipoComprobante"))) = "N" Then
                            .TipoComprobante = "nomina"
                        ElseIf CStr(Trim(Row("TipoComprobante"))) = "P" Then
                            .TipoComprobante = "pago"
                        Else
                            ' An unrecognized code is stored as it comes from the row, without
                            ' trimming.
                            .TipoComprobante = CStr(Row("TipoComprobante"))
                        End If

                        .Año = CInt(Row("Anio"))
                        .Mes = CStr(Row("Mes"))
                        .Moneda = Row("Moneda").ToString.Trim()
                        ' The exchange rate is assigned only when the column holds something
                        ' numeric. Otherwise TipoDeCambio keeps whatever value the new object
                        ' starts with.
                        If IsNumeric(Row("TipoCambio")) Then
                            .TipoDeCambio = CDbl(IIf(IsDBNull(Row("TipoCambio")), 0, Row("TipoCambio")))
                        End If
                        ' Sucursal is optional: rows from tables without that column, or with
                        ' DBNull in it, leave the property unset instead of throwing.
                        If Row.Table.Columns.Contains("Sucursal") Then
                            If Not IsDBNull(Row("Sucursal")) Then
                                .Sucursal = CInt(Row("Sucursal"))
                            End If
                        End If
                        ' Every new master record starts marked as not yet validated.
                        .Informacion = "No se ha validado este documento."
                        ' The grouping lookup falls back in steps. It first tries the origin with
                        ' the spelled-out type. A payroll row ("N") with no match then tries
                        ' "egreso". Any row still without a match tries "ingreso". For example, a
                        ' payroll row whose origin has only an ingreso grouping ends up with that
                        ' ingreso grouping's Id.
                        Dim agrupacion As CLS_AgrupacionesInfo = _AgrupacionBAL.GetAgrupacionSinClasificar(.Origen, .TipoComprobante)
                        If CStr(Trim(Row("TipoComprobante"))) = "N" AndAlso agrupacion Is Nothing Then
                            agrupacion = _AgrupacionBAL.GetAgrupacionSinClasificar(.Origen, "egreso")
                        End If
                        If agrupacion Is Nothing Then
                            agrupacion = _AgrupacionBAL.GetAgrupacionSinClasificar(.Origen, "ingreso")
                        End If
                        ' If no grouping is found after all fallbacks, AgrupacionId is left
                        ' unassigned rather than raising an error.
                        If Not agrupacion Is Nothing Then
                            .AgrupacionId = agrupacion.Id
                        End If
                        ' These columns have no DBNull guard, so a null payment form, payment
                        ' method or cancelled flag makes the cast throw.
                        .FormaDePago = CStr(Row("FormaDePago"))
                        .MetodoDePago = CStr(Row("MetodoDePago"))
                        .Cancelado = CBool(Row("Cancelado"))
                    End With
                    Return gMaestraObj
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Builds a master record with a grouping component bound to the given connection string.
        ''' It is stricter than the other overload: every column is cast directly, with no DBNull
        ''' defaults, no time-zone handling and no Sucursal. It also returns Nothing when Row is
        ''' Nothing.
        ''' </summary>
        Public Shared Function CreategMaestraObject(ByVal Row As DataRow, ByVal ConnectionString As String) As CLS_gMaestraInfo
            Try
                If Not Row Is Nothing Then
                    Dim gMaestraObj As New CLS_gMaestraInfo
                    Dim _AgrupacionBAL As New CLS_AgrupacionesBAL With {.ConnectionString = ConnectionString}
                    With gMaestraObj
                        ' CDate converts the column value as it stands, with no UTC conversion, so
                        ' zone-bearing text ends up in local time.
                        .FechaTimbrado = CDate(Row("FechaTimbrado"))
                        .FechaFacturacion = CDate(Row("FechaFacturacion"))
                        .Folio = CStr(Row("Folio"))
                        .Iva = CDbl(Row("Iva"))
                        .Origen = CStr(Row("Origen"))
                        .RazonSocialEmisor = Convert.ToString(Row("RazonSocialEmisor"))
                        .RazonSocialReceptor = Convert.ToString(Row("RazonSocialReceptor"))
                        .RFCEmisor = CStr(Row("RFCEmisor"))
                        .RFCReceptor = CStr(Row("RFCReceptor"))
                        ' Serie, uuid and Folio must be non-null here, because CStr of DBNull
                        ' throws.
                        .Serie = CStr(Row("Serie"))
                        .Subtotal = CDbl(Row("Subtotal"))
                        .Total = CDbl(Row("Total"))
                        .uuid = CStr(Row("uuid"))
                        .XML = CStr(Row("XML"))
                        .VersionCFDI = Row("Version").ToString
                        If CStr(Trim(Row("TipoComprobante"))) = "I" Then
                            .TipoComprobante = "ingreso"
                        ElseIf CStr(Trim(Row("TipoComprobante"))) = "E" Then
                            .TipoComprobante = "egreso"
                        ElseIf CStr(Trim(Row("TipoComprobante"))) = "T" Then
                            .TipoComprobante = "traslado"
                        ElseIf CStr(Trim(Row("TipoComprobante"))) = "N" Then
                            .TipoComprobante = "nomina"
                        ElseIf CStr(Trim(Row("TipoComprobante"))) = "P" Then
                            .TipoComprobante = "pago"
                        Else
                            .TipoComprobante = CStr(Row("TipoComprobante"))
                        End If

                        .Año = CInt(Row("Anio"))
                        .Mes = CStr(Row("Mes"))
                        .Moneda = CStr(Row("Moneda"))
                        ' TipoCambio must be numeric and non-null in this overload, because no
                        ' IsNumeric check comes first.
                        .TipoDeCambio = CDbl(Row("TipoCambio"))
                        .Informacion = "No se ha validado este documento."
                        ' No fallback grouping is tried here. If no grouping exists for the origin
                        ' and type, reading .Id on Nothing raises NullReferenceException.
                        .AgrupacionId = _AgrupacionBAL.GetAgrupacionSinClasificar(.Origen, .TipoComprobante).Id
                        .Cancelado = CBool(Row("Cancelado"))
                    End With
                    Return gMaestraObj
                End If
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Reads the file path from the row's "FullFileName" column and defers to the path-based
        ''' dispatcher.
        ''' </summary>
        Public Shared Function CreategComprobanteObject(ByVal Row As DataRow, ByVal Id As Integer, ByVal version_comprobante As String, Optional ByVal _ConnectionString As String = "") As CLS_gComprobanteInfo
            Return CreategComprobanteObject(Row("FullFileName"), Id, version_comprobante, _ConnectionString)
        End Function
        ''' <summary>
        ''' Chooses the parser by exact version text: "2.2" goes to the 2.2 builder and "3.2" to the
        ''' three-argument builder. Anything else, such as "3.3", "4.0" or an empty string, goes to
        ''' the 3.3 builder, and only that builder receives the connection string.
        ''' </summary>
        Public Shared Function CreategComprobanteObject(ByVal FullFileName As String, ByVal Id As Integer, ByVal version_comprobante As String, Optional ByVal _ConnectionString As String = "") As CLS_gComprobanteInfo
            If version_comprobante = "2.2" Then
                Return CreategComprobanteObject2_2(Nothing, FullFileName, Id)
            ElseIf version_comprobante = "3.2" Then
                Return CreategComprobanteObject(Nothing, FullFileName, Id)
            Else
                Return CreategComprobanteObject3_3(Nothing, FullFileName, Id, _ConnectionString)
            End If
        End Function


        ''' <summary>
        ''' Row-based entry point that passes the "FullFileName" column to the path-based tax
        ''' dispatcher.
        ''' </summary>
        Public Shared Function ImpuestosTrasladosComprobante(ByVal Row As DataRow, ByVal Id As Integer, ByVal version_comprobante As String) As List(Of CLS_gTrasladosInfo)
            Return ImpuestosTrasladosComprobante(Row("FullFileName"), Id, version_comprobante)
        End Function
        ''' <summary>
        ''' Uses the same exact-string routing as the voucher builder, so unknown versions are read
        ''' with the 3.3 schema.
        ''' </summary>
        Public Shared Function ImpuestosTrasladosComprobante(ByVal FullFileName As String, ByVal Id As Integer, ByVal version_comprobante As String) As List(Of CLS_gTrasladosInfo)
            If version_comprobante = "2.2" Then
                Return ImpuestosTrasladosComprobante2_2(Nothing, FullFileName, Id)
            ElseIf version_comprobante = "3.2" Then
                Return ImpuestosTrasladosComprobante(Nothing, FullFileName, Id)
            Else
                Return ImpuestosTrasladosComprobante3_3(Nothing, FullFileName, Id)
            End If
        End Function


        ''' <summary>
        ''' Loads the file with the 3.2 schema classes and returns one record per transferred tax,
        ''' tagged with the voucher Id. Version 3.2 has no tax code or factor type, so those fields
        ''' are set to empty strings.
        ''' </summary>
        Public Shared Function ImpuestosTrasladosComprobante(ByVal gComprobanteInfo As CLS_gComprobanteInfo, ByVal FullFileName As String, ByVal Id As Integer) As List(Of CLS_gTrasladosInfo)
            Try
                ' The list holds a fresh instance for each tax, because Traslado is replaced at
                ' the start of every iteration. Without that, all entries would point to one
                ' object holding the last tax.
                Dim Traslado As New CLS_gTrasladosInfo
                Dim lista_Ttraslados As New List(Of CLS_gTrasladosInfo)

                Dim ImpTraslados As cfdv3_2.Comprobante = cfdv3_2.Comprobante.LoadFromFile(FullFileName)
                For i As Integer = 0 To ImpTraslados.Impuestos.Traslados.Count - 1
                    Traslado = New CLS_gTrasladosInfo
                    With Traslado
                        Dim impuesto As String = String.Empty
                        ' Both the numeric code and the tax name map to the name, so "002" and
                        ' "IVA" both give "IVA". Any other value leaves impuesto empty.
                        Select Case ImpTraslados.Impuestos.Traslados(i).impuesto.ToString
                            Case "001", "ISR"
                                impuesto = "ISR"
                            Case "002", "IVA"
                                impuesto = "IVA"
                            Case "003", "IEPS"
                                impuesto = "IEPS"
                        End Select
                        ' An empty amount counts as 0. Other text is parsed with the current
                        ' culture as a Double and then converted to Decimal.
                        Dim importe As Double = If(ImpTraslados.Impuestos.Traslados(i).importe.ToString = "", 0, Double.Parse(ImpTraslados.Impuestos.Traslados(i).importe.ToString))
                        .IdComprobante = Id
                        .Clave_Impuesto = ""
                        .TipoFactor = ""
                        .impuesto = impuesto
                        .importe = CDec(importe)
                        ' The rate has no empty-string guard, so a missing rate makes CDec throw
                        ' and aborts the whole list.
                        .tasa = CDec(ImpTraslados.Impuestos.Traslados(i).tasa.ToString)
                        lista_Ttraslados.Add(Traslado)
                    End With
                Next
                Return lista_Ttraslados
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Works the same way as the 3.2 extractor but loads the file with the 2.2 schema classes,
        ''' so both versions yield records of the same shape.
        ''' </summary>
        Public Shared Function ImpuestosTrasladosComprobante2_2(ByVal gComprobanteInfo As CLS_gComprobanteInfo, ByVal FullFileName As String, ByVal Id As Integer) As List(Of CLS_gTrasladosInfo)
            Try
                Dim Traslado As New CLS_gTrasladosInfo
                Dim lista_Ttraslados As New List(Of CLS_gTrasladosInfo)

                Dim ImpTraslados As cfdv2_2.Comprobante = cfdv2_2.Comprobante.LoadFromFile(FullFileName)
                For i As Integer = 0 To ImpTraslados.Impuestos.Traslados.Count - 1
                    Traslado = New CLS_gTrasladosInfo
                    With Traslado
                        Dim impuesto As String = String.Empty
                        Select Case ImpTraslados.Impuestos.Traslados(i).impuesto.ToString
                            Case "001", "ISR"
                                impuesto = "ISR"
                            Case "002", "IVA"
                                impuesto = "IVA"
                            Case "003", "IEPS"
                                impuesto = "IEPS"
                        End Select
                        Dim importe As Double = If(ImpTraslados.Impuestos.Traslados(i).importe.ToString = "", 0, Double.Parse(ImpTraslados.Impuestos.Traslados(i).importe.ToString))
                        .IdComprobante = Id
                        .Clave_Impuesto = ""
                        .TipoFactor = ""
                        .impuesto = impuesto
                        .importe = CDec(importe)
                        .tasa = CDec(ImpTraslados.Impuestos.Traslados(i).tasa.ToString)
                        lista_Ttraslados.Add(Traslado)
                    End With
                Next
                Return lista_Ttraslados
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Loads the file with the 3.3 schema classes. Besides the readable tax name, it keeps the
        ''' raw tax code, the factor type and the TasaOCuota value as the rate. For example, a tax
        ''' with Impuesto "002" and TasaOCuota 0.160000 gives impuesto "IVA", Clave_Impuesto "002"
        ''' and tasa 0.16.
        ''' </summary>
        Public Shared Function ImpuestosTrasladosComprobante3_3(ByVal gComprobanteInfo As CLS_gComprobanteInfo, ByVal FullFileName As String, ByVal Id As Integer) As List(Of CLS_gTrasladosInfo)
            Try
                Dim Traslado As New CLS_gTrasladosInfo
                Dim lista_Ttraslados As New List(Of CLS_gTrasladosInfo)

                Dim ImpTraslados As cfdv3_3.Comprobante = cfdv3_3.Comprobante.LoadFromFile(FullFileName)
                For i As Integer = 0 To ImpTraslados.Impuestos.Traslados.Count - 1
                    Traslado = New CLS_gTrasladosInfo
                    With Traslado
                        Dim impuesto As String = String.Empty
                        ' Only the numeric codes are recognized here, so a textual "IVA" leaves
                        ' impuesto empty while Clave_Impuesto still holds the raw value.
                        Select Case ImpTraslados.Impuestos.Traslados(i).Impuesto.ToString
                            Case "001"
                                impuesto = "ISR"
                            Case "002"
                                impuesto = "IVA"
                            Case "003"
                                impuesto = "IEPS"
                        End Select
                        Dim importe As Double = If(ImpTraslados.Impuestos.Traslados(i).Importe.ToString = "", 0, Double.Parse(ImpTraslados.Impuestos.Traslados(i).Importe.ToString))
                        .IdComprobante = Id
                        .Clave_Impuesto = ImpTraslados.Impuestos.Traslados(i).Impuesto.ToString
                        .TipoFactor = ImpTraslados.Impuestos.Traslados(i).TipoFactor.ToString
                        .impuesto = impuesto
                        .importe = CDec(importe)
                        .tasa = CDec(ImpTraslados.Impuestos.Traslados(i).TasaOCuota.ToString)
                        lista_Ttraslados.Add(Traslado)
                    End With
                Next
                Return lista_Ttraslados
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Reads "FullFileName" from the row and defers to the version-aware retention overload
        ''' that takes a file path.
        ''' </summary>
        Public Shared Function ImpuestosRetencionesComprobante(ByVal Row As DataRow, ByVal Id As Integer, ByVal version_comprobante As String) As List(Of CLS_gRetencionesInfo)
            Return ImpuestosRetencionesComprobante(Row("FullFileName"), Id, version_comprobante)
        End Function
    End Class
End Namespace
