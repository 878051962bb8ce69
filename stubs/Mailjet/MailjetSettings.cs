// Settings of the Mailjet replacement (Mailjet.Api is not served): where mail is delivered and which
// senders and domains the account has. Read once from the JSON file named by the environment
// variable MAILJET_SETTINGS, else from mailjet-settings.json beside the program; without a file
// mail goes to <temp>/mailjet-drop and the account has no senders (so every send is refused).
// Current may also be set in code before the first request.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.Mail;
using Newtonsoft.Json;

namespace Mailjet.Client
{
    public class MailjetSettings
    {
        private static MailjetSettings _current;
        private static readonly object _lock = new object();

        public string DropFolder { get; set; } = Path.Combine(Path.GetTempPath(), "mailjet-drop");

        /// <summary>Senders as the service lists them: Email (an address or *@domain) and Status ("Active", "Inactive", ...).</summary>
        public List<SenderEntry> Senders { get; set; } = new List<SenderEntry>();

        /// <summary>Domains as the service's DNS resource lists them: Domain, SPFStatus and DKIMStatus ("OK" or other).</summary>
        public List<DomainEntry> Domains { get; set; } = new List<DomainEntry>();

        public static MailjetSettings Current
        {
            get
            {
                lock (_lock)
                {
                    if (_current == null)
                    {
                        var file = Environment.GetEnvironmentVariable("MAILJET_SETTINGS");
                        if (string.IsNullOrEmpty(file))
                            file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "mailjet-settings.json");
                        _current = File.Exists(file)
                            ? JsonConvert.DeserializeObject<MailjetSettings>(File.ReadAllText(file))
                            : new MailjetSettings();
                    }
                    return _current;
                }
            }
            set { lock (_lock) _current = value; }
        }

        internal bool IsActiveSender(string email)
        {
            var address = new MailAddress(email);
            var entry = Senders.FirstOrDefault(s => string.Equals(s.Email, address.Address, StringComparison.OrdinalIgnoreCase))
                     ?? Senders.FirstOrDefault(s => string.Equals(s.Email, "*@" + address.Host, StringComparison.OrdinalIgnoreCase));
            return entry != null && entry.Status == "Active";
        }

        public class SenderEntry
        {
            public string Email { get; set; }
            public string Status { get; set; }
        }

        public class DomainEntry
        {
            public string Domain { get; set; }
            public string SPFStatus { get; set; }
            public string DKIMStatus { get; set; }
        }
    }
}
