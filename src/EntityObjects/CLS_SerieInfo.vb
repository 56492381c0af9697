Namespace EntityObjects
    ''' <summary>
    ''' A series of the eFact_Folios book. The approval and folio fields hold the range that
    ''' covers the current folio; Folios holds every range of the series.
    ''' </summary>
    Public Class CLS_SerieInfo
        Public Property Id As Integer
        Public Property Serie As String = ""
        Public Property Rfc As String
        Public Property OperationType As TypeCFD
        Public Property BookId As Integer
        Public Property Active As Boolean
        Public Property IsRetencion As Boolean
        Public Property TimbraFactura As String
        Public Property OmitirFactura As Boolean
        Public Property NextFolio As Long
        Public Property ApprovalNumber As Integer
        Public Property ApprovalYear As Integer
        Public Property FirstFolio As Long
        Public Property LastFolio As Long
        Public Property SerialKey As String
        Public Property XmlFolios As String
        Public Property Folios As New List(Of CLS_FoliosInfo)
    End Class

    ''' <summary>
    ''' One folio range (detail row) of a series.
    ''' </summary>
    Public Class CLS_FoliosInfo
        Public Property Id As Integer
        Public Property ApprovalNumber As Integer
        Public Property ApprovalYear As Integer
        Public Property FirstFolio As Long
        Public Property LastFolio As Long
        Public Property SerialKey As String
        Public Property XmlFolios As String
    End Class
End Namespace
