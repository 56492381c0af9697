Imports LORVAVEX.CFD.v40.Core.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation
Imports System.Xml

Namespace EntityObjects
    ''' <summary>
    ''' Plain data holder whose MaestraId ties it to a parent record. It has no logic beyond get and
    ''' set.
    ''' </summary>
    Public Class CLS_ACuentaTercerosInfo

#Region "Declaraciones"
        ''' <summary>
        ''' No constructor sets these fields, so the integers start at 0 and the strings at Nothing.
        ''' </summary>
        Private m_Id As Integer
        Private m_MaestraId As Integer
        Private m_RfcACuentaTerceros As String
        Private m_NombreACuentaTerceros As String
        Private m_RegimenFiscalACuentaTerceros As String
        Private m_DomicilioFiscalACuentaTerceros As String

        ''' <summary>
        ''' Storage column names. Id maps to the Num_Doc column, so code that reads rows must use
        ''' that name rather than Id.
        ''' </summary>
        Public Class DataBaseFieldName
            Public Const Id As String = "Num_Doc"
            Public Const MaestraId As String = "MaestraId"
            Public Const RfcACuentaTerceros As String = "RfcACuentaTerceros"
            Public Const NombreACuentaTerceros As String = "NombreACuentaTerceros"
            Public Const RegimenFiscalACuentaTerceros As String = "RegimenFiscalACuentaTerceros"
            Public Const DomicilioFiscalACuentaTerceros As String = "DomicilioFiscalACuentaTerceros"
        End Class

        ''' <summary>
        ''' Exposes the same column names as overridable instance properties, so a derived class can
        ''' remap a column while callers keep asking by property name. Each getter here returns the
        ''' matching DataBaseFieldName constant.
        ''' </summary>
        Public Class FieldNames

            Public Overridable ReadOnly Property Id As String
                Get
                    Return DataBaseFieldName.Id
                End Get
            End Property

            Public Overridable ReadOnly Property MaestraId As String
                Get
                    Return DataBaseFieldName.MaestraId
                End Get
            End Property

            Public Overridable ReadOnly Property RfcACuentaTerceros As String
                Get
                    Return DataBaseFieldName.RfcACuentaTerceros
                End Get
            End Property

            Public Overridable ReadOnly Property NombreACuentaTerceros As String
                Get
                    Return DataBaseFieldName.NombreACuentaTerceros
                End Get
            End Property

            Public Overridable ReadOnly Property RegimenFiscalACuentaTerceros As String
                Get
                    Return DataBaseFieldName.RegimenFiscalACuentaTerceros
                End Get
            End Property

            Public Overridable ReadOnly Property DomicilioFiscalACuentaTerceros As String
                Get
                    Return DataBaseFieldName.DomicilioFiscalACuentaTerceros
                End Get
            End Property

        End Class
#End Region

#Region "Propiedades"
        ''' <summary>
        ''' Stored in the Num_Doc column.
        ''' </summary>
        Public Property Id() As Integer
            Get
                Return m_Id
            End Get
            Set(ByVal value As Integer)
                m_Id = value
            End Set
        End Property

        Public Property MaestraId() As Integer
            Get
                Return m_MaestraId
            End Get
            Set(ByVal value As Integer)
                m_MaestraId = value
            End Set
        End Property

        Public Property RfcACuentaTerceros() As String
            Get
                Return m_RfcACuentaTerceros
            End Get
            Set(ByVal value As String)
                m_RfcACuentaTerceros = value
            End Set
        End Property

        Public Property NombreACuentaTerceros() As String
            Get
                Return m_NombreACuentaTerceros
            End Get
            Set(ByVal value As String)
                m_NombreACuentaTerceros = value
            End Set
        End Property

        Public Property RegimenFiscalACuentaTerceros() As String
            Get
                Return m_RegimenFiscalACuentaTerceros
            End Get
            Set(ByVal value As String)
                m_RegimenFiscalACuentaTerceros = value
            End Set
        End Property

        Public Property DomicilioFiscalACuentaTerceros() As String
            Get
                Return m_DomicilioFiscalACuentaTerceros
            End Get
            Set(ByVal value As String)
                m_DomicilioFiscalACuentaTerceros = value
            End Set
        End Property
#End Region
    End Class

    ''' <summary>
    ''' Holds the addenda settings for one RFC and trade name: addenda text, a file name or parsed
    ''' XmlDocument, schema namespace and location, and numeric type, book, view and complement
    ''' values.
    ''' </summary>
    Public Class CLS_AddendaInfo

#Region "Declaraciones"

        ''' <summary>
        ''' Members after None take consecutive values from 1, so the first is 1 and the last is 13.
        ''' Inserting or reordering members changes the numbers of the later ones wherever those
        ''' numbers were stored.
        ''' </summary>
        Enum eAddenda
            None = 0
            SorianaReverse
            SorianaConsolidado
            SorianaPieDeCamion
            Walmart
            Oxxo
            Comex
            Volkswagen
            Superneto
            Qualitas
            ArcelorMittal
            Coppel
            Liverpool
            AHMSA
        End Enum

        ''' <summary>
        ''' Storage column names. Id is read from num_doc, and AddendaNamespace, AddendaLocation and
        ''' AddendaViewId are the columns behind AddendaSchemaNamespace, AddendaSchemaLocation and
        ''' AdddendaViewId.
        ''' </summary>
        Public Class FieldName
            Public Const Id As String = "num_doc"
            Public Const Rfc As String = "RFC"
            Public Const NombreComercial As String = "NombreComercial"
            Public Const TipoComprobante As String = "TipoComprobante"
            Public Const AddendaXmlFile As String = "AddendaXmlFile"
            Public Const AddendaType As String = "AddendaType"
            Public Const AddendaBookId As String = "AddendaBookId"
            Public Const AddendaViewId As String = "AddendaViewId"
            Public Const AddendaNamespace As String = "AddendaNamespace"
            Public Const AddendaLocation As String = "AddendaLocation"
            Public Const AddendaComplemento As String = "AddendaComplemento"
            Public Const IsAddendaGeneral = "IsAddendaGeneral"
        End Class

        Private m_ID As Integer
        Private m_RFC As String
        Private m_NombreComercial As String
        ''' <summary>
        ''' Addenda keeps text while m_AddendaXml keeps a parsed document, and nothing in this class
        ''' keeps the two in step.
        ''' </summary>
        Private m_Addenda As String
        Private m_AddendaXml As XmlDocument
        Private m_AddendaXmlFile As String
        Private m_AddendaType As Integer
        Private m_AddendaBookId As Integer
        Private m_AddendaViewId As Integer
        ''' <summary>
        ''' Stored as Integer, although the AddendaComplemento property exposes it as String.
        ''' </summary>
        Private m_AddendaComplemento As Integer
        ''' <summary>
        ''' Assigning an enum member to a String stores its numeric value as text, not its name. The
        ''' constructor does not reset this field, so this starting value stands.
        ''' </summary>
        Private _TipoComprobante As String = eTipodeComprobante.None
        Private m_AddendaSchemaNamespace As String
        Private m_AddendaSchemaLocation As String
        Private _IsAddendaGeneral As Boolean

#End Region

#Region "Propiedades"

        Public Property Id() As Integer
            Get
                Return m_ID
            End Get
            Set(ByVal value As Integer)
                m_ID = value
            End Set
        End Property

        Public Property Rfc() As String
            Get
                Return m_RFC
            End Get
            Set(ByVal value As String)
                m_RFC = value
            End Set
        End Property

        Public Property NombreComercial() As String
            Get
                Return m_NombreComercial
            End Get
            Set(ByVal value As String)
                m_NombreComercial = value
            End Set
        End Property

        Public Property TipoComprobante() As String
            Get
                Return _TipoComprobante
            End Get
            Set(ByVal value As String)
                _TipoComprobante = value
            End Set
        End Property

        Public Property Addenda() As String
            Get
                Return m_Addenda
            End Get
            Set(ByVal value As String)
                m_Addenda = value
            End Set
        End Property

        Public Property AddendaXmlFile() As String
            Get
                Return m_AddendaXmlFile
            End Get
            Set(ByVal value As String)
                m_AddendaXmlFile = value
            End Set
        End Property

        ''' <summary>
        ''' Starts as Nothing. The constructor does not create a document.
        ''' </summary>
        Public Property AddendaXml() As XmlDocument
            Get
                Return m_AddendaXml
            End Get
            Set(value As XmlDocument)
                m_AddendaXml = value
            End Set
        End Property

        Public Property AddendaBookId() As Integer
            Get
                Return m_AddendaBookId
            End Get
            Set(ByVal value As Integer)
                m_AddendaBookId = value
            End Set
        End Property

        Public Property AddendaType() As Integer
            Get
                Return m_AddendaType
            End Get
            Set(ByVal value As Integer)
                m_AddendaType = value
            End Set
        End Property

        ''' <summary>
        ''' Backs the AddendaViewId column, despite the spelling of the property name.
        ''' </summary>
        Public Property AdddendaViewId() As Integer
            Get
                Return m_AddendaViewId
            End Get
            Set(ByVal value As Integer)
                m_AddendaViewId = value
            End Set
        End Property

        Public Property AddendaSchemaNamespace() As String
            Get
                Return m_AddendaSchemaNamespace
            End Get
            Set(ByVal value As String)
                m_AddendaSchemaNamespace = value
            End Set
        End Property

        Public Property AddendaSchemaLocation() As String
            Get
                Return m_AddendaSchemaLocation
            End Get
            Set(ByVal value As String)
                m_AddendaSchemaLocation = value
            End Set
        End Property

        ''' <summary>
        ''' The setter converts the text to Integer, so only numeric text is accepted: "5" is stored
        ''' as 5 and read back as "5", while non-numeric text makes the setter throw.
        ''' </summary>
        Public Property AddendaComplemento() As String
            Get
                Return m_AddendaComplemento
            End Get
            Set(ByVal value As String)
                m_AddendaComplemento = value
            End Set
        End Property

        Public Property IsAddendaGeneral() As Boolean
            Get
                Return _IsAddendaGeneral
            End Get
            Set(ByVal value As Boolean)
                _IsAddendaGeneral = value
            End Set
        End Property

#End Region

#Region "Contructor"

        ''' <summary>
        ''' Strings start as empty text rather than Nothing. AddendaXml stays Nothing, and
        ''' AddendaType, AddendaBookId and AdddendaViewId keep 0.
        ''' </summary>
        Public Sub New()
            m_ID = 0
            m_RFC = ""
            m_NombreComercial = ""
            m_Addenda = ""
            m_AddendaXmlFile = ""
            m_AddendaSchemaLocation = ""
            m_AddendaSchemaNamespace = ""
            m_AddendaComplemento = 0
            _IsAddendaGeneral = False
        End Sub

#End Region

#Region "Metodos"

        ''' <summary>
        ''' Formats as RFC, space, hyphen, space, trade name, so a newly constructed instance yields
        ''' " - ".
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format("{0} - {1}", Rfc, NombreComercial)
        End Function

#End Region

    End Class
End Namespace
