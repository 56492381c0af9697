' Stands in for the host's general configuration the module keeps in MOD_General.gGeneralConfig (eBOOK EntityObjects Dalvatix).
Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.Dalvatix
    Public Class CLS_GeneralConfigInfo
        Public Property CFDVersion As Integer
        Public Property RegimenFiscal As String = ""
    End Class
End Namespace
