/*
 * Sends mail through MSW.MSW objects to 127.0.0.1. Each test that sends starts a Python SMTP
 * server script on a fixed port, which prints ready and then one line per received mail. MimeKit
 * parses that line back so the test can check headers, charset and attachments. Other tests check
 * refusals made before connecting and the error codes MSWException carries.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Authentication;
using MimeKit;
using Xunit;

// MSW as ComClass1.Sender calls it: MSW.Get loads MSWE.DLL, which sends through stubs/TKMP
public class MSWTests
{
    /// <summary>
    /// Defaults are no authentication, no SSL, password pass and a 100000-byte limit; From carries
    /// a Japanese display name.
    /// </summary>
    static MSW.MSW Mail(int port, MSW.AuthType auth = MSW.AuthType.None, MSW.SSLType ssl = MSW.SSLType.NONE, string pass = "pass", int maxBytes = 100000)
    {
        var mail = MSW.MSW.Get("127.0.0.1", port, auth, "user", pass, ssl, maxBytes);
        mail.From = "差出人 <from@example.com>";
        mail.To = "to@example.com";
        mail.Timeout = 10000;
        return mail;
    }

    // smtpd.py (aiosmtpd)
    static Process Smtpd(int port, string mode)
    {
        var info = new ProcessStartInfo("/usr/bin/python3", "smtpd.py " + port + " " + mode)
        {
            UseShellExecute = false, RedirectStandardOutput = true, WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
        };
        var server = Process.Start(info);
        // Blocks until the server reports ready, so no send races the server's start.
        Assert.Equal("ready", server.StandardOutput.ReadLine());
        return server;
    }

    static MimeMessage Received(Process server, string recipients)
    {
        // A line holds MAIL, the envelope sender, the comma-joined envelope recipients and the raw
        // message in base64.
        var line = server.StandardOutput.ReadLine().Split(' ');
        Assert.Equal(new[] { "MAIL", "from@example.com", recipients }, line.Take(3));
        return MimeMessage.Load(new MemoryStream(Convert.FromBase64String(line[3])));
    }

    [Fact]
    public void SendsJapaneseMailWithAttachments()
    {
        var dir = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName;
        File.WriteAllText(Path.Combine(dir, "a.txt"), "A");
        File.WriteAllBytes(Path.Combine(dir, "b.pdf"), new byte[] { 1, 2, 3 });
        var server = Smtpd(2601, "none");
        try
        {
            var mail = Mail(2601);
            mail.ReplyTo = "返信先 <reply@example.com>";
            mail.To = "宛先 <to@example.com>, to2@example.com";
            mail.Cc = "写し <cc@example.com>, cc2@example.com";
            mail.Bcc = "bcc@example.com";
            mail.Subject = "件名です";
            mail.Body = "本文です。";
            mail.Files.Add(Path.Combine(dir, "a.txt"));
            mail.Files.Add(Path.Combine(dir, "b.pdf"), "application/pdf");
            mail.Send();

            // Envelope recipients are the To, Cc and Bcc addresses in that order, without display
            // names, while no Bcc header is written.
            var message = Received(server, "to@example.com,to2@example.com,cc@example.com,cc2@example.com,bcc@example.com");
            Assert.Equal("差出人", message.From.Mailboxes.Single().Name);
            Assert.Equal("reply@example.com", message.ReplyTo.Mailboxes.Single().Address);
            Assert.Equal(new[] { "宛先", "" }, message.To.Mailboxes.Select(a => a.Name));
            Assert.Equal(new[] { "cc@example.com", "cc2@example.com" }, message.Cc.Mailboxes.Select(a => a.Address));
            Assert.Null(message.Headers["Bcc"]);
            Assert.Equal("RyuseiKun-forMail-", message.Headers["X-Mailer"]);
            Assert.Equal("件名です", message.Subject);
            Assert.Equal("iso-2022-jp", message.BodyParts.OfType<TextPart>().First().ContentType.Charset);
            Assert.Equal("本文です。", message.TextBody.TrimEnd());
            // a.txt, added without a type, is sent as text/plain; b.pdf keeps the type it was
            // given.
            Assert.Equal(new[] { "a.txt text/plain", "b.pdf application/pdf" },
                message.Attachments.OfType<MimePart>().Select(a => a.FileName + " " + a.ContentType.MimeType));
        }
        finally
        {
            // Killed in finally so that a failed assert doesn't leave the port taken.
            server.Kill();
        }
    }

    [Fact]
    public void RefusesWhatMSW_TKMPChecks()
    {
        var file = Path.GetTempFileName();
        File.WriteAllBytes(file, new byte[700]);
        // No server is started on 2602 here, so only the last send, which passes every check,
        // reaches the connection and fails with -1.
        var mail = Mail(2602);
        mail.From = "not an address";
        Assert.Equal(-2, Assert.Throws<MSW.MSWException>(() => mail.Send()).ErrCode);
        mail = Mail(2602, maxBytes: 1000);
        mail.Files.Add(file);
        // A 700-byte attachment is counted as 1050 bytes, over the limit of 1000.
        Assert.Contains("大きすぎます(1050バイト)", Assert.Throws<Exception>(() => mail.Send()).Message);
        mail = Mail(2602);
        mail.Files.Add(file + ".missing");
        Assert.Contains("存在しません", Assert.Throws<Exception>(() => mail.Send()).Message);
        Assert.Equal(-2, Assert.Throws<MSW.MSWException>(() => Mail(2602, MSW.AuthType.PopBeforeSmtp).Send()).ErrCode);
        Assert.Equal(-1, Assert.Throws<MSW.MSWException>(() => Mail(2602).Send()).ErrCode);
    }

    [Fact]
    public void KeepsAttachesAndAddressForms()
    {
        var mail = Mail(2602);
        // Duplicates are kept once, a second Add of b.pdf with a type only sets its type, and
        // removing an absent name raises no error.
        mail.Files.AddRange("a.txt", "b.pdf", "a.txt");
        mail.Files.Add("b.pdf", "application/pdf");
        mail.Files.Remove("absent.txt");
        Assert.Equal(new[] { "a.txt", "b.pdf" }, mail.Files.List());
        Assert.Equal(new[] { "", "application/pdf" }, mail.Files.Get().Select(a => a.Mime));
        Assert.Equal("名前 <a@example.com>", MSW.MSW.GetNameAddress("名前 <a@example.com>"));
        // A bare address comes back wrapped in angle brackets.
        Assert.Equal("<a@example.com>", MSW.MSW.GetNameAddress("a@example.com"));
        Assert.Equal("a@example.com", MSW.MSW.GetAddress("名前 <a@example.com>"));
        Assert.Contains("「bad」", Assert.Throws<Exception>(() => MSW.MSW.GetAddress("bad")).Message);
        Assert.Contains("Host = 127.0.0.1", mail.ToString());
        // ToString shows the host but not the password.
        Assert.DoesNotContain("= pass", mail.ToString());
        // one bad address rejects the whole list before anything is sent
        mail.To = "a@example.com, bad";
        Assert.Contains("アドレス「bad」", Assert.Throws<Exception>(() => mail.Send()).Message);
    }

    [Theory]
    [InlineData(MSW.AuthType.Auto)]
    [InlineData(MSW.AuthType.Plain)]
    [InlineData(MSW.AuthType.Login)]
    [InlineData(MSW.AuthType.CramMD5)]
    public void LogsOn(MSW.AuthType auth)
    {
        var server = Smtpd(2603, "none");
        try
        {
            Mail(2603, auth).Send();
            Received(server, "to@example.com");
            // With a wrong password, the server's reply code 530 becomes the ErrCode.
            Assert.Equal(530, Assert.Throws<MSW.MSWException>(() => Mail(2603, auth, pass: "wrong").Send()).ErrCode);
        }
        finally
        {
            server.Kill();
        }
    }

    [Theory]
    [InlineData("starttls", MSW.SSLType.StartTLS, MSW.SSLType.StartTLS_NoCheck)]
    [InlineData("ssl", MSW.SSLType.SmtpOverSSL, MSW.SSLType.SmtpOverSSL_NoCheck)]
    public void ChecksTheCertificateUnlessNoCheck(string mode, MSW.SSLType check, MSW.SSLType noCheck)
    {
        var server = Smtpd(2604, mode);
        try
        {
            // With checking on, the server's certificate fails validation; the NoCheck type
            // accepts it and the mail goes through.
            Assert.Throws<AuthenticationException>(() => Mail(2604, ssl: check).Send());
            Mail(2604, MSW.AuthType.Auto, noCheck).Send();
            Received(server, "to@example.com");
            // an error reply of the server carries its number
            var mail = Mail(2604, ssl: noCheck);
            mail.To = "reject@example.com";
            Assert.Equal(550, Assert.Throws<MSW.MSWException>(() => mail.Send()).ErrCode);
        }
        finally
        {
            server.Kill();
        }
    }
}
