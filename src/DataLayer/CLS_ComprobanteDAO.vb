Imports LORVAVEX.PROCNASA.DataAccess
Imports System.Data.SqlClient
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer

Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer


Namespace DataLayer
    Partial Public Class CLS_ComprobanteDAO
        Inherits CLS_BaseDataObject

        ''' <summary>
        ''' Stores invoice records (CLS_ComprobanteInfo) in books named from a fixed prefix and
        ''' reads sale-note headers. The Insert overloads that take no transaction open their own
        ''' CLS_SqlCommandWithTransaction, delegate to the overload taking a book name and
        ''' transaction, and commit only once that call returns. The date-based overload builds the
        ''' book name from m_BookNamePrefix plus the invoice year and two-digit month. InsertaNota
        ''' maps each invoice property to a named column value, writes the row through
        ''' Functions.InsertinBook, and writes the new row id and the book id back onto the object
        ''' passed in. GetNotaVenta looks up the header table registered for "NOTAVENTA" and selects
        ''' rows from it.
        ''' </summary>
        Public Const m_BookNamePrefix As String = "eFact_Cfds"
        Public Shared ReadOnly Property BookName() As String
            Get
                Return m_BookNamePrefix
            End Get
        End Property

        Private _Transaction As CLS_SqlCommandWithTransaction
        Public Property Transaction() As CLS_SqlCommandWithTransaction
            Get
                Return _Transaction
            End Get
            Set(ByVal value As CLS_SqlCommandWithTransaction)
                _Transaction = value
            End Set
        End Property

        ''' <summary>
        ''' The Using variable named Transaction shadows the Transaction property, so the property
        ''' is neither read nor set here. The commit is reached only if the inner Insert returns
        ''' without throwing.
        ''' </summary>
        Public Function Insert(ByVal ComprobanteInfo As CLS_ComprobanteInfo) As Integer
            Using Transaction = New CLS_SqlCommandWithTransaction(Me.ConnectionString)
                Dim ID As Integer = Me.Insert(ComprobanteInfo, Transaction)
                Transaction.CommitTransaction()
                Return ID
            End Using
        End Function

        Public Function Insert(ByVal ComprobanteInfo As CLS_ComprobanteInfo, Transaction As CLS_SqlCommandWithTransaction) As Integer
            Try
                ' "0#" pads to at least two digits, so a four-digit year such as 2024 stays
                ' "2024".
                Dim sYear As String = Format(ComprobanteInfo.InvoiceDate.Year, "0#")
                ' Months below 10 get a leading zero, so March gives "03" and November gives "11".
                ' With March 2024 the book name becomes "eFact_Cfds202403".
                Dim sMonth As String = IIf(ComprobanteInfo.InvoiceDate.Month < 10, String.Format("0{0}", ComprobanteInfo.InvoiceDate.Month), ComprobanteInfo.InvoiceDate.Month.ToString())
                Dim book_name As String = String.Format("{0}{1}{2}", m_BookNamePrefix, sYear, sMonth)
                Return Me.Insert(ComprobanteInfo, book_name, Transaction)
            Catch ex As Exception
                Throw ex
            End Try
        End Function
        ''' <summary>
        ''' Same pattern as the single-argument Insert, but the caller chooses the book name instead
        ''' of deriving it from InvoiceDate.
        ''' </summary>
        Public Function Insert(ByVal ComprobanteInfo As CLS_ComprobanteInfo, Book_Name As String) As Integer
            Try
                Using Transaction = New CLS_SqlCommandWithTransaction(Me.ConnectionString)
                    Dim id = Insert(ComprobanteInfo, Book_Name, Transaction)
                    Transaction.CommitTransaction()
                    Return id
                End Using

            Catch ex As Exception
                Throw ex
            End Try
        End Function

        Public Function GetNotaVenta(filtro As String) As DataTable
            ' The table name is resolved at run time from the "NOTAVENTA" key rather than fixed in
            ' this class.
            Dim hdbl = New MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_MAESTRA With {.ConnectionString = Me.ConnectionString}.GetHeaderTableName("NOTAVENTA")
            ' filtro is joined after "num_doc>0 and", so it must be a complete SQL condition. An
            ' empty filtro leaves a trailing "and", which is not a valid query.
            Return SqlHelper.ExecuteDatatable(String.Format("select * from {0} where num_doc>0 and {1} ", hdbl, filtro), Me.ConnectionString)
        End Function

        Public Function InsertaNota(ByVal ComprobanteInfo As CLS_ComprobanteInfo, Book_Name As String, Transaction As CLS_SqlCommandWithTransaction) As Integer
            Try
                Dim DAOBook = New MINETRA.CoreFoundation.eBOOK.DataLayer.CLS_Conf_Bloq With {.ConnectionString = Me.ConnectionString}
                ' The book id is looked up before the insert and is only used to fill
                ' ComprobanteBookId on the object afterwards.
                Dim BookId = DAOBook.GetBookId(Book_Name)

                Dim values As New List(Of CLS_FieldValues)
                '' ->> Te cortan el xml 
                Dim i As Integer = ComprobanteInfo.CFDXML.IndexOf("<")
                If i > 0 Then
                    ComprobanteInfo.CFDXML = ComprobanteInfo.CFDXML.Substring(i, ComprobanteInfo.CFDXML.Length - i)
                End If
                Dim Id As Integer
                With ComprobanteInfo
                    values.Add(New CLS_FieldValues("CertificateSerialNumber", .CertificateSerialNumber))
                    values.Add(New CLS_FieldValues("CFDXML", .CFDXML.Trim))
                    values.Add(New CLS_FieldValues("DigitalSeal", .DigitalSeal))
                    values.Add(New CLS_FieldValues("FolioApprovalNumber", .FolioApprovalNumber, 3))
                    values.Add(New CLS_FieldValues("FolioNumber", .FolioNumber))
                    values.Add(New CLS_FieldValues("FolioApprovalYear", .FolioApprovalYear, 3))
                    values.Add(New CLS_FieldValues("FolioSeries", .FolioSeries))
                    values.Add(New CLS_FieldValues("OriginalString", .OriginalString))
                    values.Add(New CLS_FieldValues("Version", .Version))
                    values.Add(New CLS_FieldValues("Email", .Email))
                    values.Add(New CLS_FieldValues("InvoiceDate", .InvoiceDate, 1))
                    values.Add(New CLS_FieldValues("OperationType", .OperationType, 3))
                    values.Add(New CLS_FieldValues("SerieId", .SerieId, 3))
                    values.Add(New CLS_FieldValues("OperationBookId", .OperationBookId, 3))
                    values.Add(New CLS_FieldValues("OperationId", .OperationId, 3))

                    values.Add(New CLS_FieldValues("ReceptorRFC", .ReceptorRfc))
                    values.Add(New CLS_FieldValues("ReceptorName", .ReceptorName))
                    values.Add(New CLS_FieldValues("ReceptorResponse", .ReceptorResponse))
                    values.Add(New CLS_FieldValues("SubTotal", .SubTotal, 3))
                    values.Add(New CLS_FieldValues("Descuento", .Descuento, 3))
                    values.Add(New CLS_FieldValues("TasaIVA", .TasaIVA, 3))
                    values.Add(New CLS_FieldValues("IVA", .Iva, 3))

                    values.Add(New CLS_FieldValues("IvaRetenido", .IvaRetenido, 3))
                    values.Add(New CLS_FieldValues("IsrRetenido", .IsrRetenido, 3))

                    values.Add(New CLS_FieldValues("Total", .Total, 3))
                    ' Boolean flags are stored as 1 or 0; the same conversion is used for IsSent,
                    ' IsPaid, IsInGuardata, IsValid and IsCancelledInGuardata.
                    values.Add(New CLS_FieldValues("IsCancelled", IIf(.IsCancelled, 1, 0), 3))
                    values.Add(New CLS_FieldValues("IsSent", IIf(.IsSent, 1, 0), 3))

                    values.Add(New CLS_FieldValues("NoControl", .NumeroControl))
                    values.Add(New CLS_FieldValues("NoDeOrden", .NumeroOrden))
                    values.Add(New CLS_FieldValues("NoRemision", .NumeroRemision))
                    values.Add(New CLS_FieldValues("Pedimento", .Pedimento))
                    values.Add(New CLS_FieldValues("FhaPedimento", .FechaPedimento))
                    values.Add(New CLS_FieldValues("Aduana", .Aduana))
                    values.Add(New CLS_FieldValues("IsPaid", IIf(.IsPaid, 1, 0), 3))
                    values.Add(New CLS_FieldValues("UUID", .UUID))
                    ' An unset Date defaults to 1 January 0001, which fails this check, so
                    ' FechaTimbrado is left out of the column list entirely instead of being
                    ' written with that value.
                    If .FechaTimbrado > New Date(1950, 1, 1) Then
                        values.Add(New CLS_FieldValues("FechaTimbrado", .FechaTimbrado, 1))
                    End If
                    values.Add(New CLS_FieldValues("EmisorClave", .EmisorClave))
                    values.Add(New CLS_FieldValues("EmisorRFC", .EmisorRFC))
                    values.Add(New CLS_FieldValues("EmisorName", .EmisorName))
                    values.Add(New CLS_FieldValues("Moneda", .Moneda))
                    values.Add(New CLS_FieldValues("Paridad", .Paridad, 3))
                    values.Add(New CLS_FieldValues("ClaveCliente", .ClaveCliente))
                    values.Add(New CLS_FieldValues("Departamento", .Departamento))
                    values.Add(New CLS_FieldValues("IsInGuardata", IIf(.IsInGuardata, 1, 0), 3))
                    values.Add(New CLS_FieldValues("IsValid", IIf(.IsValid, 1, 0), 3))
                    values.Add(New CLS_FieldValues("IsCancelledInGuardata", IIf(.IsCancelledInGuardata, 1, 0), 3))

                    values.Add(New CLS_FieldValues("IDCliente", .IDCliente, 3))
                End With
                ' InsertinBook returns the id of the new row, which becomes both the return value
                ' and ComprobanteInfo.Id.
                Id = Functions.InsertinBook(Book_Name, values, Nothing, Me.ConnectionString)
                ComprobanteInfo.Id = Id
                ' Callers can read Id and ComprobanteBookId from the same object after the call to
                ' locate the stored row.
                ComprobanteInfo.ComprobanteBookId = BookId
                Return (Id)

            Catch ex As Exception
                Throw ex
            End Try
        End Function

    End Class

End Namespace
