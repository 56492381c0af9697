' Stands in for the host's console: reads the stand-in's config from the current directory and starts the module's CLS_Execute.ExecuteOption.
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core
Imports LORVAVEX.PROCNASA.[GLOBAL]

Module HostConsole
    Private Const Usage As String = "usage: HostConsole ID LOGIN PASSWORD OPTION [EXTRAS...] | HostConsole --add-user LOGIN PASSWORD NAME..." &
        " | HostConsole --install LOGIN PASSWORD | HostConsole --add-record BOOK FIELD=VALUE... (reads LORVAVEX.config in the current directory)"

    Function Main(Args As String()) As Integer
        Try
            Dim Path As String = IO.Directory.GetCurrentDirectory
            CONFIG = New CLS_Config99("LORVAVEX", Path)
            CONFIG.Read()
            If Args.Length >= 4 AndAlso Args(0) = "--add-user" Then
                LORVAVEX.PROCNASA.Classes.CLS_USUARIO.AddUsuario_(Args(1), Args(2), String.Join(" ", Args.Skip(3)))
                Console.WriteLine($"User {Args(1)} saved.")
                Return 0
            End If
            If Args.Length >= 3 AndAlso Args(0) = "--add-record" Then
                ' The host's book entry screen: one header record, its new NUM_DOC printed.
                Dim Fields = Args.Skip(2).Select(Function(a) New LORVAVEX.MINETRA.CoreFoundation.Common.DataLayer.CLS_FieldValues(a.Split("="c)(0), a.Substring(a.IndexOf("="c) + 1))).ToList
                Console.WriteLine(LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer.Functions.InsertinBook(Args(1), Fields))
                Return 0
            End If
            If Args.Length = 3 AndAlso Args(0) = "--install" Then
                If Not LORVAVEX.PROCNASA.Classes.CLS_USUARIO.ExistUsuario_(Args(1), Args(2)) Then Console.Error.WriteLine("Usuario o contraseña incorrectos.") : Return 1
                gUsuario = LORVAVEX.PROCNASA.Classes.CLS_USUARIO.GetUsuaurioByLogin_(Args(1))
                CONFIG.CONN_STRING_SIST = CONFIG.EstuderConnectionString : CONFIG.CONN_STRING_PASS = CONFIG.PassConnectionString : CONFIG.CONN_STRING_BOOK = CONFIG.SystemConnectionString
                Dim Result = New BusinessLayer.CLS_Guardata().ExecuteAssemblyBookStructure()
                Console.WriteLine($"Install: {Result}")
                Return If(Result = 1, 0, 1)
            End If
            If Args.Length < 2 OrElse Args(0).StartsWith("--") Then Console.Error.WriteLine(Usage) : Return 1
            Dim Response = New Classes.CLS_Execute().ExecuteOption(Args(0), String.Join(" ", Args.Skip(1)), Path)
            Console.WriteLine($"OK: {Response.OK}")
            Console.WriteLine($"Description: {Response.Description}")
            Return If(Response.OK, 0, 1)
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function
End Module
