// Replaces Mailjet.Client.Resources (Mailjet.Api, not served): the resources MailClient names.
namespace Mailjet.Client.Resources
{
    /// <summary>
    /// Unlike the library's Send, this holds Messages as its only constant.
    /// </summary>
    public static class Send
    {
        public static readonly ResourceInfo Resource = new ResourceInfo("send");
        public const string Messages = "Messages";
    }

    public static class Sender
    {
        public static readonly ResourceInfo Resource = new ResourceInfo("sender");
    }

    public static class Dns
    {
        public static readonly ResourceInfo Resource = new ResourceInfo("dns");
    }
}
