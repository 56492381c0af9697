' Stands in for the host's menu-option catalogue (MINETRA CoreFoundation.Estuder): the option kinds the module names.
Namespace LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
    Public Class CLS_OptionTypeInfo
        Public Enum eMinetraElement
            CommandButton = 1
            Comprobantes = 2
            DashboardsRegimen = 3
            Minetra_Process = 4
            Responsiva = 5
        End Enum

        Public Enum eOptionTypeName
            MinetraNewOptionType = 1
        End Enum
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
    ''' <summary>The host's client configuration: the mail account the module's notices go through.</summary>
    Public Class CLS_EstuderConfigurationInfo
        Public Property SmtpServer As String
        Public Property SmtpPort As Integer
        Public Property SmtpLogin As String
        Public Property SmtpPass As String
        Public Property SmtpSSL As Boolean
        Public Property AdministratorEmail As String
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer
    ''' <summary>Reads the client configuration from the stand-in's config file (keys SmtpServer, SmtpPort, SmtpLogin, SmtpPass, SmtpSSL, AdministratorEmail).</summary>
    Public Class CLS_ClientConfiguration
        Public Function GetConfig() As EntityObjects.CLS_EstuderConfigurationInfo
            Dim s As Dictionary(Of String, String) = PROCNASA.GLOBAL.CONFIG.Settings
            Dim v = Function(k As String) If(s.ContainsKey(k), s(k), "")
            Return New EntityObjects.CLS_EstuderConfigurationInfo With {.SmtpServer = v("SmtpServer"), .SmtpPort = Val(v("SmtpPort")),
                .SmtpLogin = v("SmtpLogin"), .SmtpPass = v("SmtpPass"), .SmtpSSL = v("SmtpSSL").ToLower = "true", .AdministratorEmail = v("AdministratorEmail")}
        End Function
    End Class
End Namespace
