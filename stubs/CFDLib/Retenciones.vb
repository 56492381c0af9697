' Stands in for the maker's CFDI library (CFDLib): the withholding receipt entity (Retenciones 1.0) as the module reads it.
Namespace CFDLib.Entities.Retenciones
    Public Class RetencionesEntity
        Public Property Retenciones As New RetencionesNode
        Public Property Receptor As New ReceptorNode
        Public Property Totales As New TotalesNode
    End Class

    ''' <summary>The receipt's own node: its UUID and where it is stored.</summary>
    Public Class RetencionesNode
        Public Property Id As Integer
        Public Property BookId As Integer
        Public Property UUID As String
    End Class

    Public Class ReceptorNode
        ''' <summary>"Nacional" or "Extranjero".</summary>
        Public Property Nacionalidad As String
        Public Property Nacional As New NacionalNode
        Public Property Extranjero As New ExtranjeroNode
    End Class

    Public Class NacionalNode
        Public Property RFCRecep As String
    End Class

    Public Class ExtranjeroNode
        Public Property NumRegIdTrib As String
    End Class

    Public Class TotalesNode
        Public Property MontoTotOperacion As Decimal
    End Class
End Namespace
