// Replaces MimeMapping.MimeUtility (the MimeMapping package is not served): the one member
// ServiceAttachments calls, handing on to the framework's System.Web.MimeMapping, which maps a
// file name's extension to its content type ("application/octet-stream" when unknown).
namespace MimeMapping
{
    public static class MimeUtility
    {
        public static string GetMimeMapping(string file)
        {
            return System.Web.MimeMapping.GetMimeMapping(file);
        }
    }
}
