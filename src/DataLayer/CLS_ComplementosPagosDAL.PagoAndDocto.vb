' Saves payment records and their related-document records by copying each entity's properties
' into a list of named column values and passing that list to the inherited InsertinBook or
' UpdateinBook routine. Payment rows go to the book named by m_BookName2. Related-document rows go
' to m_BookName3, or to m_BookNameR3 when the caller flags a received CFD. Overloads differ only
' in whether the caller supplies a connection string or the inherited ConnectionString is used.
' Updates send the entity Id twice: once as a NUM_DOC column value and once as the row key.
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions
Imports Microsoft.VisualBasic.Logging
Imports Evrera.MINETRA.Satelites.eFacturas.Core.EntityObjects

Namespace DataLayer
Partial Public Class CLS_ComplementosPagosDAL
    Inherits CLS_BaseDataObject

    ''' <summary>
    ''' Builds the payment's field list in a fixed column order and returns whatever InsertinBook
    ''' returns as the new row's id. Only this method writes OperacionId, ComprobanteBookId and
    ''' ComprobanteId for a payment; neither Update2 overload resends them, so those columns keep
    ''' their inserted values.
    ''' </summary>
    Public Function Insert2(ByVal Pago As CLS_Pago, ByVal ConexionDataBse As String) As Integer
        Try

            Dim arrFieldValues As New List(Of CLS_FieldValues)

            With Pago

                ' FechaPago is tagged DTime and OperacionId NText explicitly; every other value
                ' uses the two-argument constructor and its default field type.
                arrFieldValues.Add(New CLS_FieldValues("FechaPago", .FechaPago, ModEnums.FieldType.DTime))
                arrFieldValues.Add(New CLS_FieldValues("FormaDePagoP", .FormaDePagoP))
                arrFieldValues.Add(New CLS_FieldValues("MonedaP", .MonedaP))
                arrFieldValues.Add(New CLS_FieldValues("TipoCambioP", .TipoCambioP))
                arrFieldValues.Add(New CLS_FieldValues("Monto", .Monto))
                arrFieldValues.Add(New CLS_FieldValues("NumOperacion", .NumOperacion))
                arrFieldValues.Add(New CLS_FieldValues("RfcEmisorCtaOrd", .RfcEmisorCtaOrd))
                arrFieldValues.Add(New CLS_FieldValues("NomBancoOrdExt", .NomBancoOrdExt))
                arrFieldValues.Add(New CLS_FieldValues("CtaOrdenante", .CtaOrdenante))
                arrFieldValues.Add(New CLS_FieldValues("RfcEmisorCtaBen", .RfcEmisorCtaBen))
                arrFieldValues.Add(New CLS_FieldValues("CtaBeneficiario", .CtaBeneficiario))
                arrFieldValues.Add(New CLS_FieldValues("TipoCadPago", .TipoCadPago))
                arrFieldValues.Add(New CLS_FieldValues("CertPago", .CertPago))
                arrFieldValues.Add(New CLS_FieldValues("CadPago", .CadPago))
                arrFieldValues.Add(New CLS_FieldValues("SelloPago", .SelloPago))
                arrFieldValues.Add(New CLS_FieldValues("OperacionId", .OperacionId, ModEnums.FieldType.NText))
                arrFieldValues.Add(New CLS_FieldValues("RFC", .RFC))
                ' ComprobanteBookId and ComprobanteId are set only at insertion. Changing them
                ' later needs a new field in both Update2 overloads.
                arrFieldValues.Add(New CLS_FieldValues("ComprobanteBookId", .ComprobanteBookId))
                arrFieldValues.Add(New CLS_FieldValues("ComprobanteId", .ComprobanteId))
                arrFieldValues.Add(New CLS_FieldValues("Version", .Version))
            End With

            ' The third argument is Nothing, and the caller's connection string is used instead of
            ' the inherited ConnectionString.
            Dim nId As Integer = InsertinBook(m_BookName2, arrFieldValues, Nothing, ConexionDataBse)

            Return nId

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Uses the inherited ConnectionString. The field list must stay in step with the overload
    ''' below, which differs only in the connection it passes.
    ''' </summary>
    Public Function Update2(ByVal Pago As CLS_Pago) As Integer
        Try

            Dim arrFieldValues As New List(Of CLS_FieldValues)

            With Pago
                ' NUM_DOC receives the Id as NText. The same Id is also the key handed to
                ' UpdateinBook.
                arrFieldValues.Add(New CLS_FieldValues("NUM_DOC", .Id, ModEnums.FieldType.NText))
                arrFieldValues.Add(New CLS_FieldValues("FechaPago", .FechaPago, ModEnums.FieldType.DTime))
                arrFieldValues.Add(New CLS_FieldValues("FormaDePagoP", .FormaDePagoP))
                arrFieldValues.Add(New CLS_FieldValues("MonedaP", .MonedaP))
                arrFieldValues.Add(New CLS_FieldValues("TipoCambioP", .TipoCambioP))
                arrFieldValues.Add(New CLS_FieldValues("Monto", .Monto))
                arrFieldValues.Add(New CLS_FieldValues("NumOperacion", .NumOperacion))
                arrFieldValues.Add(New CLS_FieldValues("RfcEmisorCtaOrd", .RfcEmisorCtaOrd))
                arrFieldValues.Add(New CLS_FieldValues("NomBancoOrdExt", .NomBancoOrdExt))
                arrFieldValues.Add(New CLS_FieldValues("CtaOrdenante", .CtaOrdenante))
                arrFieldValues.Add(New CLS_FieldValues("RfcEmisorCtaBen", .RfcEmisorCtaBen))
                arrFieldValues.Add(New CLS_FieldValues("CtaBeneficiario", .CtaBeneficiario))
                arrFieldValues.Add(New CLS_FieldValues("TipoCadPago", .TipoCadPago))
                arrFieldValues.Add(New CLS_FieldValues("CertPago", .CertPago))
                arrFieldValues.Add(New CLS_FieldValues("CadPago", .CadPago))
                arrFieldValues.Add(New CLS_FieldValues("SelloPago", .SelloPago))
                ' OperacionId, ComprobanteBookId and ComprobanteId are deliberately absent, so an
                ' update leaves those columns as inserted.
                arrFieldValues.Add(New CLS_FieldValues("RFC", .RFC))
                arrFieldValues.Add(New CLS_FieldValues("Version", .Version))
            End With

            ' The empty third argument keeps its default, and Pago.Id selects the row to change.
            Dim nUpdated As Integer = UpdateinBook(m_BookName2, arrFieldValues, , Pago.Id, ConnectionString)

            ' Maps the affected-row count to the payment Id. For example, Id 57 with one row
            ' updated returns 57, and no matching row returns 0. IIf evaluates both branches and
            ' yields an Object that is converted to Integer on return.
            Return IIf(nUpdated > 0, Pago.Id, 0)

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Same field list and result mapping as the overload above, but runs against the connection
    ''' string the caller passes in.
    ''' </summary>
    Public Function Update2(ByVal Pago As CLS_Pago, ByVal ConexionDataBase As String) As Integer
        Try

            Dim arrFieldValues As New List(Of CLS_FieldValues)

            With Pago
                arrFieldValues.Add(New CLS_FieldValues("NUM_DOC", .Id, ModEnums.FieldType.NText))
                arrFieldValues.Add(New CLS_FieldValues("FechaPago", .FechaPago, ModEnums.FieldType.DTime))
                arrFieldValues.Add(New CLS_FieldValues("FormaDePagoP", .FormaDePagoP))
                arrFieldValues.Add(New CLS_FieldValues("MonedaP", .MonedaP))
                arrFieldValues.Add(New CLS_FieldValues("TipoCambioP", .TipoCambioP))
                arrFieldValues.Add(New CLS_FieldValues("Monto", .Monto))
                arrFieldValues.Add(New CLS_FieldValues("NumOperacion", .NumOperacion))
                arrFieldValues.Add(New CLS_FieldValues("RfcEmisorCtaOrd", .RfcEmisorCtaOrd))
                arrFieldValues.Add(New CLS_FieldValues("NomBancoOrdExt", .NomBancoOrdExt))
                arrFieldValues.Add(New CLS_FieldValues("CtaOrdenante", .CtaOrdenante))
                arrFieldValues.Add(New CLS_FieldValues("RfcEmisorCtaBen", .RfcEmisorCtaBen))
                arrFieldValues.Add(New CLS_FieldValues("CtaBeneficiario", .CtaBeneficiario))
                arrFieldValues.Add(New CLS_FieldValues("TipoCadPago", .TipoCadPago))
                arrFieldValues.Add(New CLS_FieldValues("CertPago", .CertPago))
                arrFieldValues.Add(New CLS_FieldValues("CadPago", .CadPago))
                arrFieldValues.Add(New CLS_FieldValues("SelloPago", .SelloPago))
                arrFieldValues.Add(New CLS_FieldValues("RFC", .RFC))
                arrFieldValues.Add(New CLS_FieldValues("Version", .Version))
            End With

            Dim nUpdated As Integer = UpdateinBook(m_BookName2, arrFieldValues, , Pago.Id, ConexionDataBase)

            Return IIf(nUpdated > 0, Pago.Id, 0)

        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Writes a related-document row through the inherited ConnectionString. The optional flag
    ''' chooses the target book, and the id from InsertinBook is returned unchanged.
    ''' </summary>
    Public Overloads Function Insert3(ByVal Doc As CLS_DoctoRelacionado,
                                      Optional Is_eFact_ReceivedCFD As Boolean = False) As Integer
        Try

            Dim arrFieldValues As New List(Of CLS_FieldValues)

            With Doc
                arrFieldValues.Add(New CLS_FieldValues("IdDocumento", .IdDocumento))
                arrFieldValues.Add(New CLS_FieldValues("Serie", .Serie))
                arrFieldValues.Add(New CLS_FieldValues("Folio", .Folio))
                arrFieldValues.Add(New CLS_FieldValues("MonedaDR", .MonedaDR))
                arrFieldValues.Add(New CLS_FieldValues("TipoCambioDR", .TipoCambioDR))
                arrFieldValues.Add(New CLS_FieldValues("MetodoDePagoDR", .MetodoDePagoDR))
                arrFieldValues.Add(New CLS_FieldValues("NumParcialidad", .NumParcialidad))
                arrFieldValues.Add(New CLS_FieldValues("ImpSaldoAnt", .ImpSaldoAnt))
                arrFieldValues.Add(New CLS_FieldValues("ImpPagado", .ImpPagado))
                arrFieldValues.Add(New CLS_FieldValues("ImpSaldoInsoluto", .ImpSaldoInsoluto))
                ' OperacionId is tagged NText. It is written on insert but not included by
                ' Update3.
                arrFieldValues.Add(New CLS_FieldValues("OperacionId", .OperacionId, ModEnums.FieldType.NText))
                arrFieldValues.Add(New CLS_FieldValues("ObjetoImpDR", .ObjetoImpDR))

            End With

            ' True sends the row to m_BookNameR3, and the default False sends it to m_BookName3.
            ' Both branches use an identical field list.
            If Is_eFact_ReceivedCFD Then

                Return InsertinBook(CLS_ComplementosPagosDAL.m_BookNameR3, arrFieldValues, Nothing, ConnectionString)

            Else

                Return InsertinBook(CLS_ComplementosPagosDAL.m_BookName3, arrFieldValues, Nothing, ConnectionString)

            End If


        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' The caller supplies the connection. This overload has no received-CFD flag, so it always
    ''' writes to m_BookName3.
    ''' </summary>
    Public Overloads Function Insert3(ByVal Doc As CLS_DoctoRelacionado, ByVal ConexionDataBase As String) As Integer
        Try

            Dim arrFieldValues As New List(Of CLS_FieldValues)

            With Doc
                arrFieldValues.Add(New CLS_FieldValues("IdDocumento", .IdDocumento))
                arrFieldValues.Add(New CLS_FieldValues("Serie", .Serie))
                arrFieldValues.Add(New CLS_FieldValues("Folio", .Folio))
                arrFieldValues.Add(New CLS_FieldValues("MonedaDR", .MonedaDR))
                arrFieldValues.Add(New CLS_FieldValues("TipoCambioDR", .TipoCambioDR))
                arrFieldValues.Add(New CLS_FieldValues("MetodoDePagoDR", .MetodoDePagoDR))
                arrFieldValues.Add(New CLS_FieldValues("NumParcialidad", .NumParcialidad))
                arrFieldValues.Add(New CLS_FieldValues("ImpSaldoAnt", .ImpSaldoAnt))
                arrFieldValues.Add(New CLS_FieldValues("ImpPagado", .ImpPagado))
                arrFieldValues.Add(New CLS_FieldValues("ImpSaldoInsoluto", .ImpSaldoInsoluto))
                arrFieldValues.Add(New CLS_FieldValues("OperacionId", .OperacionId, ModEnums.FieldType.NText))
                arrFieldValues.Add(New CLS_FieldValues("ObjetoImpDR", .ObjetoImpDR))

            End With
            ' The -1 starting value is always overwritten by the InsertinBook result. If that call
            ' throws, the exception propagates and nothing is returned.
            Dim nId As Integer = -1

            nId = InsertinBook(CLS_ComplementosPagosDAL.m_BookName3, arrFieldValues, Nothing, ConexionDataBase)


            Return nId

        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Returns the raw affected-row count from UpdateinBook, not the Id as Update2 does. It always
    ''' targets m_BookName3 with the inherited connection, so rows inserted into m_BookNameR3 are
    ''' not reached here.
    ''' </summary>
    Public Function Update3(ByVal Doc As CLS_DoctoRelacionado) As Integer
        Try

            Dim arrFieldValues As New List(Of CLS_FieldValues)

            With Doc
                ' NUM_DOC carries the document Id as NText, matching the key passed to
                ' UpdateinBook below.
                arrFieldValues.Add(New CLS_FieldValues("NUM_DOC", .Id, ModEnums.FieldType.NText))
                arrFieldValues.Add(New CLS_FieldValues("IdDocumento", .IdDocumento))
                arrFieldValues.Add(New CLS_FieldValues("Serie", .Serie))
                arrFieldValues.Add(New CLS_FieldValues("Folio", .Folio))
                arrFieldValues.Add(New CLS_FieldValues("MonedaDR", .MonedaDR))
                arrFieldValues.Add(New CLS_FieldValues("TipoCambioDR", .TipoCambioDR))
                arrFieldValues.Add(New CLS_FieldValues("MetodoDePagoDR", .MetodoDePagoDR))
                arrFieldValues.Add(New CLS_FieldValues("NumParcialidad", .NumParcialidad))
                arrFieldValues.Add(New CLS_FieldValues("ImpSaldoAnt", .ImpSaldoAnt))
                arrFieldValues.Add(New CLS_FieldValues("ImpPagado", .ImpPagado))
                arrFieldValues.Add(New CLS_FieldValues("ImpSaldoInsoluto", .ImpSaldoInsoluto))
                arrFieldValues.Add(New CLS_FieldValues("ObjetoImpDR", .ObjetoImpDR))

            End With

            ' Doc.Id selects the row, and the skipped third argument keeps its default. A count of
            ' 0 means no row with that Id was found in m_BookName3.
            Dim nUpdated As Integer = UpdateinBook(CLS_ComplementosPagosDAL.m_BookName3, arrFieldValues, , Doc.Id, ConnectionString)

            Return nUpdated

        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
End Namespace
