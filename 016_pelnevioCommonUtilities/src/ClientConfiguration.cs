/*
 * Client-side settings bundle: ClientConfiguration takes its file load and save handling from
 * ConfigurationBase and applies it to the nested Config type. Config holds the string and flag
 * values for the model assembly, the server and database connection, and the project identity.
 */
namespace pelnevio.Common.Utilities
{
    /// <summary>
    /// Active, SaveToFile and LoadFromFile are inherited from ConfigurationBase and operate on a
    /// Config instance.
    /// </summary>
    public class ClientConfiguration : ConfigurationBase<ClientConfiguration.Config>
    {

        /// <summary>
        /// Must keep a public parameterless constructor, because ConfigurationBase creates it with
        /// Activator.CreateInstance.
        /// </summary>
        public class Config
        {
            string _ModelAssembly;
            public string ModelAssembly { get => _ModelAssembly; set => _ModelAssembly = value; }

            string _ServerEndpoint;
            public string ServerEndpoint { get => _ServerEndpoint; set => _ServerEndpoint = value; }

            string _Settings;
            public string Settings { get => _Settings; set => _Settings = value; }


            string _DatabaseEndpoint;
            public string DatabaseEndpoint { get => _DatabaseEndpoint; set => _DatabaseEndpoint = value; }

            string _DatabaseAuthKey;
            public string DatabaseAuthKey { get => _DatabaseAuthKey; set => _DatabaseAuthKey = value; }

            string _DatabaseName;
            public string DatabaseName { get => _DatabaseName; set => _DatabaseName = value; }

            string _CollectionName;
            public string CollectionName { get => _CollectionName; set => _CollectionName = value; }
            bool _DatabaseLogging;
            public bool DatabaseLogging { get => _DatabaseLogging; set => _DatabaseLogging = value; }

            string _ProjectID;
            public string ProjectID { get => _ProjectID; set => _ProjectID = value; }




        }
    }
}
