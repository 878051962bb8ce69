/*
 * Adds an IsNullOrEmpty test for Json.NET tokens: true for null, JSON null, empty arrays, empty
 * objects and empty strings; whitespace strings and numbers count as non-empty.
 */
using Newtonsoft.Json.Linq;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace pelnevio.Common.Utilities.Json
{
    public static class JsonExtensions
    {
        public static bool IsNullOrEmpty(this JToken token)
        {
            return (token is null) || token.Type == JTokenType.Array && !token.HasValues || token.Type == JTokenType.Object && !token.HasValues || token.Type == JTokenType.String && token.ToString() == string.Empty || token.Type == JTokenType.Null;
        }
    }
}
