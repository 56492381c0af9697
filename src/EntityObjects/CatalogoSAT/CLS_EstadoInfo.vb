' Carries one Estado catalog record; DBField gives each property's column name and FormField its
' on-screen label.
Namespace EntityObjects.CatalogoSAT
Public Class CLS_EstadoInfo

    Public Property Id As Integer
    Public Property C_Estado As String
    Public Property C_Pais As String
    Public Property NombreEstado As String

    Public Class DBField
        ''' <summary>
        ''' Id maps to NUM_DOC rather than to the c_Estado code column.
        ''' </summary>
        Public Const Id As String = "NUM_DOC"
        Public Const C_Estado As String = "c_Estado"
        Public Const C_Pais As String = "c_Pais"
        Public Const NombreEstado As String = "NombreEstado"
    End Class

    Public Class FormField
        Public Const Id As String = "ID"
        Public Const C_Estado As String = "Nombre clave Estado"
        Public Const C_Pais As String = "Nombre clave Pais"
        Public Const NombreEstado As String = "Nombre completo del Estado"
    End Class


End Class
End Namespace
