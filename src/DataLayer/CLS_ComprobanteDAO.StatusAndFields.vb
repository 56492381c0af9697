' Writes status changes of a comprobante record back to its book and builds two pieces of text: a
' pipe-delimited report row and a comma-separated list of comprobante column names. Each update
' method fills a list of CLS_FieldValues inside a With block, turning Booleans into 1 or 0
' integers. Some columns are added only when their source value is set. It then calls UpdateinBook
' with the record's ComprobanteBookId and Id and the inherited ConnectionString, and returns that
' call's integer result. The methods share no state other than ConnectionString, and no call order
' between them is required. Each one passes only the columns it lists.
Imports System.Text
Imports LORVAVEX.MINETRA.CoreFoundation.Library
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports FieldType = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType

Namespace DataLayer
Partial Public Class CLS_ComprobanteDAO
    Inherits CLS_BaseDataObject


    ''' <summary>
    ''' Update a comprobante record.
    ''' </summary>
    Public Function UpdateStatusComprobante(ComprobanteInfo As CLS_ComprobanteInfo) As Integer
        ' Any exception from building the fields or from UpdateinBook is rethrown to the caller.
        ' This method does not swallow errors or turn them into a return code.
        Try
            Dim Response As Integer

            Dim Fields As New List(Of CLS_FieldValues)
            With ComprobanteInfo
                ' IIf returns Object, so the Boolean is mapped to the literal 1 or 0 and tagged
                ' IntegerType. The column therefore receives a number, not True or False.
                Fields.Add(New CLS_FieldValues("IsCancelled", IIf(.IsCancelled, 1, 0), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.IntegerType))

                ' CancelledOn is sent only when IsCancelled is True. When the flag is False,
                ' IsCancelled is written as 0 and no CancelledOn value is passed at all.
                If (.IsCancelled) Then
                    Fields.Add(New CLS_FieldValues("CancelledOn", .CancelledOn, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.DateTimeType))
                End If

                ' The SAT cancellation pair follows the same rule: the flag is always written, and
                ' CancelledOnSAT is added only when isCancelledSAT is True.
                Fields.Add(New CLS_FieldValues("IsCancelledSAT", IIf(.isCancelledSAT, 1, 0), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.IntegerType))
                If (.isCancelledSAT) Then
                    Fields.Add(New CLS_FieldValues("CancelledOnSAT", .CancelledOnSAT, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.DateTimeType))
                End If


                Fields.Add(New CLS_FieldValues("IsCancelledInGuardata", IIf(.IsCancelledInGuardata, 1, 0), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.IntegerType))
                Fields.Add(New CLS_FieldValues("SendToHub", IIf(.SendToHub, 1, 0), FieldType.IntegerType))
                Fields.Add(New CLS_FieldValues("PDFFile", .PDFFile, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.StringType))
                ' FechaActualizacionSAT is stamped with the local clock at the moment of the call.
                ' Any value already in ComprobanteInfo is ignored.
                Fields.Add(New CLS_FieldValues("FechaActualizacionSAT", Now, FieldType.DateTimeType))
                Fields.Add(New CLS_FieldValues("EstatusSAT", .EstatusSAT, FieldType.AlphaNumericType))
                ' EstatusCancelacion is an enum that is stored as its underlying integer value.
                Fields.Add(New CLS_FieldValues("EstatusCancelacion", CType(.EstatusCancelacion, Integer), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.IntegerType))

                ' PSECFDICAN is passed only when it is positive. A value of 0 or a negative value
                ' is left out of the update.
                If (.PSECFDICAN > 0) Then
                    Fields.Add(New CLS_FieldValues("PSECFDICAN", .PSECFDICAN, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.IntegerType))
                End If

                ' A Nothing, empty or whitespace-only FolioCancelacion is skipped, so a blank
                ' folio is never written by this method.
                If (Not String.IsNullOrWhiteSpace(.FolioCancelacion)) Then
                    Fields.Add(New CLS_FieldValues("FolioCancelacion", .FolioCancelacion, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.StringType))
                End If

            End With

            'Update a record in "Comprobantes" book.
            Response = CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(
                ComprobanteInfo.ComprobanteBookId, Fields,,
                ComprobanteInfo.Id,
                ConnectionString)

            ' The value returned is exactly what UpdateinBook reports for this update.
            Return Response

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Cambia status de CFDI .feliz
    ''' version:4.1.0.0
    ''' </summary>
    Public Function UpdateStatusIni(ComprobanteInfo As CLS_ComprobanteInfo) As Integer

        Try
            Dim response As Integer

            Dim Fields As New List(Of CLS_FieldValues)

            With ComprobanteInfo

                ' Only two columns are written. FhaInicialXML is taken from
                ' ComprobanteInfo.FechaActualizacionSAT and EstatusIniSAT from EstatusSAT, so the
                ' caller must fill those two properties before calling.
                Fields.Add(New CLS_FieldValues("FhaInicialXML", .FechaActualizacionSAT, FieldType.DateTimeType))
                Fields.Add(New CLS_FieldValues("EstatusIniSAT", .EstatusSAT, FieldType.AlphaNumericType))

            End With

            'Update a record in "Comprobantes" book.
            response = CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(
                ComprobanteInfo.ComprobanteBookId, Fields,,
                ComprobanteInfo.Id,
                ConnectionString)

            Return response

        Catch ex As Exception
            ' Throw without an argument rethrows the caught exception with its original stack
            ' trace.
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Estatus cancelado para Timbrado 4.0
    ''' version:4.0.2.11
    ''' </summary>
    Public Function UpdateStatusCanceladoOnSATCFDI(ComprobanteInfo As CLS_ComprobanteInfo) As Integer
        Try
            Dim Response As Integer
            ' fechaAux is the lowest CancelledOnSAT value that will be written. For example, an
            ' unset DateTime (year 1) is below this threshold, so the column is left out instead
            ' of being sent.
            Dim fechaAux As New DateTime(1753, 1, 1)
            Dim Fields As New List(Of CLS_FieldValues)
            With ComprobanteInfo

                ' Unlike UpdateStatusComprobante, CancelledOnSAT here is gated by the date
                ' threshold rather than by the isCancelledSAT flag. A date can therefore be
                ' written even when the flag is False.
                Fields.Add(New CLS_FieldValues("IsCancelledSAT", IIf(.isCancelledSAT, 1, 0), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.IntegerType))
                Fields.Add(New CLS_FieldValues("IsCancelledInGuardata", IIf(.IsCancelledInGuardata, 1, 0), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.IntegerType))

                If (.CancelledOnSAT >= fechaAux) Then
                    Fields.Add(New CLS_FieldValues("CancelledOnSAT", .CancelledOnSAT, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.DateTimeType))
                End If

                ' AcuseCancelado is always added, whatever its value, including Nothing or an
                ' empty string.
                Fields.Add(New CLS_FieldValues("AcuseCancelado", .AcuseCancelado, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.StringType))
                Fields.Add(New CLS_FieldValues("EstatusCancelacion", CType(.EstatusCancelacion, Integer), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.IntegerType))

                ' PSECFDICAN and FolioCancelacion use the same guards as in
                ' UpdateStatusComprobante: positive numbers only, and non-blank text only.
                If (.PSECFDICAN > 0) Then
                    Fields.Add(New CLS_FieldValues("PSECFDICAN", .PSECFDICAN, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.IntegerType))
                End If

                If (Not String.IsNullOrWhiteSpace(.FolioCancelacion)) Then
                    Fields.Add(New CLS_FieldValues("FolioCancelacion", .FolioCancelacion, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.StringType))
                End If

            End With

            'Update a record in "Comprobantes" book.
            Response = CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(
                ComprobanteInfo.ComprobanteBookId, Fields,,
                ComprobanteInfo.Id,
                ConnectionString)

            Return Response

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Update the status of the comprobante in "programado" status
    ''' </summary>
    Public Function UpdateStatusPagado(ComprobanteInfo As CLS_ComprobanteInfo) As Integer
        Try
            Dim Response As Integer

            Dim Fields As New List(Of CLS_FieldValues)
            With ComprobanteInfo
                ' All three columns are written unconditionally. PaidOn is sent even when IsPaid
                ' is False, so the caller decides what date goes with an unpaid record.
                Fields.Add(New CLS_FieldValues("IsProgramado", IIf(.IsProgramado, 1, 0), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.IntegerType))
                Fields.Add(New CLS_FieldValues("IsPaid", IIf(.IsPaid, 1, 0), CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.IntegerType))
                Fields.Add(New CLS_FieldValues("PaidOn", .PaidOn, CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType.DateTimeType))
            End With

            'Update a record in "Comprobantes" book.
            Response = CoreFoundation.eBOOK.DataLayer.Functions.UpdateinBook(
                ComprobanteInfo.ComprobanteBookId, Fields,,
                ComprobanteInfo.Id,
                ConnectionString)

            Return Response

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' No return type is declared, so the function returns Object, which holds the built string.
    ''' The row begins and ends with a pipe, giving a layout like
    ''' |RFC|Series|Number|YearApproval|dd/MM/yyyy HH:mm:ss|Total|Iva|Cancelled|.
    ''' </summary>
    Private Function UpdateMonthlyReportRow(ComprobanteInfo As CLS_ComprobanteInfo)
        Dim Response As Object = Nothing

        Dim Datos As New StringBuilder

        Try

            With ComprobanteInfo

                Datos.Append("|")     '0
                Datos.Append(.ReceptorRfc)
                Datos.Append("|")
                Datos.Append(.FolioSeries)
                Datos.Append("|")
                Datos.Append(.FolioNumber.ToString)
                Datos.Append("|")
                Datos.Append(.FolioApprovalYear.ToString)
                ' Year and approval number are appended with no separator between them. For
                ' example, a year of 2010 and an approval number of 123 produce "2010123" in a
                ' single field.
                Datos.Append(.FolioApprovalNumber.ToString)
                Datos.Append("|")
                ' Each date part is zero-padded. A time of 9:05:03 comes out as "09:05:03", and
                ' the day and month always take two digits.
                Datos.Append(.InvoiceDate.Day.ToString.PadLeft(2, "0"))
                Datos.Append("/")
                Datos.Append(.InvoiceDate.Month.ToString.PadLeft(2, "0"))
                Datos.Append("/")
                Datos.Append(.InvoiceDate.Year.ToString.PadLeft(4, "0"))
                Datos.Append(" ")
                ' Hour is the 24-hour value of InvoiceDate, so 3 PM becomes "15".
                Datos.Append(.InvoiceDate.Hour.ToString.PadLeft(2, "0"))
                Datos.Append(":")
                Datos.Append(.InvoiceDate.Minute.ToString.PadLeft(2, "0"))
                Datos.Append(":")
                Datos.Append(.InvoiceDate.Second.ToString.PadLeft(2, "0"))
                Datos.Append("|")
                ' "N2" rounds to two decimals and adds group separators, which Replace then
                ' removes. Under a culture whose group separator is a comma, 1234.5 becomes
                ' "1,234.50" and then "1234.50".
                Datos.Append(.Total.ToString("N2").Replace(",", ""))
                Datos.Append("|")
                Datos.Append(.Iva.ToString("N2").Replace(",", ""))
                Datos.Append("|")
                ' A Boolean's ToString gives "True" or "False", not 1 or 0 as in the update
                ' methods.
                Datos.Append(.IsCancelled.ToString)
                Datos.Append("|") 'Estatus           

            End With

        Catch ex As Exception
            Throw ex
        End Try

        ' The conversion happens after the Try block, so the row is returned only when every
        ' append succeeded.
        Response = Datos.ToString
        Return Response
    End Function

    ' 3.0.1.19
    Public Function GetComprobanteFieldList(Optional ByVal recibidas As Boolean = False) As String
        ' Builds the list line by line with AppendLine. Every line after the first starts with a
        ' comma, so the lines join into one comma-separated column list with line breaks between
        ' them.
        Dim Response As New StringBuilder

        Response.AppendLine(String.Format("cve_bloq, {0}, {1}, {2} ", _
                                          "num_doc", _
                                          "version", _
                                          "FolioApprovalNumber"))
        Response.AppendLine(String.Format(",{0}, {1}, {2} ", _
                                           "FolioApprovalYear", _
                                           "FolioSeries", _
                                           "FolioNumber"))
        Response.AppendLine(String.Format(",{0}, {1}, {2} ",
                                           "CertificateSerialNumber",
                                           "OriginalString",
                                           "DigitalSeal"))
        Response.AppendLine(String.Format(",{0}, {1}, {2} ",
                                           "CFDXML",
                                           "InvoiceDate",
                                           "fha_alta"))
        Response.AppendLine(String.Format(",{0}, {1}, {2} ", _
                                           "OperationType", _
                                           "SerieId", _
                                           "OperationBookId"))
        Response.AppendLine(String.Format(",{0}, {1}, {2} ", _
                                           "OperationId", _
                                           "IsSent", _
                                           "Email"))
        Response.AppendLine(String.Format(",{0}, {1}, {2} ",
                                           "IsCancelled",
                                           "CancelledOn",
                                           "ReceptorRFC"))

        Response.AppendLine(String.Format(",{0}, {1}, {2} ",
                                           "ReceptorName",
                                           "SubTotal",
                                           "IVA"))
        Response.AppendLine(String.Format(",{0}, {1}, {2} ", _
                                           "Descuento", _
                                           "IvaRetenido", _
                                           "IsrRetenido"))
        Response.AppendLine(String.Format(",{0}, {1} ",
                                           "IsCancelledSAT",
                                           "CancelledOnSAT"))
        Response.AppendLine(String.Format(",{0}, {1}, {2} ",
                                           "Total",
                                           "NoControl",
                                           "EmisorClave"))
        Response.AppendLine(String.Format(",{0}, {1} ",
                                           "Moneda",
                                           "Paridad"))
        Response.AppendLine(String.Format(",{0}, {1}, {2} ",
                                           "IsProgramado",
                                           "IsPaid",
                                           "UUID"))
        Response.AppendLine(String.Format(",{0} ",
                                           "PaidOn"))
        ' This line adds the bracketed [FHA_ALTA] as well as the fha_alta listed earlier, so the
        ' text names that column twice in two spellings.
        Response.AppendLine(String.Format(",{0}, {1}, {2}, [FHA_ALTA] ", _
                                           "FechaTimbrado", _
                                           "EmisorRFC", _
                                           "EmisorName"))
        Response.AppendLine(String.Format(",{0}, {1}, {2}", _
                                            "IsValid", _
                                            "Departamento", _
                                           "IsInGuardata"))
        Response.AppendLine(String.Format(",{0}", "IsCancelledInGuardata"))
        Response.AppendLine(String.Format(",{0}", "PDFFile"))
        Response.AppendLine(String.Format(",{0}", "ClaveCliente"))
        Response.AppendLine(String.Format(",{0}", "AcuseCancelado"))
        Response.AppendLine(String.Format(",{0}", "PSECFDI"))
        Response.AppendLine(String.Format(",{0}", "TotalEnLetras"))
        Response.AppendLine(String.Format(",{0}", "CertificadoSAT"))
        Response.AppendLine(String.Format(",{0}", "TimbreDigital"))

        ' When recibidas is True, three columns are inserted in the middle of the list. Every
        ' column that follows moves three positions later, which matters to any code that reads
        ' results by position.
        If recibidas Then
            Response.AppendLine(String.Format(",{0}", "FechaActualizacionSAT"))
            Response.AppendLine(String.Format(",{0}", "EstatusSAT"))
            Response.AppendLine(String.Format(",{0}", "Sucursal"))
        End If

        ' These final columns are always appended, whatever the value of recibidas, and they close
        ' the list.
        Response.AppendLine(String.Format(",{0}", "EstatusRelacion"))
        Response.AppendLine(String.Format(",{0}", "LugarExpedicion"))
        Response.AppendLine(String.Format(",{0}", "EstadoPagado"))
        Response.AppendLine(String.Format(",{0}", "EstatusCancelacion"))
        Response.AppendLine(String.Format(",{0}", "PSECFDICAN"))
        Response.AppendLine(String.Format(",{0}", "FolioCancelacion"))
        Response.AppendLine(String.Format(",{0}", "IDCliente"))
        Response.AppendLine(String.Format(",{0}", "AgrupacionId"))

        ' The returned string contains the line breaks added by AppendLine between the column
        ' groups.
        Return Response.ToString
    End Function

End Class
End Namespace
