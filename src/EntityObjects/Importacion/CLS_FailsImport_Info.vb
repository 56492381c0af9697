' Records one failed import as six plain values: an ID, a UUID, the import date, the XML file
' path, the XML content and the error message. Properties store and return values unchanged, and
' FieldNames pairs each one with a name string.
Namespace EntityObjects.Importacion
    Public Class CLS_FailsImport_Info

        ''' <summary>
        ''' Only ID and DateImport are value types, so they read 0 and Date.MinValue when unset; the
        ''' four strings stay Nothing until set.
        ''' </summary>
        Private _ID As Integer
        Private _UUID As String
        Private _DateImport As Date
        Private _XmlPath As String
        Private _XmlContent As String
        Private _ErrorMessage As String

        Public Sub New()
        End Sub

        Public Class FieldNames
            ''' <summary>
            ''' ID pairs with NUM_DOC in upper case, while the DIOT classes use Num_Doc, so a
            ''' case-sensitive name comparison treats them as different.
            ''' </summary>
            Public Const ID As String = "NUM_DOC"
            Public Const UUID As String = "UUID"
            Public Const DateImport As String = "DateImport"
            Public Const XmlPath As String = "XmlPath"
            Public Const XmlContent As String = "XmlContent"
            Public Const ErrorMessage As String = "ErrorMessage"
        End Class

        Public Property ID() As Integer
            Get
                ID = _ID
            End Get
            Set(ByVal value As Integer)
                _ID = value
            End Set
        End Property

        Public Property UUID() As String
            Get
                UUID = _UUID
            End Get
            Set(ByVal value As String)
                _UUID = value
            End Set
        End Property

        Public Property DateImport() As Date
            Get
                DateImport = _DateImport
            End Get
            Set(ByVal value As Date)
                _DateImport = value
            End Set
        End Property

        Public Property XmlPath() As String
            Get
                XmlPath = _XmlPath
            End Get
            Set(ByVal value As String)
                _XmlPath = value
            End Set
        End Property

        ''' <summary>
        ''' XmlContent holds the document text itself while XmlPath holds only its location, and
        ''' either can be set without the other.
        ''' </summary>
        Public Property XmlContent() As String
            Get
                XmlContent = _XmlContent
            End Get
            Set(ByVal value As String)
                _XmlContent = value
            End Set
        End Property

        Public Property ErrorMessage() As String
            Get
                ErrorMessage = _ErrorMessage
            End Get
            Set(ByVal value As String)
                _ErrorMessage = value
            End Set
        End Property

    End Class
End Namespace
