' Holds one row of an external document table: RFC, Serie, Folio and UUID, the XML and PDF values
' with their names, a date, and processed and cancelled markers. Every value is kept as a String,
' including Fecha, Procesado and Cancelado, so any parsing into dates or flags happens in the
' caller. The nested FieldName class lists the column names, which match the property names one
' for one. There is no Id property or Id column here.
Imports LORVAVEX.MINETRA.Sistema.Core
Imports System.Xml.Serialization

Namespace EntityObjects
    Public Class CLS_ExternalTableBD_Info

#Region "    -   Field Names"

        ''' <summary>
        ''' Each constant's string equals its identifier, so code that maps columns by property name
        ''' and code that uses these constants read the same columns.
        ''' </summary>
        Public Class FieldName
            Public Const RFC As String = "RFC"
            Public Const XML As String = "XML"
            Public Const PDF As String = "PDF"
            Public Const Serie As String = "Serie"
            Public Const Folio As String = "Folio"
            Public Const UUID As String = "UUID"
            Public Const PDFName As String = "PDFName"
            Public Const XMLName As String = "XMLName"
            Public Const Fecha As String = "Fecha"
            Public Const Procesado As String = "Procesado"
            Public Const Cancelado As String = "Cancelado"
        End Class

#End Region

#Region "    -   Variables privadas"

        ''' <summary>
        ''' No initializers, so every field starts as Nothing until assigned.
        ''' </summary>
        Private _RFC As String
        Private _XML As String
        Private _PDF As String
        Private _Serie As String
        Private _Folio As String
        Private _UUID As String
        Private _PDFName As String
        Private _XMLName As String
        ''' <summary>
        ''' Text rather than Date, so the stored form is whatever the source supplied, and two
        ''' values compare as strings rather than as dates.
        ''' </summary>
        Private _Fecha As String
        ''' <summary>
        ''' Procesado and Cancelado are Strings, not Booleans; what their content means is decided
        ''' by the caller.
        ''' </summary>
        Private _Procesado As String
        Private _Cancelado As String

#End Region

#Region "    -   Propiedades públicas"

        Public Property RFC() As String
            Get
                Return _RFC
            End Get
            Set(value As String)
                _RFC = value
            End Set
        End Property

        ''' <summary>
        ''' XML and XMLName, like PDF and PDFName, are separate properties set independently;
        ''' nothing here keeps each pair consistent.
        ''' </summary>
        Public Property XML() As String
            Get
                Return _XML
            End Get
            Set(value As String)
                _XML = value
            End Set
        End Property

        Public Property PDF() As String
            Get
                Return _PDF
            End Get
            Set(value As String)
                _PDF = value
            End Set
        End Property

        Public Property Serie() As String
            Get
                Return _Serie
            End Get
            Set(value As String)
                _Serie = value
            End Set
        End Property

        Public Property Folio() As String
            Get
                Return _Folio
            End Get
            Set(value As String)
                _Folio = value
            End Set
        End Property

        Public Property UUID() As String
            Get
                Return _UUID
            End Get
            Set(value As String)
                _UUID = value
            End Set
        End Property

        Public Property PDFName() As String
            Get
                Return _PDFName
            End Get
            Set(value As String)
                _PDFName = value
            End Set
        End Property

        Public Property XMLName() As String
            Get
                Return _XMLName
            End Get
            Set(value As String)
                _XMLName = value
            End Set
        End Property

        Public Property Fecha() As String
            Get
                Return _Fecha
            End Get
            Set(value As String)
                _Fecha = value
            End Set
        End Property

        Public Property Procesado() As String
            Get
                Return _Procesado
            End Get
            Set(value As String)
                _Procesado = value
            End Set
        End Property
        Public Property Cancelado() As String
            Get
                Return _Cancelado
            End Get
            Set(value As String)
                _Cancelado = value
            End Set
        End Property

#End Region

    End Class
End Namespace
