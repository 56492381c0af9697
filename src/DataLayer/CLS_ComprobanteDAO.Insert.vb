' Insert builds a new comprobante row from an entity object and writes it into a named book. It
' first looks up the book's id, then strips any text before the first "<" from the stored XML.
' Next it maps each entity property to a column name and value, with an explicit type tag where
' needed. It passes that list to Functions.InsertinBook and copies the returned id and the
' looked-up book id back onto the same entity. The caller's object is therefore changed: CFDXML
' may be shortened, and Id and ComprobanteBookId are set after a successful insert.
Option Strict Off

Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports ThoughtWorks.QRCode.Codec
Imports Ionic.Zip
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Namespace DataLayer
    Partial Public Class CLS_ComprobanteDAO
        Inherits CLS_BaseDataObject

        ''' <summary>
        ''' Book_Name is used twice: to resolve BookId and as the insert target passed to
        ''' InsertinBook. The Integer returned is the value InsertinBook gives back, which is also
        ''' stored as ComprobanteInfo.Id.
        ''' </summary>
        Public Function Insert(ComprobanteInfo As EntityObjects.CLS_ComprobanteInfo, Book_Name As String, Transaction As CLS_SqlCommandWithTransaction) As Integer
            Try
                ' The lookup runs before any row is written, so a failure here aborts the whole
                ' insert. BookId is only assigned to the entity once the insert has returned.
                Dim BookId = (New CoreFoundation.eBOOK.DataLayer.CLS_Conf_Bloq With {.ConnectionString = ConnectionString}).GetBookId(Book_Name)
                Dim FieldsValues As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)

                ' IndexOf gives -1 when there is no "<" and 0 when the text already starts with
                ' one; both cases skip the trim. For example, "xy<a/>" gives index 2 and becomes
                ' "<a/>". A Nothing CFDXML throws here and the exception leaves through the Catch.
                Dim index = ComprobanteInfo.CFDXML.IndexOf("<")
                If index > 0 Then
                    ' This overwrites the caller's property, so the passed entity keeps the
                    ' stripped XML even though the stored value is trimmed again below.
                    ComprobanteInfo.CFDXML = ComprobanteInfo.CFDXML.Substring(index, ComprobanteInfo.CFDXML.Length - index)
                End If

                With ComprobanteInfo
                    FieldsValues.Add(New CLS_FieldValues("CertificateSerialNumber", .CertificateSerialNumber))
                    ' Trim affects only the value sent to the database; the entity's CFDXML keeps
                    ' any surrounding whitespace that was left after the leading-text strip.
                    FieldsValues.Add(New CLS_FieldValues("CFDXML", .CFDXML.Trim))
                    FieldsValues.Add(New CLS_FieldValues("DigitalSeal", .DigitalSeal))
                    ' Entries with no FieldType argument rely on the CLS_FieldValues constructor's
                    ' default type. Int and Date are passed explicitly only where the column needs
                    ' that tag.
                    FieldsValues.Add(New CLS_FieldValues("FolioApprovalNumber", .FolioApprovalNumber, ModEnums.FieldType.Int))
                    FieldsValues.Add(New CLS_FieldValues("FolioNumber", .FolioNumber))
                    FieldsValues.Add(New CLS_FieldValues("FolioApprovalYear", .FolioApprovalYear, ModEnums.FieldType.Int))
                    FieldsValues.Add(New CLS_FieldValues("FolioSeries", .FolioSeries))
                    FieldsValues.Add(New CLS_FieldValues("OriginalString", .OriginalString))
                    FieldsValues.Add(New CLS_FieldValues("Version", .Version))
                    FieldsValues.Add(New CLS_FieldValues("Email", .Email))
                    FieldsValues.Add(New CLS_FieldValues("InvoiceDate", .InvoiceDate, ModEnums.FieldType.Date))
                    FieldsValues.Add(New CLS_FieldValues("OperationType", .OperationType, ModEnums.FieldType.Int))
                    FieldsValues.Add(New CLS_FieldValues("SerieId", .SerieId, ModEnums.FieldType.Int))
                    FieldsValues.Add(New CLS_FieldValues("OperationBookId", .OperationBookId, ModEnums.FieldType.Int))
                    FieldsValues.Add(New CLS_FieldValues("OperationId", .OperationId, ModEnums.FieldType.Int))
                    FieldsValues.Add(New CLS_FieldValues("ReceptorRFC", .ReceptorRfc))
                    FieldsValues.Add(New CLS_FieldValues("ReceptorName", .ReceptorName))
                    FieldsValues.Add(New CLS_FieldValues("ReceptorResponse", .ReceptorResponse))
                    FieldsValues.Add(New CLS_FieldValues("SubTotal", .SubTotal, ModEnums.FieldType.Int))
                    FieldsValues.Add(New CLS_FieldValues("Descuento", .Descuento, ModEnums.FieldType.Int))
                    FieldsValues.Add(New CLS_FieldValues("TasaIVA", .TasaIVA, ModEnums.FieldType.Int))
                    FieldsValues.Add(New CLS_FieldValues("IVA", .Iva, ModEnums.FieldType.Int))
                    FieldsValues.Add(New CLS_FieldValues("IvaRetenido", .IvaRetenido, ModEnums.FieldType.Int))
                    FieldsValues.Add(New CLS_FieldValues("IsrRetenido", .IsrRetenido, ModEnums.FieldType.Int))
                    FieldsValues.Add(New CLS_FieldValues("Total", .Total, ModEnums.FieldType.Int))
                    ' Booleans are stored as 1 or 0. IIf returns an Object, which Option Strict
                    ' Off lets pass without an explicit conversion.
                    FieldsValues.Add(New CLS_FieldValues("IsCancelled", IIf(.IsCancelled, 1, 0), ModEnums.FieldType.Int))
                    FieldsValues.Add(New CLS_FieldValues("IsSent", IIf(.IsSent, 1, 0), ModEnums.FieldType.Int))
                    FieldsValues.Add(New CLS_FieldValues("NoControl", .NumeroControl))
                    FieldsValues.Add(New CLS_FieldValues("NoDeOrden", .NumeroOrden))
                    FieldsValues.Add(New CLS_FieldValues("NoRemision", .NumeroRemision))
                    FieldsValues.Add(New CLS_FieldValues("Pedimento", .Pedimento))
                    FieldsValues.Add(New CLS_FieldValues("FhaPedimento", .FechaPedimento))
                    FieldsValues.Add(New CLS_FieldValues("Aduana", .Aduana))
                    FieldsValues.Add(New CLS_FieldValues("IsPaid", IIf(.IsPaid, 1, 0), ModEnums.FieldType.Int))
                    FieldsValues.Add(New CLS_FieldValues("IsProgramado", IIf(.IsProgramado, 1, 0), ModEnums.FieldType.Int))
                    FieldsValues.Add(New CLS_FieldValues("UUID", .UUID))
                    ' The timbrado date column is added only for dates after 1950-01-01. For
                    ' example, an unset Date (01/01/0001) leaves the column out of the insert
                    ' entirely rather than writing that value.
                    If ComprobanteInfo.FechaTimbrado > New Date(1950, 1, 1) Then
                        FieldsValues.Add(New CLS_FieldValues("FechaTimbrado", .FechaTimbrado, ModEnums.FieldType.Date))
                    End If
                    FieldsValues.Add(New CLS_FieldValues("EmisorClave", .EmisorClave))
                    FieldsValues.Add(New CLS_FieldValues("EmisorRFC", .EmisorRFC))
                    FieldsValues.Add(New CLS_FieldValues("EmisorName", .EmisorName))
                    FieldsValues.Add(New CLS_FieldValues("Moneda", .Moneda))
                    FieldsValues.Add(New CLS_FieldValues("Paridad", .Paridad, ModEnums.FieldType.Int))
                    FieldsValues.Add(New CLS_FieldValues("ClaveCliente", .ClaveCliente))
                    FieldsValues.Add(New CLS_FieldValues("Departamento", .Departamento))
                    FieldsValues.Add(New CLS_FieldValues("IsInGuardata", IIf(.IsInGuardata, 1, 0), ModEnums.FieldType.Int))
                    FieldsValues.Add(New CLS_FieldValues("IsValid", IIf(.IsValid, 1, 0), ModEnums.FieldType.Int))
                    FieldsValues.Add(New CLS_FieldValues("IsCancelledInGuardata", IIf(.IsCancelledInGuardata, 1, 0), ModEnums.FieldType.Int))
                    FieldsValues.Add(New CLS_FieldValues("PSECFDI", .PSECFDI, ModEnums.FieldType.Int))
                    ' Under Option Strict Off, EstatusRelacion is implicitly converted to Boolean
                    ' for IIf's condition, so any value that converts to True stores 1.
                    FieldsValues.Add(New CLS_FieldValues("EstatusRelacion", IIf(.EstatusRelacion, 1, 0), ModEnums.FieldType.Int))
                    FieldsValues.Add(New CLS_FieldValues("Sucursal", .Sucursal))
                    FieldsValues.Add(New CLS_FieldValues("TotalEnLetras", .TotalEnLetras))
                    FieldsValues.Add(New CLS_FieldValues("CertificadoSAT", .CertificadoSAT))
                    FieldsValues.Add(New CLS_FieldValues("TimbreDigital", .TimbreDigital))
                    FieldsValues.Add(New CLS_FieldValues("LugarExpedicion", .LugarExpedicion))
                    FieldsValues.Add(New CLS_FieldValues("EstadoPagado", .EstadoPagado, ModEnums.FieldType.Int))
                    ' CInt stores the numeric value of EstatusCancelacion rather than its textual
                    ' form.
                    FieldsValues.Add(New CLS_FieldValues("EstatusCancelacion", CInt(.EstatusCancelacion), ModEnums.FieldType.Int))
                    FieldsValues.Add(New CLS_FieldValues("PSECFDICAN", .PSECFDICAN, ModEnums.FieldType.Int))
                    FieldsValues.Add(New CLS_FieldValues("FolioCancelacion", .FolioCancelacion))
                    FieldsValues.Add(New CLS_FieldValues("IDCliente", .IDCliente, ModEnums.FieldType.Int))
                    FieldsValues.Add(New CLS_FieldValues("AgrupacionId", .AgrupacionId, ModEnums.FieldType.Int))
                End With

                ' The third argument is passed as Nothing. The id returned here is what the method
                ' hands back and records on the entity.
                Dim Id = Functions.InsertinBook(Book_Name, FieldsValues, Nothing, ConnectionString)
                ComprobanteInfo.Id = Id
                ComprobanteInfo.ComprobanteBookId = BookId
                Return Id
            Catch ex As Exception
                ' Any exception from the lookup, the XML handling or the insert reaches the
                ' caller; the entity's Id and ComprobanteBookId stay unchanged in that case.
                Throw ex
            End Try

        End Function


    End Class
End Namespace
