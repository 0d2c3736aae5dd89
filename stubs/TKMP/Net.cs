// Replacement for the TKMP mail library (TKMP.Net, TKMP.Smtp), which no registry serves: only the
// members that 003_MSWE/src/MSW_TKMP.cs calls, sending through MailKit.
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using MailKit.Security;
using TKMP.Writer;

namespace TKMP.Smtp
{
    public class CommandResponseException : Exception
    {
        public CommandResponseException(int responseNumber, string message) : base(message)
        {
            ResponseNumber = responseNumber;
        }

        public int ResponseNumber { get; private set; }
    }
}

namespace TKMP.Net
{
    public enum AuthenticationProtocols { None, TLS, SSL }

    public class LogonException : Exception
    {
        public LogonException(string message, Exception innerException) : base(message, innerException) { }
    }

    public class CertificateValidationArgs : EventArgs
    {
        public bool Cancel { get; set; }
    }

    public interface ISmtpLogon
    {
        void Logon(MailKit.Net.Smtp.SmtpClient client);
    }

    // the best method that the server offers
    public class AuthAuto : ISmtpLogon
    {
        protected readonly NetworkCredential credential;

        public AuthAuto(string user, string pass)
        {
            credential = new NetworkCredential(user, pass);
        }

        public virtual void Logon(MailKit.Net.Smtp.SmtpClient client)
        {
            client.Authenticate(credential);
        }
    }

    public class AuthPlain : AuthAuto
    {
        public AuthPlain(string user, string pass) : base(user, pass) { }

        public override void Logon(MailKit.Net.Smtp.SmtpClient client)
        {
            client.Authenticate(new SaslMechanismPlain(credential));
        }
    }

    public class AuthLogin : AuthAuto
    {
        public AuthLogin(string user, string pass) : base(user, pass) { }

        public override void Logon(MailKit.Net.Smtp.SmtpClient client)
        {
            client.Authenticate(new SaslMechanismLogin(credential));
        }
    }

    public class AuthCramMd5 : AuthAuto
    {
        public AuthCramMd5(string user, string pass) : base(user, pass) { }

        public override void Logon(MailKit.Net.Smtp.SmtpClient client)
        {
            client.Authenticate(new SaslMechanismCramMd5(credential));
        }
    }

    public class SmtpClient
    {
        private readonly string host;
        private readonly int port;
        private readonly ISmtpLogon logon;
        private readonly MailKit.Net.Smtp.SmtpClient client = new MailKit.Net.Smtp.SmtpClient();

        public SmtpClient(string host, int port, ISmtpLogon logon)
        {
            this.host = host;
            this.port = port;
            this.logon = logon;
        }

        public AuthenticationProtocols AuthenticationProtocol { get; set; }

        // raised with Cancel true when the server certificate has errors
        public event EventHandler<CertificateValidationArgs> CertificateValidation;

        // milliseconds
        public int TimeOutInterval { get; set; }

        // false when the server cannot be reached
        public bool Connect()
        {
            if (TimeOutInterval > 0) client.Timeout = TimeOutInterval;
            client.ServerCertificateValidationCallback = (sender, certificate, chain, errors) =>
            {
                if (errors == SslPolicyErrors.None) return true;
                var args = new CertificateValidationArgs { Cancel = true };
                if (CertificateValidation != null) CertificateValidation(this, args);
                return !args.Cancel;
            };
            var options = AuthenticationProtocol == AuthenticationProtocols.TLS ? SecureSocketOptions.StartTls
                : AuthenticationProtocol == AuthenticationProtocols.SSL ? SecureSocketOptions.SslOnConnect
                : SecureSocketOptions.None;
            try
            {
                client.Connect(host, port, options);
                if (logon != null) logon.Logon(client);
            }
            catch (SocketException)
            {
                return false;
            }
            catch (SslHandshakeException ex)
            {
                throw new System.Security.Authentication.AuthenticationException(ex.Message, ex);
            }
            catch (MailKit.Security.AuthenticationException ex)
            {
                throw new LogonException(ex.Message, ex);
            }
            return true;
        }

        public void SendMail(MailWriter mail)
        {
            mail.Message.Body = mail.MainPart.Entity;
            try
            {
                client.Send(mail.Message, mail.Mailbox(mail.FromAddress), mail.ToAddressList.Select(mail.Mailbox));
            }
            catch (MailKit.Net.Smtp.SmtpCommandException ex)
            {
                throw new TKMP.Smtp.CommandResponseException((int)ex.StatusCode, ex.Message);
            }
            catch (MailKit.Net.Smtp.SmtpProtocolException ex)
            {
                throw new IOException(ex.Message, ex);
            }
        }

        public void Close()
        {
            if (client.IsConnected) client.Disconnect(true);
            client.Dispose();
        }
    }
}
