' Stand-in for an Exchange server's EWS endpoint, which can't be had here. It answers CreateItem at
' https://localhost:PORT/ews/Exchange.asmx for one account (Basic authentication) and delivers each
' message into a folder of the mailbox: message.txt, and the attachments under their names.
' Arguments: port, DOMAIN\user, password, mailbox folder, certificate (.cer), its key (.pvk).
Imports System.IO
Imports System.Net
Imports System.Text
Imports <xmlns:t="http://schemas.microsoft.com/exchange/services/2006/types">
Imports <xmlns:m="http://schemas.microsoft.com/exchange/services/2006/messages">

''' <summary>
''' Checks recipients only for an @ and mails nothing. It ignores MessageDisposition and the body
''' type, where a real Exchange server resolves the recipients and sends the mail. It also writes
''' any RequestServerVersion into message.txt without checking it.
''' </summary>
Module ExchangeServer

    Sub Main(args As String())
        ' Mono's HttpListener takes the certificate for a port from this folder.
        Dim certificates As String = Path.Combine(Environment.GetFolderPath( _
            Environment.SpecialFolder.ApplicationData), ".mono", "httplistener")
        Directory.CreateDirectory(certificates)
        File.Copy(args(4), Path.Combine(certificates, args(0) & ".cer"), True)
        File.Copy(args(5), Path.Combine(certificates, args(0) & ".pvk"), True)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("https://localhost:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("EWS: https://localhost:" & args(0) & "/ews/Exchange.asmx")
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Try
                Answer(context, args(1), args(2), args(3))
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                context.Response.StatusCode = 500
            End Try
            context.Response.Close()
        Loop
    End Sub

    Private Sub Answer(context As HttpListenerContext, account As String, password As String, mailbox As String)
        If context.Request.HttpMethod <> "POST" OrElse context.Request.Url.AbsolutePath <> "/ews/Exchange.asmx" Then
            context.Response.StatusCode = 404
            Return
        End If
        Dim authorization As String = If(context.Request.Headers("Authorization"), "")
        If Not authorization.StartsWith("Basic ") OrElse Encoding.UTF8.GetString( _
            Convert.FromBase64String(authorization.Substring(6))) <> account & ":" & password Then
            context.Response.StatusCode = 401
            context.Response.AddHeader("WWW-Authenticate", "Basic realm=""EWS""")
            Return
        End If
        Dim request As XDocument = XDocument.Load(context.Request.InputStream)
        Dim version As String = request...<t:RequestServerVersion>.@Version
        Dim answers As New List(Of XElement)
        For Each message As XElement In request...<m:CreateItem>.<m:Items>.<t:Message>
            Dim recipients As String() = message.<t:ToRecipients>.<t:Mailbox>.<t:EmailAddress>.Select(Function(a) a.Value).ToArray()
            If recipients.Length = 0 OrElse recipients.Any(Function(r) Not r.Contains("@")) Then
                answers.Add(<m:CreateItemResponseMessage ResponseClass="Error">
                                <m:MessageText>At least one recipient isn't valid.</m:MessageText>
                                <m:ResponseCode>ErrorInvalidRecipients</m:ResponseCode>
                            </m:CreateItemResponseMessage>)
                Continue For
            End If
            Dim folder As String = Path.Combine(mailbox, Date.Now.ToString("yyyyMMdd-HHmmss-") & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(Path.Combine(folder, "attachments"))
            For Each attachment As XElement In message.<t:Attachments>.<t:FileAttachment>
                File.WriteAllBytes(Path.Combine(folder, "attachments", Path.GetFileName(attachment.<t:Name>.Value)), _
                    Convert.FromBase64String(attachment.<t:Content>.Value))
            Next
            File.WriteAllText(Path.Combine(folder, "message.txt"), _
                "Version: " & version & vbCrLf & "From: " & account & vbCrLf & _
                "To: " & String.Join(", ", recipients) & vbCrLf & _
                "Subject: " & message.<t:Subject>.Value & vbCrLf & vbCrLf & message.<t:Body>.Value)
            Console.WriteLine("Zugestellt: " & folder)
            answers.Add(<m:CreateItemResponseMessage ResponseClass="Success">
                            <m:ResponseCode>NoError</m:ResponseCode>
                            <m:Items/>
                        </m:CreateItemResponseMessage>)
        Next
        context.Response.ContentType = "text/xml; charset=utf-8"
        Dim response As XDocument = _
            <?xml version="1.0" encoding="utf-8"?>
            <s:Envelope xmlns:s="http://schemas.xmlsoap.org/soap/envelope/">
                <s:Body>
                    <m:CreateItemResponse>
                        <m:ResponseMessages><%= answers %></m:ResponseMessages>
                    </m:CreateItemResponse>
                </s:Body>
            </s:Envelope>
        response.Save(context.Response.OutputStream)
    End Sub
End Module
