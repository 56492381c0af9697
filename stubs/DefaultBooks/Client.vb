' Stands in for the host's clients book help (eBook DefaultBooks Client): the RFC help over the stand-in's table host_clientes, registered once through CLS_HELP.
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.DefaultBooks
    Public Class Client
        ''' <summary>The id of the clients' RFC help, creating the table and the help when missing.</summary>
        Public Shared Function GetOrCreateRFCHelp() As Integer
            Dim help As New CLS_HELP
            Dim id As Integer = help.GetHelpId("AYUDA-RFCClientes")
            If id > 0 Then Return id
            HostTables.Query(Nothing, "CREATE TABLE IF NOT EXISTS host_clientes (rfc citext PRIMARY KEY, nombre citext)")
            Return help.Insert(New CLS_TabEstInfo With {.Description = "AYUDA-RFCClientes", .Code = "AYUDA-RFCClientes", .TableName = "host_clientes",
                               .Field1 = "rfc", .Header1 = "RFC", .Field2 = "nombre", .Header2 = "Nombre"})
        End Function
    End Class
End Namespace
