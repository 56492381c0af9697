' Carries one guide record as plain settable properties with no logic. A nested FieldNames class
' holds string constants that give an external name for each property.
Namespace EntityObjects.DIOT
Public Class CLS_Guias_Info

#Region "Propiedades"
    Public Property Id As Integer
    Public Property Clave As String
    Public Property PatenteAduanal As String
    Public Property NumeroPedimento As String
    Public Property SeccionAduanera As String
    Public Property NumeroGuia As String
    Public Property TipoGuia As String
    Public Property FechaPagoReal As Date


#End Region

    Public Class FieldNames

        ''' <summary>
        ''' Id maps to "Num_Doc" rather than to its own property name; every other constant here
        ''' matches its property name exactly.
        ''' </summary>
        Public Const Id As String = "Num_Doc"
        Public Const Clave As String = "Clave"
        Public Const PatenteAduanal As String = "PatenteAduanal"
        Public Const NumeroPedimento As String = "NumeroPedimento"
        Public Const SeccionAduanera As String = "SeccionAduanera"
        Public Const NumeroGuia As String = "NumeroGuia"
        Public Const TipoGuia As String = "TipoGuia"
        Public Const FechaPagoReal As String = "FechaPagoReal"

    End Class
End Class
End Namespace
