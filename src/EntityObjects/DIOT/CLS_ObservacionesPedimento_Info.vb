' Carries one pedimento-level observation as plain settable properties and has no item-level
' fields. A nested FieldNames class holds string constants that give each property's external
' name.
Namespace EntityObjects.DIOT
Public Class CLS_ObservacionesPedimento_Info
#Region "Propiedades"

    Public Property Id As Integer
    Public Property Clave As String
    Public Property Patente As String
    Public Property Pedimento As String
    Public Property SeccionAduanera As String
    Public Property SecuenciaObservacion As Double
    Public Property Observaciones As String
    Public Property TipoPedimento As Double
    ''' <summary>
    ''' This date property and its constant are named FechaValidacionPagoR, not FechaPagoReal as in
    ''' the sibling classes, so shared code cannot read the date by one name across all of them.
    ''' </summary>
    Public Property FechaValidacionPagoR As Date

#End Region


    Public Class FieldNames

        Public Const Id As String = "Num_Doc"
        Public Const Clave As String = "Clave"
        Public Const Patente As String = "Patente"
        Public Const Pedimento As String = "Pedimento"
        Public Const SeccionAduanera As String = "SeccionAduanera"
        Public Const SecuenciaObservacion As String = "SecuenciaObservacion"
        Public Const Observaciones As String = "Observaciones"
        Public Const TipoPedimento As String = "TipoPedimento"
        Public Const FechaValidacionPagoR As String = "FechaValidacionPagoR"

    End Class

End Class
End Namespace
