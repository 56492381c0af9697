' Holds one record of connection and routine settings as plain values. Each property reads and
' writes its own private field with no validation, conversion or defaulting. The nested FieldNames
' class supplies the column-name strings that callers use to move those values between this object
' and a data row. Nothing here ties one property to another, so callers decide which mix of
' server, database, port, package, function and procedure makes sense. No field has an
' initializer, so a new instance starts with every String as Nothing, both Integers at 0 and
' MultiEmpresa False.
Imports LORVAVEX.MINETRA.Sistema.Core

Namespace EntityObjects
    Public Class CLS_Conf_Import_SPInfo

#Region "    -   Field Names"
        ''' <summary>
        ''' Column-name constants. Code refers to the identifier, and the string is the column
        ''' actually read. Changing a string changes which column is looked up, while renaming an
        ''' identifier breaks callers at compile time.
        ''' </summary>
        Public Class FieldNames
            ''' <summary>
            ''' The property Id maps to the column named Num_Doc, not Id, so row lookups for Id must
            ''' go through this constant rather than the property name.
            ''' </summary>
            Public Const Id As String = "Num_Doc"
            Public Const Servidor As String = "Servidor"
            Public Const USR As String = "USR"
            Public Const Password As String = "Password"
            Public Const DataBase As String = "DataBase"
            Public Const Service_Name As String = "Service_Name"
            Public Const Puerto As String = "Puerto"
            Public Const Protocolo As String = "Protocolo"
            Public Const Origen As String = "Origen"
            Public Const Paquete As String = "Paquete"
            Public Const Funcion As String = "Funcion"
            Public Const Procedimiento As String = "Procedimiento"
            Public Const MultiEmpresa As String = "MultiEmpresa"
            Public Const Id_Proyecto As String = "Id_Proyecto"
            Public Const LicenciaM As String = "LicenciaM"
            ''' <summary>
            ''' The identifier here is TipoAccion, while the property below is TipoAcccion. Code
            ''' that pairs them by name must use each spelling exactly as written.
            ''' </summary>
            Public Const TipoAccion As String = "TipoAccion"
            Public Const TablaCancelaciones As String = "TablaCancelaciones"
        End Class

#End Region

#Region "    -   Variables privadas"

        Private _Id As Integer
        Private _Servidor As String
        Private _USR As String
        ''' <summary>
        ''' Stored exactly as assigned; the setter applies no transformation.
        ''' </summary>
        Private _Password As String
        Private _DataBase As String
        Private _Service_Name As String
        ''' <summary>
        ''' Held as text rather than a number, so whatever the source supplies is kept unchanged,
        ''' including an empty or non-numeric string.
        ''' </summary>
        Private _Puerto As String
        Private _Protocolo As String
        Private _Origen As String
        Private _Paquete As String
        Private _Funcion As String
        Private _Procedimiento As String
        ''' <summary>
        ''' Starts False on a new instance because it has no initializer.
        ''' </summary>
        Private _MultiEmpresa As Boolean
        Private _Id_Proyecto As Integer
        Private _LicenciaM As String
        Private _TipoAcccion As Integer
        Private _TablaCancelaciones As String

#End Region

#Region "    -   Propiedades públicas"

        Public Property Id() As Integer
            Get
                Return _Id
            End Get
            Set(ByVal value As Integer)
                _Id = value
            End Set
        End Property

        Public Property Servidor() As String
            Get
                Return _Servidor
            End Get
            Set(value As String)
                _Servidor = value
            End Set
        End Property

        Public Property USR() As String
            Get
                Return _USR
            End Get
            Set(value As String)
                _USR = value
            End Set
        End Property

        Public Property Password() As String
            Get
                Return _Password
            End Get
            Set(value As String)
                _Password = value
            End Set
        End Property

        Public Property DataBase() As String
            Get
                Return _DataBase
            End Get
            Set(value As String)
                _DataBase = value
            End Set
        End Property

        Public Property Service_Name() As String
            Get
                Return _Service_Name
            End Get
            Set(value As String)
                _Service_Name = value
            End Set
        End Property

        Public Property Puerto() As String
            Get
                Return _Puerto
            End Get
            Set(value As String)
                _Puerto = value
            End Set
        End Property

        Public Property Protocolo() As String
            Get
                Return _Protocolo
            End Get
            Set(value As String)
                _Protocolo = value
            End Set
        End Property

        Public Property Origen() As String
            Get
                Return _Origen
            End Get
            Set(value As String)
                _Origen = value
            End Set
        End Property

        Public Property Paquete() As String
            Get
                Return _Paquete
            End Get
            Set(value As String)
                _Paquete = value
            End Set
        End Property

        Public Property Funcion() As String
            Get
                Return _Funcion
            End Get
            Set(value As String)
                _Funcion = value
            End Set
        End Property

        Public Property Procedimiento() As String
            Get
                Return _Procedimiento
            End Get
            Set(value As String)
                _Procedimiento = value
            End Set
        End Property

        Public Property MultiEmpresa() As Boolean
            Get
                Return _MultiEmpresa
            End Get
            Set(value As Boolean)
                _MultiEmpresa = value
            End Set
        End Property

        Public Property Id_Proyecto() As Integer
            Get
                Return _Id_Proyecto
            End Get
            Set(value As Integer)
                _Id_Proyecto = value
            End Set
        End Property

        Public Property LicenciaM() As String
            Get
                Return _LicenciaM
            End Get
            Set(value As String)
                _LicenciaM = value
            End Set
        End Property

        ''' <summary>
        ''' A plain Integer with no enumeration behind it here, so any value is accepted, including
        ''' the 0 of a fresh instance.
        ''' </summary>
        Public Property TipoAcccion() As Integer
            Get
                Return _TipoAcccion
            End Get
            Set(value As Integer)
                _TipoAcccion = value
            End Set
        End Property

        Public Property TablaCancelaciones() As String
            Get
                Return _TablaCancelaciones
            End Get
            Set(value As String)
                _TablaCancelaciones = value
            End Set
        End Property
#End Region

    End Class
End Namespace
