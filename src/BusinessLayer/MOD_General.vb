' Holds process-wide settings for the business layer: two general-configuration objects, a system
' configuration and two connection strings that other code assigns and reads.
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Dalvatix
Imports LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects

Namespace BusinessLayer
    Public Module MOD_General

        Public gGeneralConfig As LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Dalvatix.CLS_GeneralConfigInfo
        Public gGuardataConfig As LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.CLS_GeneralConfigInfo

        ''' <summary>
        ''' The temp directory is copied once, when the module initializes, from the core eBOOK
        ''' system configuration; later reassignments there are not picked up here.
        ''' </summary>
        Public gSystemConfig As New LORVAVEX.MINETRA.Satelites.Guardata.Core.EntityObjects.CLS_ConfiguracionInfo With {.TempDirectory = LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.gSystemConfig.TempDirectory}
        Public gSinfConnectionString As String = ""
        Public gGuardataConnectionString As String = ""


        Public Const gCatalogosSATWebFolder As String = "http://www.catalogos-sat.example/catalogosSAT/"

    End Module

End Namespace
