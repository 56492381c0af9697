' Stands in for the host's globals (PROCNASA.GLOBAL and its older name EVRERA.GLOBAL): configuration, current user, product.
Imports System.IO

Namespace LORVAVEX.PROCNASA.[GLOBAL]

    ''' <summary>Host-wide state the module reads.</summary>
    Public Module MOD_Global
        Public CONFIG As CLS_Config99
        Public gUsuario As Classes.CLS_USUARIO
        Public SateliteProductName As String
        Public SateliteProductVersion As String

        ''' <summary>The books' connection string, as CONFIG holds it.</summary>
        Public ReadOnly Property CONN_STRING_BOOK As String
            Get
                Return CONFIG?.CONN_STRING_BOOK
            End Get
        End Property
    End Module

    ''' <summary>The host's configuration, read from key=value lines in FileSysName.config.</summary>
    Public Class CLS_Config99
        Private ReadOnly m_File As String

        Public Property SystemConnectionString As String
        Public Property EstuderConnectionString As String
        Public Property PassConnectionString As String
        Public Property CONN_STRING_SIST As String
        Public Property CONN_STRING_PASS As String
        Public Property CONN_STRING_BOOK As String
        Public Property CLAVE_SISTEMA As String
        Public Property ProjectCode As String
        ''' <summary>Always empty on the stand-in: the licence-gated parts stay off.</summary>
        Public Property CONN_STRING_LICENSE As String = ""
        ''' <summary>Every key=value line read, for the other host settings (mail, client configuration).</summary>
        Public ReadOnly Property Settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(FileSysName As String, Optional Path As String = Nothing)
            m_File = IO.Path.Combine(If(String.IsNullOrWhiteSpace(Path), Directory.GetCurrentDirectory, Path), FileSysName & ".config")
        End Sub

        ''' <summary>Reads SystemConnectionString, EstuderConnectionString, PassConnectionString and ProjectCode.</summary>
        Public Sub Read()
            Settings.Clear()
            For Each sLine As String In File.ReadAllLines(m_File)
                Dim i As Integer = sLine.IndexOf("="c)
                If i < 1 OrElse sLine.TrimStart.StartsWith("#") Then Continue For
                Dim sValue As String = sLine.Substring(i + 1).Trim
                Settings(sLine.Substring(0, i).Trim) = sValue
                Select Case sLine.Substring(0, i).Trim.ToLowerInvariant
                    Case "systemconnectionstring" : SystemConnectionString = sValue
                    Case "estuderconnectionstring" : EstuderConnectionString = sValue
                    Case "passconnectionstring" : PassConnectionString = sValue
                    Case "projectcode" : ProjectCode = sValue
                End Select
            Next
        End Sub
    End Class

End Namespace

Namespace LORVAVEX.PROCNASA.Classes

    ''' <summary>The host's user record (the fields the module reads).</summary>
    Public Class CLS_USUARIO
        Public Property ID As Integer
        Public Property Login As String
        Public Property Iniciales As String
        Public Property Nombre As String
    End Class

End Namespace

Namespace LORVAVEX.EVRERA.[GLOBAL]

    ''' <summary>The older name of the host's globals: the same objects.</summary>
    Public Module MOD_Global
        Public ReadOnly Property CONFIG As PROCNASA.GLOBAL.CLS_Config99
            Get
                Return PROCNASA.GLOBAL.CONFIG
            End Get
        End Property

        Public ReadOnly Property gUsuario As PROCNASA.Classes.CLS_USUARIO
            Get
                Return PROCNASA.GLOBAL.gUsuario
            End Get
        End Property
    End Module

End Namespace
