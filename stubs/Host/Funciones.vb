' Stands in for the host's general helpers (PROCNASA.Funciones, CLS_FileAccess, CLS_AlphaNumericCodes).
Namespace LORVAVEX.PROCNASA
    Public Module Funciones
        ''' <summary>Doubles single quotes so the text stays inside a SQL literal.</summary>
        Public Function sqlEscape(Value As String) As String
            Return If(Value, "").Replace("'", "''")
        End Function

        ''' <summary>Cuts Value to Length characters, ending it with Suffix when it was cut.</summary>
        Public Function StringLimit(Value As String, Length As Integer, Optional Suffix As String = "") As String
            If Value Is Nothing OrElse Value.Length <= Length Then Return Value
            Return Value.Substring(0, Math.Max(0, Length - Suffix.Length)) & Suffix
        End Function

        Public Function IsBase64String(Value As String) As Boolean
            If String.IsNullOrWhiteSpace(Value) OrElse Value.Trim.Length Mod 4 <> 0 Then Return False
            Try
                Convert.FromBase64String(Value.Trim)
                Return True
            Catch ex As FormatException
                Return False
            End Try
        End Function
    End Module
End Namespace

Namespace LORVAVEX.PROCNASA.BusinessLayer
    Public Class CLS_FileAccess
        Public Shared Sub WriteFile(FullPath As String, Data As Byte())
            IO.File.WriteAllBytes(FullPath, Data)
        End Sub

        Public Shared Sub WriteTextFile(FullPath As String, Text As String)
            Dim folder As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(FullPath))
            IO.Directory.CreateDirectory(folder)
            IO.File.WriteAllText(FullPath, Text)
        End Sub
    End Class

    ''' <summary>Template field letters: A..Z, then AA, AB ... as spreadsheet columns.</summary>
    Public Class CLS_AlphaNumericCodes
        Public Shared Function GetNextLetter(Letter As String) As String
            Dim n As Integer = 0
            For Each c As Char In Letter.ToUpperInvariant
                n = n * 26 + (AscW(c) - 64)
            Next
            n += 1
            Dim s As String = ""
            While n > 0
                s = ChrW(65 + (n - 1) Mod 26) & s
                n = (n - 1) \ 26
            End While
            Return s
        End Function
    End Class
End Namespace
