Namespace EntityObjects
    ''' <summary>
    ''' One row of the Aud_UserSerie book: a series assigned to a user. Id maps to NUM_DOC and
    ''' Usuario to the AsignadoAUsuario column.
    ''' </summary>
    Public Class CLS_UserSerieInfo
        Public Property Id As Integer
        Public Property Usuario As String
        Public Property Serie As String
    End Class
End Namespace
