' Stands in for the host's mail and XML helpers (PROCNASA.BusinessLayer CLS_Email, CLS_Xml): mail is written as .eml files
' to the folder of the config key MailPickupDirectory (default: <temp>/guardata-mail) through SmtpClient's pickup directory.
Imports System.Net.Mail

Namespace LORVAVEX.PROCNASA.BusinessLayer
    Public Class CLS_Email
        Public Shared Sub SendEmailMessage(Server As String, Port As Integer, Login As String, Password As String, FromAddress As String, FromName As String,
                                           ToList As String(), Subject As String, Body As String, Asynchronous As Boolean, IsBodyHtml As Boolean,
                                           Attachments As String(), EnableSsl As Boolean)
            Dim folder As String = Nothing
            If [GLOBAL].CONFIG IsNot Nothing Then [GLOBAL].CONFIG.Settings.TryGetValue("MailPickupDirectory", folder)
            If String.IsNullOrEmpty(folder) Then folder = IO.Path.Combine(IO.Path.GetTempPath, "guardata-mail")
            IO.Directory.CreateDirectory(folder)
            Using msg As New MailMessage With {.From = New MailAddress(FromAddress, FromName), .Subject = Subject, .Body = Body, .IsBodyHtml = IsBodyHtml}
                For Each a As String In ToList.Where(Function(x) Not String.IsNullOrWhiteSpace(x))
                    msg.To.Add(a)
                Next
                For Each f As String In If(Attachments, {})
                    msg.Attachments.Add(New Attachment(f))
                Next
                Using smtp As New SmtpClient(If(Server, "localhost")) With {.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory, .PickupDirectoryLocation = folder}
                    smtp.Send(msg)
                End Using
            End Using
        End Sub

        Public Shared Function IsValidEmailAddress(Address As String) As Boolean
            Try
                Return New MailAddress(Address).Address = Address.Trim
            Catch ex As FormatException
                Return False
            End Try
        End Function
    End Class

    Public Class CLS_Xml
        ''' <summary>Escapes text for an XML element or attribute.</summary>
        Public Shared Function XMLScape(Text As String) As String
            Return Security.SecurityElement.Escape(Text)
        End Function

        ''' <summary>The first attribute of that qualified name on any element of the document; Nothing when none has it.</summary>
        Public Function GetDocumentAttribute(Document As Xml.XmlDocument, Name As String) As Xml.XmlAttribute
            Return Document.SelectNodes("//*").Cast(Of Xml.XmlElement).Select(Function(e) e.Attributes(Name)).FirstOrDefault(Function(a) a IsNot Nothing)
        End Function
    End Class
End Namespace
