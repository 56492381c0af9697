' Saves changes to stored invoice records by turning an entity's properties into a list of
' column-name/value pairs and passing that list to DB.UpdateinBook, together with a book, the
' record Id and this object's connection string. The full Update writes every column and finds the
' book by name. It also stamps the resolved book id onto the entity. UpdateEmail,
' UpdateStatusEnvio and UpdateStatusCancelado instead address the book through
' ComprobanteInfo.ComprobanteBookId, so that id must already be filled in, for example by an
' earlier full Update. Every method rethrows any exception to its caller.
Imports DB = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions
Imports LORVAVEX.MINETRA.CoreFoundation
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Namespace DataLayer
Partial Public Class CLS_ComprobanteDAO
    Inherits CLS_BaseDataObject

#Region "Update"

    ''' <summary>
    ''' Writes all columns in one UpdateinBook call keyed by ComprobanteInfo.Id. It returns that Id
    ''' when UpdateinBook reports a result above zero, and 0 otherwise. As side effects it changes
    ''' the caller's CFDXML and ComprobanteBookId.
    ''' </summary>
    Public Overloads Function Update(ComprobanteInfo As EntityObjects.CLS_ComprobanteInfo, Book_Name As String) As Integer
        Dim result As Integer
        Try


            ' Finds the numeric book id for Book_Name through a CLS_Conf_Bloq that uses the same
            ' connection string. The write itself goes by name, so this id is only used to stamp
            ' ComprobanteBookId afterwards.
            Dim BookId As Integer = (New eBOOK.DataLayer.CLS_Conf_Bloq With {.ConnectionString = Me.ConnectionString}).GetBookId(Book_Name)

            Dim listOfValues As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)

            Dim I As Integer = ComprobanteInfo.CFDXML.IndexOf("<")
            If I > 0 Then
                ComprobanteInfo.CFDXML = ComprobanteInfo.CFDXML.Substring(I, ComprobanteInfo.CFDXML.Length - I)
            End If

            With ComprobanteInfo
                ' Column names do not always match property names, for example ReceptorRfc goes to
                ' ReceptorRFC, FechaPedimento to FhaPedimento, and NumeroControl to NoControl.
                ' Keep these names in line with the book's columns when adding fields. Pairs
                ' tagged Cadena are text and Fecha are dates. The rest use the two-argument
                ' constructor.
                listOfValues.Add(New CLS_FieldValues("CertificateSerialNumber", .CertificateSerialNumber, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("CFDXML", .CFDXML, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("DigitalSeal", .DigitalSeal, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("FolioApprovalNumber", .FolioApprovalNumber))
                listOfValues.Add(New CLS_FieldValues("FolioNumber", .FolioNumber, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("FolioApprovalYear", .FolioApprovalYear))
                listOfValues.Add(New CLS_FieldValues("FolioSeries", .FolioSeries, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("OriginalString", .OriginalString, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("Version", .Version, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("Email", .Email, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("InvoiceDate", .InvoiceDate, eBOOK.DataLayer.ModEnums.FieldType.Fecha))
                listOfValues.Add(New CLS_FieldValues("OperationType", .OperationType))
                listOfValues.Add(New CLS_FieldValues("SerieId", .SerieId))
                listOfValues.Add(New CLS_FieldValues("OperationBookId", .OperationBookId))
                listOfValues.Add(New CLS_FieldValues("OperationId", .OperationId))
                listOfValues.Add(New CLS_FieldValues("ReceptorRFC", .ReceptorRfc, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("ReceptorName", .ReceptorName, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("ReceptorResponse", .ReceptorResponse, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("SubTotal", .SubTotal))
                listOfValues.Add(New CLS_FieldValues("Descuento", .Descuento))
                listOfValues.Add(New CLS_FieldValues("TasaIVA", .TasaIVA))
                listOfValues.Add(New CLS_FieldValues("IVA", .Iva))
                listOfValues.Add(New CLS_FieldValues("IvaRetenido", .IvaRetenido))
                listOfValues.Add(New CLS_FieldValues("IsrRetenido", .IsrRetenido))
                listOfValues.Add(New CLS_FieldValues("Total", .Total))
                listOfValues.Add(New CLS_FieldValues("Pedimento", .Pedimento, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                ' FechaPedimento is sent tagged as text (Cadena), not as Fecha like InvoiceDate
                ' and FechaTimbrado.
                listOfValues.Add(New CLS_FieldValues("FhaPedimento", .FechaPedimento, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("Aduana", .Aduana, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                ' Booleans are stored as 1/0. IIf returns Object, so the value reaches
                ' CLS_FieldValues boxed.
                listOfValues.Add(New CLS_FieldValues("IsSent", IIf(.IsSent, 1, 0)))
                listOfValues.Add(New CLS_FieldValues("NoControl", .NumeroControl, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("NoDeOrden", .NumeroOrden, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("NoRemision", .NumeroRemision, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("IsPaid", IIf(.IsPaid, 1, 0)))
                listOfValues.Add(New CLS_FieldValues("IsProgramado", IIf(.IsProgramado, 1, 0)))
                listOfValues.Add(New CLS_FieldValues("UUID", .UUID, eBOOK.DataLayer.ModEnums.FieldType.Cadena))

                ' FechaTimbrado is written only when it is later than this cutoff. An unset Date,
                ' which holds the type's default minimum value, is left out, so the stored column
                ' keeps its previous value instead of being overwritten.
                If .FechaTimbrado > #1/1/1950# Then
                    listOfValues.Add(New CLS_FieldValues("FechaTimbrado", .FechaTimbrado, eBOOK.DataLayer.ModEnums.FieldType.Fecha))
                End If

                listOfValues.Add(New CLS_FieldValues("EmisorClave", .EmisorClave, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("EmisorRFC", .EmisorRFC, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("EmisorName", .EmisorName, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("Moneda", .Moneda, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("Paridad", .Paridad))
                listOfValues.Add(New CLS_FieldValues("ClaveCliente", .ClaveCliente, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("Departamento", .Departamento, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("IsInGuardata", IIf(.IsInGuardata, 1, 0)))
                listOfValues.Add(New CLS_FieldValues("IsValid", IIf(.IsValid, 1, 0)))
                listOfValues.Add(New CLS_FieldValues("IsCancelledInGuardata", IIf(.IsCancelledInGuardata, 1, 0)))
                listOfValues.Add(New CLS_FieldValues("PSECFDI", .PSECFDI))
                listOfValues.Add(New CLS_FieldValues("PDFFile", .PDFFile, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("EstatusRelacion", IIf(.EstatusRelacion, 1, 0)))
                listOfValues.Add(New CLS_FieldValues("Sucursal", .Sucursal, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("TotalEnLetras", .TotalEnLetras, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("CertificadoSAT", .CertificadoSAT, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("TimbreDigital", .TimbreDigital, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("LugarExpedicion", .LugarExpedicion, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("EstadoPagado", .EstadoPagado))
                listOfValues.Add(New CLS_FieldValues("EstatusCancelacion", .EstatusCancelacion))
                listOfValues.Add(New CLS_FieldValues("PSECFDICAN", .PSECFDICAN))
                listOfValues.Add(New CLS_FieldValues("FolioCancelacion", .FolioCancelacion, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("IDCliente", .IDCliente))
                listOfValues.Add(New CLS_FieldValues("AgrupacionId", .AgrupacionId))

            End With

            ' Nothing is passed as the third argument, and ComprobanteInfo.Id picks the row. The
            ' returned count decides the result below.
            Dim byteResult As Integer = DB.UpdateinBook(Book_Name, listOfValues, Nothing, ComprobanteInfo.Id, Me.ConnectionString)
            ' This is set even when the update reports 0, so the entity carries the book id either
            ' way.
            ComprobanteInfo.ComprobanteBookId = BookId
            ' Traced: byteResult 1 with Id 42 returns 42; byteResult 0 returns 0, which callers
            ' can treat as "nothing updated".
            result = IIf(byteResult > 0, ComprobanteInfo.Id, 0)

        Catch ex As Exception
            ' Rethrows to the caller; no partial result is returned after a failure.
            Throw ex
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Writes only the ValInterna text column of record Id in the named book. It returns 1 whatever
    ''' UpdateinBook reports, so a failure shows up only as an exception, never as a return value.
    ''' </summary>
    Public Overloads Function Update(Valor As String, Id As Long, Book_Name As String) As Integer
        Try


            Dim listOfValues As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)

            listOfValues.Add(New CLS_FieldValues("ValInterna", Valor, eBOOK.DataLayer.ModEnums.FieldType.Cadena))

            DB.UpdateinBook(Book_Name, listOfValues, Nothing, Id, Me.ConnectionString)
            Return 1

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same single-column pattern as the ValInterna overload, but for the Listanegra column. It
    ''' also always returns 1 unless an exception is raised.
    ''' </summary>
    Public Function UpdateLista(Valor As String, Id As Long, Book_Name As String) As Integer
        Try


            Dim listOfValues As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)

            listOfValues.Add(New CLS_FieldValues("Listanegra", Valor, eBOOK.DataLayer.ModEnums.FieldType.Cadena))

            DB.UpdateinBook(Book_Name, listOfValues, Nothing, Id, Me.ConnectionString)
            Return 1

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Updates only Email. The book is addressed by ComprobanteBookId, not by name, so that
    ''' property must hold the record's book id. The return value is whatever UpdateinBook returns.
    ''' </summary>
    Public Function UpdateEmail(ComprobanteInfo As EntityObjects.CLS_ComprobanteInfo) As Integer
        Try

            Dim listOfValues As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)

            With ComprobanteInfo
                listOfValues.Add(New CLS_FieldValues("Email", .Email, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
            End With

            Return DB.UpdateinBook(ComprobanteInfo.ComprobanteBookId, listOfValues, Nothing, ComprobanteInfo.Id, Me.ConnectionString)
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Records delivery state in one write: the sent flag as 1/0, the destination email, and the
    ''' PDF path. This keeps the three columns consistent with each other. It needs
    ''' ComprobanteBookId and Id already set and passes UpdateinBook's result straight back.
    ''' </summary>
    Public Function UpdateStatusEnvio(ComprobanteInfo As EntityObjects.CLS_ComprobanteInfo) As Integer
        Try

            Dim listOfValues As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)

            With ComprobanteInfo
                listOfValues.Add(New CLS_FieldValues("IsSent", IIf(.IsSent, 1, 0)))
                listOfValues.Add(New CLS_FieldValues("Email", .Email, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("PDFFile", .PDFFile, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
            End With

            Return DB.UpdateinBook(ComprobanteInfo.ComprobanteBookId, listOfValues, Nothing, ComprobanteInfo.Id, Me.ConnectionString)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Writes the cancellation state: flags as 1/0, the cancellation date as Fecha, the PDF path
    ''' and EstatusCancelacion. PSECFDICAN and FolioCancelacion are added only when they carry a
    ''' value.
    ''' </summary>
    Public Function UpdateStatusCancelado(ComprobanteInfo As EntityObjects.CLS_ComprobanteInfo) As Integer
        Try
            Dim listOfValues As New List(Of CoreFoundation.Common.DataLayer.CLS_FieldValues)

            With ComprobanteInfo
                listOfValues.Add(New CLS_FieldValues("IsCancelled", IIf(.IsCancelled, 1, 0)))
                listOfValues.Add(New CLS_FieldValues("CancelledOn", .CancelledOn, eBOOK.DataLayer.ModEnums.FieldType.Fecha))
                listOfValues.Add(New CLS_FieldValues("SendToHub", IIf(.SendToHub, 1, 0)))
                listOfValues.Add(New CLS_FieldValues("IsCancelledInGuardata", IIf(.IsCancelledInGuardata, 1, 0)))
                listOfValues.Add(New CLS_FieldValues("PDFFile", .PDFFile, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
                listOfValues.Add(New CLS_FieldValues("EstatusCancelacion", .EstatusCancelacion))
                ' Skipping a zero or negative PSECFDICAN keeps an earlier stored value from being
                ' overwritten.
                If .PSECFDICAN > 0 Then listOfValues.Add(New CLS_FieldValues("PSECFDICAN", .PSECFDICAN))
                ' For example, with PSECFDICAN 0 and FolioCancelacion " ", only the first six
                ' pairs are sent and both stored columns stay as they were.
                If Not String.IsNullOrWhiteSpace(.FolioCancelacion) Then listOfValues.Add(New CLS_FieldValues("FolioCancelacion", .FolioCancelacion, eBOOK.DataLayer.ModEnums.FieldType.Cadena))
            End With

            ' Uses the numeric book id like the other status updates, so ComprobanteBookId must be
            ' filled in first, for example by the full Update.
            Return DB.UpdateinBook(ComprobanteInfo.ComprobanteBookId, listOfValues, Nothing, ComprobanteInfo.Id, Me.ConnectionString)
        Catch ex As Exception
            Throw ex
        End Try
    End Function
#End Region

End Class
End Namespace
