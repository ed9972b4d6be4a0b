Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets

' Starts the stand-in Exchange server of stubs/ with a new localhost certificate that Mono trusts
' under a HOME of the tests' own.
Public Class StandInExchange
    Implements IDisposable
    ''' <summary>
    ''' Every process started here runs in this folder, so relative names such as mailbox,
    ''' localhost.cer and data.bin resolve against it.
    ''' </summary>
    Public ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "ews-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Port As Integer
    Private ReadOnly Server As Process

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Work, "mailbox"))
        ' Makes a self-signed localhost certificate with a matching subjectAltName and an
        ' unencrypted key, valid for one day.
        Start("openssl", "req -x509 -newkey rsa:2048 -nodes -days 1 -subj /CN=localhost " & _
              "-addext subjectAltName=DNS:localhost -keyout localhost.key -out localhost.cer").WaitForExit()
        ' Converts the key to an unencrypted PVK, the form the server copies next to the .cer into
        ' Mono's httplistener folder.
        Start("openssl", "rsa -in localhost.key -outform PVK -pvk-none -out localhost.pvk").WaitForExit()
        ' Trusts the certificate only in the Mono store under HOME=Work/home, so a client started
        ' with another home rejects it.
        Start("cert-sync", "--user localhost.cer").WaitForExit()
        ' Binding to port 0 lets the OS choose a free port, and stopping the listener frees that
        ' number for the server to bind.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Server = Start("mono", Quote(JobTests.Root & "/stubs/ExchangeServer" & JobTests.Output & "/ExchangeServer.exe", _
            Port.ToString(), "CORP\bob", "secret", "mailbox", "localhost.cer", "localhost.pvk"))
        ' Polls until the server accepts a TCP connection, at most 100 tries 200 ms apart (about
        ' 20 s), and then returns either way.
        For attempt As Integer = 1 To 100
            Try
                Using client As New TcpClient("localhost", Port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(200)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' HOME defaults to Work/home, the store cert-sync filled. MONO_IOMAP=all makes Mono match
    ''' paths regardless of letter case and backslashes.
    ''' </summary>
    Public Function Start(program As String, arguments As String, Optional home As String = "home") As Process
        Dim info As New ProcessStartInfo(program, arguments) With {.WorkingDirectory = Work, .UseShellExecute = False}
        info.EnvironmentVariables("HOME") = Path.Combine(Work, home)
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    ''' <summary>
    ''' Wraps each argument in double quotes and joins them with spaces, so ("a b", "c") gives "a b"
    ''' "c".
    ''' </summary>
    Public Shared Function Quote(ParamArray arguments As String()) As String
        Return String.Join(" ", arguments.Select(Function(argument) """" & argument & """"))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Server.WaitForExit()
        Directory.Delete(Work, True)
    End Sub
End Class

' One test a job of the program: each runs PNEmailExchangeForm.exe as a user does and reads
' what the stand-in server delivered.
Public Class JobTests
    Implements IClassFixture(Of StandInExchange), IDisposable
    ''' <summary>
    ''' BaseDirectory lies three folders below tests, for example Root/tests/bin/Debug/x/, so four
    ''' .. steps reach Root.
    ''' </summary>
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    ''' <summary>
    ''' This is the build subpath below tests, for example /bin/Debug/x, and the same subpath
    ''' locates the program under src and the server under stubs/ExchangeServer.
    ''' </summary>
    Public Shared ReadOnly Output As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c).Substring(Path.Combine(Root, "tests").Length)
    Private Shared ReadOnly Program As String = Root & "/src" & Output & "/PNEmailExchangeForm.exe"
    Private Shared ReadOnly ErrorLog As String = Root & "/src" & Output & "/Error.txt"
    Private Shared ReadOnly OldErrorLog As String = Root & "/src" & Output & "/" & Date.Now.ToString("yyyy-MM-dd") & "_Error.txt"
    Private ReadOnly Exchange As StandInExchange

    ''' <summary>
    ''' xUnit builds this class anew for each test and shares one fixture server. Calling Dispose
    ''' here clears what an earlier test left behind.
    ''' </summary>
    Public Sub New(exchange As StandInExchange)
        Me.Exchange = exchange
        Dispose()
    End Sub

    ' Empties the mailbox and removes the logs, before and after each test.
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each entry As String In Directory.GetDirectories(Path.Combine(Exchange.Work, "mailbox"))
            Directory.Delete(entry, True)
        Next
        File.Delete(ErrorLog)
        File.Delete(OldErrorLog)
    End Sub

    Private Function Run(ParamArray arguments As String()) As Process
        Return Exchange.Start("mono", StandInExchange.Quote({Program}.Concat(arguments).ToArray()))
    End Function

    Private Function Send(version As String, body As String, ParamArray more As String()) As Process
        ' Arguments go in the program's order: server, user, password, version index, domain,
        ' recipient, subject, body, then attachment names.
        Return Run({"localhost:" & Exchange.Port, "bob", "secret", version, "CORP", "alice@example.com", "Hallo", body}.Concat(more).ToArray())
    End Function

    ''' <summary>
    ''' Waits up to 60 s for each process, then returns the mailbox folders, one folder per
    ''' delivered message.
    ''' </summary>
    Private Function Finish(ParamArray programs As Process()) As String()
        For Each started As Process In programs
            Assert.True(started.WaitForExit(60000))
        Next
        Return Directory.GetDirectories(Path.Combine(Exchange.Work, "mailbox"))
    End Function

    <Fact>
    Public Sub StartsOnlyWithEveryRequiredArgument()
        Assert.True(Run().WaitForExit(15000))
        ' With an empty subject the program must still end, and nothing may be delivered.
        Dim withoutSubject As Process = Run("localhost:" & Exchange.Port, "bob", "secret", "3", "CORP", "alice@example.com", "", "Text")
        Assert.True(withoutSubject.WaitForExit(15000))
        Assert.Empty(Finish(withoutSubject))
    End Sub

    <Fact>
    Public Sub SendsPlainMessage()
        ' {Crlf} in the body must arrive as a CR LF line break. Index 3 must reach the server as
        ' Exchange2010_SP2, the fourth ExchangeVersion member.
        Dim delivered As String() = Finish(Send("3", "Zeile 1{Crlf}Zeile 2"))
        Assert.Equal("Version: Exchange2010_SP2" & vbCrLf & "From: CORP\bob" & vbCrLf & "To: alice@example.com" & vbCrLf & _
                     "Subject: Hallo" & vbCrLf & vbCrLf & "Zeile 1" & vbCrLf & "Zeile 2", _
                     File.ReadAllText(Path.Combine(delivered.Single(), "message.txt")))
        ' The first folder remains in the mailbox, so the new message is the folder that differs
        ' from it.
        Dim twoWords As String = Finish(Send("3", "Guten Tag")).Single(Function(entry) entry <> delivered(0))
        Assert.EndsWith(vbCrLf & vbCrLf & "Guten Tag", File.ReadAllText(Path.Combine(twoWords, "message.txt")))
    End Sub

    <Fact>
    Public Sub DecodesBase64Body()
        ' The body goes out Base64-encoded, and the program must decode it and turn {Crlf} into a
        ' line break. Index 0 maps to Exchange2007_SP1.
        Dim body As String = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("Grüße{Crlf}Zeile B"))
        Dim delivered As String() = Finish(Send("0", body))
        Dim message As String = File.ReadAllText(Path.Combine(delivered.Single(), "message.txt"))
        Assert.StartsWith("Version: Exchange2007_SP1", message)
        Assert.EndsWith(vbCrLf & vbCrLf & "Grüße" & vbCrLf & "Zeile B", message)
    End Sub

    <Fact>
    Public Sub AttachesCopyUnderItsName()
        ' 3000 bytes cycle through 0 to 250, so a shifted or truncated copy would not compare
        ' equal.
        Dim bytes As Byte() = Enumerable.Range(0, 3000).Select(Function(i) CByte(i Mod 251)).ToArray()
        File.WriteAllBytes(Path.Combine(Exchange.Work, "data.bin"), bytes)
        Assert.Empty(Finish(Run("localhost:" & Exchange.Port, "bob", "falsch", "5", "CORP", "alice@example.com", "Hallo", "Text", "data.bin", "Bericht.pdf")))
        ' The two sends run in parallel. The first attaches data.bin under the name Bericht.pdf;
        ' the second names files that do not exist and must still be delivered, without any
        ' attachment.
        Dim delivered As String() = Finish(Send("5", "Mit Anhang", "data.bin", "Bericht.pdf"), _
                                           Send("5", "Ohne Anhang", "fehlt.bin", "Fehlt.pdf"))
        Assert.Equal(2, delivered.Length)
        Dim attachments As String() = delivered.SelectMany(Function(entry) Directory.GetFiles(Path.Combine(entry, "attachments"))).ToArray()
        Assert.Equal("Bericht.pdf", Path.GetFileName(attachments.Single()))
        Assert.Equal(bytes, File.ReadAllBytes(attachments.Single()))
        Assert.False(File.Exists(Path.Combine(Exchange.Work, "Bericht.pdf")))
    End Sub

    <Fact>
    Public Sub SendsNothingForUnknownVersion()
        ' Index 6 lies past Exchange2013_SP1 at 5, so nothing is sent and no error is logged.
        Assert.Empty(Finish(Send("6", "Text")))
        Assert.False(File.Exists(ErrorLog))
    End Sub

    <Fact>
    Public Sub LogsWrongPasswordAndRenamesFullLog()
        ' VB array bounds are inclusive, so this writes 2097153 bytes, one past 2 MiB, and the
        ' renamed log must keep that size.
        File.WriteAllBytes(ErrorLog, New Byte(2097152) {})
        Dim wrongPassword As Process = Run("localhost:" & Exchange.Port, "bob", "falsch", "3", "CORP", "alice@example.com", "Hallo", "Text")
        Assert.Empty(Finish(wrongPassword))
        Assert.Equal(2097153, New FileInfo(OldErrorLog).Length)
        Assert.Contains("The request failed. The remote server returned an error: (401) Unauthorized.", File.ReadAllText(ErrorLog))
    End Sub

    <Fact>
    Public Sub RefusesUntrustedCertificate()
        ' Under HOME Work/untrusted cert-sync never ran, so Mono there rejects the server's
        ' certificate and the log must name TrustFailure.
        Dim untrusted As Process = Exchange.Start("mono", StandInExchange.Quote(Program, "localhost:" & Exchange.Port, _
            "bob", "secret", "3", "CORP", "alice@example.com", "Hallo", "Text"), "untrusted")
        Assert.Empty(Finish(untrusted))
        Assert.Contains("TrustFailure", File.ReadAllText(ErrorLog))
    End Sub
End Class
