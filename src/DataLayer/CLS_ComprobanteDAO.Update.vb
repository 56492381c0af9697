' Updates one comprobante row in a period "book" table and returns its Id. The two overloads
' without a book name build that name from m_BookNamePrefix, the four-digit year and the two-digit
' month, or use the prefix alone when the invoice year is before 2010. They then delegate to the
' overload that takes a book name. That overload normalizes the XML text, collects
' column/value/type entries for every mapped property, and passes them to UpdateinBook keyed by
' ComprobanteInfo.Id. It also records the book's id on the object.
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports FieldType = LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.ModEnums.FieldType
Imports LORVAVEX.PROCNASA.DataAccess

Namespace DataLayer
  Partial Public Class CLS_ComprobanteDAO
    Inherits CLS_BaseDataObject

#Region "Variables"
#End Region

#Region "Methods"

    ''' <summary>
    ''' Actualiza el comprobante en el libro especificado
    ''' </summary>
    ''' <param name="ComprobanteInfo">Objeto de negocio a actualizar</param>
    ''' <param name="Book_Name">Libro en donde se actualizará el comprobante</param>
    ''' <param name="Transaction">Transacción asociada a la actualización</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function Update(ByVal ComprobanteInfo As CLS_ComprobanteInfo, ByVal Book_Name As String, ByVal Transaction As CLS_SqlCommandWithTransaction) As Integer
      Try
        ' The book id is resolved before anything is written, so a failed lookup raises before the
        ' update runs. The id is only assigned to ComprobanteInfo after UpdateinBook returns.
        Dim BookId As Integer = New CLS_Conf_Bloq() With {.ConnectionString = ConnectionString}.GetBookId(Book_Name)

        Dim Fields As New List(Of CLS_FieldValues)
        'Actualiza el valor del campo en base al objeto que fue actualizado y el campo a actualizar
        Dim Index = ComprobanteInfo.CFDXML.IndexOf("<")
        If Index > 0 Then
          ComprobanteInfo.CFDXML = ComprobanteInfo.CFDXML.Substring(Index, ComprobanteInfo.CFDXML.Length - Index)
        End If
        With ComprobanteInfo
          ' Each entry pairs a column name with a value and the type used to write it. Column
          ' names do not always match property names (ReceptorRfc to ReceptorRFC, NumeroControl to
          ' NoControl).
          Fields.Add(New CLS_FieldValues("CertificateSerialNumber", .CertificateSerialNumber, FieldType.String))
          Fields.Add(New CLS_FieldValues("CFDXML", .CFDXML.Trim, FieldType.String))
          Fields.Add(New CLS_FieldValues("DigitalSeal", .DigitalSeal, FieldType.String))
          Fields.Add(New CLS_FieldValues("FolioApprovalNumber", .FolioApprovalNumber, FieldType.Numeric))
          Fields.Add(New CLS_FieldValues("FolioNumber", .FolioNumber, FieldType.String))
          Fields.Add(New CLS_FieldValues("FolioApprovalYear", .FolioApprovalYear, FieldType.Numeric))
          Fields.Add(New CLS_FieldValues("FolioSeries", .FolioSeries, FieldType.String))
          Fields.Add(New CLS_FieldValues("OriginalString", .OriginalString, FieldType.String))
          Fields.Add(New CLS_FieldValues("Version", .Version, FieldType.String))
          Fields.Add(New CLS_FieldValues("Email", .Email, FieldType.String))
          Fields.Add(New CLS_FieldValues("InvoiceDate", .InvoiceDate, ModEnums.FieldType.DateTime))
          Fields.Add(New CLS_FieldValues("OperationType", .OperationType, FieldType.Numeric))
          Fields.Add(New CLS_FieldValues("SerieId", .SerieId, FieldType.Numeric))
          Fields.Add(New CLS_FieldValues("OperationBookId", .OperationBookId, FieldType.Numeric))
          Fields.Add(New CLS_FieldValues("OperationId", .OperationId, FieldType.Numeric))

          Fields.Add(New CLS_FieldValues("ReceptorRFC", .ReceptorRfc, FieldType.String))
          Fields.Add(New CLS_FieldValues("ReceptorName", .ReceptorName, ModEnums.FieldType.String))
          Fields.Add(New CLS_FieldValues("ReceptorResponse", .ReceptorResponse, ModEnums.FieldType.String))
          Fields.Add(New CLS_FieldValues("SubTotal", .SubTotal, FieldType.Numeric))
          Fields.Add(New CLS_FieldValues("Descuento", .Descuento, FieldType.Numeric))
          Fields.Add(New CLS_FieldValues("TasaIVA", .TasaIVA, FieldType.Numeric))
          Fields.Add(New CLS_FieldValues("IVA", .Iva, FieldType.Numeric))
          Fields.Add(New CLS_FieldValues("IvaRetenido", .IvaRetenido, FieldType.Numeric))
          Fields.Add(New CLS_FieldValues("IsrRetenido", .IsrRetenido, FieldType.Numeric))
          Fields.Add(New CLS_FieldValues("Total", .Total, FieldType.Numeric))
          ' Boolean properties are stored as 1 or 0 in Numeric columns through IIf. The same
          ' pattern is used for IsSent, IsPaid, IsProgramado, the Guardata flags, IsValid and
          ' EstatusRelacion.
          Fields.Add(New CLS_FieldValues("IsCancelled", IIf(.IsCancelled, 1, 0), FieldType.Numeric))
          Fields.Add(New CLS_FieldValues("IsSent", IIf(.IsSent, 1, 0), FieldType.Numeric))
          Fields.Add(New CLS_FieldValues("NoControl", .NumeroControl, FieldType.String))
          Fields.Add(New CLS_FieldValues("NoDeOrden", .NumeroOrden, FieldType.String))
          Fields.Add(New CLS_FieldValues("NoRemision", .NumeroRemision, FieldType.String))
          Fields.Add(New CLS_FieldValues("Pedimento", .Pedimento, FieldType.String))
          Fields.Add(New CLS_FieldValues("FhaPedimento", .FechaPedimento, FieldType.String))
          Fields.Add(New CLS_FieldValues("Aduana", .Aduana, FieldType.String))
          Fields.Add(New CLS_FieldValues("IsPaid", IIf(.IsPaid, 1, 0), FieldType.Numeric))
          Fields.Add(New CLS_FieldValues("IsProgramado", IIf(.IsProgramado, 1, 0), FieldType.Numeric))
          '*********** Campos Nuevos **********
          Fields.Add(New CLS_FieldValues("UUID", .UUID, FieldType.String))
          ' FechaTimbrado is only written when it is later than 1 January 1950. An unset DateTime
          ' (its default minimum value) fails this test, so the stored stamping date is not
          ' overwritten by an empty one.
          If (.FechaTimbrado > #1/1/1950#) Then
            Fields.Add(New CLS_FieldValues("FechaTimbrado", .FechaTimbrado, FieldType.DateTime))
          End If
          Fields.Add(New CLS_FieldValues("EmisorClave", .EmisorClave, FieldType.String))
          Fields.Add(New CLS_FieldValues("EmisorRFC", .EmisorRFC, FieldType.String))
          Fields.Add(New CLS_FieldValues("EmisorName", .EmisorName, FieldType.String))
          Fields.Add(New CLS_FieldValues("Moneda", .Moneda, FieldType.String))
          Fields.Add(New CLS_FieldValues("Paridad", .Paridad, FieldType.Numeric))
          Fields.Add(New CLS_FieldValues("ClaveCliente", .ClaveCliente, FieldType.String))
          Fields.Add(New CLS_FieldValues("Departamento", .Departamento, FieldType.String))
          Fields.Add(New CLS_FieldValues("IsInGuardata", IIf(.IsInGuardata, 1, 0), FieldType.Numeric))
          Fields.Add(New CLS_FieldValues("IsValid", IIf(.IsValid, 1, 0), FieldType.Numeric))
          Fields.Add(New CLS_FieldValues("IsCancelledInGuardata", IIf(.IsCancelledInGuardata, 1, 0), FieldType.Numeric))
          Fields.Add(New CLS_FieldValues("PSECFDI", .PSECFDI, FieldType.Numeric))
          Fields.Add(New CLS_FieldValues("TotalEnLetras", .TotalEnLetras, FieldType.String))
          Fields.Add(New CLS_FieldValues("CertificadoSAT", .CertificadoSAT, FieldType.String))
          Fields.Add(New CLS_FieldValues("TimbreDigital", .TimbreDigital, FieldType.String))
          Fields.Add(New CLS_FieldValues("EstatusRelacion", IIf(.EstatusRelacion, 1, 0), FieldType.Numeric))
          Fields.Add(New CLS_FieldValues("Sucursal", .Sucursal, FieldType.String))
          Fields.Add(New CLS_FieldValues("LugarExpedicion", .LugarExpedicion, FieldType.String))
          Fields.Add(New CLS_FieldValues("EstadoPagado", .EstadoPagado, FieldType.Numeric))
          ' The enum is written as its underlying integer value.
          Fields.Add(New CLS_FieldValues("EstatusCancelacion", CType(.EstatusCancelacion, Integer), FieldType.Numeric))
          'Agrega el campo PSECFDICAN
          If .PSECFDICAN > 0 Then
            Fields.Add(New CLS_FieldValues("PSECFDICAN", CStr(.PSECFDICAN), FieldType.Numeric))
          End If
          ' A Nothing, empty or whitespace-only FolioCancelacion is skipped rather than written,
          ' which keeps any cancellation folio already stored.
          If Not String.IsNullOrWhiteSpace(.FolioCancelacion) Then
            Fields.Add(New CLS_FieldValues("FolioCancelacion", .FolioCancelacion, FieldType.String))
          End If
          Fields.Add(New CLS_FieldValues("IDCliente", .IDCliente, FieldType.Numeric))
          Fields.Add(New CLS_FieldValues("AgrupacionId", .AgrupacionId, FieldType.Numeric))
          '************************************

        End With

        Dim EfectoRelations As Integer
        ' UpdateinBook targets the table named by Book_Name and the row matching
        ' ComprobanteInfo.Id, using this object's ConnectionString. Its result is treated as the
        ' number of affected rows.
        EfectoRelations = UpdateinBook(Book_Name, Fields, Nothing, ComprobanteInfo.Id, ConnectionString)

        ComprobanteInfo.ComprobanteBookId = BookId
        ' Returns the comprobante Id when at least one row changed, otherwise 0. A caller can
        ' therefore tell "no matching row" apart only by the zero.
        Return IIf(EfectoRelations > 0, ComprobanteInfo.Id, 0)

      Catch ex As Exception
        ' Every exception from the lookup, the XML trimming or the update reaches the caller
        ' through this Catch.
        Throw ex
      End Try
    End Function

    ''' <summary>
    ''' Actualiza un comprobante
    ''' </summary>
    ''' <param name="ComprobanteInfo">Comprobante</param>
    ''' <param name="Transaction">Transacción asociada a la actualización</param>
    ''' <returns>Identificación del comprobante actualizado</returns>
    ''' <remarks></remarks>
    Public Overloads Function Update(ByVal ComprobanteInfo As CLS_ComprobanteInfo, Transaction As CLS_SqlCommandWithTransaction, Optional ByVal Fechafacturacion As DateTime = Nothing) As Integer

      Try
        Dim Year As String
        Dim Month As String

        ' For a DateTime parameter, Nothing is the type's default value. An omitted
        ' Fechafacturacion therefore falls through to the Else branch and the book is chosen from
        ' InvoiceDate.
        If Fechafacturacion <> Nothing Then
          ' "0#" keeps a four-digit year unchanged. The month is padded by hand, so month 3
          ' becomes "03" and month 11 stays "11".
          Year = Format(Fechafacturacion.Year, "0#")
          Month = IIf(Fechafacturacion.Month < 10, String.Format("0{0}", Fechafacturacion.Month), Fechafacturacion.Month.ToString)
        Else
          Year = Format(ComprobanteInfo.InvoiceDate.Year, "0#")
          Month = IIf(ComprobanteInfo.InvoiceDate.Month < 10, String.Format("0{0}", ComprobanteInfo.InvoiceDate.Month), ComprobanteInfo.InvoiceDate.Month.ToString)
        End If

        ' The book name is the prefix, then the year, then the month. For example, the prefix
        ' followed by a four-digit year and month 3 ends in that year and "03".
        Dim BookName = String.Format("{0}{1}{2}", m_BookNamePrefix, Year, Month)
        ' This cutoff always tests InvoiceDate, even when Fechafacturacion supplied the year and
        ' month. Any invoice year before 2010 sends the update to the book named by the prefix
        ' alone.
        If ComprobanteInfo.InvoiceDate.Year < 2010 Then BookName = m_BookNamePrefix
        ' Passes the derived name and the transaction on to the overload that builds and writes
        ' the field list.
        Return Update(ComprobanteInfo, BookName, Transaction)

      Catch ex As Exception
        Throw ex
      End Try

    End Function

    ''' <summary>
    ''' Actualiza un comprobante
    ''' </summary>
    ''' <param name="ComprobanteInfo">Comprobante</param>
    ''' <returns>Identificación del comprobante actualizado</returns>
    ''' <remarks></remarks>
    Public Overloads Function Update(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As Integer
      Try
        Dim Year As String, Month As String
        ' Derives the year and two-digit month from InvoiceDate only, in the same way as the
        ' overload above.
        Year = Format(ComprobanteInfo.InvoiceDate.Year, "0#")
        Month = IIf(ComprobanteInfo.InvoiceDate.Month < 10, String.Format("0{0}", ComprobanteInfo.InvoiceDate.Month), ComprobanteInfo.InvoiceDate.Month.ToString)

        Dim BookName = String.Format("{0}{1}{2}", m_BookNamePrefix, Year, Month)
        ' Applies the same pre-2010 rule, mapping such invoices to the prefix-only book name.
        If ComprobanteInfo.InvoiceDate.Year < 2010 Then BookName = m_BookNamePrefix
        ' This call passes only the object and the derived book name, with no transaction
        ' argument.
        Return Update(ComprobanteInfo, BookName)

      Catch ex As Exception
        Throw ex
      End Try
    End Function

#End Region


  End Class
End Namespace
