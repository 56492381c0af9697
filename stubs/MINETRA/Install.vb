' Stands in for the host's module install (eBook CLS_AssemblyStructure) and the registries it fills: menus (dbDBFILE01), ribbon,
' permissions, integrator configurations and the background image, as rows of the stand-in's registry (HostRegistry).
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
    ''' <summary>What the host loads of a module: its books and its description.</summary>
    Public MustInherit Class CLS_AssemblyStructure
        ''' <summary>Makes every book of GetDefaultBookStruct that does not exist and completes the tables of the ones that do, then the host's own books; returns 1.</summary>
        Public Overridable Function ExecuteAssemblyBookStructure() As Integer
            For Each s As CLS_BookStructure In GetDefaultBookStruct()
                Call New CLS_Book With {.ConnectionString = PROCNASA.GLOBAL.CONFIG.SystemConnectionString}.CreateBook(s)
            Next
            CLS_HostBooks.Create(PROCNASA.GLOBAL.CONFIG.SystemConnectionString)
            Return 1
        End Function

        Public MustOverride Function GetDefaultBookStruct() As List(Of CLS_BookStructure)
        Public MustOverride Function GetAssemblyName() As String
        Public MustOverride Function GetAssemblyDescription() As String
        Public MustOverride Function GetAssemblyUrl() As String
        Public MustOverride Function GetAssemblyIcon() As Drawing.Image
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks
    ''' <summary>The integrator screen configured for a catalog book.</summary>
    Public Class CLS_IntegradorConfigInfo
        Public Property Id As Integer
        Public Property Name As String
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.InternalBooks
    Public Class CLS_IntegradorConfigBAL
        Public Property ConnectionString As String

        ''' <summary>The configuration of this name, or Nothing.</summary>
        Public Function GetEntityObject(Name As String) As CLS_IntegradorConfigInfo
            Return HostRegistry.Find(ConnectionString, New CLS_IntegradorConfigInfo With {.Name = Name})?.First
        End Function
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.Estuder.EntityObjects
    ''' <summary>A menu item (TIPO01 0) or option (TIPO01 1 for EXE, 2 otherwise; ARCHIVO01 the program or option id, PARAM01 its parameters).</summary>
    Public Class CLS_MenuInfo
        Public Property Id As Integer
        Public Property ParentId As Integer
        Public Property OptionName As String
        Public Property ProgramCode As String
        Public Property TIPO01 As Integer
        Public Property ARCHIVO01 As String
        Public Property PARAM01 As String
        Public Property Icon As Byte()
    End Class

    Public Class CLS_MenuOptionInfo
    End Class

    ''' <summary>A ribbon page (ItemType 0), group (1) or button (2).</summary>
    Public Class CLS_RibbonConfigurationInfo
        Public Property Id As Integer
        Public Property ParentId As Integer
        Public Property Descripcion As String
        Public Property Order As Integer
        Public Property ItemType As Integer
        Public Property ProgramCode As String
        Public Property MenuOptionId As Integer
    End Class

    ''' <summary>A menu option granted to a user.</summary>
    Public Class CLS_PermissionInfo
        Public Property Id As Integer
        Public Property MenuOptionId As Integer
        Public Property Login As String
    End Class

    ''' <summary>The background image of the host's main window.</summary>
    Public Class CLS_BackgroundImageInfo
        Public Property Id As Integer
        Public Property FileName As String
        Public Property FileData As Byte()
    End Class
End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.Estuder.BusinessLayer
    ''' <summary>The host's menu tree (table dbDBFILE01 of the Estuder database).</summary>
    Public Class CLS_MENU
        Private ReadOnly Property Cs As String = PROCNASA.GLOBAL.CONFIG.EstuderConnectionString

        ''' <summary>The items equal to Info in each property set on it; Nothing when none.</summary>
        Public Function FindBy(Info As CLS_MenuInfo) As List(Of CLS_MenuInfo)
            Return HostRegistry.Find(Cs, Info)
        End Function

        Public Function CreateMenuItem(ParentId As Integer, Caption As String, Description As String, ProgramCode As String) As Integer
            Return HostRegistry.Store(Cs, New CLS_MenuInfo With {.ParentId = ParentId, .OptionName = Caption, .ProgramCode = ProgramCode})
        End Function

        Public Function CreateMenuItem(MenuConfig As CLS_MenuInfo, OptionConfig As CLS_MenuOptionInfo) As Integer
            Return HostRegistry.Store(Cs, MenuConfig)
        End Function

        Public Function CreateMenuOption(ParentId As Integer, Caption As String, Description As String, OptionType As String, AssemblyPath As String, Parameters As String,
                                         Icon As Byte(), UrlDocumentation As String, ProgramCode As String, Extra As String) As Integer
            Return HostRegistry.Store(Cs, New CLS_MenuInfo With {.ParentId = ParentId, .OptionName = Caption, .ProgramCode = ProgramCode, .TIPO01 = If(OptionType = "EXE", 1, 2),
                                      .ARCHIVO01 = AssemblyPath, .PARAM01 = Parameters, .Icon = Icon})
        End Function

        Public Function CreateMenuOption(ParentId As Integer, Caption As String, Description As String, OptionType As String, OptionId As Integer, Icon As Byte(),
                                         UrlDocumentation As String, ProgramCode As String, Extra As String) As Integer
            Return CreateMenuOption(ParentId, Caption, Description, OptionType, CStr(OptionId), "", Icon, UrlDocumentation, ProgramCode, Extra)
        End Function
    End Class

    ''' <summary>The host's ribbon (table dbRibbonConfiguration of the Estuder database).</summary>
    Public Class CLS_RibbonConfiguration
        Private ReadOnly Property Cs As String = PROCNASA.GLOBAL.CONFIG.EstuderConnectionString

        ''' <summary>Every element: Id, ParentId, Description, ItemType, ProgramCode.</summary>
        Public Function GetSimpleTable() As DataTable
            Return HostRegistry.Run(Cs, "SELECT id, parentid, descripcion AS description, itemtype, programcode FROM dbRibbonConfiguration ORDER BY id")
        End Function

        ''' <summary>The menu options: id, caption (as its description) and Opcion (the caption).</summary>
        Public Function GetOptionMenu() As DataTable
            Return HostRegistry.Run(Cs, "SELECT id, optionname AS descripcion, optionname AS opcion FROM dbDBFILE01 WHERE tipo01 > 0 ORDER BY id")
        End Function

        Public Function InsertParent(Info As CLS_RibbonConfigurationInfo) As Integer
            Return HostRegistry.Store(Cs, Info)
        End Function

        Public Function InsertChild(Info As CLS_RibbonConfigurationInfo) As Integer
            Return HostRegistry.Store(Cs, Info)
        End Function
    End Class

    Public Class CLS_PermissionBAL
        ''' <summary>Grants the current user every Guardata menu option it does not have yet.</summary>
        Public Sub VerifyGuardataPermissions()
            HostRegistry.Run(PROCNASA.GLOBAL.CONFIG.EstuderConnectionString, "INSERT INTO host_permissions (parentid, menuoptionid, login) SELECT 0, m.id, @u FROM dbDBFILE01 m " &
                "WHERE m.programcode = 'Guardata' AND NOT EXISTS (SELECT 1 FROM host_permissions p WHERE p.menuoptionid = m.id AND p.login = @u)", "@u", PROCNASA.GLOBAL.gUsuario?.Login)
        End Sub
    End Class

    Partial Public Class CLS_ClientConfiguration
        ''' <summary>Stores the image file as the host's background image (one row).</summary>
        Public Sub InstallBackgroundImage(FileName As String)
            Dim cs As String = PROCNASA.GLOBAL.CONFIG.EstuderConnectionString
            Dim info As CLS_BackgroundImageInfo = If(HostRegistry.Find(cs, New CLS_BackgroundImageInfo)?.First, New CLS_BackgroundImageInfo)
            info.FileName = IO.Path.GetFileName(FileName) : info.FileData = IO.File.ReadAllBytes(FileName)
            HostRegistry.Store(cs, info)
        End Sub
    End Class
End Namespace
