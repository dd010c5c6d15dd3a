// Stand-in for the Chilkat .NET library's mail classes (MailMan, Email, Imap, MessageSet, EmailBundle): only the
// members that 010_BrataLix calls (Send_Mail, ScanAndSaveAttachment), done with MailKit and MimeKit.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using MailKit;
using MailKit.Net.Imap;
using MailKit.Net.Smtp;
using MailKit.Search;
using MailKit.Security;
using MimeKit;

namespace Chilkat
{
    /// <summary>
    /// Email, MailMan, Imap, MessageSet and EmailBundle mimic Chilkat on top of MailKit and
    /// MimeKit. MailMan.SendEmail calls Build, which turns an Email's addresses, bodies and
    /// attachment paths into a MimeMessage. Imap wraps each fetched MimeMessage in an Email inside
    /// an EmailBundle. Failures are caught and reported through LastErrorText and a false or null
    /// result.
    /// </summary>
    public class Email
    {
        internal MimeMessage Received;
        readonly List<string> files = new List<string>();
        readonly InternetAddressList to = new InternetAddressList(), cc = new InternetAddressList();
        string text, html;

        public bool LastMethodSuccess { get; private set; }
        public string Subject { get; set; } = "";
        public string From { get; set; } = "";

        /// <summary>Attaches a file; returns its content type, or null when the file is missing.</summary>
        public string AddFileAttachment(string path)
        {
            LastMethodSuccess = File.Exists(path);
            if (!LastMethodSuccess) return null;
            files.Add(path);
            return MimeTypes.GetMimeType(path);
        }

        public bool AddTo(string friendlyName, string emailAddress) => Add(to, friendlyName, emailAddress);

        public bool AddCC(string friendlyName, string emailAddress) => Add(cc, friendlyName, emailAddress);

        public void ClearCC() => cc.Clear();

        static bool Add(InternetAddressList list, string name, string address)
        {
            if (string.IsNullOrWhiteSpace(address)) return false;
            list.Add(new MailboxAddress(name ?? "", address.Trim()));
            return true;
        }

        public bool AddPlainTextAlternativeBody(string body) { text = body; return true; }

        public bool AddHtmlAlternativeBody(string body) { html = body; return true; }

        /// <summary>
        /// A mail being composed gives null here, even for Subject, because only a received
        /// message's headers are read; Chilkat reads the headers of any Email.
        /// </summary>
        public string GetHeaderField(string fieldName) => Received?.Headers[fieldName];

        public int NumAttachments => Received != null ? Received.Attachments.Count() : files.Count;

        /// <summary>Saves each attachment of a received mail under its file name in dirPath (created when missing).</summary>
        public bool SaveAllAttachments(string dirPath)
        {
            if (Received == null) return false;
            Directory.CreateDirectory(dirPath);
            int n = 0;
            foreach (var part in Received.Attachments)
            {
                string name = Path.GetFileName(part.ContentDisposition?.FileName ?? part.ContentType.Name ?? $"attachment{++n}");
                using (var stream = File.Create(Path.Combine(dirPath, name)))
                {
                    if (part is MimePart mime) mime.Content.DecodeTo(stream);
                    else if (part is MessagePart message) message.Message.WriteTo(stream);
                }
            }
            return true;
        }

        internal MimeMessage Build()
        {
            var message = new MimeMessage { Subject = Subject ?? "" };
            message.From.Add(MailboxAddress.Parse(From));
            message.To.AddRange(to);
            message.Cc.AddRange(cc);
            var body = new BodyBuilder { TextBody = text, HtmlBody = html };
            foreach (var file in files) body.Attachments.Add(file);
            message.Body = body.ToMessageBody();
            return message;
        }
    }

    public class MailMan
    {
        SmtpClient client;

        public string SmtpHost { get; set; } = "";
        public string SmtpUsername { get; set; } = "";
        public string SmtpPassword { get; set; } = "";
        public bool SmtpSsl { get; set; }
        public bool StartTLS { get; set; }
        public int SmtpPort { get; set; } = 25;
        /// <summary>Picks the TLS mode from the port: 465 implicit TLS, others STARTTLS when offered.</summary>
        public bool AutoFix { get; set; } = true;
        public string LastErrorText { get; private set; } = "";

        /// <summary>Connects (and logs in) when not connected yet, then sends; the connection stays open.</summary>
        public bool SendEmail(Email email)
        {
            try
            {
                if (client == null || !client.IsConnected)
                {
                    client = new SmtpClient { ServerCertificateValidationCallback = (s, c, ch, e) => true };
                    SecureSocketOptions mode = AutoFix
                        ? (SmtpPort == 465 ? SecureSocketOptions.SslOnConnect : SecureSocketOptions.StartTlsWhenAvailable)
                        : StartTLS ? SecureSocketOptions.StartTls : SmtpSsl ? SecureSocketOptions.SslOnConnect : SecureSocketOptions.None;
                    client.Connect(SmtpHost, SmtpPort, mode);
                    if (!string.IsNullOrEmpty(SmtpUsername)) client.Authenticate(SmtpUsername, SmtpPassword);
                }
                client.Send(email.Build());
                return true;
            }
            catch (Exception ex)
            {
                LastErrorText = ex.Message;
                return false;
            }
        }

        public bool CloseSmtpConnection()
        {
            try { client?.Disconnect(true); return true; }
            catch (Exception ex) { LastErrorText = ex.Message; return false; }
        }
    }

    public class MessageSet
    {
        internal readonly List<uint> Ids = new List<uint>();

        public bool HasUids { get; set; }
        public int Count => Ids.Count;

        public void InsertId(int id) { if (!Ids.Contains((uint)id)) Ids.Add((uint)id); }
    }

    public class EmailBundle
    {
        internal readonly List<Email> Emails = new List<Email>();

        public int MessageCount => Emails.Count;

        public Email GetEmail(int index) => index >= 0 && index < Emails.Count ? Emails[index] : null;

        public void SortByDate(bool ascending)
        {
            Emails.Sort((a, b) => a.Received.Date.CompareTo(b.Received.Date) * (ascending ? 1 : -1));
        }
    }

    public class Imap
    {
        const string UidHeader = "ckx-imap-uid";
        readonly ImapClient client = new ImapClient { ServerCertificateValidationCallback = (s, c, ch, e) => true };
        IMailFolder folder;

        public bool Ssl { get; set; }
        public int Port { get; set; } = 143;
        /// <summary>When true, fetching leaves mails unseen.</summary>
        public bool PeekMode { get; set; }
        public bool LastMethodSuccess { get; private set; }
        public string LastErrorText { get; private set; } = "";

        T Run<T>(Func<T> action)
        {
            // LastErrorText keeps only the exception message and is not cleared by a call that
            // succeeds, unlike Chilkat, which refills it with a log on each call.
            try { var r = action(); LastMethodSuccess = r != null; return r; }
            catch (Exception ex) { LastErrorText = ex.Message; LastMethodSuccess = false; return default(T); }
        }

        bool Run(Action action) => Run(() => { action(); return "ok"; }) != null;

        public bool Connect(string domainName) =>
            Run(() => client.Connect(domainName, Port, Ssl ? SecureSocketOptions.SslOnConnect : SecureSocketOptions.StartTlsWhenAvailable));

        public bool Login(string loginName, string password) => Run(() => client.Authenticate(loginName, password));

        public bool SelectMailbox(string mailbox) => Run(() => { folder = client.GetFolder(mailbox); folder.Open(FolderAccess.ReadWrite); });

        /// <summary>IMAP search keys ALL, SEEN, UNSEEN / NOT SEEN; the set holds UIDs.</summary>
        public MessageSet Search(string criteria, bool bUid) => Run(() =>
        {
            // bUid is ignored, so the set holds UIDs even when it is false, where Chilkat gives
            // sequence numbers; other criteria throw here, while Chilkat sends them to the server.
            string c = string.Join(" ", (criteria ?? "").ToUpperInvariant().Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries));
            SearchQuery query = c == "ALL" ? SearchQuery.All : c == "SEEN" ? SearchQuery.Seen
                : c == "UNSEEN" || c == "NOT SEEN" ? SearchQuery.NotSeen : throw new NotSupportedException("Search criteria not supported: " + criteria);
            var set = new MessageSet { HasUids = true };
            foreach (var uid in folder.Search(query)) set.Ids.Add(uid.Id);
            return set;
        });

        /// <summary>Fetches whole mails; each carries its UID in the header field ckx-imap-uid.</summary>
        public EmailBundle FetchBundle(MessageSet messageSet) => Run(() =>
        {
            var bundle = new EmailBundle();
            foreach (uint id in messageSet.Ids)
            {
                var message = messageSet.HasUids ? folder.GetMessage(new UniqueId(id)) : folder.GetMessage((int)id - 1);
                message.Headers.Add(UidHeader, id.ToString());
                if (!PeekMode && messageSet.HasUids) folder.AddFlags(new UniqueId(id), MessageFlags.Seen, true);
                bundle.Emails.Add(new Email { Received = message });
            }
            return bundle;
        });

        /// <summary>Sets (value 1) or clears a flag (SEEN, ANSWERED, FLAGGED, DELETED, DRAFT) of a fetched mail.</summary>
        public bool SetMailFlag(Email email, string flagName, int value) => Run(() =>
        {
            var uid = new UniqueId(uint.Parse(email.GetHeaderField(UidHeader)));
            var flag = (MessageFlags)Enum.Parse(typeof(MessageFlags), flagName.TrimStart('\\'), true);
            if (value != 0) folder.AddFlags(uid, flag, true);
            else folder.RemoveFlags(uid, flag, true);
        });

        public bool Disconnect() => Run(() => client.Disconnect(true));
    }
}
