Namespace EntityObjects
    ''' <summary>
    ''' One row of the Aud_UserSucursal book: a branch assigned to a user. Id maps to NUM_DOC and
    ''' Usuario to the AsignadoAUsuario column.
    ''' </summary>
    Public Class CLS_UserSucursalInfo
        Public Property Id As Integer
        Public Property Usuario As String
        Public Property Sucursal As String
    End Class
End Namespace
