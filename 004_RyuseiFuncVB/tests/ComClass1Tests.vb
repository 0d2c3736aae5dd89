Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports MimeKit
Imports RyuseiFuncVB
Imports Xunit

' ComClass1 as the calling application uses it; mail goes through MSW, MSWE and stubs/TKMP
Public Class ComClass1Tests

    ''' <summary>
    ''' Each test gets a fresh folder in the temp path, named by a new GUID, so attachment files and
    ''' config2.csv never clash between tests.
    ''' </summary>
    ReadOnly dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName

    ' smtpd.py of 002_MSW/tests (aiosmtpd): a line a mail, "MAIL sender recipients message(base64)"
    Private Shared Function Smtpd(ByVal port As Integer) As Process
        ' Runs the Python listener from the test output folder, passing the port and "none" as
        ' arguments, with standard output redirected so that each received mail can be read as one
        ' line.
        Dim info As New ProcessStartInfo("/usr/bin/python3", "smtpd.py " & port & " none") With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory}
        Dim server As Process = Process.Start(info)
        ' Blocks until the listener's first line is "ready", so no mail is sent before the port is
        ' open.
        Assert.Equal("ready", server.StandardOutput.ReadLine())
        Return server
    End Function

    Private Shared Function Received(ByVal server As Process, ByVal recipients As String) As MimeMessage
        ' Field 2 is the comma-joined envelope recipient list and field 3 the base64 message, so
        ' blind copies are checked apart from the headers.
        Dim line() As String = server.StandardOutput.ReadLine().Split(" "c)
        Assert.Equal(recipients, line(2))
        Return MimeMessage.Load(New MemoryStream(Convert.FromBase64String(line(3))))
    End Function

    ' the 14 fields: sender name, address, -, reply-to, host, port, logon, user, password, SSL, -, timeout, -, size limit
    Private Shared Function Settings(ByVal port As Integer, ByVal replyTo As String) As String
        Return "山田 太郎,taro@example.com,," & replyTo & ",127.0.0.1," & port & ",0,,,0,,10000,,100000"
    End Function

    <Fact>
    Public Sub SendsFromTheSettings()
        File.WriteAllText(Path.Combine(dir, "a.txt"), "A")
        File.WriteAllText(Path.Combine(dir, "b.pdf"), "B")
        ' The listener must be up before Sender is called, and Received then reads the mails in
        ' the order they were sent.
        Dim server As Process = Smtpd(2701)
        Try
            Dim com As New ComClass1
            com.setinItem(Settings(2701, "reply@example.com"), "init@example.com", 1)
            Assert.Equal("", com.Sender("to@example.com", "cc@example.com", "bcc@example.com", "件名", "本文",
                                        Path.Combine(dir, "a.txt") & vbCrLf & Path.Combine(dir, "b.pdf")))
            ' The envelope order is to, cc, the initial BCC given to setinItem, and then the bcc
            ' argument.
            Dim message As MimeMessage = Received(server, "to@example.com,cc@example.com,init@example.com,bcc@example.com")
            Assert.Equal("""山田 太郎"" <taro@example.com>", message.From.ToString())
            Assert.Equal("reply@example.com", message.ReplyTo.ToString())
            ' No Bcc header may appear, although the envelope carries both blind copies.
            Assert.Null(message.Headers("Bcc"))
            Assert.Equal("件名", message.Subject)
            ' Line ends are set to CRLF before comparing, because the parsed body may use LF;
            ' under trial flag 1 the body is followed by blank lines and then the footer.
            Assert.StartsWith("本文" & vbCrLf & vbCrLf & vbCrLf & "☆彡", message.TextBody.Replace(vbLf, vbCrLf))
            Assert.Contains("本メールは「流星くん -for Mail-」で送信されています", message.TextBody)
            Assert.Equal({"a.txt", "b.pdf"}, message.Attachments.Select(Function(a) CType(a, MimePart).FileName))

            ' A second setinItem on the same object replaces the settings: "no-reply" gives no
            ' Reply-To, Nothing adds no recipient, and flag 0 leaves out the footer.
            com.setinItem(Settings(2701, "no-reply"), Nothing, 0)
            Assert.Equal("", com.Sender("to@example.com", "", "", "件名", "本文", ""))
            message = Received(server, "to@example.com")
            Assert.Empty(message.ReplyTo)
            Assert.Equal("本文", message.TextBody.TrimEnd())
        Finally
            ' Killing the listener in Finally frees port 2701 even when an assertion fails.
            server.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub ReturnsTheErrorText()
        Dim com As New ComClass1
        ' Nothing listens on port 2702, so Sender returns error text starting with "(-1)" instead
        ' of throwing.
        com.setinItem(Settings(2702, ""), "", 0)
        Assert.StartsWith("(-1)", com.Sender("to@example.com", "", "", "件名", "本文", ""))
        ' With only two of the fields given, the exception's type name comes back inside the
        ' returned string.
        com.setinItem("山田 太郎,taro@example.com", "", 0)
        Assert.Contains("IndexOutOfRangeException", com.Sender("to@example.com", "", "", "件名", "本文", ""))
    End Sub

    <Fact>
    Public Sub ChecksAddresses()
        Dim com As New ComClass1
        ' Empty entries are dropped and display names removed, leaving bare addresses.
        Assert.Equal({"a@example.com", "b@example.com"}, com.GetAddrStrs("太郎 <a@example.com>, , b@example.com"))
        Assert.Equal("太郎 <a@example.com>, b@example.com", com.GetNormalAddrs("太郎 <a@example.com>, , b@example.com"))
        ' An invalid entry anywhere makes both methods throw a plain Exception whose message
        ' quotes the entry.
        Assert.Contains("アドレス「bad」", Assert.Throws(Of Exception)(Function() com.GetAddrStrs("a@example.com, bad")).Message)
        Assert.Contains("アドレス「bad」", Assert.Throws(Of Exception)(Function() com.GetNormalAddrs("bad")).Message)
        ' A space is added only where a display name touches its angle bracket, so the entry led
        ' by the ideographic space and the bare bracketed address stay as they are.
        Assert.Equal("太郎 <a@example.com>,　<b@example.com>,花子 <c@example.com>", com.AddressRep("太郎<a@example.com>,　<b@example.com>,花子<c@example.com>"))
        Assert.Equal("<a@example.com>", com.AddressRep("<a@example.com>"))
    End Sub

    <Fact>
    Public Sub ReadsTheSystemFolderFromTheRegistry()
        Dim com As New ComClass1
        ' With throwOnMissing False the call also works when the key is absent, and an absent key
        ' gives an empty string; the test needs write access to HKLM.
        Registry.LocalMachine.DeleteSubKeyTree("Software\DrabeRix\Ryuseikun", False)
        Assert.Equal("", com.GetRyuseiSystemDir())
        Registry.LocalMachine.CreateSubKey("Software\DrabeRix\Ryuseikun").SetValue("SystemDir", "C:\Ryusei\system")
        Try
            Assert.Equal("C:\Ryusei\system", com.GetRyuseiSystemDir())
            Assert.Equal(GetType(ComClass1).Assembly.Location, com.GetVBPath())
        Finally
            Registry.LocalMachine.DeleteSubKeyTree("Software\DrabeRix\Ryuseikun")
        End Try
    End Sub

    <Fact>
    Public Sub AppliesToTheRegistrationServer()
        ' the stand-in; Mono's settings provider reads the config of the entry program, here the test
        ' runner's, so the test points PostUrl at it as the example's App.config does
        Dim settings As Configuration.ApplicationSettingsBase = CType(GetType(ComClass1).Assembly.GetType("RyuseiFuncVB.My.MySettings").GetProperty("Default").GetValue(Nothing), Configuration.ApplicationSettingsBase)
        settings("PostUrl") = "http://127.0.0.1:8732/"
        ' A background thread keeps the serving loop from holding the process open after the test.
        Dim serving As New Threading.Thread(Sub() RegistrationServer.Program.Serve("http://127.0.0.1:8732/")) With {.IsBackground = True}
        serving.Start()
        Dim printed As New StringWriter()
        Dim standardOut As TextWriter = Console.Out
        Console.SetOut(printed)
        ' each message box answered with OK, its text noted
        Dim shown As New List(Of String)
        ' A Windows Forms timer ticks through the modal box's message loop and answers every
        ' visible, unanswered form every 100 ms.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible AndAlso f.DialogResult = DialogResult.None).ToList()
                    shown.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                    ' Setting DialogResult closes the box with OK, and the Where filter stops the
                    ' same box from being counted twice.
                    box.DialogResult = DialogResult.OK
                Next
            End Sub
        timer.Start()
        Dim csv As String = Path.Combine(dir, "config2.csv")
        Dim com As New ComClass1
        Try
            ' A missing or empty config2.csv never reaches the server: both calls return -1,
            ' nothing is printed, and only one box appears.
            Assert.Equal(-1, com.UtoCos(dir, 1))
            File.WriteAllText(csv, "")
            Assert.Equal(-1, com.UtoCos(dir, 1))
            Assert.Equal("", printed.ToString())
            Assert.Single(shown)

            File.WriteAllText(csv, "会社名,山田 太郎", Encoding.GetEncoding(932))
            ' Accept is still unset, so the server refuses: -1 comes back, the file is unchanged,
            ' and the error box becomes shown(1).
            Assert.Equal(-1, com.UtoCos(dir, 2))
            Assert.Equal("会社名,山田 太郎", File.ReadAllText(csv, Encoding.GetEncoding(932)))
            RegistrationServer.Program.Accept = True
            ' Once accepted, the call returns 0 and empties the CSV, and the printout shows both
            ' requests, kind 2 and then kind 1.
            Assert.Equal(0, com.UtoCos(dir, 1))
            Assert.Equal(0, New FileInfo(csv).Length)
            Assert.Equal("version: 2.1.3|kind: 2|datacsv: 会社名,山田 太郎|version: 2.1.3|kind: 1|datacsv: 会社名,山田 太郎|",
                         printed.ToString().Replace(Environment.NewLine, "|"))
            Assert.Equal(4, shown.Count)
            Assert.Equal("Error: 申請は受け付けられませんでした。", shown(1))
            Assert.Equal("申請を受け付けました。", shown(3))
        Finally
            ' Restoring Console.Out and disposing the timer in Finally keeps later tests out of
            ' the captured writer.
            timer.Dispose()
            Console.SetOut(standardOut)
        End Try
    End Sub

End Class
