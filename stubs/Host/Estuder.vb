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
