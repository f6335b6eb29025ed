// STAND-IN for the paid mail library that 003 (BiPrintEmail) was written against: only the members
// that its EmailPrinter calls. MIME mail (.eml), S/MIME signatures and encryption are handled by
// MimeKit, Outlook .msg files are read with MsgReader. A private key is "at hand" when a PKCS#12
// file (.pfx or .p12, no password) holding it lies in the folder named by SMIME_KEYS.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using MimeKit;
using MimeKit.Cryptography;

namespace Rebex.Mime
{
    public class ContentType
    {
        public ContentType(string mediaType) { MediaType = mediaType; }
        public string MediaType { get; private set; }
    }
}

namespace Rebex.Mail
{
    public class MailMessage
    {
        MimeMessage message = new MimeMessage();
        readonly List<TextPart> views = new List<TextPart>();
        readonly List<MimePart> attachments = new List<MimePart>();
        MimeEntity decrypted;

        public void Load(string path)
        {
            message = Path.GetExtension(path).Equals(".msg", StringComparison.OrdinalIgnoreCase) ? FromOutlook(path) : MimeMessage.Load(path);
            Split();
        }

        static MimeMessage FromOutlook(string path)
        {
            using (MsgReader.Outlook.Storage.Message msg = new MsgReader.Outlook.Storage.Message(path))
            {
                // Only the subject, the sender, the text and HTML bodies and the attachments are
                // copied from the Outlook file, so its recipients, date and other headers are lost
                // here, whereas the real Rebex MailMessage keeps them when it loads a .msg file.
                MimeMessage mime = new MimeMessage();
                mime.Subject = msg.Subject ?? "";
                if (msg.Sender != null && !string.IsNullOrEmpty(msg.Sender.Email))
                    mime.From.Add(new MailboxAddress(msg.Sender.DisplayName ?? "", msg.Sender.Email));
                BodyBuilder body = new BodyBuilder { TextBody = msg.BodyText, HtmlBody = msg.BodyHtml };
                foreach (MsgReader.Outlook.Storage.Attachment att in msg.Attachments.OfType<MsgReader.Outlook.Storage.Attachment>())
                    body.Attachments.Add(att.FileName, att.Data);
                mime.Body = body.ToMessageBody();
                return mime;
            }
        }

        /// <summary>Sorts the parts of the body into its alternative views and its attachments.</summary>
        void Split()
        {
            views.Clear();
            attachments.Clear();
            foreach (MimePart part in message.BodyParts.OfType<MimePart>())
            {
                TextPart text = part as TextPart;
                if (text != null && !part.IsAttachment)
                    views.Add(text);
                else if (!(part is ApplicationPkcs7Mime) && !(part is ApplicationPkcs7Signature))
                    attachments.Add(part);
            }
        }

        public bool IsSigned
        {
            get
            {
                ApplicationPkcs7Mime pkcs7 = message.Body as ApplicationPkcs7Mime;
                return message.Body is MultipartSigned || (pkcs7 != null && pkcs7.SecureMimeType == SecureMimeType.SignedData);
            }
        }

        public void RemoveSignature()
        {
            if (message.Body is MultipartSigned)
            {
                message.Body = ((MultipartSigned)message.Body)[0];
            }
            else
            {
                MimeEntity content;
                using (TemporarySecureMimeContext context = new TemporarySecureMimeContext())
                    ((ApplicationPkcs7Mime)message.Body).Verify(context, out content);
                message.Body = content;
            }
            Split();
        }

        public bool IsEncrypted
        {
            get
            {
                ApplicationPkcs7Mime pkcs7 = message.Body as ApplicationPkcs7Mime;
                return pkcs7 != null && pkcs7.SecureMimeType == SecureMimeType.EnvelopedData;
            }
        }

        public bool CanDecrypt
        {
            get
            {
                if (decrypted == null)
                {
                    try
                    {
                        using (TemporarySecureMimeContext context = new TemporarySecureMimeContext())
                        {
                            string keys = Environment.GetEnvironmentVariable("SMIME_KEYS");
                            if (!string.IsNullOrEmpty(keys) && Directory.Exists(keys))
                                foreach (string pfx in Directory.GetFiles(keys).Where(f => f.EndsWith(".pfx") || f.EndsWith(".p12")))
                                    using (FileStream stream = File.OpenRead(pfx))
                                        context.Import(stream, "");
                            decrypted = ((ApplicationPkcs7Mime)message.Body).Decrypt(context);
                        }
                    }
                    catch (Exception)
                    {
                        return false;
                    }
                }
                return true;
            }
        }

        public void Decrypt()
        {
            if (!CanDecrypt)
                throw new InvalidOperationException("No private key to decrypt this message.");
            message.Body = decrypted;
            Split();
        }

        TextPart View(string subtype) { return views.FirstOrDefault(v => subtype == "html" ? v.IsHtml : v.IsPlain); }

        public bool HasBodyHtml { get { return View("html") != null; } }
        public bool HasBodyText { get { return View("plain") != null; } }
        public string BodyText { get { TextPart plain = View("plain"); return plain == null ? "" : plain.Text; } }

        public string BodyHtml
        {
            get { TextPart html = View("html"); return html == null ? "" : html.Text; }
            set
            {
                TextPart html = View("html");
                if (html == null)
                    views.Add(html = new TextPart("html"));
                html.Text = value;
            }
        }

        public AlternateViewCollection AlternateViews { get { return new AlternateViewCollection(views); } }
        public AttachmentCollection Attachments { get { return new AttachmentCollection(attachments); } }

        /// <summary>Writes the message as MIME: its views, and its attachments if any are left.</summary>
        public void Save(string path)
        {
            MimeEntity body = views.Count == 1 ? (MimeEntity)views[0] : new MultipartAlternative(views.ToArray());
            if (attachments.Count > 0)
            {
                Multipart mixed = new Multipart("mixed") { body };
                attachments.ForEach(mixed.Add);
                body = mixed;
            }
            message.Body = body;
            message.WriteTo(path);
        }
    }

    public class AlternateView
    {
        internal AlternateView(TextPart part) { ContentType = new Rebex.Mime.ContentType(part.ContentType.MimeType); }
        public Rebex.Mime.ContentType ContentType { get; private set; }
    }

    public class AlternateViewCollection
    {
        readonly List<TextPart> views;
        internal AlternateViewCollection(List<TextPart> views) { this.views = views; }
        public int Count { get { return views.Count; } }
        public AlternateView this[int index] { get { return new AlternateView(views[index]); } }
        public void RemoveAt(int index) { views.RemoveAt(index); }
    }

    public class Attachment
    {
        readonly MimePart part;
        internal Attachment(MimePart part) { this.part = part; }
        public string FileName { get { return part.FileName; } }

        public void Save(string path)
        {
            using (FileStream file = File.Create(path))
                part.Content.DecodeTo(file);
        }
    }

    public class AttachmentCollection : IEnumerable<Attachment>
    {
        readonly List<MimePart> attachments;
        internal AttachmentCollection(List<MimePart> attachments) { this.attachments = attachments; }
        public int Count { get { return attachments.Count; } }
        public void RemoveAt(int index) { attachments.RemoveAt(index); }
        public IEnumerator<Attachment> GetEnumerator() { return attachments.Select(a => new Attachment(a)).GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }
}
