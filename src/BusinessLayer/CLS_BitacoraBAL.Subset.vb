Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.BusinessLayer.InternalBooks
Imports LORVAVEX.MINETRA.CoreFoundation.eBook.EntityObjects.InternalBooks

Namespace BusinessLayer
    Partial Public Class CLS_BitacoraBAL
        ''' <summary>
        ''' The subset over the import log (code gBitacora), made when missing.
        ''' </summary>
        Public Function GetOrCreateBitacoraSubset(ProjectId As Integer) As CLS_SubsetInfo
            Dim SubSet As New CLS_SubSet With {.ConnectionString = ConnectionString}
            ' An existing subset stored under the code gBitacora is returned as is, so the
            ' settings below only take effect on the first call.
            Dim Info As CLS_SubsetInfo = SubSet.GetSubSetConfiguration(m_BookName)
            If Info IsNot Nothing Then Return Info
            ' The new subset reads from the log book's templates by its book id, is read-only with
            ' the Excel button shown, and is saved before returning so later calls find it.
            Info = New CLS_SubsetInfo With {.Code = m_BookName, .Title = "Bitácora", .SourceId = New CLS_Book With {.ConnectionString = ConnectionString}.GetBookId(m_BookName),
                .SourceType = CLS_SubsetInfo.eSubSetSourceType.Templates, .ReadOnly = True, .DisplayExcelButton = True}
            SubSet.Save(Info)
            Return Info
        End Function
    End Class
End Namespace
