using Azure;
using Azure.Core;
using Azure.Storage.Blobs;
using pelnevio.Common.Logging;
using pelnevio.ThirdParty.CSharp.Azure.BlobStorage;
using System;
using System.Threading.Tasks;


namespace pelnevio.ThirdParty.CSharp.Azure.BlobStorage
{
    public static class BlobService
    {
        private static readonly LogService log = new LogService(NLog.LogManager.GetCurrentClassLogger());
        private const string serviceUri = "https://examplestorage.example";
        public static string SasToken = "YOUR_SAS_TOKEN";
        private static BlobServiceClient _Client;
        private static BlobServiceClient Client
        {
            get
            {
                if (_Client == null)
                {
                    try
                    {
                        _Client = new BlobServiceClient(new Uri(serviceUri), new AzureSasCredential(SasToken));
                    }
                    catch (Exception ex)
                    {
                        log.Error(ex, "Creating ServiceClient");
                    }
                }
                return _Client;
            }
        }

        /// <summary>
        /// Uploads the file in <paramref name="localFilePath"/> to az storage inside folder /<paramref name="containerName"/>/ and returns the name/id as a Guid.
        /// </summary>
        /// <param name="localFilePath">Caller is required to sanitize this value if using data provided by users</param>
        /// <param name="containerName">Caller is required to sanitize this value if using data provided by users</param>
        public async static Task<string> UploadFromLocalFileAsync(string localFilePath, string containerName)
        {
            string newKey = Guid.NewGuid().ToString();
            try
            {
                await GetBlobClient(containerName, newKey).UploadAsync(localFilePath, overwrite: true);
                return newKey;
                
            }
            catch (Exception ex)
            {
                log.Error(ex, $"Uploading File {localFilePath} to {containerName}");
                return "";
            }
        }

        public static BlobClient GetBlobClient(string containerName, string blobName)
        {
            try
            {
                return Client.GetBlobContainerClient(containerName).GetBlobClient(blobName);
            }
            catch (Exception ex)
            {
                log.Error(ex, $"Creating BlobClient");
                return null;
            }
        }


    }
}
