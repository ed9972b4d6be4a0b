' Sends one email through Exchange Web Services using values given on the command line, shows a
' marquee progress bar while it works, and then closes itself. The Load handler reads positional
' arguments into form fields, checks the required ones and starts BackgroundWorker1. DoWork builds
' the service, the message and an optional renamed attachment off the UI thread, and records the
' outcome in Status. RunWorkerCompleted shows Status, waits about ten seconds and exits.
' WriteErrorLog appends failures to Error.txt beside the executable, and the worker's failures
' also appear in the status label.
Imports Microsoft.Exchange.WebServices.Data
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Public Class frmEmailExchange

    ''' <summary>
    ''' Filled by position from the command line in the Load handler and then read by the worker
    ''' thread. An argument that is not supplied leaves its field Nothing, which VB's = operator
    ''' treats as equal to an empty string.
    ''' </summary>
    Dim ExchangeServer, Account, Password, ToEmail, Subject, Body, AttachmentPath, AttachmentName As String
    Dim ThrowMsg As String
    Dim ExchangeVersion, Domain As String
    ''' <summary>
    ''' Written by DoWork and shown by RunWorkerCompleted. It stays empty if the worker leaves early
    ''' because the version code is unknown.
    ''' </summary>
    Dim Status As String = ""
    Private Sub frmEmailExchange_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Defaults to 0 and tracks the argument position. Index 0 is the executable path, which
        ' the Select Case skips.
        Dim i As Int32
        Try

            lblStatus.Text = ""

            ' A count of 1 means only the executable path was given, so the form closes without
            ' sending anything.
            If Not Environment.GetCommandLineArgs.Count = 1 Then
                For Each argument In Environment.GetCommandLineArgs()
                    Select Case i
                        Case 0

                        Case 1
                            ExchangeServer = argument
                        Case 2
                            Account = argument
                        Case 3
                            Password = argument
                        Case 4
                            ExchangeVersion = argument
                        Case 5
                            Domain = argument
                        Case 6
                            ToEmail = argument
                        Case 7
                            Subject = argument
                        Case 8
                            ' A plain body of one word that happens to be valid Base64 with a length
                            ' divisible by 4 is decoded too, and the result is read as UTF-8.
                            If IsBase64Encoded(argument) Then
                                Dim encodedBytes As Byte()
                                encodedBytes = Convert.FromBase64String(argument)
                                Body = System.Text.Encoding.UTF8.GetString(encodedBytes)
                            Else
                                Body = argument
                            End If

                        Case 9
                            AttachmentPath = argument
                        Case 10
                            AttachmentName = argument
                        Case 11
                            ThrowMsg = argument
                    End Select
                    i = i + 1
                Next

                ' Any missing required value ends the program before the worker starts. Attachment
                ' path, attachment name and ThrowMsg are optional.
                If ExchangeVersion = "" Then
                    Application.Exit()
                    Exit Sub
                ElseIf Domain = "" Then
                    Application.Exit()
                    Exit Sub
                ElseIf ExchangeServer = "" Then
                    Application.Exit()
                    Exit Sub
                ElseIf Account = "" Then
                    Application.Exit()
                    Exit Sub
                ElseIf Password = "" Then
                    Application.Exit()
                    Exit Sub
                ElseIf ToEmail = "" Then
                    Application.Exit()
                    Exit Sub
                ElseIf Subject = "" Then
                    Application.Exit()
                    Exit Sub
                ElseIf Body = "" Then
                    Application.Exit()
                    Exit Sub
                End If
                ' The literal token {Crlf} lets a caller put line breaks into a one-line argument,
                ' so "Hi{Crlf}Bye" becomes two lines.
                Body = Body.Replace("{Crlf}", vbCrLf)

                ProgressBar1.Style = ProgressBarStyle.Marquee
                ProgressBar1.MarqueeAnimationSpeed = 30
                ProgressBar1.Refresh()
                ' Sending runs on the worker so the form can keep painting the marquee. The result
                ' comes back through RunWorkerCompleted.
                BackgroundWorker1.RunWorkerAsync()
            Else
                Application.Exit()
            End If
        Catch ex As Exception
            WriteErrorLog(ex.Message & " " & ex.StackTrace)
            Application.Exit()
        End Try
    End Sub

    Private Function ValidateCertificate(sender As Object, certificate As X509Certificate, chain As X509Chain, _
        sslPolicyErrors As SslPolicyErrors) As Boolean
        ' Accepts the server certificate only when the platform reports no policy errors. It is
        ' installed process-wide on ServicePointManager, so it governs every HTTPS call this
        ' program makes.
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Dim exchange As ExchangeService
        Try
            ' Maps the codes 0 to 5 onto schema versions from Exchange2007_SP1 to
            ' Exchange2013_SP1. Any other code ends the worker with nothing sent and Status left
            ' empty.
            Select Case ExchangeVersion
                Case "0"
                    exchange = New ExchangeService(Microsoft.Exchange.WebServices.Data.ExchangeVersion.Exchange2007_SP1)
                Case "1"
                    exchange = New ExchangeService(Microsoft.Exchange.WebServices.Data.ExchangeVersion.Exchange2010)
                Case "2"
                    exchange = New ExchangeService(Microsoft.Exchange.WebServices.Data.ExchangeVersion.Exchange2010_SP1)
                Case "3"
                    exchange = New ExchangeService(Microsoft.Exchange.WebServices.Data.ExchangeVersion.Exchange2010_SP2)
                Case "4"
                    exchange = New ExchangeService(Microsoft.Exchange.WebServices.Data.ExchangeVersion.Exchange2013)
                Case "5"
                    exchange = New ExchangeService(Microsoft.Exchange.WebServices.Data.ExchangeVersion.Exchange2013_SP1)
                Case Else
                    Exit Sub
            End Select

            ' The endpoint is always the standard EWS path over HTTPS on the given host, and no
            ' autodiscover is done.
            exchange.Url = New Uri("https://" & ExchangeServer & "/ews/Exchange.asmx")
            exchange.Credentials = New WebCredentials(Account, Password, Domain)

            ServicePointManager.ServerCertificateValidationCallback = _
            New RemoteCertificateValidationCallback(AddressOf ValidateCertificate)


            Try
                Dim message As New EmailMessage(exchange)
                message.Subject = Subject
                message.Body = New MessageBody(BodyType.Text, Body)
                message.ToRecipients.Add(ToEmail)

                ' An attachment path that points to a missing file, or a copy that cannot be found
                ' afterwards, still sends the message, only without an attachment.
                If Not AttachmentPath = "" Then
                    If System.IO.File.Exists(AttachmentPath) Then
                        Dim File As System.IO.FileInfo = New System.IO.FileInfo(AttachmentPath)
                        ' The file is copied so that the attachment carries AttachmentName. CopyTo
                        ' without overwrite throws if that name already exists there, so the copy
                        ' is deleted after Send, whether it succeeds or not.
                        File.CopyTo(Environment.CurrentDirectory & "\" & AttachmentName)
                        If System.IO.File.Exists(Environment.CurrentDirectory & "\" & AttachmentName) Then
                            message.Attachments.AddFileAttachment(Environment.CurrentDirectory & "\" & AttachmentName)
                            Try
                                message.Send()
                            Finally
                                System.IO.File.Delete(Environment.CurrentDirectory & "\" & AttachmentName)
                            End Try
                        Else
                            message.Send()
                        End If
                    Else
                        message.Send()
                    End If

                Else
                    message.Send()
                End If
                Status = "Email erfolgreich verschickt"
            Catch serviceex As ServiceRequestException

                ' ServiceRequestException and WebException cover request and transport failures.
                ' Other exceptions, such as one thrown by CopyTo, fall through to the outer
                ' handler, which records them the same way.
                Status = "Fehler: " & serviceex.Message
                WriteErrorLog(serviceex.Message & " " & serviceex.StackTrace)
            Catch webex As WebException

                Status = "Fehler: " & webex.Message
                WriteErrorLog(webex.Message & " " & webex.StackTrace)
            End Try
        Catch ex As Exception
            Status = "Fehler: " & ex.Message
            WriteErrorLog(ex.Message & " " & ex.StackTrace)
        End Try

    End Sub

    Function IsBase64Encoded(str As String) As Boolean
        Try
            Dim decodedBytes As Byte()
            decodedBytes = System.Convert.FromBase64String(str)
            ' FromBase64String tolerates whitespace, so a text with spaces is taken as plain.
            ' For example, "QUJD" has 4 characters and passes.
            Return (Not str.Contains(" ") AndAlso str.Length Mod 4 = 0)
        Catch
            ' Any decoding failure, such as invalid characters or wrong padding, means the text is
            ' treated as plain.
            Return False
        End Try
    End Function

    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        ' Runs on the UI thread once DoWork returns, so the controls can be updated here. Setting
        ' the speed to 0 stops the marquee.
        ProgressBar1.MarqueeAnimationSpeed = 0
        ProgressBar1.Value = 0
        lblStatus.Text = Status
        ' Keeps the form open for about ten seconds so the status can be read before the process
        ' ends.
        Delay(10)
        Application.Exit()
    End Sub

    Private Sub Delay(dblSecs As Double)
        Const OneSec As Double = 1.0# / (1440.0# * 60.0#)
        Dim dblWaitTil As Date
        ' The target time is about dblSecs seconds ahead. OneSec adds only a tiny fraction of a
        ' second on top of that.
        dblWaitTil = Now.AddSeconds(OneSec).AddSeconds(dblSecs)
        ' Busy-waits while pumping messages, so the form stays responsive and repaints the label
        ' during the wait.
        Do Until Now > dblWaitTil
            Application.DoEvents() ' Allow windows messages to be processed
        Loop
    End Sub

    Public Sub WriteErrorLog(ErrorMessage As String)
        ' Every failure while logging is swallowed, so writing the log can never interrupt the
        ' caller.
        Try
            Dim ErrorLogfile As String = ApplicationPath() & "\Error.txt"
            Dim logFile As System.IO.FileInfo

            If Not ErrorLogfile = "" Then
                logFile = New System.IO.FileInfo(ErrorLogfile)
                If logFile.Exists Then
                    ' Above 2097152 bytes (2 MiB) the log is renamed with a date prefix, giving a
                    ' name like yyyy-MM-dd_Error.txt, and the code below then starts a fresh
                    ' Error.txt.
                    If logFile.Length > 2097152 Then
                        Dim newName As String = logFile.DirectoryName & "\" & _
                                                Format(Now, "yyyy-MM-dd") & "_" & _
                                                logFile.Name
                        logFile.MoveTo(newName)
                    End If
                End If
                ' OpenOrCreate does not truncate, and the seek to the end makes each entry append:
                ' a blank line, the timestamp, the message and a dashed separator.
                Dim fs As New System.IO.FileStream(ErrorLogfile, IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
                Dim sw As New System.IO.StreamWriter(fs)
                sw.BaseStream.Seek(0, IO.SeekOrigin.End)
                sw.WriteLine()
                sw.Write(Now)
                sw.Write(" " & ErrorMessage & vbCrLf & _
                "---------------------------------------------------------------------------------------------------------------------------------")
                sw.Close()
                fs.Close()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Function ApplicationPath() As String
        ' The folder of the entry executable, which can differ from the
        ' Environment.CurrentDirectory used for the attachment copy.
        Return System.IO.Path.GetDirectoryName( _
            System.Reflection.Assembly.GetEntryAssembly().Location)
    End Function
End Class
