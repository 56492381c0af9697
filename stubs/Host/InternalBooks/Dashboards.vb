' Stands in for the host's dashboards and process buttons (eBook InternalBooks CLS_DashboardBAL, CLS_Button and their Info classes): rows of host_dashboards, host_dashboard_questions and host_buttons; and the host's product assembly paths (Minetra.Literales).
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.DataLayer
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects
Imports LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.EntityObjects.InternalBooks

    ''' <summary>A registered dashboard: its XML template.</summary>
    Public Class CLS_DashboardInfo
        Public Enum eDashboardType
            COMMON = 0 : Executive = 1
        End Enum

        Public Property Id As Integer
        Public Property Name As String
        Public Property Description As String
        Public Property XMLName As String
        Public Property XMLContent As String
        Public Property DashboardType As eDashboardType
        ''' <summary>False keeps a stored dashboard from being saved again by the module's checks.</summary>
        Public Property UpdateByChk As Boolean = True
    End Class

    ''' <summary>A prompt of a dashboard, bound to its @FilterName.</summary>
    Public Class CLS_DashboardQuestionInfo
        Public Property FilterName As String
        Public Property FilterPrompt As String
        Public Property FieldType As String
        Public Property CompareOperator As String
        Public Property DefaultValue As String
        Public Property Obligatorio As Boolean
        Public Property SoloLectura As Boolean
        Public Property HelpId As Integer
    End Class

    ''' <summary>A process button of a program section (or of the dashboard IdConfiguracion).</summary>
    Public Class CLS_ButtonInfo
        Public Enum eType
            ExeRunner = 0 : Explorador = 1 : DatosOrigenEXE = 2 : Ejecutable = 3 : Minetra = 4 : App = 5
        End Enum
        Public Enum eProgramName
            Polizas = 0 : ConfiguraTCF = 1
        End Enum
        Public Enum eSectionProgramName
            Integrities = 0 : RecepcionPagos = 1 : Facturacion = 2
        End Enum
        Public Enum eMinetraOptionType
            MinetraProcess = 0
        End Enum

        Public Property Id As Integer
        Public Property IdConfiguracion As Integer
        Public Property ProgramName As String
        Public Property ProgramSectionName As String
        Public Property Code As String
        Public Property Prompt As String
        Public Property Description As String
        Public Property ProcessType As eType
        Public Property ExeFullPath As String
        Public Property ExeParameters As String
        Public Property MinetraParameters As String
        ''' <summary>An option element (Estuder CLS_OptionTypeInfo.eMinetraElement) as its number.</summary>
        Public Property MinetraOptionType As Integer
        Public Property OptionTypeId As Integer
        Public Property Order As Short
        Public Property IconPath As String
        Public Property Enabled As Boolean
        Public Property UpdateAfterExecution As Boolean
    End Class

End Namespace

Namespace LORVAVEX.MINETRA.CoreFoundation.eBOOK.BusinessLayer.InternalBooks

    Public Class CLS_DashboardBAL
        ''' <summary>Empty means CONFIG.SystemConnectionString.</summary>
        Public Property ConnectionString As String

        ''' <summary>The id of the dashboard of this name (any case); 0 when there is none.</summary>
        Public Function GetId(Name As String) As Integer
            Return If(Rows(Of CLS_DashboardInfo)(ConnectionString, "name = @n", "@n", Name).FirstOrDefault?.Id, 0)
        End Function

        ''' <summary>The dashboard of this id, or Nothing.</summary>
        Public Function GetEntityObject(Id As Integer) As CLS_DashboardInfo
            Return Rows(Of CLS_DashboardInfo)(ConnectionString, "id = @id", "@id", Id).FirstOrDefault
        End Function

        ''' <summary>Stores the dashboard (by its Id) and replaces its questions; returns its Id.</summary>
        Public Function Save(Info As CLS_DashboardInfo, Questions As List(Of CLS_DashboardQuestionInfo)) As Integer
            Store(ConnectionString, Info)
            StoreChildren(ConnectionString, Info.Id, Questions)
            Return Info.Id
        End Function

        ''' <summary>Deletes the dashboard and its questions; returns the rows deleted (0 when there is none).</summary>
        Public Function Delete(Id As Integer) As Integer
            Return Remove(Of CLS_DashboardInfo)(ConnectionString, Id, GetType(CLS_DashboardQuestionInfo))
        End Function
    End Class

    Public Class CLS_Button
        ''' <summary>Empty means CONFIG.SystemConnectionString.</summary>
        Public Property ConnectionString As String

        ''' <summary>The buttons equal to Info in every field set on it; Nothing when none.</summary>
        Public Function FindBy(Info As CLS_ButtonInfo) As List(Of CLS_ButtonInfo)
            Return Find(ConnectionString, Info)
        End Function

        ''' <summary>Inserts the button (Id 0) or updates it; returns its Id.</summary>
        Public Function Save(Info As CLS_ButtonInfo) As Integer
            Return Store(ConnectionString, Info)
        End Function

        Public Function Delete(Id As Integer) As Integer
            Return Remove(Of CLS_ButtonInfo)(ConnectionString, Id)
        End Function

        ''' <summary>Keeps the icon file's bytes as an attachment of the button (program "Button", record Id).</summary>
        Public Sub UploadIconImageFile(Id As Integer, FilePath As String, Usuario As String)
            Call New CLS_FileAttach With {.ConnectionString = ConnectionString}.Save(New CLS_FileAttachInfo With {
                .ProgramSec = "Button", .IdSec = Id, .FileName = IO.Path.GetFileName(FilePath), .ContentType = "image/png", .AttachDate = Date.Now, .FileData = IO.File.ReadAllBytes(FilePath)})
        End Sub
    End Class

End Namespace

Namespace Minetra.Literales

    Public Module MOD_Literales
        ''' <summary>The path of a product's assembly relative to the host's folder (Product\Assembly.dll); the stand-in installs no products.</summary>
        Public Function GetReferenceVersionDll(Product As String, AssemblyName As String) As String
            Return IO.Path.Combine(Product, AssemblyName & ".dll")
        End Function
    End Module

End Namespace
