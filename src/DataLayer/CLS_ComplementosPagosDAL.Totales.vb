' Saves payment-complement tax records into named books: each method copies an entity's properties
' into a list of CLS_FieldValues column/value pairs, then hands that list to
' Functions.InsertinBook or Functions.UpdateinBook. Each write comes in two overloads: one uses
' the inherited ConnectionString, and the other takes an explicit ConexionDataBase string. The
' overloads repeat the same column list, so a column added or retyped in one must be changed in
' its twin too. The m_BookName2, m_BookName6, m_BookName7 and m_BookNameR7 fields, shared across
' this partial class, choose the target book. Updates locate the record by the id passed as the
' key argument, and every exception is rethrown to the caller.
Imports System.Data.Common
Imports System.Data.OleDb
Imports LORVAVEX.MINETRA.CoreFoundation.Common
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

Namespace DataLayer

    Partial Public Class CLS_ComplementosPagosDAL
        Inherits CLS_BaseDataObject


#Region "Variables"

#End Region

#Region "Header Methods"

        ''' <summary>
        ''' Updates one tax transfer line of the transfer book through UpdateinBook. Traslado.Id goes
        ''' in as NUM_DOC and is also the record key.
        ''' </summary>
        Public Function Update6(Traslado As CLS_Traslado) As Integer
            Try
                Dim values As New List(Of CLS_FieldValues)
                With Traslado
                    ' Traslado.Id is used twice: it is stored as the NUM_DOC column here and also
                    ' passed to UpdateinBook as the record key.
                    values.Add(New CLS_FieldValues("NUM_DOC", .Id, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("Impuesto", .Impuesto, ModEnums.FieldType.Text))
                    values.Add(New CLS_FieldValues("TipoFactor", .TipoFactor, ModEnums.FieldType.Text))
                    values.Add(New CLS_FieldValues("TasaOCuota", .TasaOCuota, ModEnums.FieldType.Text))
                    ' Each column carries its own FieldType tag. Impuesto, TipoFactor, TasaOCuota,
                    ' Importe and Traslado go as Text, while NUM_DOC and Base go as Numeric. Keep
                    ' a tag in step with the column if the stored type changes.
                    values.Add(New CLS_FieldValues("Importe", .Importe, ModEnums.FieldType.Text))
                    values.Add(New CLS_FieldValues("Traslado", .Traslado, ModEnums.FieldType.Text))
                    values.Add(New CLS_FieldValues("Base", .Base, ModEnums.FieldType.Numeric))
                End With
                ' The third argument is Nothing in every call in this file. The method returns
                ' whatever UpdateinBook returns, with no clamping, unlike UpdatePagoGen.
                Return Functions.UpdateinBook(m_BookName6, values, Nothing, Traslado.Id, ConnectionString)
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Same column list and key as the overload above, but it writes through the caller's
        ''' ConexionDataBase instead of the inherited ConnectionString, so it can target a different
        ''' database.
        ''' </summary>
        Public Function Update6(Traslado As CLS_Traslado, ConexionDataBase As String) As Integer
            Try
                Dim values As New List(Of CLS_FieldValues)
                With Traslado
                    values.Add(New CLS_FieldValues("NUM_DOC", .Id, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("Impuesto", .Impuesto, ModEnums.FieldType.Text))
                    values.Add(New CLS_FieldValues("TipoFactor", .TipoFactor, ModEnums.FieldType.Text))
                    values.Add(New CLS_FieldValues("TasaOCuota", .TasaOCuota, ModEnums.FieldType.Text))
                    values.Add(New CLS_FieldValues("Importe", .Importe, ModEnums.FieldType.Text))
                    values.Add(New CLS_FieldValues("Traslado", .Traslado, ModEnums.FieldType.Text))
                    values.Add(New CLS_FieldValues("Base", .Base, ModEnums.FieldType.Numeric))
                End With
                Return Functions.UpdateinBook(m_BookName6, values, Nothing, Traslado.Id, ConexionDataBase)
            Catch ex As Exception
                Throw ex
            End Try
        End Function


        ''' <summary>
        ''' Inserts one payment-totals row into one of two books. Is_eFact_ReceivedCFD defaults to
        ''' False, which sends the row to m_BookName7; True sends it to m_BookNameR7. Both paths use
        ''' the inherited ConnectionString and return InsertinBook's result.
        ''' </summary>
        Public Function Insert7(Total As CLS_PagosTotales, Optional Is_eFact_ReceivedCFD As Boolean = False) As Integer
            Try
                Dim values As New List(Of CLS_FieldValues)
                With Total
                    ' Twelve columns are written, all tagged Numeric. Total.Id is not among them,
                    ' so the new record's key comes from InsertinBook, not from the entity.
                    values.Add(New CLS_FieldValues("TotalRetencionesIVA", .TotalRetencionesIVA, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalRetencionesISR", .TotalRetencionesISR, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalRetencionesIEPS", .TotalRetencionesIEPS, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosBaseIVA0", .TotalTrasladosBaseIVA0, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosBaseIVA8", .TotalTrasladosBaseIVA8, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosBaseIVA16", .TotalTrasladosBaseIVA16, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosBaseIVAExento", .TotalTrasladosBaseIVAExento, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosImpuestoIVA0", .TotalTrasladosImpuestoIVA0, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosImpuestoIVA8", .TotalTrasladosImpuestoIVA8, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosImpuestoIVA16", .TotalTrasladosImpuestoIVA16, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("MontoTotalPagos", .MontoTotalPagos, ModEnums.FieldType.Numeric))
                    ' OperacionId is stored as an ordinary column, written on both the insert and
                    ' the update paths.
                    values.Add(New CLS_FieldValues("OperacionId", .OperacionId, ModEnums.FieldType.Numeric))
                End With

                ' This flag is the only thing that differs between the two branches; the value
                ' list is identical for both books.
                If Is_eFact_ReceivedCFD Then
                    Return Functions.InsertinBook(m_BookNameR7, values, Nothing, ConnectionString)
                Else
                    Return Functions.InsertinBook(m_BookName7, values, Nothing, ConnectionString)

                End If


            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' This overload has no received-document flag, so it always inserts into m_BookName7, even
        ''' for data the other overload would route to m_BookNameR7.
        ''' </summary>
        Public Function Insert7(Total As CLS_PagosTotales, ConexionDataBase As String) As Integer
            Try
                Dim values As New List(Of CLS_FieldValues)
                With Total
                    values.Add(New CLS_FieldValues("TotalRetencionesIVA", .TotalRetencionesIVA, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalRetencionesISR", .TotalRetencionesISR, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalRetencionesIEPS", .TotalRetencionesIEPS, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosBaseIVA0", .TotalTrasladosBaseIVA0, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosBaseIVA8", .TotalTrasladosBaseIVA8, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosBaseIVA16", .TotalTrasladosBaseIVA16, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosBaseIVAExento", .TotalTrasladosBaseIVAExento, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosImpuestoIVA0", .TotalTrasladosImpuestoIVA0, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosImpuestoIVA8", .TotalTrasladosImpuestoIVA8, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosImpuestoIVA16", .TotalTrasladosImpuestoIVA16, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("MontoTotalPagos", .MontoTotalPagos, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("OperacionId", .OperacionId, ModEnums.FieldType.Numeric))
                End With
                Return Functions.InsertinBook(m_BookName7, values, Nothing, ConexionDataBase)
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Rewrites the same twelve columns as Insert7 on the existing row whose key is Total.Id.
        ''' Every column is sent, so any property left at its default value overwrites the stored
        ''' value.
        ''' </summary>
        Public Function Update7(Total As CLS_PagosTotales) As Integer
            Try
                Dim values As New List(Of CLS_FieldValues)
                With Total
                    values.Add(New CLS_FieldValues("TotalRetencionesIVA", .TotalRetencionesIVA, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalRetencionesISR", .TotalRetencionesISR, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalRetencionesIEPS", .TotalRetencionesIEPS, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosBaseIVA0", .TotalTrasladosBaseIVA0, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosBaseIVA8", .TotalTrasladosBaseIVA8, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosBaseIVA16", .TotalTrasladosBaseIVA16, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosBaseIVAExento", .TotalTrasladosBaseIVAExento, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosImpuestoIVA0", .TotalTrasladosImpuestoIVA0, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosImpuestoIVA8", .TotalTrasladosImpuestoIVA8, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosImpuestoIVA16", .TotalTrasladosImpuestoIVA16, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("MontoTotalPagos", .MontoTotalPagos, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("OperacionId", .OperacionId, ModEnums.FieldType.Numeric))
                End With
                ' CLng converts Total.Id to Long for the key argument. A value that cannot convert
                ' raises an exception, which the Catch below rethrows. Updates only ever target
                ' m_BookName7; no update path here writes to m_BookNameR7.
                Return Functions.UpdateinBook(m_BookName7, values, Nothing, CLng(Total.Id), ConnectionString)
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Twin of the update above, with an explicit connection string; its columns and key must
        ''' stay identical to it.
        ''' </summary>
        Public Function Update7(Total As CLS_PagosTotales, ConexionDataBase As String) As Integer
            Try
                Dim values As New List(Of CLS_FieldValues)
                With Total
                    values.Add(New CLS_FieldValues("TotalRetencionesIVA", .TotalRetencionesIVA, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalRetencionesISR", .TotalRetencionesISR, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalRetencionesIEPS", .TotalRetencionesIEPS, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosBaseIVA0", .TotalTrasladosBaseIVA0, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosBaseIVA8", .TotalTrasladosBaseIVA8, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosBaseIVA16", .TotalTrasladosBaseIVA16, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosBaseIVAExento", .TotalTrasladosBaseIVAExento, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosImpuestoIVA0", .TotalTrasladosImpuestoIVA0, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosImpuestoIVA8", .TotalTrasladosImpuestoIVA8, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("TotalTrasladosImpuestoIVA16", .TotalTrasladosImpuestoIVA16, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("MontoTotalPagos", .MontoTotalPagos, ModEnums.FieldType.Numeric))
                    values.Add(New CLS_FieldValues("OperacionId", .OperacionId, ModEnums.FieldType.Numeric))
                End With
                Return Functions.UpdateinBook(m_BookName7, values, Nothing, CLng(Total.Id), ConexionDataBase)
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Marks the payment record keyed by PagoId in m_BookName2 as generated. It also records
        ''' the ComprobanteId and ComprobanteBookId of the document produced for it. Only these
        ''' three columns are written.
        ''' </summary>
        Public Function UpdatePagoGen(PagoId As Integer, ComprobanteId As Integer, ComprobanteBookId As Integer) As Integer
            Try
                Dim values As New List(Of CLS_FieldValues)
                ' IsGenerated is set to the integer 1, and all three values carry the Text tag
                ' even though they are numbers.
                values.Add(New CLS_FieldValues("IsGenerated", 1, ModEnums.FieldType.Text))
                values.Add(New CLS_FieldValues("ComprobanteId", ComprobanteId, ModEnums.FieldType.Text))
                values.Add(New CLS_FieldValues("ComprobanteBookId", ComprobanteBookId, ModEnums.FieldType.Text))

                ' PagoId is widened to Long for the key. The result is held in ret so it can be
                ' clamped before returning.
                Dim ret = Functions.UpdateinBook(m_BookName2, values, Nothing, CLng(PagoId), ConnectionString)
                ' Any non-positive result becomes 0, so callers see either the positive count or
                ' 0. For example, ret = -1 returns 0, and ret = 1 returns 1. IIf yields Object,
                ' hence the CInt.
                Return CInt(IIf(ret > 0, ret, 0))
            Catch ex As Exception
                Throw ex
            End Try
        End Function
#End Region


    End Class

End Namespace
