using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Net.Mail;
using System.Reflection;
using System.IO;

namespace MSW {
    /// <summary>
    /// 認証方式
    /// </summary>
    public enum AuthType { None, Auto, Plain, Login, CramMD5, PopBeforeSmtp }
    /// <summary>
    /// SSL/TLSの種類
    /// </summary>
    public enum SSLType { NONE, StartTLS, StartTLS_NoCheck, SmtpOverSSL, SmtpOverSSL_NoCheck }

    /// <summary>
    /// MSWインスタンス
    /// </summary>
    public abstract class MSW {
        /// <summary>
        /// MSWEのファイル名
        /// </summary>
        private const string DLL_NAME = "MSWE.DLL";

        /// <summary>
        /// MSWEのアセンブリ
        /// </summary>
        private static readonly Assembly dll = Assembly.LoadFrom(Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), DLL_NAME));

        /// <summary>
        /// MSW実装が生成する
        /// </summary>
        public abstract void Send();

        /// <summary>
        /// MSWインスタンスを生成する
        /// </summary>
        /// <param name="host">SMTPホスト; ex.smtp.example.com</param>
        /// <param name="port">SMTPポート番号; ex.25</param>
        /// <param name="auth">SMTP認証タイプ</param>
        /// <param name="user">ユーザ名</param>
        /// <param name="pass">パスワード</param>
        /// <param name="ssl">SSLの種類</param>
        /// <param name="maxBytes">最大バイト数 (日本語1文字は2byte換算)</param>
        /// <returns>MSWインスタンス</returns>
        public static MSW Get(string host, int port, AuthType auth, string user, string pass, SSLType ssl, int maxBytes) {
            // The implementation type is looked up by name in the companion assembly; the argument
            // order must match its constructor exactly, or creation fails at run time.
            return (MSW)Activator.CreateInstance(dll.GetType("MSWE.MSW_TKMP"), host, port, auth, user, pass, ssl, maxBytes);
        }


        /// <summary>
        /// MSWインスタンスを生成する
        /// </summary>
        /// <param name="host">SMTPホスト; ex.smtp.example.com</param>
        /// <param name="port">SMTPポート番号; ex.25</param>
        /// <param name="auth">SMTP認証タイプ</param>
        /// <param name="user">ユーザ名</param>
        /// <param name="pass">パスワード</param>
        /// <param name="ssl">SSLの種類</param>
        /// <param name="maxBytes">最大バイト数 (日本語1文字は2byte換算)</param>
        public MSW(string host, int port, AuthType auth, string user, string pass, SSLType ssl, int maxBytes) {
            this.Host     = host;
            this.Port     = port;
            this.Auth     = auth;
            this.User     = user;
            this.Pass     = pass;
            this.Ssl      = ssl;
            this.MaxBytes = maxBytes;

            // PopHost and PopPort start empty and zero; they only matter when Auth is
            // PopBeforeSmtp and must be set by the caller afterwards.
            this.PopHost = "";
            this.PopPort = 0;

            // Address, subject and body fields start as empty strings rather than null so that
            // ToString and the address helpers can read them without null checks.
            this.From     = "";
            this.ReplyTo  = "";
            this.To       = "";
            this.Cc       = "";
            this.Bcc      = "";
            this.Subject  = "";
            this.Body     = "";
            this.Files    = new Attaches();

            // Zero means the sender keeps its own default timeout.
            this.Timeout  = 0;
        }

        /// <summary>
        /// プロパティ情報の文字列表現
        /// </summary>
        /// <returns>プロパティ情報の文字列表現</returns>
        public override string ToString() {
            var rets = new StringBuilder();
            var properties = this.GetType().GetProperties();
            // Lists every public property, including subclass ones; Pass is masked and a property
            // left null is shown empty.
            foreach (var i in properties) rets.AppendLine(string.Format("{0} = {1}", i.Name, i.Name == nameof(Pass) ? "********" : i.GetValue(this, null)));
            return rets.ToString();
        }

        /// <summary>
        /// SMTP(ホスト名を含む)情報
        /// </summary>
        public string Host { get; protected set; }

        /// <summary>
        /// SMTPポート情報
        /// </summary>
        public int Port { get; protected set; }

        /// <summary>
        /// POP BEFORE SMTP認証時に使用するPOPのホスト情報
        /// </summary>
        public string PopHost { get; set; }

        /// <summary>
        /// POP BEFORE SMTP認証時に使用するPOPのポート情報
        /// </summary>
        public int PopPort { get; set; }

        /// <summary>
        /// SMTP認証情報
        /// </summary>
        public AuthType Auth { get; protected set; }

        /// <summary>
        /// SMTP認証に使用するユーザ名
        /// </summary>
        public string User { get; protected set; }

        /// <summary>
        /// SMTP認証に使用するパスワード
        /// </summary>
        public string Pass { get; protected set; }

        /// <summary>
        /// SSLの種類情報
        /// </summary>
        public SSLType Ssl { get; protected set; }

        /// <summary>
        /// 送信者情報
        /// </summary>
        public string From { get; set; }

        /// <summary>
        /// 返信先情報
        /// </summary>
        public string ReplyTo { get; set; }

        /// <summary>
        /// 送信先情報
        /// </summary>
        public string To { get; set; }

        /// <summary>
        /// 送信先(Cc)情報
        /// </summary>
        public string Cc { get; set; }

        /// <summary>
        /// 送信先(Bcc)情報
        /// </summary>
        public string Bcc { get; set; }

        /// <summary>
        /// メール本文情報
        /// </summary>
        public string Body { get; set; }

        /// <summary>
        /// メール件名情報
        /// </summary>
        public string Subject { get; set; }

        /// <summary>
        /// メールに添付するファイルの情報の集合
        /// </summary>
        public Attaches Files { get; protected set; }

        /// <summary>
        /// メールの最大バイト数
        /// </summary>
        public int MaxBytes { get; protected set; }

        /// <summary>
        /// SMTPタイムアウト時間 ミリ秒 0の場合はデフォルト値
        /// </summary>
        public int Timeout { get; set; }


        #region ★以下は連携用メンバ
        /// <summary>
        /// MailAddressのリストに変換する。不正な値が混ざっていた場合は例外とする
        /// </summary>
        /// <param name="addrStr">カンマ区切りのメールアドレス、部分名+メールアドレス</param>
        /// <returns>MailAddressのリスト</returns>
        protected static MailAddress[] GetAddrList(string addrStr)
        {
            var rets = new List<MailAddress>();
            // Splits on commas only, so a display name containing a comma, even inside quotes, is
            // cut into two pieces and reported as invalid.
            foreach (var i in addrStr.Split(','))
            {
                var iTrm = i.Trim();
                if (iTrm.Length == 0) continue;
                try
                {
                    // Each piece may be a bare address or a name with an address in angle
                    // brackets; MailAddress does the parsing.
                    rets.Add(new MailAddress(iTrm));
                }
                catch
                {
                    // 失敗したら例外
                    throw new Exception(string.Format("「{0}」内のアドレス「{1}」を不正だと判定しました。", addrStr, iTrm));
                }
            }
            // The first bad piece aborts the whole list; no partial result is returned.
            return rets.ToArray();
        }

        /// <summary>
        /// MailAddress内のメールアドレスリストを取得する。
        /// </summary>
        /// <param name="addrs">MailAddress</param>
        /// <returns>メールアドレスのリスト</returns>
        protected static string[] GetAddrStrList(params MailAddress[] addrs)
        {
            var rets = new List<string>();
            // Keeps only the address part, dropping any display name.
            foreach (var i in addrs) rets.Add(i.Address);
            return rets.ToArray();
        }

        /// <summary>
        /// MailAddress内の部分名+メールアドレスリストを取得する。
        /// </summary>
        /// <param name="addrs">MailAddress</param>
        /// <returns>メールアドレスのリスト</returns>
        protected static string[] GetNameAddrStrList(params MailAddress[] addrs)
        {
            var rets = new List<string>();
            // Each entry takes the form "Name <addr>", or "<addr>" when there is no display name.
            foreach (var i in addrs) rets.Add(GetNameAddress(i));
            return rets.ToArray();
        }

        /// <summary>
        /// MailAddress内のメールアドレスリスト(カンマ区切り)を取得する。
        /// </summary>
        /// <param name="addrs">MailAddress</param>
        /// <returns>メールアドレスのリストを内部にカンマを含む1つの文字列として出力</returns>
        protected static string GetAddrJoinedStr(params MailAddress[] addrs) { return string.Join(", ", GetAddrStrList(addrs)); }

        /// <summary>
        /// MailAddress内の部分名+メールアドレスリスト(カンマ区切り)を取得する。(部分名+' &lt;'+メールアドレス+'&gt;')
        /// </summary>
        /// <param name="addrs">MailAddress</param>
        /// <returns>メールアドレスのリストを内部にカンマを含む1つの文字列として出力</returns>
        protected static string GetNameAddrJoinedStr(params MailAddress[] addrs) { return string.Join(", ", GetNameAddrStrList(addrs)); }

        /// <summary>
        /// メールアドレスを取得する。不正な値の場合は例外とする。
        /// </summary>
        /// <param name="nameAddr">部分名+メールアドレス</param>
        /// <returns>メールアドレス</returns>        
        public static string GetAddress(string nameAddr)
        {
            try
            {
                // Any parsing failure, including null or empty input, is rethrown as a plain
                // Exception whose message quotes the input.
                return GetAddress(new MailAddress(nameAddr));
            }
            catch 
            {
                throw new Exception(string.Format("アドレス「{0}」を不正だと判定しました。", nameAddr));
            }
        }

        /// <summary>
        /// メールアドレスを取得する
        /// </summary>
        /// <param name="mail">MailAddress</param>
        /// <returns>メールアドレス</returns>      
        public static string GetAddress(MailAddress mail) { return mail.Address; }

        /// <summary>
        /// 部分名+メールアドレスを取得する
        /// </summary>
        /// <param name="addr">MailAddress</param>
        /// <returns>部分名+メールアドレス</returns>      
        public static string GetNameAddress(MailAddress addr) { return GetNameAddress(addr.DisplayName, addr.Address); }

        /// <summary>
        /// 部分名+メールアドレスを取得する。不正な値の場合は例外とする。
        /// </summary>
        /// <param name="nameAddr">部分名+メールアドレス</param>
        /// <returns>部分名+メールアドレス</returns>        
        public static string GetNameAddress(string nameAddr)
        {
            try
            {
                return GetNameAddress(new MailAddress(nameAddr));
            }
            catch 
            {
                throw new Exception(string.Format("アドレス「{0}」を不正だと判定しました。", nameAddr));
            }
        }

        /// <summary>
        /// 部分名+メールアドレスを取得する
        /// </summary>
        /// <param name="name">部分名</param>
        /// <param name="addr">メールアドレス</param>
        /// <returns>部分名+メールアドレス</returns>      
        public static string GetNameAddress(string name, string addr) {
            // Null parts are treated as empty so the format call always produces a string.
            if (name == null) name = "";
            if (addr == null) addr = "";
            return string.Format("{0} <{1}>", name, addr).Trim();
        }
        #endregion
    }
}
