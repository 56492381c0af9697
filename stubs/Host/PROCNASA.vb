' Stands in for the host's users (PROCNASA.Classes.CLS_USUARIO, users table host_usuarios) and its server client response (CLS_ServerZeroClient).
Imports System.Security.Cryptography
Imports LORVAVEX.PROCNASA.DataAccess

Namespace LORVAVEX.PROCNASA.Classes

    Partial Public Class CLS_USUARIO
        Private Const Iterations As Integer = 10000

        ''' <summary>True when the login exists and the password matches its stored hash.</summary>
        Public Shared Function ExistUsuario_(Login As String, Password As String) As Boolean
            Dim dt As DataTable = Query(Nothing, "SELECT passhash FROM host_usuarios WHERE login = @login", "@login", Login)
            If dt.Rows.Count = 0 Then Return False
            Dim parts() As String = dt.Rows(0)("passhash").ToString.Split(":"c)
            Return HashOf(Password, Convert.FromBase64String(parts(0))) = parts(1)
        End Function

        ''' <summary>The user of the login, or Nothing.</summary>
        Public Shared Function GetUsuaurioByLogin_(Login As String) As CLS_USUARIO
            Dim dt As DataTable = Query(Nothing, "SELECT id, login, nombre, iniciales FROM host_usuarios WHERE login = @login", "@login", Login)
            If dt.Rows.Count = 0 Then Return Nothing
            Dim r As DataRow = dt.Rows(0)
            Return New CLS_USUARIO With {.ID = CInt(r("id")), .Login = r("login").ToString, .Nombre = r("nombre").ToString, .Iniciales = r("iniciales").ToString}
        End Function

        ''' <summary>Adds a user (or sets its password and name) for the host console; only a salted hash of the password is kept.</summary>
        Public Shared Sub AddUsuario_(Login As String, Password As String, Nombre As String)
            Dim salt(15) As Byte
            Using rng As New RNGCryptoServiceProvider : rng.GetBytes(salt) : End Using
            Query(Nothing, "INSERT INTO host_usuarios (login, nombre, iniciales, passhash) VALUES (@login, @nombre, @login, @hash)
 ON CONFLICT (login) DO UPDATE SET nombre = excluded.nombre, passhash = excluded.passhash",
                  "@login", Login, "@nombre", Nombre, "@hash", Convert.ToBase64String(salt) & ":" & HashOf(Password, salt))
        End Sub

        Private Shared Function HashOf(Password As String, Salt As Byte()) As String
            Using kdf As New Rfc2898DeriveBytes(Password, Salt, Iterations, HashAlgorithmName.SHA256)
                Return Convert.ToBase64String(kdf.GetBytes(32))
            End Using
        End Function
    End Class

End Namespace

Namespace LORVAVEX.PROCNASA.BusinessLayer

    ''' <summary>The host's client of its task server; the module uses only its Response.</summary>
    Public Class CLS_ServerZeroClient
        ''' <summary>The answer of one option run.</summary>
        Public Class Response
            Public Property OK As Boolean
            Public Property Description As String
        End Class
    End Class

End Namespace
