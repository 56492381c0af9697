' Carries one item-level observation as plain settable properties. A nested FieldNames class holds
' constants that name each property externally, with Id named "Num_Doc".
Namespace EntityObjects.DIOT
Public Class CLS_ObservacionesNivelPartida_Info



#Region "Propiedades"
    Public Property Id As Integer
    Public Property Clave As String
    Public Property Patente As String
    Public Property Pedimento As String
    Public Property SeccionAduanera As String
    Public Property Fraccion As String
    Public Property SecuenciaFraccion As Double
    ''' <summary>
    ''' SecuenciaObservacion and SecuenciaFraccion are two separate Doubles, and each defaults to 0
    ''' when unset, so a record missing either number still looks like a valid sequence of 0.
    ''' </summary>
    Public Property SecuenciaObservacion As Double
    Public Property Observaciones As String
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
        Public Const SecuenciaObservacion As String = "SecuenciaObservacion"
        Public Const Observaciones As String = "Observaciones"
        Public Const FechaPagoReal As String = "FechaPagoReal"

    End Class

End Class
End Namespace
