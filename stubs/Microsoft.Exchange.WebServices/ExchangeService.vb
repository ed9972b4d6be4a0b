' Stand-in for the EWS Managed API (NuGet Microsoft.Exchange.WebServices), which is not served here:
' only the members that frmEmailExchange calls. Send posts a real EWS CreateItem request (SOAP 1.1).
Imports System.IO
Imports System.Net
Imports System.Xml
Imports <xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/">
Imports <xmlns:t="http://schemas.microsoft.com/exchange/services/2006/types">
Imports <xmlns:m="http://schemas.microsoft.com/exchange/services/2006/messages">

''' <summary>
''' Sends a message as a single SOAP CreateItem request with its attachments inline. BodyType here
''' has only Text, at value 0, unlike the library, where HTML is 0 and Text is 1.
''' </summary>
Public Enum ExchangeVersion
    Exchange2007_SP1
    Exchange2010
    Exchange2010_SP1
    Exchange2010_SP2
    Exchange2013
    Exchange2013_SP1
End Enum

Public Enum BodyType
    Text
End Enum

Public Class ExchangeService
    Public ReadOnly RequestedServerVersion As ExchangeVersion
    Public Property Url As Uri
    Public Property Credentials As WebCredentials

    Public Sub New(requestedServerVersion As ExchangeVersion)
        Me.RequestedServerVersion = requestedServerVersion
    End Sub
End Class

Public Class WebCredentials
    Friend ReadOnly Credential As NetworkCredential

    Public Sub New(username As String, password As String, domain As String)
        Credential = New NetworkCredential(username, password, domain)
    End Sub
End Class

Public Class MessageBody
    Friend ReadOnly BodyType As BodyType
    Friend ReadOnly Text As String

    Public Sub New(bodyType As BodyType, text As String)
        Me.BodyType = bodyType
        Me.Text = text
    End Sub
End Class

Public Class ServiceRequestException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class AttachmentCollection
    Inherits List(Of String)

    ''' <summary>
    ''' Only the path is stored and nothing is returned, unlike the library, whose AddFileAttachment
    ''' returns the new FileAttachment.
    ''' </summary>
    Public Sub AddFileAttachment(fileName As String)
        Add(fileName)
    End Sub
End Class

Public Class EmailMessage
    Private ReadOnly Service As ExchangeService
    Public Property Subject As String
    Public Property Body As MessageBody
    Public ReadOnly Property ToRecipients As New List(Of String)
    Public ReadOnly Property Attachments As New AttachmentCollection

    Public Sub New(service As ExchangeService)
        Me.Service = service
    End Sub

    Public Sub Send()
        Dim request As XDocument = _
            <?xml version="1.0" encoding="utf-8"?>
            <soap:Envelope>
                <soap:Header>
                    <t:RequestServerVersion Version=<%= Service.RequestedServerVersion.ToString() %>/>
                </soap:Header>
                <soap:Body>
                    <m:CreateItem MessageDisposition="SendOnly">
                        <m:Items>
                            <t:Message>
                                <t:Subject><%= Subject %></t:Subject>
                                <t:Body BodyType=<%= Body.BodyType.ToString() %>><%= Body.Text %></t:Body>
                                <%= If(Attachments.Count = 0, Nothing, _
                                    <t:Attachments><%= From path In Attachments Select _
                                        <t:FileAttachment>
                                            <t:Name><%= path.Substring(path.LastIndexOfAny({"\"c, "/"c}) + 1) %></t:Name>
                                            <t:Content><%= Convert.ToBase64String(File.ReadAllBytes(path)) %></t:Content>
                                        </t:FileAttachment> %>
                                    </t:Attachments>) %>
                                <t:ToRecipients><%= From address In ToRecipients Select _
                                    <t:Mailbox><t:EmailAddress><%= address %></t:EmailAddress></t:Mailbox> %>
                                </t:ToRecipients>
                            </t:Message>
                        </m:Items>
                    </m:CreateItem>
                </soap:Body>
            </soap:Envelope>
        Dim answer As XDocument
        Try
            Dim http As HttpWebRequest = CType(WebRequest.Create(Service.Url), HttpWebRequest)
            http.Method = "POST"
            http.ContentType = "text/xml; charset=utf-8"
            http.Credentials = Service.Credentials.Credential
            ' Line breaks are sent as character references so that a CR survives the XML parser.
            Using writer As XmlWriter = XmlWriter.Create(http.GetRequestStream(), _
                New XmlWriterSettings With {.NewLineHandling = NewLineHandling.Entitize})
                request.Save(writer)
            End Using
            Using response As WebResponse = http.GetResponse()
                answer = XDocument.Load(response.GetResponseStream())
            End Using
        Catch ex As WebException
            Throw New ServiceRequestException("The request failed. " & ex.Message)
        End Try
        Dim result As XElement = answer...<m:CreateItemResponseMessage>.First()
        ' An error response throws a plain Exception carrying MessageText, where the library
        ' throws a ServiceResponseException.
        If result.@ResponseClass <> "Success" Then Throw New Exception(result.<m:MessageText>.Value)
    End Sub
End Class
