' Stands in for the host's console: reads the stand-in's config from the current directory and starts the module's CLS_Execute.ExecuteOption.
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core
Imports LORVAVEX.PROCNASA.[GLOBAL]

Module HostConsole
    Private Const Usage As String = "usage: HostConsole ID LOGIN PASSWORD OPTION [EXTRAS...] | HostConsole --add-user LOGIN PASSWORD NAME..." &
        " | HostConsole --install (reads LORVAVEX.config in the current directory)"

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
            If Args.Length = 1 AndAlso Args(0) = "--install" Then
                Console.WriteLine($"Install: {New BusinessLayer.CLS_Guardata().ExecuteAssemblyBookStructure()}")
                Return 0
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
