' Stands in for the host's helps (look-up lists, eBook CLS_HELP and CLS_TabEstInfo) and template filters (CLS_TemplateFilters, CLS_TemplateFilters_Detail, GetOrCreateHelper/GetOrCreateFilter): rows of host_helps, host_filters and host_filter_details.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects

    ''' <summary>A help: a look-up list over a table's fields, limited by a filter.</summary>
    Public Class CLS_TabEstInfo
        Public Property Id As Integer
        Public Property Code As String
        Public Property Description As String
        Public Property TableName As String
        Public Property Header1 As String
        Public Property Field1 As String
        Public Property Header2 As String
        Public Property Field2 As String
        Public Property FilterId As Integer
    End Class

End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer

    Public Class CLS_HELP
        ''' <summary>Empty means CONFIG.SystemConnectionString.</summary>
        Public Property ConnectionString As String

        ''' <summary>The helps equal to Info in every field set on it; Nothing when none.</summary>
        Public Function FindBy(Info As CLS_TabEstInfo) As List(Of CLS_TabEstInfo)
            Return Find(ConnectionString, Info)
        End Function

        ''' <summary>Adds the help; returns its Id.</summary>
        Public Function Insert(Info As CLS_TabEstInfo) As Integer
            Info.Id = 0
            Return Store(ConnectionString, Info)
        End Function

        ''' <summary>The id of the help of this description (any case); 0 when there is none.</summary>
        Public Function GetHelpId(Description As String) As Integer
            Return If(Rows(Of CLS_TabEstInfo)(ConnectionString, "description = @d", "@d", Description).FirstOrDefault?.Id, 0)
        End Function
    End Class

    ''' <summary>A filter of a template: its WHERE text and its editable fields.</summary>
    Public Class CLS_TemplateFilters
        Public Property FilterId As Integer
        Public Property TemplateId As Integer
        Public Property FilterDescription As String
        Public Property FilterSelection As String
        Public Property FilterCollection As List(Of CLS_TemplateFilters_Detail)

        ''' <summary>The filters equal to Filter in every field set on it; Nothing when none.</summary>
        Public Shared Function FindBy(Filter As CLS_TemplateFilters) As List(Of CLS_TemplateFilters)
            Return Find(Nothing, Filter)
        End Function

        ''' <summary>Stores the filter (by FilterId) and replaces its fields; returns its FilterId.</summary>
        Public Function Save() As Integer
            Store(Nothing, Me)
            StoreChildren(Nothing, FilterId, FilterCollection)
            Return FilterId
        End Function
    End Class

    ''' <summary>A field condition of a filter.</summary>
    Public Class CLS_TemplateFilters_Detail
        Public Property VariableName As String
        Public Property FieldName As String
        Public Property FieldDescription As String
        Public Property FieldBookType As String
        Public Property SectionType As String
        Public Property Concatena As String
        Public Property [Operator] As String
        Public Property DefValue As String
    End Class

    ''' <summary>Finds or registers the helps and filters a module's prompts name.</summary>
    Public Module MOD_Helpers
        ''' <summary>The help "AYUDA-" + BookName + HelperName over the book's header table (fields and filter from Info), made when missing; returns its Id.</summary>
        Public Function GetOrCreateHelper(BookName As String, Info As CLS_TabEstInfo, HelperName As String) As Integer
            Dim help As New CLS_HELP
            Info.Description = $"AYUDA-{BookName}{HelperName}"
            Dim nId As Integer = help.GetHelpId(Info.Description)
            If nId > 0 Then Return nId
            Info.Code = HelperName
            Info.TableName = New DataLayer.CLS_MAESTRA().GetHeaderTableName(BookName)
            Return help.Insert(Info)
        End Function

        ''' <summary>The filter of this description, made when missing on the book's template from Fields (@ftro1.., joined by Concatena Y/O); returns its FilterId.</summary>
        Public Function GetOrCreateFilter(FilterName As String, BookName As String, Fields As List(Of CLS_TemplateFilters_Detail)) As Integer
            Dim found As List(Of CLS_TemplateFilters) = CLS_TemplateFilters.FindBy(New CLS_TemplateFilters With {.FilterDescription = FilterName})
            If found IsNot Nothing Then Return found(0).FilterId
            Dim where As New Text.StringBuilder
            For i As Integer = 0 To Fields.Count - 1
                With Fields(i)
                    .VariableName = "@ftro" & (i + 1)
                    If i > 0 Then where.Append(If(.Concatena = "O", " OR ", " AND "))
                    where.Append($"{.FieldName} {.Operator} {If(.FieldBookType = "TEXTO", "'" & .DefValue.Replace("'", "''") & "'", .DefValue)}")
                End With
            Next
            Return New CLS_TemplateFilters With {.FilterDescription = FilterName, .TemplateId = If(New CLS_Book().GetBook(BookName)?.TemplateId, 0),
                .FilterSelection = where.ToString, .FilterCollection = Fields}.Save()
        End Function
    End Module

End Namespace
