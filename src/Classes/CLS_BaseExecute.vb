' Runs one requested option for a console-style caller and reports the outcome in a response
' object instead of throwing. ExecuteOption records the id and path and calls VerifyParameters.
' VerifyParameters splits the argument string, loads configuration, logs the user in and returns
' the option key. MenuOptions, which a derived class overrides, then dispatches on that key.
' Configuration must load before login because Login checks the connection string read into the
' shared CONFIG. Any exception along the way becomes a response with OK False and the prefixed
' message.
Imports System.IO
Imports System.Reflection
Imports LORVAVEX.PROCNASA.BusinessLayer
Imports LORVAVEX.PROCNASA.[GLOBAL]

Namespace Classes
    Public Class CLS_BaseExecute

#Region " Propiedades "
        ''' <summary>
        ''' Receives the tokens that follow the option key so derived classes can read their own
        ''' extra values; for example, "user pw GAV 5" leaves ["5"].
        ''' </summary>
        Protected ParameterList As New List(Of String)

        Private m_Id As String
        Private m_ExecutionPath As String
        Private m_Response As CLS_ServerZeroClient.Response

        Protected ReadOnly Property Id As String
            Get
                Return m_Id
            End Get
        End Property

        Protected ReadOnly Property ExecutionPath As String
            Get
                Return m_ExecutionPath
            End Get
        End Property

        ''' <summary>
        ''' Derived classes override this; LoadConfig copies it into SateliteProductName and
        ''' CLAVE_SISTEMA.
        ''' </summary>
        Protected Overridable ReadOnly Property ProductName As String
            Get
                Return "Minetra"
            End Get
        End Property

        Protected Overridable ReadOnly Property FileSysName As String
            Get
                Return "LORVAVEX"
            End Get
        End Property

        Protected ReadOnly Property [Response] As CLS_ServerZeroClient.Response
            Get
                Return m_Response
            End Get
        End Property
#End Region

#Region " Methods "
#Region "Prepare execution"
        ''' <summary>
        ''' Tokens are positional: 0 is the login, 1 the password, 2 the option and 3 onward extra
        ''' parameters. Splitting on single spaces means two adjacent spaces produce an empty token
        ''' and shift the rest. One token fails with the credentials message; exactly two fail with
        ''' the missing-option message.
        ''' </summary>
        Private Function VerifyParameters(Args As String, Path As String) As String
            Dim Splitter() As String
            Dim OptionKey As String

            Try
                If String.IsNullOrWhiteSpace(Args) Then Throw New Exception("No se recibieron los parámetros necesarios")

                Splitter = Args.Split(" "c)

                If Splitter Is Nothing OrElse Splitter.Length < 2 Then Throw New Exception("No se recibieron las credenciales del usuario.")
                If Splitter Is Nothing OrElse Splitter.Length < 3 Then Throw New Exception("No se recibió la opción a ejecutar.")

                If ParameterList Is Nothing Then ParameterList = New List(Of String)

                For i As Integer = 3 To Splitter.Length - 1
                    ParameterList.Add(Splitter(i))
                Next

                ' LoadConfig has to run before Login, which uses CONFIG.SystemConnectionString.
                LoadConfig(Path)
                Login(Splitter(0), Splitter(1))

                ' Upper-casing and trimming lets "gav" match "GAV" in MenuOptions.
                OptionKey = Splitter(2).ToUpper.Trim
            Catch ex As Exception
                Throw New Exception($"VerifyParameters: {ex.Message}")
            End Try

            Return OptionKey
        End Function

        ''' <summary>
        ''' The configuration file is read only when CONFIG is Nothing or has no system connection
        ''' string, so later calls in the same process reuse it; product name and version are set on
        ''' every call. A blank path uses the constructor that takes no path.
        ''' </summary>
        Private Sub LoadConfig(Path As String)
            Try
                SateliteProductName = ProductName
                SateliteProductVersion = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly.Location).FileVersion

                If CONFIG Is Nothing OrElse String.IsNullOrEmpty(CONFIG.SystemConnectionString) Then
                    'Leer el archivo de configuracion que solicita la consola
                    If String.IsNullOrWhiteSpace(Path) Then
                        CONFIG = New CLS_Config99(FileSysName)
                    Else
                        CONFIG = New CLS_Config99(FileSysName, Path)
                    End If

                    CONFIG.Read()

                    'Asignar las cadenas de conexión adicionales
                    With CONFIG
                        ' After Read, the additional connection fields are copied from the values
                        ' just loaded.
                        .CONN_STRING_SIST = .EstuderConnectionString
                        .CONN_STRING_PASS = .PassConnectionString
                        .CONN_STRING_BOOK = .SystemConnectionString
                        .CLAVE_SISTEMA = SateliteProductName
                    End With
                End If
            Catch ex As Exception
                Throw New Exception($"LoadConfig: {ex.Message}")
            End Try
        End Sub

        Private Sub Login(Login As String, Password As String)
            Try
                'Primero verificar la conexiónse tablas SIST
                If Not PROCNASA.DataAccess.SqlHelper.VerifyDatabaseConnection(CONFIG.SystemConnectionString) Then
                    Throw New Exception("No fue posible conectarse a la base de datos.")
                End If

                'Segundo, el login y password
                If String.IsNullOrWhiteSpace(Login) OrElse String.IsNullOrEmpty(Password) Then
                    Throw New Exception("No se recibieron las credenciales del usuario.")
                End If

                ' On success, the global gUsuario holds the logged-in user for the rest of the
                ' run.
                If PROCNASA.Classes.CLS_USUARIO.ExistUsuario_(Login, Password) Then
                    gUsuario = PROCNASA.Classes.CLS_USUARIO.GetUsuaurioByLogin_(Login)
                Else
                    Throw New Exception("El usuario especificado no existe, favor de verificar los datos.")
                End If
            Catch ex As Exception
                Throw New Exception($"Login: {ex.Message}")
            End Try
        End Sub
#End Region

        Public Function ExecuteOption(Id As String, Args As String, Path As String) As CLS_ServerZeroClient.Response
            Dim OptionKey As String

            ' The response exists before anything can fail, so MenuOptions overrides can set OK
            ' and Description through Response.
            m_Response = New CLS_ServerZeroClient.Response
            Try
                m_Id = Id
                m_ExecutionPath = Path

                OptionKey = VerifyParameters(Args, Path)

                MenuOptions(OptionKey)
            Catch ex As Exception
                ' The message carries each method prefix, for example "VerifyParameters: Login: El
                ' usuario especificado no existe, favor de verificar los datos.".
                If m_Response Is Nothing Then m_Response = New CLS_ServerZeroClient.Response
                m_Response.OK = False
                m_Response.Description = ex.Message
            Finally
                If m_Response Is Nothing Then
                    m_Response = New CLS_ServerZeroClient.Response
                    m_Response.OK = False
                    m_Response.Description = "Error no especificado."
                End If
            End Try

            Return m_Response
        End Function

        ''' <summary>
        ''' The base version throws, and ExecuteOption reports that as a failed response; derived
        ''' classes override it.
        ''' </summary>
        Protected Overridable Sub MenuOptions(OptionKey As String)
            Throw New NotImplementedException("No se ha implementado el menú de opciones")
        End Sub
#End Region
    End Class
End Namespace
