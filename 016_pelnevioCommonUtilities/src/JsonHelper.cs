/*
 * Reads and writes objects as JSON with Newtonsoft.Json. SaveAsJson is static and writes a file.
 * FromResource builds a WPF pack URI and opens it through the StreamGetter delegate passed to the
 * constructor, so the caller decides how resources are resolved. Both methods log failures and
 * return false or default(T) instead of throwing.
 */
using System;
using System.IO;
using pelnevio.Common.Logging;
using Microsoft.VisualBasic.CompilerServices;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using NLog;

namespace pelnevio.Common.Utilities
{
    public class JsonHelper
    {
        public delegate StreamReader StreamGetter(string packuri);

        private StreamGetter _StreamGetter;

        private readonly static LogService log = new LogService(LogManager.GetCurrentClassLogger());

        // Allows for access to embedded resources from other assemblies
        public JsonHelper(StreamGetter streamgetter)
        {
            _StreamGetter = streamgetter;
        }

        public static bool SaveAsJson<T>(T obj, string filename)
        {
            try
            {
                File.WriteAllText(filename, JToken.FromObject(obj).ToString());
            }
            catch (Exception ex)
            {
                log.Error(ex, "Error serializing JSON to file");
                return false;
            }

            return true;
        }

        public T FromResource<T>(string resourcefilename, string resourceassembly = "galroZa")
        {
            try
            {
                string path = string.Format("pack://application:,,,/{0};component/{1}.json", resourceassembly, resourcefilename);
                JsonSerializer serializer = new JsonSerializer();
                using (StreamReader sr = _StreamGetter(path))
                using (JsonTextReader jsonTextReader = new JsonTextReader(sr))
                {
                    return serializer.Deserialize<T>(jsonTextReader);
                }
            }
            catch (Exception ex)
            {
                log.Error(ex, "Error while getting JSON Object {0} from Resource {1}", () => new object[] { resourcefilename, resourceassembly });
            }

            return default(T);
        }
    }
}
