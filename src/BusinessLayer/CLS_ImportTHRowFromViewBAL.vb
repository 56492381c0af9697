' Turns one data row from a database view into a list holding one CLS_gMaestraInfo record, and
' reads single text or decimal fields by position from a string array. For the row, each column is
' read only when it isn't DBNull; otherwise a fixed default goes in: empty string, Date.MinValue,
' zero or False. The view kind passed in chooses which columns supply the pay periodicity and the
' XML text. The two array readers check the array and index, and rethrow any failure as a new
' exception whose message carries a method prefix and is also written to the console. The
' connection string is copied from the global configuration when the class is built.
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Namespace BusinessLayer
    Public Class CLS_ImportTHRowFromViewBAL
        ''' <summary>
        ''' Stays Nothing when the global setting is blank, because the constructor only assigns a
        ''' non-blank value.
        ''' </summary>
        Public Property ConnectionString As String

        ''' <summary>
        ''' Copies the system-wide connection string only when it has visible characters, so an
        ''' empty or whitespace setting never replaces the default Nothing.
        ''' </summary>
        Public Sub New()
            If String.IsNullOrWhiteSpace(LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString) = False Then
                Me.ConnectionString = LORVAVEX.PROCNASA.GLOBAL.CONFIG.SystemConnectionString
            End If

        End Sub

        ''' <summary>
        ''' Returns an empty list when RowFromView is Nothing, a one-item list when mapping
        ''' succeeds, and Nothing when any step throws. So callers must handle Nothing separately
        ''' from an empty list. The row's table must hold every column named below, including the
        ''' ones for the chosen view kind.
        ''' </summary>
        Public Function ImportRowFromView(ByVal RowFromView As DataRow, ByVal TypeView As CLS_ImportTHFromView_Info.Vistas) As List(Of LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.CLS_gMaestraInfo)
            Try
                ' Created before the null check so a missing row still returns an empty list
                ' rather than Nothing.
                Dim list As New List(Of LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.CLS_gMaestraInfo)
                If Not RowFromView Is Nothing Then
                    ' A DBNull version is overwritten with an empty string in the caller's own
                    ' row, so the late-bound string comparison below works on a string, not
                    ' DBNull. The caller's row is changed as a side effect.
                    If IsDBNull(RowFromView("VERSION")) Then
                        RowFromView("VERSION") = ""
                    End If

                    ' Or evaluates both sides. Example: "3.3" or "3.2" takes this branch, while
                    ' "4.0" or the empty string from the step above goes to the Else branch. Both
                    ' branches fill the same fields from the same columns.
                    If RowFromView("VERSION") = "3.3" Or RowFromView("VERSION") = "3.2" Then
                        Dim row As New LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.CLS_gMaestraInfo With {
                            .Version = CType(RowFromView("VERSION"), String)
                        }
                        ' Each field follows the same rule: read the column when it is not DBNull,
                        ' else store a default. A column missing from the table raises an
                        ' exception that ends in the catch, returning Nothing.
                        If Not IsDBNull(RowFromView("TIPO_COMPROBANTE")) Then
                            row.TipoComprobante = CType(RowFromView("TIPO_COMPROBANTE"), String)
                        Else
                            row.TipoComprobante = ""
                        End If

                        If Not IsDBNull(RowFromView("FACTURA")) Then
                            ' The FACTURA column feeds the Folio field.
                            row.Folio = CType(RowFromView("FACTURA"), String)
                        Else
                            row.Folio = ""
                        End If

                        If Not IsDBNull(RowFromView("SERIE")) Then
                            row.Serie = CType(RowFromView("SERIE"), String)
                        Else
                            row.Serie = ""
                        End If

                        If Not IsDBNull(RowFromView("UUID")) Then
                            row.uuid = CType(RowFromView("UUID"), String)
                        Else
                            row.uuid = ""
                        End If

                        If Not IsDBNull(RowFromView("ORIGEN")) Then
                            row.Origen = CType(RowFromView("ORIGEN"), String)
                        Else
                            row.Origen = ""
                        End If

                        If Not IsDBNull(RowFromView("FECHA_TIMBRADO")) Then
                            ' Convert.ToDateTime parses a string value with the current culture.
                            ' Date.MinValue marks a missing date, so code reading this record
                            ' should test for it rather than for Nothing.
                            row.FechaTimbrado = Convert.ToDateTime(RowFromView("FECHA_TIMBRADO"))
                        Else
                            row.FechaTimbrado = Date.MinValue
                        End If

                        If Not IsDBNull(RowFromView("NOMBRE_EMISOR")) Then
                            ' The NOMBRE_EMISOR and NOMBRE_RECEPTOR columns fill the RazonSocial
                            ' fields.
                            row.RazonSocialEmisor = CType(RowFromView("NOMBRE_EMISOR"), String)
                        Else
                            row.RazonSocialEmisor = ""
                        End If

                        If Not IsDBNull(RowFromView("NOMBRE_RECEPTOR")) Then
                            row.RazonSocialReceptor = CType(RowFromView("NOMBRE_RECEPTOR"), String)
                        Else
                            row.RazonSocialReceptor = ""
                        End If

                        If Not IsDBNull(RowFromView("RFC_EMISOR")) Then
                            row.RFCEmisor = CType(RowFromView("RFC_EMISOR"), String)
                        Else
                            row.RFCEmisor = ""
                        End If

                        If Not IsDBNull(RowFromView("RFC_RECEPTOR")) Then
                            row.RFCReceptor = CType(RowFromView("RFC_RECEPTOR"), String)
                        Else
                            row.RFCReceptor = ""
                        End If

                        If Not IsDBNull(RowFromView("FECHA_FACTURACION")) Then
                            row.FechaFacturacion = Convert.ToDateTime(RowFromView("FECHA_FACTURACION"))
                        Else
                            row.FechaFacturacion = Date.MinValue
                        End If

                        If Not IsDBNull(RowFromView("FORMA_PAGO")) Then
                            row.FormaDePago = CType(RowFromView("FORMA_PAGO"), String)
                        Else
                            row.FormaDePago = ""
                        End If

                        If Not IsDBNull(RowFromView("METODO_PAGO")) Then
                            row.MetodoDePago = CType(RowFromView("METODO_PAGO"), String)
                        Else
                            row.MetodoDePago = ""
                        End If

                        If Not IsDBNull(RowFromView("MONEDA")) Then
                            row.Moneda = CType(RowFromView("MONEDA"), String)
                        Else
                            row.Moneda = ""
                        End If

                        If Not IsDBNull(RowFromView("TIPO_CAMBIO")) Then
                            ' A value that can't be converted to Double throws here, and the whole
                            ' call then returns Nothing, not a partly filled record.
                            row.TipoDeCambio = CType(RowFromView("TIPO_CAMBIO"), Double)
                        Else
                            row.TipoDeCambio = CDbl(0)
                        End If

                        If Not IsDBNull(RowFromView("SUBTOTAL")) Then
                            row.Subtotal = CType(RowFromView("SUBTOTAL"), Double)
                        Else
                            row.Subtotal = CDbl(0)
                        End If

                        If Not IsDBNull(RowFromView("IVA")) Then
                            row.Iva = CType(RowFromView("IVA"), Double)
                        Else
                            row.Iva = CDbl(0)
                        End If

                        If Not IsDBNull(RowFromView("TOTAL")) Then
                            row.Total = CType(RowFromView("TOTAL"), Double)
                        Else
                            row.Total = CDbl(0)
                        End If

                        If Not IsDBNull(RowFromView("CANCELADO")) Then
                            ' CType to Boolean turns a numeric column into True for any nonzero
                            ' value and False for zero.
                            row.Cancelado = CType(RowFromView("CANCELADO"), Boolean)
                        Else
                            row.Cancelado = False
                        End If

                        If Not IsDBNull(RowFromView("CLAVE_NOMINA")) Then
                            row.ClaveNomina = CType(RowFromView("CLAVE_NOMINA"), String)
                        Else
                            row.ClaveNomina = ""
                        End If

                        If Not IsDBNull(RowFromView("TIPO_NOMINA")) Then
                            row.TipoNomina = CType(RowFromView("TIPO_NOMINA"), String)
                        Else
                            row.TipoNomina = ""
                        End If

                        ' The view kind picks the source columns. Emitidos reads
                        ' PERIODICIDAD_NOMINA and XML_CADENA, and Recibidos reads
                        ' PERIODICIDAD_PAGO and XML_VALUE. Any other value uses the same columns
                        ' as Emitidos.
                        Select Case TypeView
                            Case CLS_ImportTHFromView_Info.Vistas.Emitidos
                                If Not IsDBNull(RowFromView("PERIODICIDAD_NOMINA")) Then
                                    row.PeriodicidadPago = CType(RowFromView("PERIODICIDAD_NOMINA"), String)
                                Else
                                    row.PeriodicidadPago = ""
                                End If

                                If Not IsDBNull(RowFromView("XML_CADENA")) Then
                                    row.XML = CType(RowFromView("XML_CADENA"), String)
                                Else
                                    row.XML = ""
                                End If

                                ' Visual Basic cases never fall through, so Exit Select only
                                ' leaves the Select early.
                                Exit Select
                            Case CLS_ImportTHFromView_Info.Vistas.Recibidos
                                If Not IsDBNull(RowFromView("PERIODICIDAD_PAGO")) Then
                                    row.PeriodicidadPago = CType(RowFromView("PERIODICIDAD_PAGO"), String)
                                Else
                                    row.PeriodicidadPago = ""
                                End If

                                If Not IsDBNull(RowFromView("XML_VALUE")) Then
                                    row.XML = CType(RowFromView("XML_VALUE"), String)
                                Else
                                    row.XML = ""
                                End If

                                Exit Select
                            ' Reads the same columns as the Emitidos case, so a new view kind
                            ' without its own case quietly uses those column names.
                            Case Else
                                If Not IsDBNull(RowFromView("PERIODICIDAD_NOMINA")) Then
                                    row.PeriodicidadPago = CType(RowFromView("PERIODICIDAD_NOMINA"), String)
                                Else
                                    row.PeriodicidadPago = ""
                                End If

                                If Not IsDBNull(RowFromView("XML_CADENA")) Then
                                    row.XML = CType(RowFromView("XML_CADENA"), String)
                                Else
                                    row.XML = ""
                                End If

                                Exit Select
                        End Select

                        ' Exactly one record is added per call, so the list never holds more than
                        ' one item.
                        list.Add(row)
                    Else
                        ' Reached for any version other than 3.2 or 3.3, including the empty
                        ' string stored above for a DBNull version.
                        Dim model As New LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.CLS_gMaestraInfo
                        With model
                            ' VERSION can no longer be DBNull here because the earlier step
                            ' replaced it, so Version always gets the column's string.
                            If Not IsDBNull(RowFromView("VERSION")) Then
                                .Version = CType(RowFromView("VERSION"), String)
                            End If

                            If Not IsDBNull(RowFromView("TIPO_COMPROBANTE")) Then
                                .TipoComprobante = CType(RowFromView("TIPO_COMPROBANTE"), String)
                            Else
                                .TipoComprobante = ""
                            End If

                            If Not IsDBNull(RowFromView("FACTURA")) Then
                                .Folio = CType(RowFromView("FACTURA"), String)
                            Else
                                .Folio = ""
                            End If

                            If Not IsDBNull(RowFromView("SERIE")) Then
                                .Serie = CType(RowFromView("SERIE"), String)
                            Else
                                .Serie = ""
                            End If

                            If Not IsDBNull(RowFromView("UUID")) Then
                                .uuid = CType(RowFromView("UUID"), String)
                            Else
                                .uuid = ""
                            End If

                            If Not IsDBNull(RowFromView("ORIGEN")) Then
                                .Origen = CType(RowFromView("ORIGEN"), String)
                            Else
                                .Origen = ""
                            End If

                            If Not IsDBNull(RowFromView("FECHA_TIMBRADO")) Then
                                .FechaTimbrado = Convert.ToDateTime(RowFromView("FECHA_TIMBRADO"))
                            Else
                                .FechaTimbrado = Date.MinValue
                            End If

                            If Not IsDBNull(RowFromView("NOMBRE_EMISOR")) Then
                                .RazonSocialEmisor = CType(RowFromView("NOMBRE_EMISOR"), String)
                            Else
                                .RazonSocialEmisor = ""
                            End If

                            If Not IsDBNull(RowFromView("NOMBRE_RECEPTOR")) Then
                                .RazonSocialReceptor = CType(RowFromView("NOMBRE_RECEPTOR"), String)
                            Else
                                .RazonSocialReceptor = ""
                            End If

                            If Not IsDBNull(RowFromView("RFC_EMISOR")) Then
                                .RFCEmisor = CType(RowFromView("RFC_EMISOR"), String)
                            Else
                                .RFCEmisor = ""
                            End If

                            If Not IsDBNull(RowFromView("RFC_RECEPTOR")) Then
                                .RFCReceptor = CType(RowFromView("RFC_RECEPTOR"), String)
                            Else
                                .RFCReceptor = ""
                            End If

                            If Not IsDBNull(RowFromView("FECHA_FACTURACION")) Then
                                .FechaFacturacion = Convert.ToDateTime(RowFromView("FECHA_FACTURACION"))
                            Else
                                .FechaFacturacion = Date.MinValue
                            End If

                            If Not IsDBNull(RowFromView("FORMA_PAGO")) Then
                                .FormaDePago = CType(RowFromView("FORMA_PAGO"), String)
                            Else
                                .FormaDePago = ""
                            End If

                            If Not IsDBNull(RowFromView("METODO_PAGO")) Then
                                .MetodoDePago = CType(RowFromView("METODO_PAGO"), String)
                            Else
                                .MetodoDePago = ""
                            End If

                            If Not IsDBNull(RowFromView("MONEDA")) Then
                                .Moneda = CType(RowFromView("MONEDA"), String)
                            Else
                                .Moneda = ""
                            End If

                            If Not IsDBNull(RowFromView("TIPO_CAMBIO")) Then
                                .TipoDeCambio = CType(RowFromView("TIPO_CAMBIO"), Double)
                            Else
                                .TipoDeCambio = CDbl(0)
                            End If

                            If Not IsDBNull(RowFromView("SUBTOTAL")) Then
                                .Subtotal = CType(RowFromView("SUBTOTAL"), Double)
                            Else
                                .Subtotal = CDbl(0)
                            End If

                            If Not IsDBNull(RowFromView("IVA")) Then
                                .Iva = CType(RowFromView("IVA"), Double)
                            Else
                                .Iva = CDbl(0)
                            End If

                            If Not IsDBNull(RowFromView("TOTAL")) Then
                                .Total = CType(RowFromView("TOTAL"), Double)
                            Else
                                .Total = CDbl(0)
                            End If

                            If Not IsDBNull(RowFromView("CANCELADO")) Then
                                .Cancelado = CType(RowFromView("CANCELADO"), Boolean)
                            Else
                                .Cancelado = False
                            End If

                            If Not IsDBNull(RowFromView("CLAVE_NOMINA")) Then
                                .ClaveNomina = CType(RowFromView("CLAVE_NOMINA"), String)
                            Else
                                .ClaveNomina = ""
                            End If

                            If Not IsDBNull(RowFromView("TIPO_NOMINA")) Then
                                .TipoNomina = CType(RowFromView("TIPO_NOMINA"), String)
                            Else
                                .TipoNomina = ""
                            End If

                            ' Uses the same column choice per view kind as the 3.2/3.3 branch; a
                            ' change to one branch must be repeated in the other to keep them
                            ' equal.
                            Select Case TypeView
                                Case CLS_ImportTHFromView_Info.Vistas.Emitidos
                                    If Not IsDBNull(RowFromView("PERIODICIDAD_NOMINA")) Then
                                        .PeriodicidadPago = CType(RowFromView("PERIODICIDAD_NOMINA"), String)
                                    Else
                                        .PeriodicidadPago = ""
                                    End If

                                    If Not IsDBNull(RowFromView("XML_CADENA")) Then
                                        .XML = CType(RowFromView("XML_CADENA"), String)
                                    Else
                                        .XML = ""
                                    End If

                                    Exit Select
                                Case CLS_ImportTHFromView_Info.Vistas.Recibidos
                                    If Not IsDBNull(RowFromView("PERIODICIDAD_PAGO")) Then
                                        .PeriodicidadPago = CType(RowFromView("PERIODICIDAD_PAGO"), String)
                                    Else
                                        .PeriodicidadPago = ""
                                    End If

                                    If Not IsDBNull(RowFromView("XML_VALUE")) Then
                                        .XML = CType(RowFromView("XML_VALUE"), String)
                                    Else
                                        .XML = ""
                                    End If

                                    Exit Select
                                Case Else
                                    If Not IsDBNull(RowFromView("PERIODICIDAD_NOMINA")) Then
                                        .PeriodicidadPago = CType(RowFromView("PERIODICIDAD_NOMINA"), String)
                                    Else
                                        .PeriodicidadPago = ""
                                    End If

                                    If Not IsDBNull(RowFromView("XML_CADENA")) Then
                                        .XML = CType(RowFromView("XML_CADENA"), String)
                                    Else
                                        .XML = ""
                                    End If

                                    Exit Select
                            End Select
                        End With

                        ' Like the other branch, adds the single mapped record.
                        list.Add(model)
                    End If
                End If

                ' Reached with either the one mapped record or, when RowFromView was Nothing, an
                ' empty list.
                Return list
            Catch ex As Exception
                ' Every failure collapses to Nothing, including a missing column, a bad cast or a
                ' failed write to the caller's row. The exception details are dropped.
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns the trimmed text at Position. Example: {"A", " b "} with Position 1 gives "b". A
        ''' Nothing or empty array, or a Position at or past the end, throws. A negative Position
        ''' passes the length test but fails on the index, and that error is wrapped the same way.
        ''' </summary>
        Public Function GetStringValue(ByVal DataArray As String(), ByVal Position As Integer) As String
            Try
                If Not DataArray Is Nothing AndAlso DataArray.Length > 0 Then
                    If DataArray.Length > Position Then
                        ' A Nothing element makes ToString throw, and that error is wrapped in the
                        ' catch below like the others.
                        Return DataArray(Position).ToString().Trim()
                    Else
                        ' The message says the array is expected to come from text split on the
                        ' pipe character.
                        Throw New Exception("No puede obtenerse este valor debido a que no tiene la cantidad de datos necesarios separados por |")
                    End If
                Else
                    Throw New Exception("No se cuentan con los datos necesarios para poder obtener el valor.")
                End If
            Catch ex As Exception
                ' The messages thrown above are caught here too, so every failure reaches the
                ' caller as one plain Exception. Its message is the fixed prefix followed by the
                ' original message.
                Dim msg As String = String.Format("CLS_GenericSQLInterfaseDAO.GetStringValue: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function

        ''' <summary>
        ''' Parses the element at Position as a number after removing commas, with the same array
        ''' and index checks as GetStringValue.
        ''' </summary>
        Public Function GetDecimalValue(ByVal DataArray As String(), ByVal Position As Integer) As Decimal
            Try
                If Not DataArray Is Nothing AndAlso DataArray.Length > 0 Then
                    If DataArray.Length > Position Then
                        Dim strVal As String = DataArray(Position)
                        ' Commas are treated as thousands separators and removed. Example:
                        ' "1,234.50" becomes "1234.50" and parses as 1234.5, but "12,5" becomes
                        ' "125" and gives 125.
                        If Not String.IsNullOrEmpty(strVal) Then
                            'PARA ELIMINAR EL PUNTO DE SEPARADOR DE MILES
                            strVal = strVal.Replace(",", "")
                        End If
                        ' Val reads only the leading numeric part, using the period as decimal
                        ' point and skipping blanks. Example: "12abc" gives 12, "1 234" gives
                        ' 1234, and text with no leading digits gives 0.
                        If IsNumeric(Val(strVal)) = True Then
                            ' Val returns a Double, which is then converted to Decimal. A
                            ' magnitude beyond the Decimal range, such as 1E30, throws an overflow
                            ' that the catch wraps.
                            Return CType(Val(strVal.ToString().Trim()), Decimal)
                        Else
                            Throw New Exception(String.Format("El valor especificado en la posición [{0}] no es numérica.", Position))
                        End If

                    Else
                        Throw New Exception("No puede obtenerse este valor debido a que no tiene la cantidad de datos necesarios separados por |")
                    End If
                Else
                    Throw New Exception("No se cuentan con los datos necesarios para poder obtener el valor.")
                End If
            Catch ex As Exception
                ' Same wrapping as in GetStringValue: the message is prefixed, written to the
                ' console and rethrown as a new plain Exception.
                Dim msg As String = String.Format("CLS_GenericSQLInterfaseDAO.GetDecimalValue: {0}", ex.Message)
                Console.WriteLine(msg)
                Throw New Exception(msg)
            End Try
        End Function
    End Class
End Namespace
