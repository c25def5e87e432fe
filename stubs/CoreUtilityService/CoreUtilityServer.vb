' Stand-in for the CoreUtility mail web service, which can't be had here. It answers the SOAP 1.1
' SendMail call as SvcCoreUtils.Service sends it and delivers each mail as a .eml file into an outbox folder.
Public Class CoreUtilityServer
    Private ReadOnly listener As New HttpListener()
    Private ReadOnly user, password, outbox As String

    Public Sub New(ByVal port As Integer, ByVal user As String, ByVal password As String, ByVal outbox As String)
        listener.Prefixes.Add(String.Format("http://localhost:{0}/", port))
        Me.user = user
        Me.password = password
        Me.outbox = outbox
        Directory.CreateDirectory(outbox)
    End Sub

    Public Sub Start()
        listener.Start()
        Dim worker As New Threading.Thread(AddressOf Listen)
        worker.IsBackground = True
        worker.Start()
    End Sub

    Public Sub [Stop]()
        listener.Close()
    End Sub

    Private Sub Listen()
        While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = listener.GetContext()
            Catch ex As Exception 'the listener was stopped
                Return
            End Try
            Dim eMsg As String = ""
            Dim result As Boolean = SendMail(context.Request.InputStream, eMsg)
            Dim answer = <?xml version="1.0" encoding="utf-8"?>
                         <soap:Envelope xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/">
                             <soap:Body>
                                 <SendMailResponse xmlns="http://tempuri.org/">
                                     <SendMailResult><%= result %></SendMailResult>
                                     <eMsg><%= eMsg %></eMsg>
                                 </SendMailResponse>
                             </soap:Body>
                         </soap:Envelope>
            context.Response.ContentType = "text/xml; charset=utf-8"
            answer.Save(context.Response.OutputStream)
            context.Response.Close()
        End While
    End Sub

    Private Function SendMail(ByVal request As Stream, ByRef eMsg As String) As Boolean
        Try
            Dim soapCall = XDocument.Load(request)
            Dim value = Function(name As String) CStr(soapCall.Descendants(XName.Get(name, "http://tempuri.org/")).FirstOrDefault())
            If value("svcU") <> user OrElse value("svcP") <> password Then
                eMsg = "Invalid service user name or password"
                Return False
            End If
            Using mail As New MailMessage(value("sFrom"), value("sTo"), value("sSubject"), value("sBody")), smtp As New SmtpClient()
                If Not String.IsNullOrEmpty(value("sCC")) Then mail.CC.Add(value("sCC"))
                If Not String.IsNullOrEmpty(value("sBCC")) Then mail.Bcc.Add(value("sBCC"))
                For Each n In {"1", "2"}
                    If Not String.IsNullOrEmpty(value("fname" & n)) Then
                        mail.Attachments.Add(New Attachment(New MemoryStream(Convert.FromBase64String(value("at" & n & "64bs"))), value("fname" & n)))
                    End If
                Next
                smtp.DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory
                smtp.PickupDirectoryLocation = outbox
                smtp.Send(mail)
            End Using
            Return True
        Catch ex As Exception
            eMsg = ex.Message
            Return False
        End Try
    End Function
End Class
