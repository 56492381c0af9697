Imports System.ServiceModel
Imports System.Runtime.Serialization

Namespace ConsultaCFDI
    ''' <summary>The SAT's answer to Consulta: the CFDI's status (Vigente, Cancelado, No Encontrado) and the query's result code.</summary>
    <DataContract(Name:="Acuse", [Namespace]:="http://schemas.datacontract.org/2004/07/Sat.Cfdi.Negocio.ConsultaCfdi.Servicio")>
    Public Class Acuse
        <DataMember> Public Property CodigoEstatus As String
        <DataMember> Public Property Estado As String
    End Class

    <ServiceContract([Namespace]:="http://tempuri.org/", ConfigurationName:="ConsultaCFDI.IConsultaCFDIService")>
    Public Interface IConsultaCFDIService
        <OperationContract(Action:="http://tempuri.org/IConsultaCFDIService/Consulta", ReplyAction:="http://tempuri.org/IConsultaCFDIService/ConsultaResponse")>
        Function Consulta(expresionImpresa As String) As Acuse
    End Interface

    ''' <summary>SOAP client of the SAT's ConsultaCFDIService at the address of My.Settings.ConsultaCFDIService.</summary>
    Public Class ConsultaCFDIServiceClient
        Inherits ClientBase(Of IConsultaCFDIService)
        Implements IConsultaCFDIService

        Public Sub New()
            MyBase.New(New BasicHttpBinding(If(My.Settings.ConsultaCFDIService.StartsWith("https"), BasicHttpSecurityMode.Transport, BasicHttpSecurityMode.None)),
                       New EndpointAddress(My.Settings.ConsultaCFDIService))
        End Sub

        ''' <summary>The status of the CFDI named by the expression ?re=...&amp;rr=...&amp;tt=...&amp;id=UUID.</summary>
        Public Function Consulta(expresionImpresa As String) As Acuse Implements IConsultaCFDIService.Consulta
            Return Channel.Consulta(expresionImpresa)
        End Function
    End Class
End Namespace

Namespace My
    Partial Friend NotInheritable Class MySettings
        ''' <summary>Address of the SAT's CFDI status service; here the stand-in on this machine (stubs/SAT/SatConsulta.vb).</summary>
        <Global.System.Configuration.ApplicationScopedSetting(),
         Global.System.Configuration.SpecialSetting(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValue("http://127.0.0.1:8941/ConsultaCFDIService.svc")>
        Public ReadOnly Property ConsultaCFDIService() As String
            Get
                Return CType(Me("ConsultaCFDIService"), String)
            End Get
        End Property
    End Class
End Namespace
