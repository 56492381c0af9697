' Stands in for the host's subsets and views (eBook InternalBooks CLS_SubSet/CLS_SubsetInfo, CLS_View): subsets are rows of the stand-in's registry, views are templates.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks
    Public Class CLS_SubsetInfo
        Public Enum eSubSetSourceType
            Templates
            Report
            Query
        End Enum
        Public Property Id As Integer
        Public Property Code As String
        Public Property Title As String
        Public Property SourceId As Integer
        Public Property SourceType As eSubSetSourceType
        Public Property SourceDetail As Boolean
        Public Property SourceIdDetail As Integer
        Public Property SourceTypeDetail As eSubSetSourceType
        Public Property RelationShipFieldEnc As String
        Public Property RelationShipFieldDet As String
        Public Property AllowNew As Boolean
        Public Property AllowEdit As Boolean
        Public Property AllowDelete As Boolean
        Public Property AllowEditOnGrid As Boolean
        Public Property [ReadOnly] As Boolean
        Public Property MultiSelect As Boolean
        Public Property DisplayEmailButton As Boolean
        Public Property DisplayExcelButton As Boolean
        Public Property DisplayPreviewButton As Boolean
        Public Property Processes As New List(Of CLS_SubsetProcessInfo)
    End Class
    Public Class CLS_SubsetProcessInfo
        Public Property Id As Integer
        Public Property ProcessName As String
        Public Property FullPath As String
        Public Property Parameters As String
        Public Property UpdateAfterExecution As Boolean
        Public Property Visible As Boolean
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.InternalBooks
    Public Class CLS_SubSet
        Public Property ConnectionString As String

        ''' <summary>The subset of this code with its processes, or Nothing.</summary>
        Public Function GetSubSetConfiguration(Code As String) As CLS_SubsetInfo
            Dim info As CLS_SubsetInfo = HostRegistry.Find(ConnectionString, New CLS_SubsetInfo With {.Code = Code})?.First
            If info IsNot Nothing Then info.Processes = HostRegistry.Rows(Of CLS_SubsetProcessInfo)(ConnectionString, "parentid = @id", "@id", info.Id)
            Return info
        End Function

        ''' <summary>Stores the subset and its processes; returns its id.</summary>
        Public Function Save(Info As CLS_SubsetInfo) As Integer
            Dim id As Integer = HostRegistry.Store(ConnectionString, Info)
            HostRegistry.StoreChildren(ConnectionString, id, Info.Processes)
            Return id
        End Function
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
    ''' <summary>A view: a template over a book's template.</summary>
    Public Class CLS_View
        Inherits CLS_Template
        Public Property BookId As Integer
        Public Property ParentTemplate As Integer
    End Class
End Namespace
