Namespace EntityObjects
    ''' <summary>
    ''' One related UUID under a relation type (book UUIDRelacionadoCFDI). IdTipo is the NUM_DOC
    ''' of its TipoRelacionCFDI row.
    ''' </summary>
    Public Class CLS_UUIDRelacionadoCFDI_Info
        Public Property Id As Integer
        ''' <summary>
        ''' TipoRelacion, UUIDMaestra and IdOperacion share their names with members of
        ''' CLS_TipoRelacionCFDI_Info. Nothing here keeps these values in step with the row that
        ''' IdTipo points to.
        ''' </summary>
        Public Property IdTipo As Integer
        Public Property TipoRelacion As String
        Public Property UUIDMaestra As String
        Public Property IdOperacion As Integer
        ''' <summary>
        ''' Each row holds one related UUID. A relation type with three related CFDIs gives three
        ''' rows with the same IdTipo.
        ''' </summary>
        Public Property UUIDRelacionado As String

        ''' <summary>
        ''' Like the parent's FieldNames, these are instance properties, so create a FieldNames
        ''' object to read a column name.
        ''' </summary>
        Public Class FieldNames
            Public Overridable ReadOnly Property Id As String = "NUM_DOC"
            Public Overridable ReadOnly Property IdTipo As String = "IdTipo"
            Public Overridable ReadOnly Property TipoRelacion As String = "TipoRelacion"
            Public Overridable ReadOnly Property UUIDMaestra As String = "UUIDMaestra"
            Public Overridable ReadOnly Property IdOperacion As String = "IdOperacion"
            Public Overridable ReadOnly Property UUIDRelacionado As String = "UUIDRelacionado"
        End Class
    End Class
End Namespace
