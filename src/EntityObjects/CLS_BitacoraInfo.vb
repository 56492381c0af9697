Namespace EntityObjects
    ''' <summary>
    ''' One entry of the import log (gBitacora).
    ''' </summary>
    Public Class CLS_BitacoraInfo
        ''' <summary>
        ''' IdgMaestra is a plain Integer with no object reference, so a log entry is tied to its
        ''' master row only by this number matching.
        ''' </summary>
        Public Property IdgMaestra As Integer
        Public Property Evento As String
        Public Property FechaDeEvento As Date
        Public Property FechaImportacion As Date
        Public Property FileName As String
        ''' <summary>
        ''' FileName and FullFileName are both stored. Nothing here derives one from the other, so a
        ''' writer must set each.
        ''' </summary>
        Public Property FullFileName As String
        Public Property Message As String
        Public Property Origen As String
        Public Property Usuario As String
        ''' <summary>
        ''' XML is held as a plain string. The class does no parsing or size check on it.
        ''' </summary>
        Public Property XML As String
    End Class
End Namespace
