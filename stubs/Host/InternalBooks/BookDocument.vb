' Stands in for the host's single book record (eBook CLS_Book_Document): one header row of a book and its detail rows, through CLS_BookDataset.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.PROCNASA.DataAccess

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer

    Public Class CLS_Book_Document
        Private ReadOnly m_Book As CLS_BookInfo
        Private m_Data As CLS_BookDataset
        Private m_NumDoc As Integer

        ''' <summary>The header row of the imported record (none when it is missing).</summary>
        Public Property dtEnc As DataTable

        Public Sub New(Book As CLS_BookInfo)
            m_Book = Book
        End Sub

        ''' <summary>Reads the record NUM_DOC = NumDoc of the book into dtEnc as a new record (a copy) that Save adds.</summary>
        Public Sub ImportDocument(BookId As Integer, NumDoc As Integer)
            m_NumDoc = NumDoc
            m_Data = New CLS_BookDataset(BookId, "num_doc = " & CInt(NumDoc))
            dtEnc = m_Data.HeaderTable
            For Each r As DataRow In dtEnc.Rows
                r.SetAdded() : r("num_doc") = DBNull.Value
            Next
        End Sub

        ''' <summary>Adds the imported record with the changes to dtEnc, then its detail rows; returns the new NUM_DOC.</summary>
        Public Function Save() As Integer
            m_Data.Update()
            m_NumDoc = CInt(dtEnc.Rows(0)("num_doc"))
            For Each r As DataRow In m_Data.DetailTable.Rows
                r.SetAdded() : r("num_doc") = m_NumDoc
            Next
            m_Data.Update()
            Return m_NumDoc
        End Function

        Public Sub SetNumDocto(NumDoc As Integer)
            m_NumDoc = NumDoc
        End Sub

        ''' <summary>Deletes the record (header and detail rows).</summary>
        Public Sub Delete()
            For Each t As String In {m_Book.HeaderTableName, m_Book.DetailTableName}
                Query(Nothing, $"DELETE FROM {t} WHERE num_doc = @n", "@n", m_NumDoc)
            Next
        End Sub
    End Class

End Namespace
