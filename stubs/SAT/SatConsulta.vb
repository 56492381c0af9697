' Stands in for the SAT's CFDI status service (ConsultaCFDIService.svc, SOAP operation Consulta of http://tempuri.org/):
' an HTTP listener on this machine that answers from its own list of UUIDs and their states.
Imports System.Net
Imports System.Text.RegularExpressions

Namespace LORVAVEX.StandIns.SAT
    Public Class CLS_ConsultaCFDIStandIn
        Implements IDisposable

        ''' <summary>The address the module's setting ConsultaCFDIService points at.</summary>
        Public Const DefaultAddress As String = "http://127.0.0.1:8941/ConsultaCFDIService.svc"
        Private ReadOnly mListener As New HttpListener

        ''' <summary>State (Vigente, Cancelado) by UUID; a UUID not listed is answered as not found.</summary>
        Public ReadOnly Property Estados As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(Optional Address As String = DefaultAddress)
            mListener.Prefixes.Add(Address.TrimEnd("/"c) & "/")
            mListener.Start()
            mListener.BeginGetContext(AddressOf Answer, Nothing)
        End Sub

        Private Sub Answer(Result As IAsyncResult)
            Dim ctx As HttpListenerContext
            Try
                ctx = mListener.EndGetContext(Result)
            Catch ex As Exception When TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is HttpListenerException
                Return
            End Try
            mListener.BeginGetContext(AddressOf Answer, Nothing)
            Dim doc As New Xml.XmlDocument
            doc.Load(ctx.Request.InputStream)
            Dim expr As String = If(doc.GetElementsByTagName("expresionImpresa", "http://tempuri.org/").Item(0)?.InnerText, "")
            Dim uuid As String = Regex.Match(expr, "[?&]id=([^&]+)").Groups(1).Value
            Dim estado As String = Nothing
            Dim found As Boolean = Estados.TryGetValue(uuid, estado)
            ' The SAT response also carries fields such as EsCancelable and EstatusCancelacion.
            ' This body has only CodigoEstatus and Estado.
            Dim body As String = String.Format("<s:Envelope xmlns:s=""http://schemas.xmlsoap.org/soap/envelope/""><s:Body><ConsultaResponse xmlns=""http://tempuri.org/"">" &
                "<ConsultaResult xmlns:a=""http://schemas.datacontract.org/2004/07/Sat.Cfdi.Negocio.ConsultaCfdi.Servicio"" xmlns:i=""http://www.w3.org/2001/XMLSchema-instance"">" &
                "<a:CodigoEstatus>{0}</a:CodigoEstatus><a:Estado>{1}</a:Estado></ConsultaResult></ConsultaResponse></s:Body></s:Envelope>",
                If(found, "S - Comprobante obtenido satisfactoriamente.", "N - 602: Comprobante no encontrado."), System.Security.SecurityElement.Escape(If(found, estado, "No Encontrado")))
            Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(body)
            ctx.Response.ContentType = "text/xml; charset=utf-8"
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            mListener.Close()
        End Sub
    End Class
End Namespace
