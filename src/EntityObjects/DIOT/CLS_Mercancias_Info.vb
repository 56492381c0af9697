' Carries one goods record as plain settable properties: patent, pedimento, customs section and
' item sequence, plus the vehicle VIN and mileage. A nested FieldNames class gives each property's
' external name string, with Id named "Num_Doc".
Namespace EntityObjects.DIOT
Public Class CLS_Mercancias_Info

#Region "Propiedades"
    Public Property Id As Integer
    Public Property Clave As String
    Public Property Patente As String
    Public Property Pedimento As String
    Public Property SeccionAduanera As String
    Public Property Fraccion As String
    Public Property SecuenciaFraccion As Double
    Public Property VinNumeroSerie As String
    ''' <summary>
    ''' Mileage is a Double that defaults to 0, so an unset value cannot be told apart from a real
    ''' zero reading.
    ''' </summary>
    Public Property KilometrajeVehiculo As Double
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
        Public Const VinNumeroSerie As String = "VinNumeroSerie"
        Public Const KilometrajeVehiculo As String = "KilometrajeVehiculo"
        Public Const FechaPagoReal As String = "FechaPagoReal"

    End Class

End Class
End Namespace
