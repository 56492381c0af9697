Namespace EntityObjects
    ''' <summary>
    ''' Relation type of the CFDI related to an operation (book TipoRelacionCFDI).
    ''' </summary>
    Public Class CLS_TipoRelacionCFDI_Info
        ''' <summary>
        ''' Id holds the NUM_DOC value. UUIDRelacionadoCFDI rows point back to it through their
        ''' IdTipo.
        ''' </summary>
        Public Property Id As Integer
        Public Property Tipo As String
        Public Property UUIDMaestra As String
        Public Property IdOperacion As Integer

        ''' <summary>
        ''' Column names here are Overridable ReadOnly instance properties, not Const. A FieldNames
        ''' object is needed to read them, and a subclass can override a name.
        ''' </summary>
        Public Class FieldNames
            Public Overridable ReadOnly Property Id As String = "NUM_DOC"
            Public Overridable ReadOnly Property Tipo As String = "Tipo"
            Public Overridable ReadOnly Property UUIDMaestra As String = "UUIDMaestra"
            Public Overridable ReadOnly Property IdOperacion As String = "IdOperacion"
        End Class
    End Class
End Namespace
