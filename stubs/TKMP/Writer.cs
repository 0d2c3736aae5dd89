// Replacement for the TKMP mail library (TKMP.Writer), which no registry serves: only the members
// that 003_MSWE/src/MSW_TKMP.cs calls, building the message with MimeKit.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using MimeKit;

namespace TKMP.Writer
{
    public enum Charsets { ISO2022JP }

    public class StringIsNotMailAddressException : Exception
    {
        public StringIsNotMailAddressException(string text) : base(text) { }
    }

    public interface IPart
    {
        MimeEntity Entity { get; }
    }

    // text/plain in ISO-2022-JP
    public class TextPart : IPart
    {
        public TextPart(string text, Charsets charset)
        {
            var part = new MimeKit.TextPart("plain");
            part.SetText(Encoding.GetEncoding("iso-2022-jp"), text);
            Entity = part;
        }

        public MimeEntity Entity { get; private set; }
    }

    // an attached file, base64, of the given MIME type or else one chosen from its extension
    public class FilePart : IPart
    {
        public FilePart(string path) : this(path, MimeTypes.GetMimeType(path)) { }

        public FilePart(string path, string mime)
        {
            Entity = new MimePart(mime)
            {
                Content = new MimeContent(new MemoryStream(File.ReadAllBytes(path))),
                ContentDisposition = new ContentDisposition(ContentDisposition.Attachment),
                ContentTransferEncoding = ContentEncoding.Base64,
                FileName = Path.GetFileName(path)
            };
        }

        public MimeEntity Entity { get; private set; }
    }

    // multipart/mixed of its parts
    public class MultiPart : IPart
    {
        private readonly Multipart multipart = new Multipart("mixed");

        public MultiPart(IPart[] parts)
        {
            foreach (var part in parts) AddPart(part);
        }

        public void AddPart(IPart part)
        {
            multipart.Add(part.Entity);
        }

        public MimeEntity Entity { get { return multipart; } }
    }

    public class MailWriter
    {
        internal readonly MimeMessage Message = new MimeMessage();

        public MailWriter()
        {
            // the headers come from Headers.Add, in order; Date and Message-Id stay
            Message.Headers.Remove(HeaderId.From);
            Message.Headers.Remove(HeaderId.Subject);
            ToAddressList = new List<string>();
        }

        public bool MailAddressValidate { get; set; }

        public HeaderList Headers { get { return Message.Headers; } }

        // envelope sender
        public string FromAddress { get; set; }

        // envelope recipients: To, Cc and Bcc
        public List<string> ToAddressList { get; private set; }

        public IPart MainPart { get; set; }

        internal MailboxAddress Mailbox(string address)
        {
            MailboxAddress mailbox;
            if (MailAddressValidate && !MailboxAddress.TryParse(address, out mailbox))
                throw new StringIsNotMailAddressException(address);
            return new MailboxAddress("", address);
        }
    }
}
