/*
 * Loads text and streams embedded in the executing assembly's manifest, choosing them by a marker
 * substring in the resource name such as ".sp." or ".udf.". Each public getter passes its marker
 * to GetResources. GetResources reads every matching resource fully into a StaticResource.
 * GetStream instead hands back the raw stream of the first match.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;

namespace CosmosDBResources
{
    public static class Resources
    {
        /// <summary>
        /// Any resource whose full name contains ".sp." qualifies; the getters below differ only in
        /// the marker they pass.
        /// </summary>
        public static IEnumerable<StaticResource> GetStoredProcedures()
        {
            return GetResources(".sp.");
        }

        public static IEnumerable<StaticResource> GetTriggers()
        {
            return GetResources(".trigger.");
        }

        public static IEnumerable<StaticResource> GetUserDefinedFunctions()
        {
            return GetResources(".udf.");
        }

        public static IEnumerable<StaticResource> GetText()
        {
            return GetResources(".txt.");
        }

        public static IEnumerable<StaticResource> Settings()
        {
            return GetResources(".settings.");
        }

        public static IEnumerable<StaticResource> GetDefinitions()
        {
            return GetResources(".def.");
        }

        public static IEnumerable<StaticResource> GetXAML()
        {
            return GetResources(".xaml.");
        }

        public static IEnumerable<StaticResource> GetXML()
        {
            return GetResources(".xml.");
        }

        public static IEnumerable<StaticResource> GetScript()
        {
            return GetResources(".script.");
        }

        public static IEnumerable<StaticResource> GetHTML()
        {
            return GetResources(".html.");
        }
        public static Stream GetStream(string filter)
        {
            // First() throws InvalidOperationException when no name contains the filter, and the
            // caller owns and must dispose the returned stream.
            return Assembly.GetExecutingAssembly().GetManifestResourceStream(ResourceNames(filter).First());
        }

        /// <summary>
        /// Reads all matches eagerly, so every stream is closed before returning and the list can
        /// be enumerated repeatedly at no further cost.
        /// </summary>
        private static IEnumerable<StaticResource> GetResources(string filter)
        {
            var result = new List<StaticResource>();
            foreach (var r in ResourceNames(filter))
            {
                using (var stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(r))
                {
                    using (var reader = new StreamReader(stream))
                    {
                        result.Add(new StaticResource(r, reader.ReadToEnd()));
                    }
                }
            }
            return result;
        }

        private static IEnumerable<string> ResourceNames(string filter)
        {
            // Contains is ordinal and case-sensitive, so ".SP." is not matched, and a name holding
            // two markers is returned by both getters.
            return Assembly.GetExecutingAssembly().GetManifestResourceNames()
                                                .Where(name => name.Contains(filter));
        }
    }
}
