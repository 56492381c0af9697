' Defines four record classes that only hold values through get/set properties, each with a nested
' FieldNames class of string constants, plus CLS_ConfigDIOT_Info, a settings object that is read
' from and written to an XML file. The settings object wraps one General instance, whose three
' values become attributes of a configGeneral child element. Deserialize and Serialize each build
' an XmlSerializer for CLS_ConfigDIOT_Info, so only that type can be saved or loaded. No record
' class validates or converts its values, so callers fill and read them directly.
Imports System.Xml.Serialization
Imports System.IO

Namespace EntityObjects.DIOT

    ''' <summary>
    ''' A plain value holder: every property reads and writes its backing field with no checks, so
    ''' Nothing strings and any Double are stored as given. It shares Id, Clave, Patente, Pedimento
    ''' and SeccionAduanera with the other three record classes here.
    ''' </summary>
    Public Class CLS_CasosPedimento_Info

#Region "Campos Privados"

        Private _Id As Integer
        Private _Clave As String
        Private _Patente As String
        Private _Pedimento As String
        Private _SeccionAduanera As String
        Private _ClaveCaso As String
        Private _IdentificadorCaso As String
        ''' <summary>
        ''' This is held as a Double, unlike the String members around it, so only numbers fit here
        ''' and 1 and 1.0 are the same value.
        ''' </summary>
        Private _TipoPedimento As Double
        Private _ComplementoCaso As String
        ''' <summary>
        ''' If it is never set, this keeps Date's default value (Date.MinValue), so a caller cannot
        ''' tell "not set" from that date without checking for it.
        ''' </summary>
        Private _FechaValidacionPagoR As Date


#End Region

#Region "Propiedades"
        Public Property Id As Integer
            Get
                Return Me._Id
            End Get
            Set(value As Integer)
                Me._Id = value
            End Set
        End Property

        Public Property Clave As String
            Get
                Return Me._Clave
            End Get
            Set(value As String)
                Me._Clave = value
            End Set
        End Property

        Public Property Patente As String
            Get
                Return Me._Patente
            End Get
            Set(value As String)
                Me._Patente = value
            End Set
        End Property

        Public Property Pedimento As String
            Get
                Return Me._Pedimento
            End Get
            Set(value As String)
                Me._Pedimento = value
            End Set
        End Property

        Public Property SeccionAduanera As String
            Get
                Return Me._SeccionAduanera
            End Get
            Set(value As String)
                Me._SeccionAduanera = value
            End Set
        End Property

        Public Property ClaveCaso As String
            Get
                Return Me._ClaveCaso
            End Get
            Set(value As String)
                Me._ClaveCaso = value
            End Set
        End Property

        Public Property IdentificadorCaso As String
            Get
                Return Me._IdentificadorCaso
            End Get
            Set(value As String)
                Me._IdentificadorCaso = value
            End Set
        End Property

        Public Property TipoPedimento As Double
            Get
                Return Me._TipoPedimento
            End Get
            Set(value As Double)
                Me._TipoPedimento = value
            End Set
        End Property

        Public Property ComplementoCaso As String
            Get
                Return Me._ComplementoCaso
            End Get
            Set(value As String)
                Me._ComplementoCaso = value
            End Set
        End Property

        Public Property FechaValidacionPagoR As Date
            Get
                Return Me._FechaValidacionPagoR
            End Get
            Set(value As Date)
                Me._FechaValidacionPagoR = value
            End Set
        End Property

#Region "Constantes"
        ''' <summary>
        ''' Holds a string name for each property. Every constant equals its property's name except
        ''' Id.
        ''' </summary>
        Public Class FieldNames
            ''' <summary>
            ''' Id maps to "Num_Doc", not "Id", so any code that matches values through these
            ''' constants finds the Id value under the name Num_Doc.
            ''' </summary>
            Public Const Id As String = "Num_Doc"
            Public Const Clave As String = "Clave"
            Public Const Patente As String = "Patente"
            Public Const Pedimento As String = "Pedimento"
            Public Const SeccionAduanera As String = "SeccionAduanera"
            Public Const ClaveCaso As String = "ClaveCaso"
            Public Const IdentificadorCaso As String = "IdentificadorCaso"
            Public Const TipoPedimento As String = "TipoPedimento"
            Public Const ComplementoCaso As String = "ComplementoCaso"
            Public Const FechaValidacionPagoR As String = "FechaValidacionPagoR"
        End Class
#End Region
#End Region


    End Class

    ''' <summary>
    ''' Pins the root element name. Renaming the class will not change it, and a file whose root has
    ''' another name fails to deserialize.
    ''' </summary>
    <XmlRoot("CLS_ConfigDIOT_Info")>
    Public Class CLS_ConfigDIOT_Info

#Region "Campos privados"
        Public Const FIleName = "ConfigurationDIOT<0>.xml"
        ''' <summary>
        ''' The constructor sets this field, so a new instance starts with a General object instead
        ''' of Nothing.
        ''' </summary>
        Private _configGeneral As General
#End Region

        ''' <summary>
        ''' XmlSerializer needs this public parameterless constructor and runs it before reading
        ''' elements. A file without a configGeneral element therefore still yields a default
        ''' General, with Nothing strings and useContaNET False.
        ''' </summary>
        Public Sub New()
            configGeneral = New General()
        End Sub

#Region "Propiedades"

        ''' <summary>
        ''' Maps this property to a child element named configGeneral. General's members are written
        ''' as attributes on that element.
        ''' </summary>
        <XmlElement("configGeneral")>
        Public Property configGeneral As General
            Get
                Return _configGeneral
            End Get
            Set(value As General)
                _configGeneral = value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Reads the whole file as text, then parses it into a new instance. The path must name an
        ''' existing, readable file whose root matches the XmlRoot name.
        ''' </summary>
        Public Shared Function Deserialize(path As String) As CLS_ConfigDIOT_Info
            Try
                Dim serializerConfig = New XmlSerializer(GetType(CLS_ConfigDIOT_Info))
                ' File.ReadAllText has already read and closed the file by this point, so the
                ' Using block disposes only the in-memory StringReader.
                Using stringReader As TextReader = New StringReader(File.ReadAllText(path))
                    Return DirectCast(serializerConfig.Deserialize(stringReader), CLS_ConfigDIOT_Info)
                End Using
            Catch e As Exception
                ' Any failure (missing file, access error or malformed XML) becomes a plain
                ' Exception that carries only the original message text and no inner exception, so
                ' callers cannot catch it by its original type.
                Throw New Exception($"Deserialize: {e.Message}")
            End Try
        End Function

        ''' <summary>
        ''' Writes configInfo as XML to path. configInfo is typed Object, but the serializer is
        ''' built for CLS_ConfigDIOT_Info and rejects any other type. The method returns True on
        ''' success and throws on failure, so it never returns False.
        ''' </summary>
        Public Shared Function Serialize(path As String, configInfo As Object) As Boolean
            Try
                Dim serializer As XmlSerializer = New XmlSerializer(GetType(CLS_ConfigDIOT_Info))
                Dim stream As Stream
                ' File.Create creates the file or truncates an existing one, so the earlier
                ' contents at path are lost even if the serialization that follows fails.
                stream = File.Create(path)
                ' The inner Finally closes the stream whether or not serialization throws, so a
                ' failed write does not leave the file handle open.
                Try
                    serializer.Serialize(stream, configInfo)
                Finally
                    stream.Close()
                End Try
                Return True
            Catch e As Exception
                ' Failures are rethrown as a plain Exception with the original message and no
                ' inner exception, as in Deserialize.
                Throw New Exception($"Deserialize: {e.Message}")
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Settings stored as attributes of the configGeneral element. A string property that is
    ''' Nothing is left out of the XML, and a missing attribute leaves it Nothing when the file is
    ''' read.
    ''' </summary>
    Public Class General
#Region "Campos privados"

        Private _OriginCFDI As String
        Private _OriginCuentas As String
        Private _useContaNET As Boolean


#End Region

#Region "Propiedades Encapsuladas"

        <XmlAttribute("OriginCFDI")>
        Public Property OriginCFDI As String
            Get
                Return _OriginCFDI
            End Get
            Set(value As String)
                _OriginCFDI = value
            End Set
        End Property

        <XmlAttribute("OriginCuentas")>
        Public Property OriginCuentas As String
            Get
                Return _OriginCuentas
            End Get
            Set(value As String)
                _OriginCuentas = value
            End Set
        End Property

        ''' <summary>
        ''' Written as "true" or "false". When reading, text that is not a valid XML boolean makes
        ''' deserialization fail, and a missing attribute leaves the value False.
        ''' </summary>
        <XmlAttribute("useContaNET")>
        Public Property useContaNET As Boolean
            Get
                Return _useContaNET
            End Get
            Set(value As Boolean)
                _useContaNET = value
            End Set
        End Property
#End Region
    End Class

    ''' <summary>
    ''' Has the same value-holder shape as CLS_CasosPedimento_Info, with NumContenedor,
    ''' TipoContenedor and FechaPagoReal in place of that class's own members.
    ''' </summary>
    Public Class CLS_Contenedores_Info

#Region "Campos Privados"

        Private _Id As Integer
        Private _Clave As String
        Private _Patente As String
        Private _Pedimento As String
        Private _SeccionAduanera As String
        Private _NumContenedor As String
        ''' <summary>
        ''' A Double like TipoPedimento elsewhere, so only numeric values can be held here.
        ''' </summary>
        Private _TipoContenedor As Double
        ''' <summary>
        ''' Stays Date.MinValue until a caller sets it.
        ''' </summary>
        Private _FechaPagoReal As Date


#End Region

#Region "Propiedades"
        Public Property Id As Integer
            Get
                Return Me._Id
            End Get
            Set(value As Integer)
                Me._Id = value
            End Set
        End Property

        Public Property Clave As String
            Get
                Return Me._Clave
            End Get
            Set(value As String)
                Me._Clave = value
            End Set
        End Property

        Public Property Patente As String
            Get
                Return Me._Patente
            End Get
            Set(value As String)
                Me._Patente = value
            End Set
        End Property

        Public Property Pedimento As String
            Get
                Return Me._Pedimento
            End Get
            Set(value As String)
                Me._Pedimento = value
            End Set
        End Property

        Public Property SeccionAduanera As String
            Get
                Return Me._SeccionAduanera
            End Get
            Set(value As String)
                Me._SeccionAduanera = value
            End Set
        End Property

        Public Property NumContenedor As String
            Get
                Return Me._NumContenedor
            End Get
            Set(value As String)
                Me._NumContenedor = value
            End Set
        End Property

        Public Property TipoContenedor As Double
            Get
                Return Me._TipoContenedor
            End Get
            Set(value As Double)
                Me._TipoContenedor = value
            End Set
        End Property

        Public Property FechaPagoReal As Date
            Get
                Return Me._FechaPagoReal
            End Get
            Set(value As Date)
                Me._FechaPagoReal = value
            End Set
        End Property

#Region "Constantes"
        Public Class FieldNames
            ''' <summary>
            ''' Id's name is Num_Doc here as well. The three members specific to this class match
            ''' their property names.
            ''' </summary>
            Public Const Id As String = "Num_Doc"
            Public Const Clave As String = "Clave"
            Public Const Patente As String = "Patente"
            Public Const Pedimento As String = "Pedimento"
            Public Const SeccionAduanera As String = "SeccionAduanera"
            Public Const NumContenedor As String = "NumContenedor"
            Public Const TipoContenedor As String = "TipoContenedor"
            Public Const FechaPagoReal As String = "FechaPagoReal"
        End Class
#End Region
#End Region

    End Class

    ''' <summary>
    ''' Adds Fraccion, SecuenciaFraccion, ClaveContribucion, FormaPago and ImportePago to the five
    ''' shared members. Every numeric member is a Double.
    ''' </summary>
    Public Class CLS_ContribucionesNivelPartida_Info

#Region "Campos Privados"

        Private _Id As Integer
        Private _Clave As String
        Private _Patente As String
        Private _Pedimento As String
        Private _SeccionAduanera As String
        Private _Fraccion As String
        Private _SecuenciaFraccion As Double
        Private _ClaveContribucion As Double
        Private _FormaPago As Double
        ''' <summary>
        ''' A Double, not a Decimal, so sums can carry binary rounding: 0.1 + 0.2 gives
        ''' 0.30000000000000004. Round before comparing or displaying amounts.
        ''' </summary>
        Private _ImportePago As Double
        Private _FechaPagoReal As Date


#End Region

#Region "Propiedades"
        Public Property Id As Integer
            Get
                Return Me._Id
            End Get
            Set(value As Integer)
                Me._Id = value
            End Set
        End Property

        Public Property Clave As String
            Get
                Return Me._Clave
            End Get
            Set(value As String)
                Me._Clave = value
            End Set
        End Property

        Public Property Patente As String
            Get
                Return Me._Patente
            End Get
            Set(value As String)
                Me._Patente = value
            End Set
        End Property

        Public Property Pedimento As String
            Get
                Return Me._Pedimento
            End Get
            Set(value As String)
                Me._Pedimento = value
            End Set
        End Property

        Public Property SeccionAduanera As String
            Get
                Return Me._SeccionAduanera
            End Get
            Set(value As String)
                Me._SeccionAduanera = value
            End Set
        End Property

        Public Property Fraccion As String
            Get
                Return Me._Fraccion
            End Get
            Set(value As String)
                Me._Fraccion = value
            End Set
        End Property

        Public Property SecuenciaFraccion As Double
            Get
                Return Me._SecuenciaFraccion
            End Get
            Set(value As Double)
                Me._SecuenciaFraccion = value
            End Set
        End Property

        Public Property ClaveContribucion As Double
            Get
                Return Me._ClaveContribucion
            End Get
            Set(value As Double)
                Me._ClaveContribucion = value
            End Set
        End Property

        Public Property FormaPago As Double
            Get
                Return Me._FormaPago
            End Get
            Set(value As Double)
                Me._FormaPago = value
            End Set
        End Property

        Public Property ImportePago As Double
            Get
                Return Me._ImportePago
            End Get
            Set(value As Double)
                Me._ImportePago = value
            End Set
        End Property

        Public Property FechaPagoReal As Date
            Get
                Return Me._FechaPagoReal
            End Get
            Set(value As Date)
                Me._FechaPagoReal = value
            End Set
        End Property

#Region "Constantes"
        Public Class FieldNames
            Public Const Id As String = "Num_Doc"
            Public Const Clave As String = "Clave"
            Public Const Patente As String = "Patente"
            Public Const Pedimento As String = "Pedimento"
            Public Const SeccionAduanera As String = "SeccionAduanera"
            Public Const Fraccion As String = "Fraccion"
            Public Const SecuenciaFraccion As String = "SecuenciaFraccion"
            Public Const ClaveContribucion As String = "ClaveContribucion"
            Public Const FormaPago As String = "FormaPago"
            Public Const ImportePago As String = "ImportePago"
            Public Const FechaPagoReal As String = "FechaPagoReal"
        End Class
#End Region
#End Region

    End Class

    ''' <summary>
    ''' Carries the five shared members plus ClaveContribucion, FormaPago, ImportePago and
    ''' TipoPedimento. Unlike CLS_ContribucionesNivelPartida_Info, it has no Fraccion or
    ''' SecuenciaFraccion.
    ''' </summary>
    Public Class CLS_ContribucionesPedimento_Info

#Region "Campos Privados"

        Private _Id As Integer
        Private _Clave As String
        Private _Patente As String
        Private _Pedimento As String
        Private _SeccionAduanera As String
        Private _ClaveContribucion As Double
        Private _FormaPago As Double
        ''' <summary>
        ''' Has the same Double rounding behavior as ImportePago in
        ''' CLS_ContribucionesNivelPartida_Info.
        ''' </summary>
        Private _ImportePago As Double
        Private _TipoPedimento As Double
        Private _FechaPagoReal As Date


#End Region

#Region "Propiedades"
        Public Property Id As Integer
            Get
                Return Me._Id
            End Get
            Set(value As Integer)
                Me._Id = value
            End Set
        End Property

        Public Property Clave As String
            Get
                Return Me._Clave
            End Get
            Set(value As String)
                Me._Clave = value
            End Set
        End Property

        Public Property Patente As String
            Get
                Return Me._Patente
            End Get
            Set(value As String)
                Me._Patente = value
            End Set
        End Property

        Public Property Pedimento As String
            Get
                Return Me._Pedimento
            End Get
            Set(value As String)
                Me._Pedimento = value
            End Set
        End Property

        Public Property SeccionAduanera As String
            Get
                Return Me._SeccionAduanera
            End Get
            Set(value As String)
                Me._SeccionAduanera = value
            End Set
        End Property

        Public Property ClaveContribucion As Double
            Get
                Return Me._ClaveContribucion
            End Get
            Set(value As Double)
                Me._ClaveContribucion = value
            End Set
        End Property

        Public Property FormaPago As Double
            Get
                Return Me._FormaPago
            End Get
            Set(value As Double)
                Me._FormaPago = value
            End Set
        End Property

        Public Property ImportePago As Double
            Get
                Return Me._ImportePago
            End Get
            Set(value As Double)
                Me._ImportePago = value
            End Set
        End Property

        Public Property TipoPedimento As Double
            Get
                Return Me._TipoPedimento
            End Get
            Set(value As Double)
                Me._TipoPedimento = value
            End Set
        End Property

        Public Property FechaPagoReal As Date
            Get
                Return Me._FechaPagoReal
            End Get
            Set(value As Date)
                Me._FechaPagoReal = value
            End Set
        End Property

#Region "Constantes"
        Public Class FieldNames
            ''' <summary>
            ''' Id's name is Num_Doc, matching the other three FieldNames classes.
            ''' </summary>
            Public Const Id As String = "Num_Doc"
            Public Const Clave As String = "Clave"
            Public Const Patente As String = "Patente"
            Public Const Pedimento As String = "Pedimento"
            Public Const SeccionAduanera As String = "SeccionAduanera"
            Public Const ClaveContribucion As String = "ClaveContribucion"
            Public Const FormaPago As String = "FormaPago"
            Public Const ImportePago As String = "ImportePago"
            Public Const TipoPedimento As String = "TipoPedimento"
            Public Const FechaPagoReal As String = "FechaPagoReal"
        End Class
#End Region
#End Region

    End Class

End Namespace
