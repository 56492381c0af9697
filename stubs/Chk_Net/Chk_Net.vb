' Stands in for the host's licence and project library (Chk_Net, LTR): the licence service and the series activation keys always refuse,
' and installed satellites are rows of the stand-in's host_satelites table.
Imports LORVAVEX.PROCNASA.DataAccess

Namespace LORVAVEX.MINETRA.CoreFoundation.CHK_NET.EntityObjects
    Public Class CLS_ProjectInfo
        Public Property Id As Integer
        Public Property EbookServer As String
        Public Property EbookUser As String
        Public Property EbookPassword As String
        Public Property EbookDatabase As String
    End Class

    Public Class CLS_SatelliteInfo
        Public Property ProgramCode As String
        Public Property IsActive As Boolean
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.CHK_NET.BusinessLayer
    ''' <summary>The licence service: it is not available here and refuses every request.</summary>
    Public Class CLS_LicenseServiceProxy
        Public Sub LicenseServiceActive()
            Throw New InvalidOperationException("El servicio de licencias no está disponible.")
        End Sub

        Public Function GetProject(ProjectId As Integer) As EntityObjects.CLS_ProjectInfo
            Throw New InvalidOperationException("El servicio de licencias no está disponible.")
        End Function
    End Class

    ''' <summary>The host's local project registry: the stand-in keeps none, projects come only from the licence service.</summary>
    Public Class CLS_Project
        Public Function GetProjectFromSys(ProjectId As Integer) As EntityObjects.CLS_ProjectInfo
            Return Nothing
        End Function
    End Class

    Public Class CLS_SatelliteBAL
        Public Property ConnectionString As String

        Public Function GetSatellite(ProgramCode As String) As EntityObjects.CLS_SatelliteInfo
            Dim dt As DataTable = HostTables.Query(ConnectionString, "SELECT programcode, isactive FROM host_satelites WHERE programcode = @code", "@code", ProgramCode)
            If dt.Rows.Count = 0 Then Return Nothing
            Return New EntityObjects.CLS_SatelliteInfo With {.ProgramCode = CStr(dt.Rows(0)("programcode")), .IsActive = CBool(dt.Rows(0)("isactive"))}
        End Function
    End Class
End Namespace

Namespace LORVAVEX.Minetra.LTR.BusinessLayer
    ''' <summary>The maker's series activation keys: the stand-in makes and reads none.</summary>
    Public Module MOD_SerialKeys
        Public Function Codifica_(Text As String) As String
            Throw New InvalidOperationException("La generación de claves de activación no está disponible.")
        End Function

        Public Function Decodifica_(Key As String) As String
            Throw New InvalidOperationException("La lectura de claves de activación no está disponible.")
        End Function
    End Module
End Namespace
