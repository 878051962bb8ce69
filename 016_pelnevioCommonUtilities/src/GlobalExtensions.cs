using System.IO;
using System.Text;

/// <summary>
/// Extension methods outside any namespace: callers name this class as Global.Extensions, and
/// its methods are in scope everywhere without an import.
/// </summary>
public static class Extensions
{
    /// <summary>
    /// A readable stream holding the UTF-8 bytes of s, positioned at its start.
    /// </summary>
    public static Stream GenerateStreamFromString(this string s)
    {
        return new MemoryStream(Encoding.UTF8.GetBytes(s ?? ""));
    }
}
