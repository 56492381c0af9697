' Stands in for the host's built-in help lists of years and months (eBook InternalBooks CLS_AniosBAL, CLS_MesesBAL):
' the year book Anios (CLS_HostBooks) and a plain table of months, registered once as helps through CLS_HELP.
Imports LORVAVEX.PROCNASA.DataAccess
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.InternalBooks
    Friend Module HelpLists
        ''' <summary>The id of the help over Table, filling the table and registering the help when missing.</summary>
        Friend Function GetOrCreate(Table As String, Description As String, Fill As String) As Integer
            Dim help As New CLS_HELP
            Dim found = help.FindBy(New CLS_TabEstInfo With {.Description = Description})
            If found IsNot Nothing AndAlso found.Count > 0 Then Return found(0).Id
            HostTables.Query(Nothing, $"CREATE TABLE IF NOT EXISTS {Table} (clave int PRIMARY KEY, descripcion citext); {Fill} ON CONFLICT DO NOTHING")
            Return help.Insert(New CLS_TabEstInfo With {.Description = Description, .Code = Description, .TableName = Table,
                               .Field1 = "clave", .Header1 = "Clave", .Field2 = "descripcion", .Header2 = "Descripción"})
        End Function
    End Module

    Public Class CLS_AniosBAL
        ''' <summary>The help over the year book Anios (made by the host install).</summary>
        Public Shared Function GetHelp_Anios() As Integer
            Dim help As New CLS_HELP
            Dim found = help.FindBy(New CLS_TabEstInfo With {.Description = "AYUDA-Anios"})
            If found IsNot Nothing AndAlso found.Count > 0 Then Return found(0).Id
            Return help.Insert(New CLS_TabEstInfo With {.Description = "AYUDA-Anios", .Code = "AYUDA-Anios", .TableName = "Anios", .Field1 = "numeroanio", .Header1 = "Año"})
        End Function
    End Class

    Public Class CLS_MesesBAL
        Public Shared Function GetHelp_Meses() As Integer
            Return GetOrCreate("host_meses", "AYUDA-Meses", "INSERT INTO host_meses VALUES (1,'Enero'),(2,'Febrero'),(3,'Marzo'),(4,'Abril'),(5,'Mayo'),(6,'Junio')," &
                               "(7,'Julio'),(8,'Agosto'),(9,'Septiembre'),(10,'Octubre'),(11,'Noviembre'),(12,'Diciembre')")
        End Function
    End Class
End Namespace
