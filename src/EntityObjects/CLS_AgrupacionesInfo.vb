Namespace EntityObjects
    ''' <summary>
    ''' One grouping of the gAgrupaciones book. Origen is "Clientes" or "Proveedores".
    ''' </summary>
    Public Class CLS_AgrupacionesInfo
        Public Property Id As Integer
        Public Property Nombre As String
        Public Property Origen As String
        Public Property TipoComprobante As String
    End Class
End Namespace
