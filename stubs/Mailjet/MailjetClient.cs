// Replaces the Mailjet API client (Mailjet.Client from the Mailjet.Api package, not served): only
// the members MailClient calls. Instead of the Mailjet service it
//  - delivers each message of a Send request (v3.1 JSON) as an .eml file into the drop folder of
//    MailjetSettings, refusing messages whose sender is not an active sender there;
//  - answers the sender and DNS (domain) lookups from the senders and domains of MailjetSettings.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Mail;
using System.Net.Mime;
using System.Text;
using System.Threading.Tasks;
using Mailjet.Client.Resources;
using Newtonsoft.Json.Linq;

namespace Mailjet.Client
{
    public enum ApiVersion
    {
        V3,
        V3_1
    }

    public class MailjetClient
    {
        private readonly string _apiKey;
        private readonly string _apiSecret;

        /// <summary>The handler is accepted as by the real client and not used: nothing goes over the network.</summary>
        public MailjetClient(string apiKey, string apiSecret, HttpMessageHandler httpMessageHandler = null)
        {
            _apiKey = apiKey;
            _apiSecret = apiSecret;
        }

        public ApiVersion Version { get; set; } = ApiVersion.V3;

        public Task<MailjetResponse> GetAsync(MailjetRequest request) => Task.Run(() => Answer(request, HttpMethod.Get));

        public Task<MailjetResponse> PostAsync(MailjetRequest request) => Task.Run(() => Answer(request, HttpMethod.Post));

        private MailjetResponse Answer(MailjetRequest request, HttpMethod method)
        {
            if (string.IsNullOrEmpty(_apiKey) || string.IsNullOrEmpty(_apiSecret))
                return MailjetResponse.Error(HttpStatusCode.Unauthorized, "API key and secret are required");
            var settings = MailjetSettings.Current;
            var resource = request.Resource?.Name;
            if (method == HttpMethod.Get && resource == Sender.Resource.Name)
                return new MailjetResponse(HttpStatusCode.OK, new JArray(settings.Senders.Select(s => JObject.FromObject(s))));
            if (method == HttpMethod.Get && resource == Resources.Dns.Resource.Name)
                return new MailjetResponse(HttpStatusCode.OK, new JArray(settings.Domains.Select(d => JObject.FromObject(d))));
            if (method == HttpMethod.Post && resource == Send.Resource.Name)
                return SendMessages(request, settings);
            // The real client passes any resource and method to the API; this stub answers 404 to
            // every pair but these three.
            return MailjetResponse.Error(HttpStatusCode.NotFound, $"{method} {resource} is not served by this replacement");
        }

        private MailjetResponse SendMessages(MailjetRequest request, MailjetSettings settings)
        {
            // The real client with V3 posts to the v3 send endpoint, which takes another body;
            // this stub refuses such a request with 400.
            if (Version != ApiVersion.V3_1)
                return MailjetResponse.Error(HttpStatusCode.BadRequest, "Send needs API version v3.1");
            var messages = request.Body[Send.Messages] as JArray;
            if (messages == null || messages.Count == 0)
                return MailjetResponse.Error(HttpStatusCode.BadRequest, "No messages to send");
            var results = new JArray();
            var failed = false;
            var delivered = new List<MailMessage>();
            foreach (JObject msg in messages)
            {
                var error = Validate(msg, settings);
                if (error != null)
                {
                    failed = true;
                    results.Add(new JObject { ["Status"] = "error", ["Errors"] = new JArray(new JObject { ["ErrorMessage"] = error }) });
                    continue;
                }
                delivered.Add(ToMailMessage(msg));
                results.Add(new JObject { ["Status"] = "success" });
            }
            // As with the service, a request with an invalid message sends none of its messages.
            if (failed)
                return new MailjetResponse(HttpStatusCode.BadRequest, results);
            Directory.CreateDirectory(settings.DropFolder);
            using (var smtp = new SmtpClient { DeliveryMethod = SmtpDeliveryMethod.SpecifiedPickupDirectory, PickupDirectoryLocation = Path.GetFullPath(settings.DropFolder) })
            {
                for (int i = 0; i < delivered.Count; i++)
                {
                    smtp.Send(delivered[i]);
                    // The service also returns MessageID and MessageHref for each recipient; this
                    // stub gives only Email and a fresh random MessageUUID.
                    var to = new JArray(delivered[i].To.Concat(delivered[i].CC).Concat(delivered[i].Bcc)
                        .Select(a => new JObject { ["Email"] = a.Address, ["MessageUUID"] = Guid.NewGuid().ToString() }));
                    ((JObject)results[i])["To"] = to;
                    delivered[i].Dispose();
                }
            }
            return new MailjetResponse(HttpStatusCode.OK, results);
        }

        private static string Validate(JObject msg, MailjetSettings settings)
        {
            var from = (string)msg["From"]?["Email"];
            if (string.IsNullOrEmpty(from)) return "From.Email is required";
            if (!(msg["To"] is JArray to) || to.Count == 0) return "At least one recipient in To is required";
            if (!settings.IsActiveSender(from)) return $"Sender {from} is not an active sender";
            return null;
        }

        private static MailAddress Address(JToken contact) =>
            new MailAddress((string)contact["Email"], (string)contact["Name"] ?? "");

        private static MailMessage ToMailMessage(JObject msg)
        {
            var mail = new MailMessage
            {
                From = Address(msg["From"]),
                Subject = (string)msg["Subject"] ?? "",
                SubjectEncoding = Encoding.UTF8,
                BodyEncoding = Encoding.UTF8
            };
            foreach (var c in msg["To"] ?? new JArray()) mail.To.Add(Address(c));
            foreach (var c in msg["Cc"] ?? new JArray()) mail.CC.Add(Address(c));
            foreach (var c in msg["Bcc"] ?? new JArray()) mail.Bcc.Add(Address(c));
            var replyTo = (string)msg["ReplyTo"]?["Email"];
            if (!string.IsNullOrEmpty(replyTo)) mail.ReplyToList.Add(replyTo);
            // SmtpClient's pickup writer leaves the Reply-To and Bcc lists out of the file, so they go
            // in as plain headers.
            if (mail.ReplyToList.Count > 0) mail.Headers.Add("Reply-To", mail.ReplyToList.ToString());
            if (mail.Bcc.Count > 0) mail.Headers.Add("Bcc", mail.Bcc.ToString());
            // Message fields other than those read here, such as TemplateID, Variables, Headers,
            // CustomID and InlinedAttachments, are ignored, whereas the service uses them.
            var text = (string)msg["TextPart"];
            var html = (string)msg["HTMLPart"];
            if (html != null && text != null)
            {
                mail.Body = text;
                mail.AlternateViews.Add(AlternateView.CreateAlternateViewFromString(html, Encoding.UTF8, MediaTypeNames.Text.Html));
            }
            else
            {
                mail.Body = html ?? text ?? "";
                mail.IsBodyHtml = html != null;
            }
            foreach (var a in msg["Attachments"] ?? new JArray())
            {
                var bytes = Convert.FromBase64String((string)a["Base64Content"]);
                mail.Attachments.Add(new Attachment(new MemoryStream(bytes), (string)a["Filename"], (string)a["ContentType"]));
            }
            return mail;
        }
    }
}
