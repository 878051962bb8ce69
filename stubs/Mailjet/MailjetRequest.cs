// Replaces Mailjet.Client.MailjetRequest and MailjetResponse (Mailjet.Api, not served): the members
// MailClient calls. A request names its resource and carries the JSON properties it was given.
using System.Net;
using Newtonsoft.Json.Linq;

namespace Mailjet.Client
{
    public class ResourceInfo
    {
        public ResourceInfo(string name) { Name = name; }
        public string Name { get; }
    }

    public class MailjetRequest
    {
        public ResourceInfo Resource { get; set; }

        public JObject Body { get; } = new JObject();

        public MailjetRequest Property(string key, JToken value)
        {
            Body[key] = value;
            return this;
        }
    }

    public class MailjetResponse
    {
        private readonly JArray _data;

        public MailjetResponse(HttpStatusCode statusCode, JArray data)
        {
            StatusCode = (int)statusCode;
            _data = data;
        }

        /// <summary>
        /// Here ErrorMessage and StatusCode go into the data array; the service returns them as one
        /// object, with ErrorInfo.
        /// </summary>
        internal static MailjetResponse Error(HttpStatusCode statusCode, string message) =>
            new MailjetResponse(statusCode, new JArray(new JObject { ["ErrorMessage"] = message, ["StatusCode"] = (int)statusCode }));

        public int StatusCode { get; }

        public bool IsSuccessStatusCode => StatusCode >= 200 && StatusCode <= 299;

        public JArray GetData() => _data;
    }
}
