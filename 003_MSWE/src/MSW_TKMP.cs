/*
 * Builds a TKMP MailWriter from the base class's From, Reply-To, To, Cc, Bcc, Subject, Body and
 * attachment fields, then sends it through a TKMP SmtpClient configured from the Auth, Ssl and
 * Timeout settings. Send fills in headers and envelope recipients, builds the body part and checks
 * attachment sizes before it picks an authenticator and encryption mode, connects, sends and
 * closes. Setup and protocol failures are rethrown as MSWException with a code: -2 for bad
 * settings, -1 for connection trouble, 530 for login failure, the server's reply number for
 * command errors and 0 for non-address text.
 */
using System;
using System.IO;
using System.Net.Mail;

using TKMP.Net;
using TKMP.Writer;

namespace MSWE
{
    public class MSW_TKMP : MSW.MSW
    {
        // コンストラクタ
        public MSW_TKMP(string host, int port, MSW.AuthType auth, string user, string pass, MSW.SSLType ssl, int maxBytes)
            : base(host, port, auth, user, pass, ssl, maxBytes)
        {
        }

        // メール送信
        public override void Send()
        {
            MailWriter mw = new MailWriter();
            mw.MailAddressValidate = false;
            mw.Headers.Add("X-Mailer", "RyuseiKun-forMail-");
            try
            {
                try
                {
                    // The envelope sender gets the GetAddress result while the visible From header
                    // gets the GetNameAddress form; either failing is reported as code -2 with the
                    // underlying message appended.
                    mw.FromAddress = GetAddress(From); // SMTPサーバ内のチェック用
                    mw.Headers.Add("From", GetNameAddress(From));
                }
                catch (Exception ex)
                {
                    throw new MSW.MSWException(-2, "Fromが設定できませんでした。\n" + ex.Message);
                }
                if (ReplyTo.Length > 0)
                {
                    try
                    {
                        mw.Headers.Add("Reply-To", GetAddress(ReplyTo));
                    }
                    catch (Exception ex)
                    {
                        throw new MSW.MSWException(-2, "Reply-Toが設定できませんでした。\n" + ex.Message);
                    }
                }
                // To and Cc both go into the envelope list ToAddressList and also get a header; if
                // parsing yields no addresses, neither is added.
                if (To.Length > 0)
                {
                    MailAddress[] adrs = GetAddrList(To);
                    if (adrs.Length > 0)
                    {
                        mw.ToAddressList.AddRange(GetAddrStrList(adrs)); // SMTPサーバ内のチェック用
                        mw.Headers.Add("To", GetNameAddrJoinedStr(adrs));
                    }
                }
                if (Cc.Length > 0)
                {
                    MailAddress[] adrs = GetAddrList(Cc);
                    if (adrs.Length > 0)
                    {
                        mw.ToAddressList.AddRange(GetAddrStrList(adrs)); // SMTPサーバ内のチェック用
                        mw.Headers.Add("Cc", GetNameAddrJoinedStr(adrs));
                    }
                }
                // Bcc addresses are added only to the envelope list and never get a header, so the
                // other recipients do not see them.
                if (Bcc.Length > 0)
                {
                    MailAddress[] adrs = GetAddrList(Bcc);
                    if (adrs.Length > 0)
                    {
                        mw.ToAddressList.AddRange(GetAddrStrList(adrs)); // SMTPサーバ内のチェック用
                    }
                }
                mw.Headers.Add("Subject", Subject);

                // The body text is always encoded as ISO-2022-JP, whether it is sent alone or as
                // the first part of a multipart.
                TextPart textPart = new TextPart(Body, Charsets.ISO2022JP);

                if (Files.Count > 0)
                {
                    MultiPart multiPart = new MultiPart(new IPart[] { textPart });
                    long size = 0;
                    // A missing attachment stops the send with a plain Exception, which none of
                    // the catch blocks below convert, so it reaches the caller unchanged.
                    foreach (MSW.AttachInfo aif in Files.Get())
                    {
                        FileInfo fi = new FileInfo(aif.File);
                        if (!fi.Exists)
                        {
                            throw new Exception(string.Format("添付ファイル「{0}」が存在しません", aif.File));
                        }
                        if (aif.Mime.Length > 0)
                        {
                            multiPart.AddPart(new FilePart(fi.FullName, aif.Mime));
                        }
                        else
                        {
                            multiPart.AddPart(new FilePart(fi.FullName));
                        }
                        size += fi.Length;
                    }
                    // The summed file length is scaled by 3/2 before the limit check; for example,
                    // 1000 bytes of attachments become 1500, which fails when MaxBytes is 1400.
                    size = (size * 3) / 2;
                    if (size > MaxBytes) // バイト
                    {
                        throw new Exception(string.Format("添付ファイルが大きすぎます({0}バイト)", size));
                    }
                    mw.MainPart = multiPart;
                }
                else
                {
                    mw.MainPart = textPart;
                }

                // None leaves the authenticator null when it is passed to SmtpClient;
                // PopBeforeSmtp and any unlisted value are rejected with code -2 before any
                // connection is made.
                ISmtpLogon authenticator = null;
                switch (Auth)
                {
                    case MSW.AuthType.None:
                        authenticator = null;
                        break;
                    case MSW.AuthType.Auto:
                        authenticator = new AuthAuto(User, Pass);
                        break;
                    case MSW.AuthType.Plain:
                        authenticator = new AuthPlain(User, Pass);
                        break;
                    case MSW.AuthType.Login:
                        authenticator = new AuthLogin(User, Pass);
                        break;
                    case MSW.AuthType.CramMD5:
                        authenticator = new AuthCramMd5(User, Pass);
                        break;
                    case MSW.AuthType.PopBeforeSmtp:
                        throw new MSW.MSWException(-2, "Pop Before SMTPには対応していません");
                    default:
                        throw new MSW.MSWException(-2, "認証方法が不正です。お問い合わせください");                        
                }

                TKMP.Net.SmtpClient client = new TKMP.Net.SmtpClient(Host, Port, authenticator);
                // The two NoCheck modes use the same protocol as their checked counterparts and
                // differ only by attaching SmtpCertificateValidationNoCheck to the
                // CertificateValidation event.
                switch (Ssl)
                {
                    case MSW.SSLType.NONE:
                        client.AuthenticationProtocol = AuthenticationProtocols.None;
                        break;
                    case MSW.SSLType.StartTLS:
                        client.AuthenticationProtocol = AuthenticationProtocols.TLS;
                        break;
                    case MSW.SSLType.StartTLS_NoCheck:
                        client.AuthenticationProtocol = AuthenticationProtocols.TLS;
                        client.CertificateValidation += SmtpCertificateValidationNoCheck;
                        break;
                    case MSW.SSLType.SmtpOverSSL:
                        client.AuthenticationProtocol = AuthenticationProtocols.SSL;
                        break;
                    case MSW.SSLType.SmtpOverSSL_NoCheck:
                        client.AuthenticationProtocol = AuthenticationProtocols.SSL;
                        client.CertificateValidation += SmtpCertificateValidationNoCheck;
                        break;
                    default:
                        throw new MSW.MSWException(-2, "暗号化方法が不正です。お問い合わせください"); 
                }

                // A Timeout of zero or less leaves the client's own timeout in place.
                if (Timeout > 0) client.TimeOutInterval = Timeout;
                if (!client.Connect())
                    throw new MSW.MSWException(-1, "メールサーバへの接続に失敗しました");
                // Close sits in finally so the connection is closed even when SendMail throws; the
                // exception still goes on to the catch blocks below.
                try
                {
                    client.SendMail(mw);
                }
                finally
                {
                    client.Close();
                }
            }
            catch (IOException ex)
            {
                throw new MSW.MSWException(-1, "接続に失敗しました。\r\n" + ex.Message);
            }
            catch (LogonException)
            {
                throw new MSW.MSWException(530, "ログインに失敗しました");
            }
            catch (TKMP.Smtp.CommandResponseException ex)
            {
                throw new MSW.MSWException(ex.ResponseNumber, "通信に失敗しました\r\n" + ex.Message);
            }            
            catch (StringIsNotMailAddressException)
            {
                throw new MSW.MSWException(0, "アドレスの設定欄に、メールアドレス以外の文字列が入っている可能性があります。");
            }
        }

        /// <summary>
        /// Handler for the NoCheck modes: it sets Cancel to false, so this handler does not stop
        /// the connection whatever the certificate's state.
        /// </summary>
        private void SmtpCertificateValidationNoCheck(object sender, CertificateValidationArgs e)
        {
            e.Cancel = false;
        }
    }
}
