' Carries one module's configuration: working directories, mail addresses, printer names and copy
' counts, automatic print and mail switches for each document kind, the chosen interface, import
' and feedback processes, the text encoding, and database connection details. Every property is a
' direct get/set over one private field, so values come only from the field initializers below
' until a caller assigns them. The nested FieldName class gives the column-name strings used to
' fill these properties from a row. The four enumerations give the integer codes held by
' InterfaseType, ImportProcess, FeedBackProcess and Encoding.
Imports LORVAVEX.MINETRA.Sistema.Core

Namespace EntityObjects
    Public Class CLS_ConfiguracionInfo

        ''' <summary>
        ''' Field initializers define the starting state of a new instance. Most strings start as ""
        ''' so callers can compare or concatenate without a Nothing check; the exceptions are noted
        ''' on their own lines.
        ''' </summary>
        Private m_ID As Integer = 0
        Private m_moduleName As String = ""
        Private m_ApplicationDirectory As String = ""
        Private m_InputDirectory As String = ""
        Private m_OutputDirectory As String = ""
        Private m_TempDirectory As String = ""
        Private m_DefaultMail As String = ""
        Private m_ErrorMailAdmon As String = ""
        ''' <summary>
        ''' Starts at 1 rather than 0, so a caller that loops Attemps times makes one pass on an
        ''' instance whose value was never assigned.
        ''' </summary>
        Private m_Attemps As Integer = 1
        ''' <summary>
        ''' Both copy counts start at 2, so NumberOfCopiesFactura and NumberOfCopiesNotas return 2
        ''' until a caller assigns them.
        ''' </summary>
        Private m_NumberOfCopiesFactura As Integer = 2
        Private m_NumberOfCopiesNotas As Integer = 2
        Private m_PrinterNameFacturas As String = "" 'nombre de la impresora para imprimir las facturas
        ''' <summary>
        ''' Unlike the other printer names, this field has no initializer, so it starts as Nothing
        ''' rather than "". A VB = "" test still yields True, but calling a member on the string,
        ''' such as .Trim, would throw.
        ''' </summary>
        Private m_PrinterNameFacturasAux As String 'nombre de la impresora para imprimir las facturas
        Private m_PrinterNameNotas As String = "" 'nombre de la impresora para imprimir las notas
        Private m_AutomaticSendToPrinterFactura As Boolean = False
        Private m_AutomaticSendToPrinterNota As Boolean = False
        Private m_AutomaticSendToMailFactura As Boolean = False
        Private m_AutomaticSendToMailNota As Boolean = False
        Private m_AutoStart As Boolean = False
        ''' <summary>
        ''' The two Pagos switches have no initializer and so start False, the same value the other
        ''' switches receive explicitly.
        ''' </summary>
        Private m_AutomaticSendToPrinterPagos As Boolean
        Private m_AutomaticSendToMailPagos As Boolean
        Private m_MessageToClient As String = ""
        Private m_SucursalPrefix As String = ""
        ''' <summary>
        ''' Defaults to File, which is member 0 of eInterfaseType.
        ''' </summary>
        Private m_InterfaseType As eInterfaseType = eInterfaseType.File
        ''' <summary>
        ''' This field and the next have no initializer, so both start at 0, which is None in
        ''' eImportProcess and in eFeedBackProcess.
        ''' </summary>
        Private m_ImportProcess As eImportProcess
        Private m_FeedBackProcess As eFeedBackProcess
        ''' <summary>
        ''' Starts at ASCII (1), not _Default (0), so an instance whose Encoding is never assigned
        ''' reports ASCII.
        ''' </summary>
        Private m_eEncodingType As eEncodingType = eEncodingType.ASCII
        Private m_AutoSaveClients As Boolean = False
        Private _AutoSaveProducts As Boolean = False
        Private _AutoPrintPreInvoice As Boolean
        Private _RfcCompany As String = ""
        ''' <summary>
        ''' The connection values start as "". Nothing here checks that server, user, password and
        ''' database names are set together.
        ''' </summary>
        Private _ServerDatabase As String = ""
        Private _UserDatabase As String = ""
        Private _PassDatabase As String = ""
        Private _FacturakDatabase As String = ""
        Private _SucursalDatabase As String = ""
        Private m_SavePrePago As Boolean = False 'Para determinar si al guardar facturas se guardan o aplican los PrePagos

        ''' <summary>
        ''' Column-name constants for filling this class from a row; Id reads num_doc. ModuleName,
        ''' ApplicationDirectory, SucursalPrefix, RfcCompany and the five database properties have
        ''' no constant here. Code ("Clave") has no matching property.
        ''' </summary>
        Public Class FieldName
            Public Const Id As String = "num_doc"
            Public Const Code As String = "Clave"
            Public Const InputDirectory As String = "DirEntrada"
            Public Const OutputDirectory As String = "DirSalida"
            Public Const TempDirectory As String = "DirTemporal"
            Public Const DefaultMail As String = "EmailDefault"
            Public Const ErrorMailAdmon As String = "ErrorMailAdmon"
            Public Const MessageToClient As String = "MensajeCliente"
            Public Const AutomaticSendToMailFactura As String = "CorreoEnvioAuto"
            Public Const AutomaticSendToMailNota As String = "CorreoEnvioNotaAuto"
            Public Const AutomaticSendToPrinterFactura As String = "ImpresionAuto"
            Public Const PrinterNameFacturas As String = "Impresora"
            ''' <summary>
            ''' PrinterAux is the column for the PrinterNameFacturasAux property; the constant name
            ''' and the property name differ.
            ''' </summary>
            Public Const PrinterAux As String = "ImpresoraAux"
            Public Const NumberOfCopiesFactura As String = "NumCopias"
            Public Const AutomaticSendToPrinterNota As String = "ImpresionAutoNC"
            Public Const PrinterNameNotas As String = "ImpresoraNC"
            Public Const NumberOfCopiesNotas As String = "NoCopiasNC"
            Public Const AutoStart As String = "AutoIniciar"
            Public Const InterfaseType As String = "InterfaseType"
            Public Const ImportProcess As String = "ImportProcess"
            Public Const FeedBackProcess As String = "FeedBackProcess"
            Public Const AutoSaveClients As String = "AutoSaveClients"
            Public Const AutoSaveProducts As String = "AutoSaveProducts"
            Public Const AutoPrintPreInvoice As String = "AutoPrintPreInvoice"
            Public Const Encoding As String = "Encoding"
            Public Const Attemps As String = "Attemps"
            Public Const AutomaticSendToPrinterPagos As String = "ImpresionAutoPagos"
            Public Const AutomaticSendToMailPagos As String = "CorreoEnvioPagosAuto"
            Public Const SavePrePago As String = "SavePrePago"
        End Class

        ''' <summary>
        ''' Each member carries an explicit integer, so converting an Integer to this type maps by
        ''' number, not by declaration order. An integer with no member still converts without error
        ''' but matches none of the names.
        ''' </summary>
        Public Enum eInterfaseType As Integer
            File = 0
            GenericSQL = 1
            Addsa = 2
            MultiEmpresa = 3
            SendAddenda = 4
        End Enum

        ''' <summary>
        ''' Numbers run from 0 to 29 without gaps. A new member should take an unused number,
        ''' because changing an existing number changes which member any already-held integer
        ''' converts to.
        ''' </summary>
        Public Enum eImportProcess As Integer
            None = 0
            SAPB1_To_Facturak = 1
            XMLBrisavanMerida_To_Facturak = 2
            IxlaRa_To_Facturak = 3
            GenericFiles_To_Facturak = 4
            DBFContpaqAdminPaq_To_Facturak = 5
            Tactica_To_Facturak = 6
            AccessBrarara_To_Facturak = 7
            XMLOperaQR_To_Facturak = 8
            CostaVerde_To_Facturak = 9
            XMLHotelPlayaDelCarmen_To_Facturak = 10
            GrupoForestal_To_Facturak = 11
            PDFFensaBex_To_Facturak = 12
            OasisHotels_To_Facturak = 13
            AcostaVerde2012_To_Facturak = 14
            PelriVia_To_Facturak = 15
            AlmacenDeDrogasSales_To_Facturak = 16
            XmlCFD_To_Facturak = 17
            XmlCFDI_To_Facturak = 18
            GenericStoreProcedure_To_Facturak = 19
            XMLOrthodontics_To_Facturak = 20
            PDFBrisavanMerida_To_Facturak = 21
            CasaBlanca_To_Facturak = 22
            GrupoVelbeRo_To_Facturak = 23
            BriroRel_To_Facturak = 24
            AlmacenDeDrogas_To_Facturak = 25
            Fenmeren_To_Facturak = 26
            VelrazoSAP_To_Facturak = 27
            Veldavik_To_Facturak = 28
            OasisCooler_To_Facturak = 29
        End Enum

        ''' <summary>
        ''' Runs from 0 to 6, with None at 0 matching the starting value of the uninitialized
        ''' m_FeedBackProcess.
        ''' </summary>
        Public Enum eFeedBackProcess As Integer
            None = 0
            Facturak_To_SAPB1 = 1
            Facturak_To_Fenrero = 2
            Facturak_To_CydeNix = 3
            Facturak_To_SimpleDirectory = 4
            Facturak_To_MsDynamicsGP = 5
            Facturak_To_VelrazoSAP = 6
        End Enum

        ''' <summary>
        ''' _Default is 0, but m_eEncodingType starts at ASCII, so _Default is held only after a
        ''' caller assigns it or converts a 0.
        ''' </summary>
        Public Enum eEncodingType As Integer
            _Default = 0
            ASCII = 1
            UTF7 = 2
            UTF8 = 3
        End Enum

#Region "    -   Propiedades"

        ''' <summary>
        ''' ModuleName and ApplicationDirectory start as "" and have no FieldName constant, so they
        ''' stay "" unless a caller assigns them directly.
        ''' </summary>
        Public Property ModuleName() As String
            Get
                Return m_moduleName
            End Get
            Set(ByVal value As String)
                m_moduleName = value
            End Set
        End Property

        Public Property Id() As Integer
            Get
                Return m_ID
            End Get
            Set(ByVal value As Integer)
                m_ID = value
            End Set
        End Property

        Public Property ApplicationDirectory() As String
            Get
                Return m_ApplicationDirectory
            End Get
            Set(ByVal value As String)
                m_ApplicationDirectory = value
            End Set
        End Property

        Public Property InputDirectory() As String
            Get
                Return m_InputDirectory
            End Get
            Set(ByVal value As String)
                m_InputDirectory = value
            End Set
        End Property

        Public Property OutputDirectory() As String
            Get
                Return m_OutputDirectory
            End Get
            Set(ByVal value As String)
                m_OutputDirectory = value
            End Set
        End Property

        Public Property TempDirectory() As String
            Get
                Return m_TempDirectory
            End Get
            Set(ByVal value As String)
                m_TempDirectory = value
            End Set
        End Property

        Public Property DefaultMail() As String
            Get
                Return m_DefaultMail
            End Get
            Set(ByVal value As String)
                m_DefaultMail = value
            End Set
        End Property

        Public Property ErrorMailAdmon() As String
            Get
                Return m_ErrorMailAdmon
            End Get
            Set(ByVal value As String)
                m_ErrorMailAdmon = value
            End Set
        End Property

        ''' <summary>
        ''' Any Integer is accepted, including 0 or a negative number; no lower bound is enforced
        ''' here.
        ''' </summary>
        Public Property NumberOfCopiesFactura() As Integer
            Get
                Return m_NumberOfCopiesFactura
            End Get
            Set(ByVal value As Integer)
                m_NumberOfCopiesFactura = value
            End Set
        End Property

        Public Property NumberOfCopiesNotas() As Integer
            Get
                Return m_NumberOfCopiesNotas
            End Get
            Set(ByVal value As Integer)
                m_NumberOfCopiesNotas = value
            End Set
        End Property

        ''' <summary>
        ''' The setter accepts any Integer without a range check. A value of 0 or less reaches
        ''' callers as is.
        ''' </summary>
        Public Property Attemps() As Integer
            Get
                Return m_Attemps
            End Get
            Set(ByVal value As Integer)
                m_Attemps = value
            End Set
        End Property

        Public Property PrinterNameFacturas() As String
            Get
                Return m_PrinterNameFacturas
            End Get
            Set(ByVal value As String)
                m_PrinterNameFacturas = value
            End Set
        End Property

        ''' <summary>
        ''' Returns Nothing on a fresh instance, since its backing field is the one string without
        ''' an initializer.
        ''' </summary>
        Public Property PrinterNameFacturasAux() As String
            Get
                Return m_PrinterNameFacturasAux
            End Get
            Set(ByVal value As String)
                m_PrinterNameFacturasAux = value
            End Set
        End Property

        Public Property PrinterNameNotas() As String
            Get
                Return m_PrinterNameNotas
            End Get
            Set(ByVal value As String)
                m_PrinterNameNotas = value
            End Set
        End Property

        Public Property AutomaticSendToPrinterFactura() As Boolean
            Get
                Return m_AutomaticSendToPrinterFactura
            End Get
            Set(ByVal value As Boolean)
                m_AutomaticSendToPrinterFactura = value
            End Set
        End Property

        Public Property AutomaticSendToPrinterNota() As Boolean
            Get
                Return m_AutomaticSendToPrinterNota
            End Get
            Set(ByVal value As Boolean)
                m_AutomaticSendToPrinterNota = value
            End Set
        End Property

        Public Property AutomaticSendToMailFactura() As Boolean
            Get
                Return m_AutomaticSendToMailFactura
            End Get
            Set(ByVal value As Boolean)
                m_AutomaticSendToMailFactura = value
            End Set
        End Property

        Public Property AutomaticSendToMailNota() As Boolean
            Get
                Return m_AutomaticSendToMailNota
            End Get
            Set(ByVal value As Boolean)
                m_AutomaticSendToMailNota = value
            End Set
        End Property

        Public Property AutoStart() As Boolean
            Get
                Return m_AutoStart
            End Get
            Set(ByVal value As Boolean)
                m_AutoStart = value
            End Set
        End Property

        Public Property MessageToClient() As String
            Get
                Return m_MessageToClient
            End Get
            Set(ByVal value As String)
                m_MessageToClient = value
            End Set
        End Property

        Public Property SucursalPrefix() As String
            Get
                Return m_SucursalPrefix
            End Get
            Set(ByVal value As String)
                m_SucursalPrefix = value
            End Set
        End Property

        Public Property AutoSaveClients() As Boolean
            Get
                Return m_AutoSaveClients
            End Get
            Set(ByVal value As Boolean)
                m_AutoSaveClients = value
            End Set
        End Property

        Public Property AutoSaveProducts() As Boolean
            Get
                Return _AutoSaveProducts
            End Get
            Set(ByVal value As Boolean)
                _AutoSaveProducts = value
            End Set
        End Property

        Public Property AutoPrintPreInvoice() As Boolean
            Get
                Return _AutoPrintPreInvoice
            End Get
            Set(ByVal value As Boolean)
                _AutoPrintPreInvoice = value
            End Set
        End Property

        ''' <summary>
        ''' Stores any eInterfaseType value, including an integer cast to the type that matches no
        ''' member.
        ''' </summary>
        Public Property InterfaseType() As eInterfaseType
            Get
                Return m_InterfaseType
            End Get
            Set(ByVal value As eInterfaseType)
                m_InterfaseType = value
            End Set
        End Property

        Public Property ImportProcess() As eImportProcess
            Get
                Return m_ImportProcess
            End Get
            Set(ByVal value As eImportProcess)
                m_ImportProcess = value
            End Set
        End Property

        Public Property FeedBackProcess() As eFeedBackProcess
            Get
                Return m_FeedBackProcess
            End Get
            Set(ByVal value As eFeedBackProcess)
                m_FeedBackProcess = value
            End Set
        End Property

        Public Property RfcCompany() As String
            Get
                Return _RfcCompany
            End Get
            Set(value As String)
                _RfcCompany = value
            End Set
        End Property

        Public Property ServerDatabase() As String
            Get
                Return _ServerDatabase
            End Get
            Set(value As String)
                _ServerDatabase = value
            End Set
        End Property

        Public Property UserDatabase() As String
            Get
                Return _UserDatabase
            End Get
            Set(value As String)
                _UserDatabase = value
            End Set
        End Property

        ''' <summary>
        ''' Returned exactly as stored; the class applies no transformation to the value.
        ''' </summary>
        Public Property PassDatabase() As String
            Get
                Return _PassDatabase
            End Get
            Set(value As String)
                _PassDatabase = value
            End Set
        End Property

        Public Property FacturakDatabase() As String
            Get
                Return _FacturakDatabase
            End Get
            Set(value As String)
                _FacturakDatabase = value
            End Set
        End Property

        Public Property SucursalDatabase() As String
            Get
                Return _SucursalDatabase
            End Get
            Set(value As String)
                _SucursalDatabase = value
            End Set
        End Property

        ''' <summary>
        ''' Holds only the enumeration code. Turning it into an actual text encoding is left to
        ''' callers.
        ''' </summary>
        Public Property Encoding() As eEncodingType
            Get
                Return m_eEncodingType
            End Get
            Set(ByVal value As eEncodingType)
                m_eEncodingType = value
            End Set
        End Property


        Public Property AutomaticSendToPrinterPagos() As Boolean
            Get
                Return m_AutomaticSendToPrinterPagos
            End Get
            Set(ByVal value As Boolean)
                m_AutomaticSendToPrinterPagos = value
            End Set
        End Property

        Public Property AutomaticSendToMailPagos() As Boolean
            Get
                Return m_AutomaticSendToMailPagos
            End Get
            Set(ByVal value As Boolean)
                m_AutomaticSendToMailPagos = value
            End Set
        End Property

        ''' <summary>
        ''' The property is spelled SavePrepago, while its column constant is FieldName.SavePrePago.
        ''' VB identifiers are case-insensitive, so both spellings compile.
        ''' </summary>
        Public Property SavePrepago() As Boolean
            Get
                Return m_SavePrePago
            End Get
            Set(ByVal value As Boolean)
                m_SavePrePago = value
            End Set
        End Property

#End Region

    End Class

End Namespace
