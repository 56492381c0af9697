Namespace EntityObjects
    ''' <summary>
    ''' Kinds of template field that MOD_Funciones.CheckFieldinTemplate adds to a book.
    ''' </summary>
    Public Enum FieldType
        Texto
        Numero
        Fecha
        SINO
    End Enum
End Namespace
