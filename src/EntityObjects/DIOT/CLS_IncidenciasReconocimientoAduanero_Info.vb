' Carries one customs-inspection incident record as plain settable properties with no logic. A
' nested FieldNames class holds string constants that give each property's external name.
Namespace EntityObjects.DIOT
Public Class CLS_IncidenciasReconocimientoAduanero_Info
#Region " Propiedades "

    Public Property Id As Integer
    Public Property Clave As String
    Public Property Patente As String
    Public Property Pedimento As String
    Public Property SeccionAduanera As String
    Public Property ConsecutivoRemesa As Double
    Public Property NumeroSeleccion As Double
    Public Property FechaInicioReconocimiento As Date
    ''' <summary>
    ''' Start and end times are kept as strings, apart from their Date properties, so combining a
    ''' date and a time into one moment needs a parse step outside this class.
    ''' </summary>
    Public Property HoraInicioReconocimiento As String
    Public Property FechaFinReconocimiento As Date
    Public Property HoraFinReconocimiento As String
    ''' <summary>
    ''' Here Fraccion and TipoOperacion are Doubles, unlike the string Fraccion in the sibling
    ''' item-level classes, so values matched across those classes need converting.
    ''' </summary>
    Public Property Fraccion As Double
    Public Property SecuenciaFraccion As Double
    Public Property ClaveDocumento As String
    Public Property TipoOperacion As Double
    Public Property GradoIncidencia As String
    Public Property FechaSeleccion As Date
#End Region


    Public Class FieldNames
        ''' <summary>
        ''' Id maps to "Num_Doc"; every other constant in this class matches its property name
        ''' exactly.
        ''' </summary>
        Public Const Id As String = "Num_Doc"
        Public Const Clave As String = "Clave"
        Public Const Patente As String = "Patente"
        Public Const Pedimento As String = "Pedimento"
        Public Const SeccionAduanera As String = "SeccionAduanera"
        Public Const ConsecutivoRemesa As String = "ConsecutivoRemesa"
        Public Const NumeroSeleccion As String = "NumeroSeleccion"
        Public Const FechaInicioReconocimiento As String = "FechaInicioReconocimiento"
        Public Const HoraInicioReconocimiento As String = "HoraInicioReconocimiento"
        Public Const FechaFinReconocimiento As String = "FechaFinReconocimiento"
        Public Const HoraFinReconocimiento As String = "HoraFinReconocimiento"
        Public Const Fraccion As String = "Fraccion"
        Public Const SecuenciaFraccion As String = "SecuenciaFraccion"
        Public Const ClaveDocumento As String = "ClaveDocumento"
        Public Const TipoOperacion As String = "TipoOperacion"
        Public Const GradoIncidencia As String = "GradoIncidencia"
        Public Const FechaSeleccion As String = "FechaSeleccion"
    End Class

End Class
End Namespace
