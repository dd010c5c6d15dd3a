// Stand-in for a mail host (not rebuilt) as 010's Send_Mail and ScanAndSaveAttachment reach it through the Chilkat replacement
// (MailKit): SMTP (EHLO, STARTTLS, AUTH PLAIN/LOGIN, MAIL, RCPT, DATA, RSET, NOOP, QUIT) delivers each message into the
// in-memory mailbox of every recipient; IMAP4rev1 (LOGIN, CAPABILITY, LIST, SELECT/EXAMINE, [UID] SEARCH ALL/SEEN/UNSEEN/NOT SEEN,
// [UID] FETCH UID/FLAGS/BODY[]/BODY.PEEK[], [UID] STORE [+-]FLAGS[.SILENT], NOOP, CLOSE, LOGOUT) serves the INBOX of the user
// that logged in. Both ports on 127.0.0.1 take TLS from the first byte (implicit TLS) or plain text; the certificate is
// self-signed, made at start. Accounts are what the caller adds. Run: MailServer.exe <smtpPort> <imapPort> <user> <password>
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;

namespace MailServer
{
    public class StoredMail
    {
        public uint Uid;
        public byte[] Raw;
        public readonly HashSet<string> Flags = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        public string Text => Encoding.UTF8.GetString(Raw);
    }

    public class MailHost : IDisposable
    {
        readonly TcpListener _smtp, _imap;
        readonly X509Certificate2 _cert = CloudStandIn.SelfSignedCertificate.Make();
        readonly Dictionary<string, string> _passwords = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Boxes are found by address without regard to case, and each one doubles as the IMAP
        /// INBOX of the user of that name; mail lives only as long as the process, where a real
        /// mail host keeps it on disk.
        /// </summary>
        readonly Dictionary<string, List<StoredMail>> _boxes = new Dictionary<string, List<StoredMail>>(StringComparer.OrdinalIgnoreCase);
        uint _nextUid = 1;
        public int SmtpPort { get; }
        public int ImapPort { get; }

        public MailHost(int smtpPort, int imapPort)
        {
            _smtp = Listen(smtpPort, Smtp);
            _imap = Listen(imapPort, Imap);
            SmtpPort = ((IPEndPoint)_smtp.LocalEndpoint).Port;
            ImapPort = ((IPEndPoint)_imap.LocalEndpoint).Port;
        }

        public void AddAccount(string user, string password)
        {
            lock (_boxes) _passwords[user] = password;
        }

        /// <summary>The mails delivered to an address (the INBOX of the user of that name).</summary>
        public List<StoredMail> Mailbox(string address)
        {
            lock (_boxes)
            {
                if (!_boxes.TryGetValue(address, out var box)) _boxes[address] = box = new List<StoredMail>();
                return box;
            }
        }

        bool Valid(string user, string password)
        {
            lock (_boxes) return user != null && _passwords.TryGetValue(user, out string pw) && pw == password;
        }

        TcpListener Listen(int port, Action<Stream, Func<Stream>> serve)
        {
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            new Thread(() =>
            {
                try
                {
                    while (true)
                    {
                        var client = listener.AcceptTcpClient();
                        new Thread(() => Serve(client, serve)) { IsBackground = true }.Start();
                    }
                }
                catch (Exception) { }
            }) { IsBackground = true }.Start();
            return listener;
        }

        void Serve(TcpClient client, Action<Stream, Func<Stream>> serve)
        {
            try
            {
                using (client)
                {
                    Stream s = client.GetStream();
                    // A client that speaks first is starting TLS (implicit TLS); otherwise the server greets in plain text.
                    if (client.Client.Poll(300000, SelectMode.SelectRead))
                        s = Tls(s);
                    Stream plain = s;
                    serve(s, () => Tls(plain));
                }
            }
            catch (Exception) { }
        }

        Stream Tls(Stream s)
        {
            var tls = new SslStream(s);
            tls.AuthenticateAsServer(_cert, false, System.Security.Authentication.SslProtocols.Tls12, false);
            return tls;
        }

        static string ReadLine(Stream s)
        {
            var bytes = new List<byte>();
            while (true)
            {
                int b = s.ReadByte();
                if (b < 0) return bytes.Count == 0 ? null : Encoding.UTF8.GetString(bytes.ToArray());
                if (b == '\n') return Encoding.UTF8.GetString(bytes.ToArray()).TrimEnd('\r');
                bytes.Add((byte)b);
            }
        }

        static void Say(Stream s, string line)
        {
            byte[] b = Encoding.UTF8.GetBytes(line + "\r\n");
            s.Write(b, 0, b.Length);
            s.Flush();
        }

        static string B64(string s) => Encoding.UTF8.GetString(Convert.FromBase64String(s));

        void Smtp(Stream s, Func<Stream> startTls)
        {
            bool tls = s is SslStream;
            string user = null, from = null;
            var rcpt = new List<string>();
            Say(s, "220 127.0.0.1 ESMTP mail stand-in");
            for (string line; (line = ReadLine(s)) != null;)
            {
                string[] w = line.Split(' ');
                string verb = w[0].ToUpperInvariant();
                if (verb == "EHLO" || verb == "HELO")
                {
                    Say(s, "250-127.0.0.1");
                    if (!tls) Say(s, "250-STARTTLS");
                    Say(s, "250 AUTH PLAIN LOGIN");
                }
                else if (verb == "STARTTLS" && !tls)
                {
                    Say(s, "220 ready to start TLS");
                    s = startTls();
                    tls = true;
                    user = null;
                }
                else if (verb == "AUTH" && w.Length > 1)
                {
                    string name, password;
                    if (w[1].ToUpperInvariant() == "PLAIN")
                    {
                        if (w.Length < 3) Say(s, "334 ");
                        string[] p = B64(w.Length > 2 ? w[2] : ReadLine(s)).Split('\0');
                        name = p.Length == 3 ? p[1] : null;
                        password = p.Length == 3 ? p[2] : null;
                    }
                    else
                    {
                        if (w.Length < 3) Say(s, "334 VXNlcm5hbWU6");
                        name = B64(w.Length > 2 ? w[2] : ReadLine(s));
                        Say(s, "334 UGFzc3dvcmQ6");
                        password = B64(ReadLine(s));
                    }
                    if (Valid(name, password)) { user = name; Say(s, "235 2.7.0 Authentication successful"); }
                    else Say(s, "535 5.7.8 Authentication credentials invalid");
                }
                else if (verb == "MAIL")
                {
                    if (user == null) { Say(s, "530 5.7.0 Authentication required"); continue; }
                    from = Address(line);
                    rcpt.Clear();
                    Say(s, "250 2.1.0 OK");
                }
                else if (verb == "RCPT")
                {
                    if (from == null) { Say(s, "503 5.5.1 MAIL first"); continue; }
                    rcpt.Add(Address(line));
                    Say(s, "250 2.1.5 OK");
                }
                else if (verb == "DATA")
                {
                    if (rcpt.Count == 0) { Say(s, "554 5.5.1 No valid recipients"); continue; }
                    Say(s, "354 End data with <CR><LF>.<CR><LF>");
                    var data = new StringBuilder();
                    for (string d; (d = ReadLine(s)) != ".";)
                        data.Append(d.StartsWith(".") ? d.Substring(1) : d).Append("\r\n");
                    byte[] raw = Encoding.UTF8.GetBytes(data.ToString());
                    lock (_boxes)
                        foreach (string to in rcpt.Distinct(StringComparer.OrdinalIgnoreCase))
                            Mailbox(to).Add(new StoredMail { Uid = _nextUid++, Raw = raw });
                    from = null;
                    rcpt.Clear();
                    Say(s, "250 2.0.0 OK queued");
                }
                else if (verb == "RSET" || verb == "NOOP")
                {
                    if (verb == "RSET") { from = null; rcpt.Clear(); }
                    Say(s, "250 2.0.0 OK");
                }
                else if (verb == "QUIT") { Say(s, "221 2.0.0 Bye"); return; }
                else Say(s, "502 5.5.2 Command not recognized");
            }
        }

        static string Address(string line)
        {
            int a = line.IndexOf('<'), b = line.IndexOf('>');
            return a >= 0 && b > a ? line.Substring(a + 1, b - a - 1) : line.Substring(line.IndexOf(':') + 1).Trim();
        }

        /// <summary>Reads one IMAP command line as tokens: atoms, quoted strings, literals ({n} answered with a continuation), lists kept raw.</summary>
        static List<string> ReadCommand(Stream s)
        {
            var tokens = new List<string>();
            string line = ReadLine(s);
            if (line == null) return null;
            int i = 0;
            while (true)
            {
                while (i < line.Length && line[i] == ' ') i++;
                if (i >= line.Length) return tokens;
                if (line[i] == '"')
                {
                    var t = new StringBuilder();
                    for (i++; i < line.Length && line[i] != '"'; i++)
                        t.Append(line[i] == '\\' ? line[++i] : line[i]);
                    tokens.Add(t.ToString());
                    i++;
                }
                else if (line[i] == '{' && line.EndsWith("}"))
                {
                    string n = line.Substring(i + 1, line.Length - i - 2);
                    if (!n.EndsWith("+")) Say(s, "+ Ready for literal data");
                    var buf = new byte[int.Parse(n.TrimEnd('+'))];
                    for (int r = 0; r < buf.Length;) r += s.Read(buf, r, buf.Length - r);
                    tokens.Add(Encoding.UTF8.GetString(buf));
                    line = ReadLine(s) ?? "";
                    i = 0;
                }
                else if (line[i] == '(')
                {
                    int depth = 0, start = i;
                    do { depth += line[i] == '(' ? 1 : line[i] == ')' ? -1 : 0; i++; } while (depth > 0 && i < line.Length);
                    tokens.Add(line.Substring(start, i - start));
                }
                else
                {
                    int start = i;
                    // An atom keeps its bracketed section, e.g. BODY.PEEK[HEADER.FIELDS (DATE)].
                    for (int depth = 0; i < line.Length && (line[i] != ' ' || depth > 0); i++)
                        depth += line[i] == '[' ? 1 : line[i] == ']' ? -1 : 0;
                    tokens.Add(line.Substring(start, i - start));
                }
            }
        }

        /// <summary>Message numbers (1-based) of a sequence set such as 1,3:5,7:* over UIDs or sequence numbers.</summary>
        static List<int> Select(List<StoredMail> box, string set, bool uid)
        {
            var found = new List<int>();
            uint max = uid ? (box.Count > 0 ? box[box.Count - 1].Uid : 0) : (uint)box.Count;
            foreach (string range in set.Split(','))
            {
                string[] ends = range.Split(':');
                uint a = ends[0] == "*" ? max : uint.Parse(ends[0]), b = ends.Length > 1 ? (ends[1] == "*" ? max : uint.Parse(ends[1])) : a;
                if (a > b) { uint t = a; a = b; b = t; }
                for (int n = 1; n <= box.Count; n++)
                {
                    uint key = uid ? box[n - 1].Uid : (uint)n;
                    if (key >= a && key <= b && !found.Contains(n)) found.Add(n);
                }
            }
            return found;
        }

        static string FlagList(StoredMail m) => "(" + string.Join(" ", m.Flags.Select(f => "\\" + f)) + ")";

        void Imap(Stream s, Func<Stream> startTls)
        {
            // Only IMAP4rev1 is advertised, so no STARTTLS is offered and the startTls callback is
            // never used here, unlike RFC 3501, which requires STARTTLS; encrypted IMAP comes only
            // from implicit TLS.
            const string caps = "IMAP4rev1";
            string user = null;
            List<StoredMail> box = null;
            bool readOnly = false;
            Say(s, $"* OK [CAPABILITY {caps}] IMAP stand-in ready");
            for (List<string> t; (t = ReadCommand(s)) != null;)
            {
                if (t.Count < 2) { Say(s, "* BAD empty command"); continue; }
                string tag = t[0], cmd = t[1].ToUpperInvariant();
                bool uid = cmd == "UID" && t.Count > 2;
                if (uid) { cmd = t[2].ToUpperInvariant(); t.RemoveAt(1); }
                var args = t.Skip(2).ToList();
                switch (cmd)
                {
                    case "CAPABILITY":
                        Say(s, "* CAPABILITY " + caps);
                        break;
                    case "NOOP":
                    case "CHECK":
                        break;
                    case "LOGOUT":
                        Say(s, "* BYE logging out");
                        Say(s, tag + " OK LOGOUT completed");
                        return;
                    case "LOGIN":
                        if (args.Count == 2 && Valid(args[0], args[1])) { user = args[0]; Say(s, $"{tag} OK [CAPABILITY {caps}] LOGIN completed"); }
                        else Say(s, tag + " NO [AUTHENTICATIONFAILED] Invalid credentials");
                        continue;
                }
                if (cmd == "CAPABILITY" || cmd == "NOOP" || cmd == "CHECK") { Say(s, $"{tag} OK {cmd} completed"); continue; }
                if (user == null) { Say(s, tag + " NO not logged in"); continue; }
                // LIST and LSUB show just INBOX for the patterns "*", "%" or INBOX, and SELECT
                // below refuses every other name, where a real server reports and opens all its
                // folders.
                if (cmd == "LIST" || cmd == "LSUB")
                {
                    string pattern = args.Count > 1 ? args[1] : "";
                    if (pattern == "") Say(s, $"* {cmd} (\\Noselect) \"/\" \"\"");
                    else if (pattern == "*" || pattern == "%" || pattern.Equals("INBOX", StringComparison.OrdinalIgnoreCase))
                        Say(s, $"* {cmd} (\\HasNoChildren) \"/\" INBOX");
                    Say(s, $"{tag} OK {cmd} completed");
                    continue;
                }
                if (cmd == "SELECT" || cmd == "EXAMINE")
                {
                    if (args.Count == 0 || !args[0].Equals("INBOX", StringComparison.OrdinalIgnoreCase)) { Say(s, tag + " NO no such mailbox"); box = null; continue; }
                    box = Mailbox(user);
                    readOnly = cmd == "EXAMINE";
                    lock (_boxes)
                    {
                        Say(s, "* FLAGS (\\Answered \\Flagged \\Deleted \\Seen \\Draft)");
                        Say(s, "* OK [PERMANENTFLAGS (\\Answered \\Flagged \\Deleted \\Seen \\Draft)] Flags permitted");
                        Say(s, $"* {box.Count} EXISTS");
                        // RECENT is always 0 and UIDVALIDITY is fixed at 1; UIDNEXT comes from the
                        // one counter that numbers mail in all boxes, so it is the host-wide next
                        // UID rather than one tracked per mailbox.
                        Say(s, "* 0 RECENT");
                        Say(s, "* OK [UIDVALIDITY 1] UIDs valid");
                        Say(s, $"* OK [UIDNEXT {_nextUid}] Predicted next UID");
                    }
                    Say(s, $"{tag} OK [{(readOnly ? "READ-ONLY" : "READ-WRITE")}] {cmd} completed");
                    continue;
                }
                if (box == null) { Say(s, tag + " NO no mailbox selected"); continue; }
                lock (_boxes)
                {
                    switch (cmd)
                    {
                        case "CLOSE":
                            box = null;
                            break;
                        case "SEARCH":
                            string key = string.Join(" ", args).ToUpperInvariant();
                            // Only ALL, SEEN, UNSEEN and NOT SEEN are understood; any other key,
                            // such as SINCE, FROM or a UID set, is answered BAD, unlike a real
                            // IMAP server.
                            Func<StoredMail, bool> match = key == "ALL" ? m => true
                                : key == "SEEN" ? m => m.Flags.Contains("Seen")
                                : key == "UNSEEN" || key == "NOT SEEN" ? m => !m.Flags.Contains("Seen") : (Func<StoredMail, bool>)null;
                            if (match == null) { Say(s, tag + " BAD search key not supported: " + key); continue; }
                            Say(s, "* SEARCH" + string.Concat(box.Select((m, i) => match(m) ? " " + (uid ? m.Uid : (uint)(i + 1)) : "")));
                            break;
                        case "FETCH":
                            string items = args.Count > 1 ? args[1].ToUpperInvariant() : "";
                            foreach (int n in Select(box, args[0], uid))
                            {
                                var m = box[n - 1];
                                var parts = new List<string>();
                                if (uid || items.Contains("UID")) parts.Add("UID " + m.Uid);
                                // Only whole-message fetches return content, and always labelled
                                // BODY[], even for RFC822, where a real server answers with an
                                // RFC822 item; sections such as BODY.PEEK[HEADER.FIELDS (DATE)],
                                // and ENVELOPE or BODYSTRUCTURE, yield nothing.
                                bool body = items.Contains("BODY[]") || items.Contains("BODY.PEEK[]") || items.Replace("RFC822.SIZE", "").Contains("RFC822");
                                if (body && !items.Contains("PEEK") && !readOnly && m.Flags.Add("Seen")) items += " FLAGS";
                                if (items.Contains("FLAGS")) parts.Add("FLAGS " + FlagList(m));
                                if (items.Contains("RFC822.SIZE")) parts.Add("RFC822.SIZE " + m.Raw.Length);
                                string head = $"* {n} FETCH (" + string.Join(" ", parts);
                                if (body)
                                {
                                    Say(s, head + $"{(parts.Count > 0 ? " " : "")}BODY[] {{{m.Raw.Length}}}");
                                    s.Write(m.Raw, 0, m.Raw.Length);
                                    Say(s, ")");
                                }
                                else Say(s, head + ")");
                            }
                            break;
                        case "STORE":
                            if (readOnly) { Say(s, tag + " NO mailbox is read-only"); continue; }
                            string how = args[1].ToUpperInvariant();
                            var flags = args[2].Trim('(', ')').Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries).Select(f => f.TrimStart('\\')).ToList();
                            foreach (int n in Select(box, args[0], uid))
                            {
                                var m = box[n - 1];
                                if (how.StartsWith("FLAGS")) m.Flags.Clear();
                                foreach (string f in flags)
                                    if (how.StartsWith("-")) m.Flags.Remove(f); else m.Flags.Add(f);
                                if (!how.EndsWith(".SILENT")) Say(s, $"* {n} FETCH ({(uid ? "UID " + m.Uid + " " : "")}FLAGS {FlagList(m)})");
                            }
                            break;
                        // EXPUNGE, COPY, APPEND and all other commands are answered BAD, so a
                        // message flagged \Deleted stays in the box.
                        default:
                            Say(s, tag + " BAD command not supported");
                            continue;
                    }
                }
                Say(s, $"{tag} OK {(uid ? "UID " : "")}{cmd} completed");
            }
        }

        public void Dispose()
        {
            _smtp.Stop();
            _imap.Stop();
        }

        public static void Main(string[] args)
        {
            var host = new MailHost(int.Parse(args[0]), int.Parse(args[1]));
            host.AddAccount(args[2], args[3]);
            Console.WriteLine($"Mail stand-in: SMTP 127.0.0.1:{host.SmtpPort}, IMAP 127.0.0.1:{host.ImapPort}");
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
