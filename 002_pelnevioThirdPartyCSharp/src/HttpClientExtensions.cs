/*
 * Copies an HTTP GET response body into the caller's stream in fixed-size reads, reporting
 * progress as a fraction of the Content-Length header.
 */
using System;
using System.IO;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;

namespace pelnevio.ThirdParty.CSharp
{
    public static class HttpClientExtensions
    {
        /// <summary>
        /// Downloads requestUri into destination, reporting the share done (0..1) when the server sends a length.
        /// </summary>
        public static async Task DownloadAsync(this HttpClient client, string requestUri, Stream destination, IProgress<float> progress = null, CancellationToken cancellationToken = default)
        {
            // ResponseHeadersRead lets the call return once headers arrive, so the body is
            // streamed rather than buffered in memory first.
            using (var response = await client.GetAsync(requestUri, HttpCompletionOption.ResponseHeadersRead, cancellationToken))
            {
                response.EnsureSuccessStatusCode();
                // This is null when the server sends no Content-Length, and then only the final
                // report of 1 is made.
                var contentLength = response.Content.Headers.ContentLength;

                using (var download = await response.Content.ReadAsStreamAsync())
                {
                    var buffer = new byte[81920];
                    long totalBytesRead = 0;
                    int bytesRead;
                    while ((bytesRead = await download.ReadAsync(buffer, 0, buffer.Length, cancellationToken)) != 0)
                    {
                        await destination.WriteAsync(buffer, 0, bytesRead, cancellationToken);
                        totalBytesRead += bytesRead;
                        // The zero check avoids dividing by zero; e.g. 40960 of 163840 bytes
                        // reports 0.25.
                        if (progress != null && contentLength.HasValue && contentLength.Value > 0)
                            progress.Report((float)totalBytesRead / contentLength.Value);
                    }
                    // Reported after the loop even without a known length, so listeners always see
                    // completion.
                    progress?.Report(1);
                }
            }
        }
    }
}
