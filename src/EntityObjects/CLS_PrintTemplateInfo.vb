' Holds one print template as a plain data object: an integer key plus four strings naming and
' describing the template and its report. A nested FieldName class gives the column each property
' is stored under. Callers read and write the properties directly, and nothing validates or
' transforms the values.
Namespace EntityObjects

    Public Class CLS_PrintTemplateInfo
        Private m_ID As Integer
        Private m_Descripcion As String
        Private m_ReportName As String
        Private m_ReportType As String
        Private m_Report As String
        Public Property Id As Integer
            Get
                Return m_ID
            End Get
            Set(value As Integer)
                m_ID = value
            End Set
        End Property
        Public Property Descripcion As String
            Get
                Return m_Descripcion
            End Get
            Set(value As String)
                m_Descripcion = value
            End Set
        End Property
        Public Property ReportName As String
            Get
                Return m_ReportName
            End Get
            Set(value As String)
                m_ReportName = value
            End Set
        End Property
        Public Property ReportType As String
            Get
                Return m_ReportType
            End Get
            Set(value As String)
                m_ReportType = value
            End Set
        End Property
        Public Property Report As String
            Get
                Return m_Report
            End Get
            Set(value As String)
                m_Report = value
            End Set
        End Property
        ''' <summary>
        ''' Starts every field at zero or an empty string, so a new object returns no Nothing from
        ''' its string properties until a caller assigns Nothing.
        ''' </summary>
        Public Sub New()
            m_ID = 0
            m_Descripcion = ""
            m_ReportName = ""
            m_ReportType = ""
            m_Report = ""
        End Sub
        ''' <summary>
        ''' Two columns differ from their property names: Id maps to NUM_DOC and Descripcion to
        ''' TemplateName. Check these constants, not the property names, when mapping rows.
        ''' </summary>
        Public Class FieldName
            Public Const Id As String = "NUM_DOC"
            Public Const Descripcion As String = "TemplateName"
            Public Const ReportName As String = "ReportName"
            Public Const ReportType As String = "ReportType"
            Public Const Report As String = "Report"
        End Class
    End Class
End Namespace
