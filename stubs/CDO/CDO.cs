// Replacement for the Windows COM class CDO.Message (ProgId CDO.Message, made by CreateObject): only the members that 008's
// Send_Mail calls. Send hands the message to the SMTP server that the configuration fields name (sendusing 2), through MailKit;
// the fields take effect at Fields.Update, as with CDO.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using MailKit.Net.Smtp;
using MailKit.Security;
using MimeKit;

namespace CDO
{
    [ComVisible(true), ProgId("CDO.Message")]
    public class Message
    {
        readonly List<string> attachments = new List<string>();

        public string Subject { get; set; } = "";
        public string From { get; set; } = "";
        public string To { get; set; } = "";
        public string TextBody { get; set; } = "";
        public Configuration Configuration { get; } = new Configuration();

        public void AddAttachment(string path) => attachments.Add(path);

        public void Send()
        {
            var fields = Configuration.Fields;
            var message = new MimeMessage { Subject = Subject };
            message.From.AddRange(InternetAddressList.Parse(From));
            message.To.AddRange(InternetAddressList.Parse(To.Replace(';', ',')));
            var body = new BodyBuilder { TextBody = TextBody };
            foreach (string path in attachments) body.Attachments.Add(path);
            message.Body = body.ToMessageBody();
            using (var client = new SmtpClient { ServerCertificateValidationCallback = (s, c, ch, e) => true })
            {
                client.Connect(Convert.ToString(fields.Applied("smtpserver")), Convert.ToInt32(fields.Applied("smtpserverport") ?? 25), SecureSocketOptions.Auto);
                if (Convert.ToInt32(fields.Applied("smtpauthenticate") ?? 0) != 0)
                    client.Authenticate(Convert.ToString(fields.Applied("sendusername")), Convert.ToString(fields.Applied("sendpassword")));
                client.Send(message);
                client.Disconnect(true);
            }
        }
    }

    public class Configuration
    {
        public Fields Fields { get; } = new Fields();
    }

    public class Fields
    {
        const string Schema = "http://schemas.microsoft.com/cdo/configuration/";
        readonly Dictionary<string, object> pending = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        Dictionary<string, object> applied = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public object this[string name]
        {
            set => pending[name] = value;
        }

        /// <summary>Makes the values set so far the ones that Send uses.</summary>
        public void Update() => applied = new Dictionary<string, object>(pending, StringComparer.OrdinalIgnoreCase);

        internal object Applied(string name) => applied.TryGetValue(Schema + name, out object value) ? value : null;
    }
}
