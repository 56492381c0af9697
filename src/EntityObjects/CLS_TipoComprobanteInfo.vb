Namespace EntityObjects
    ''' <summary>
    ''' CFDI type of a document type (column CFDType); Ingreso 1, Egreso 2, Traslado 3.
    ''' </summary>
    Public Enum TypeCFD
        Ingreso = 1
        Egreso = 2
        Traslado = 3
        Nomina = 4
        Pago = 5
    End Enum

    ''' <summary>
    ''' Operation of a document type (column TipoOperacion); NotaCredito is 2 in the series queries.
    ''' </summary>
    Public Enum TipoOperacion
        Factura = 1
        NotaCredito = 2
        Traslado = 3
        Pago = 4
        Anticipos = 5
    End Enum

    ''' <summary>
    ''' One row of the eFact_OperType book. Texts start empty, not Nothing, because FindBy trims them.
    ''' </summary>
    Public Class CLS_TipoComprobanteInfo
        Public Property Id As Integer
        Public Property Descripcion As String = ""
        Public Property TipoCfd As TypeCFD
        Public Property TipoOperacion As TipoOperacion
        Public Property CFDDirection As CLS_ComprobanteInfo.eCFDDirection
        Public Property IsRetencion As Boolean
        Public Property ReportName As String = ""
        Public Property Report As String = ""
        Public Property ReportType As String = ""

        ''' <summary>
        ''' Predicate for List.Find: same description (case and spaces ignored), CFD type and
        ''' direction; TipoOperacion only when set.
        ''' </summary>
        Public Function FindBy(Item As CLS_TipoComprobanteInfo) As Boolean
            Return String.Compare(Descripcion.Trim, If(Item.Descripcion, "").Trim, True) = 0 AndAlso
                TipoCfd = Item.TipoCfd AndAlso CFDDirection = Item.CFDDirection AndAlso
                (TipoOperacion = 0 OrElse TipoOperacion = Item.TipoOperacion)
        End Function
    End Class
End Namespace
