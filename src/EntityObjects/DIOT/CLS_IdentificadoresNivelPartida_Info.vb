' Carries one item-level identifier record as plain settable properties, next to a nested
' FieldNames class whose constants name each property externally. Nothing is validated, so unset
' strings stay Nothing, numbers stay 0 and the date stays Date.MinValue.
Namespace EntityObjects.DIOT
Public Class CLS_IdentificadoresNivelPartida_Info

#Region "Propiedades"
    Public Property Id As Integer
    Public Property Clave As String
    Public Property Patente As String
    Public Property Pedimento As String
    Public Property SeccionAduanera As String
    Public Property Fraccion As String
    ''' <summary>
    ''' SecuenciaFraccion is a Double while Fraccion is a String, so code that reads or writes these
    ''' two values has to convert each one separately.
    ''' </summary>
    Public Property SecuenciaFraccion As Double
    Public Property ClaveCaso As String
    Public Property IdentificadorCaso As String
    Public Property ComplementoCaso As String
    Public Property FechaPagoReal As Date
#End Region

    Public Class FieldNames

        Public Const Id As String = "Num_Doc"
        Public Const Clave As String = "Clave"
        Public Const Patente As String = "Patente"
        Public Const Pedimento As String = "Pedimento"
        Public Const SeccionAduanera As String = "SeccionAduanera"
        Public Const Fraccion As String = "Fraccion"
        Public Const SecuenciaFraccion As String = "SecuenciaFraccion"
        Public Const ClaveCaso As String = "ClaveCaso"
        Public Const IdentificadorCaso As String = "IdentificadorCaso"
        Public Const ComplementoCaso As String = "ComplementoCaso"
        Public Const FechaPagoReal As String = "FechaPagoReal"

    End Class
End Class
End Namespace
