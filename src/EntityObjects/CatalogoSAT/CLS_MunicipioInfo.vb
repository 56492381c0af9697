' Carries one Municipio catalog record; DBField gives each property's column name and FormField
' its on-screen label.
Namespace EntityObjects.CatalogoSAT
Public Class CLS_MunicipioInfo

    Public Property Id As Integer
    Public Property C_Municipio As String
    Public Property C_Estado As String
    Public Property Descripcion As String

    Public Class DBField
        Public Const Id As String = "NUM_DOC"
        Public Const C_Municipio As String = "c_Municipio"
        ''' <summary>
        ''' Same column name, c_Estado, as the Estado code in CLS_EstadoInfo; Id maps to NUM_DOC,
        ''' not to c_Municipio.
        ''' </summary>
        Public Const C_Estado As String = "c_Estado"
        Public Const Descripcion As String = "Descripcion"
    End Class

    Public Class FormField
        Public Const Id As String = "ID"
        Public Const C_Municipio As String = "Nombre corto de Municipio"
        Public Const C_Estado As String = "Nombre corto de Estado"
        Public Const Descripcion As String = "Descripcion"
    End Class


End Class
End Namespace
