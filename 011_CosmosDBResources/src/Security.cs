/*
 * Obtains an OAuth2 client-credentials access token for a desktop client. GetClientToken resolves
 * the server address through DiscoveryEndpoint and fetches the discovery document there. It then
 * posts the client id, secret and scope to the token endpoint that the document names. The same
 * id, secret and scope constants also build the IdentityServer4 client definition exposed by
 * desktopClient.
 */
using System;
using System.Net.Http;
using System.Threading.Tasks;
using IdentityModel;
using IdentityModel.Client;

namespace CosmosDBResources
{
    public class Security
    {
        private const string SECRET_DESKTOP_CLIENT = "<desktop-client-secret>";
        private const string TODO_API_SCOPE = "todoservice_api";
        private const string DISCOVERY_ENDPOINT = "https://identity.example/service";
        /// <summary>
        /// The identity server's address: the appSetting "IdentityDiscoveryEndpoint" (or the
        /// environment variable TODO_IDENTITY_DISCOVERY_ENDPOINT), else DISCOVERY_ENDPOINT.
        /// </summary>
        public static string DiscoveryEndpoint =>
            System.Configuration.ConfigurationManager.AppSettings["IdentityDiscoveryEndpoint"]
            ?? Environment.GetEnvironmentVariable("TODO_IDENTITY_DISCOVERY_ENDPOINT")
            ?? DISCOVERY_ENDPOINT;
        public static IdentityServer4.Models.Client desktopClient => _desktopClient;

        /// <summary>
        /// IdentityServer4 keeps client secrets hashed, hence ToSha256 here, whereas GetClientToken
        /// sends the unhashed constant.
        /// </summary>
        private static IdentityServer4.Models.Client _desktopClient = new IdentityServer4.Models.Client()
        {
            ClientId = "todo.service Desktop Application",
            AllowedGrantTypes = new[] { OidcConstants.GrantTypes.ClientCredentials },
            ClientSecrets = { new IdentityServer4.Models.Secret(SECRET_DESKTOP_CLIENT.ToSha256()) },
            AllowedScopes = { TODO_API_SCOPE }
        };

        private const string SECRET_ANGULAR_CLIENT = "";

        public static async Task<TokenResponse> GetClientToken()
        {
            // discover endpoints from metadata
            var Client = new HttpClient();

            // Discovery failures such as an unreachable host or bad metadata come back through
            // IsError rather than as an exception, hence the check below.
            var disco = await Client.GetDiscoveryDocumentAsync(DiscoveryEndpoint);

            if (disco.IsError)
            {
                throw new Exception(disco.Error);
            }

            // request token
            var request = new ClientCredentialsTokenRequest
            {
                ClientId = desktopClient.ClientId,
                ClientSecret = SECRET_DESKTOP_CLIENT,
                Address = disco.TokenEndpoint,
                Scope = TODO_API_SCOPE
            };

            // Errors from the token endpoint are not thrown here, so the caller must inspect
            // IsError on the returned TokenResponse.
            return await Client.RequestClientCredentialsTokenAsync(request);
        }


    }
}
