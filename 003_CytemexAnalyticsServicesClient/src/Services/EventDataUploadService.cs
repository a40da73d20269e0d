/*
 * Turns a stream of encrypted lines into one gzip-compressed JSON array, uploads it as a block
 * blob and then notifies the event hub. UploadFile drives the flow: RequestSasToken fills or
 * refreshes the cached sasToken, the storage SAS URL is split into a client base URI and a
 * container name, CreateStringContent decrypts and parses each line, and the compressed bytes are
 * uploaded before the event hub call. The cached token lives in a field on this instance, so later
 * uploads on the same instance reuse it until either token expires. RequestSasToken must run
 * before the URL is read, because sasToken stays null until the first request.
 */
namespace Cytemex.Analytics.Services.Client.Services
{
    using System;
    using System.IO;
    using System.Linq;
    using System.Net.Http;
    using System.Security.Cryptography;
    using System.Threading.Tasks;
    using Microsoft.Azure.Storage;
    using Microsoft.Azure.Storage.Blob;
    using Microsoft.Extensions.Logging;
    using Newtonsoft.Json;
    using Newtonsoft.Json.Linq;
    using Cytemex.Analytics.Services.Client.Extensions;
    using Cytemex.Analytics.Services.Client.Strategies.Resilience;
    using Cytemex.Analytics.Services.Client.Validators;
    using Cytemex.Analytics.Services.Common.Contracts;
    using Cytemex.Analytics.Services.Common.DTOs.ApiClient;
    using Cytemex.Analytics.Services.Common.Models;

    /// <summary>
    /// This service is responsible for uploading the encrypted data from cytemex to the talon SAS blob.
    /// </summary>
    public class EventDataUploadService : IEventDataUploadService
    {
        /// <summary>
        /// Used only through RequestSasTokenWithRetry, and only when the cached token is missing or
        /// expired.
        /// </summary>
        private readonly ISasTokenService sasTokenService;
        private readonly IEventDataEncryptionService encryptionService;
        private readonly ISasTokenValidator sasTokenValidator;
        private readonly IEventHubClient eventhubClient;
        private readonly ICompressionService compressionService;
        private readonly IDelegatingHandlerFactory proxyDelegateHandlerFactory;

        private ILogger<EventDataUploadService> logger;
        /// <summary>
        /// The cached token pair. It is shared by every UploadFile call on this instance and
        /// replaced only by RequestSasToken.
        /// </summary>
        private SasTokenResponse sasToken;

        public EventDataUploadService(
            ISasTokenService sasTokenService,
            IEventDataEncryptionService encryptionService,
            ISasTokenValidator sasTokenValidator,
            IEventHubClient eventHubClient,
            ICompressionService compressionService,
            IDelegatingHandlerFactory proxyDelegateHandlerFactory,
            ILoggerFactory loggerFactory)
        {
            Guard.ArgumentNotNull(nameof(sasTokenService), sasTokenService);
            Guard.ArgumentNotNull(nameof(encryptionService), encryptionService);
            Guard.ArgumentNotNull(nameof(sasTokenValidator), sasTokenValidator);
            Guard.ArgumentNotNull(nameof(eventHubClient), eventHubClient);
            Guard.ArgumentNotNull(nameof(proxyDelegateHandlerFactory), proxyDelegateHandlerFactory);
            Guard.ArgumentNotNull(nameof(compressionService), compressionService);

            this.sasTokenService = sasTokenService;
            this.encryptionService = encryptionService;
            this.sasTokenValidator = sasTokenValidator;
            this.eventhubClient = eventHubClient;
            this.compressionService = compressionService;
            this.proxyDelegateHandlerFactory = proxyDelegateHandlerFactory;

            // The logger factory has no guard, so a null factory fails here when CreateLogger is
            // called.
            this.logger = loggerFactory.CreateLogger<EventDataUploadService>();
        }

        /// <summary>
        /// Uploads the file. This method will also request and refresh the sas token if required.
        /// This method will also compress the stream contents before uploading.
        /// </summary>
        /// <param name="fileName">File name of the file to be uploaded.</param>
        /// <param name="stream">The stream containing the data from a file to upload.</param>
        /// <returns>The underlying asynchronous task.</returns>
        public async Task UploadFile(string fileName, Stream stream)
        {
            this.logger.LogInformation($"Uploading file: {fileName}");
            Guard.ArgumentNotNullOrWhiteSpace(nameof(fileName), fileName);
            Guard.ArgumentNotNull(nameof(stream), stream);

            // Must come before the next line, which dereferences sasToken. It may replace the
            // cached token.
            await this.RequestSasToken().ConfigureAwait(false);

            var uri = new Uri(this.sasToken.StorageSasToken);
            var baseUri = new Uri(uri.GetLeftPart(UriPartial.Authority));
            // A loopback host uses path-style addressing, so the account segment is put back into
            // the base path.
            var pathUri = uri.IsLoopback ? new Uri(baseUri, "/devstoreaccount1") : baseUri;
            var data = uri.AbsolutePath.Split('/');
            // The container is the last path segment. "/logs" splits into "" and "logs", which
            // gives "logs".
            var container = data.Last();

            // Resolving the query-only relative URI against pathUri carries the SAS query string
            // over onto the client's base URI.
            var client = new CloudBlobClient(new Uri(pathUri, uri.Query), proxyDelegateHandlerFactory.GetHandler());
            var blobContainer = client.GetContainerReference(container);
            var blob = blobContainer.GetBlockBlobReference(fileName);
            blob.Properties.ContentType = "application/json";
            // These headers describe the payload built below, a JSON array that has been gzip
            // compressed.
            blob.Properties.ContentEncoding = "gzip";
            blob.Metadata.Add("compressed", true.ToString());
            // This is set on the service client's default request options, so it covers the upload
            // call below.
            blob.ServiceClient.DefaultRequestOptions.RetryPolicy = AzureBlobRetryPolicy.GetRetryPolicy(3);

            this.logger.LogInformation($"Compressing {fileName} contents");
            var content = this.CreateStringContent(stream);
            var bytes = await this.compressionService.Compress(content).ConfigureAwait(false);

            this.logger.LogInformation($"Uploading {fileName} to blob storage");
            // The event hub is notified only after this upload succeeds. If it throws, no
            // notification is sent.
            await blob.UploadFromByteArrayAsync(bytes, 0, bytes.Length).ConfigureAwait(false);
            this.logger.LogInformation($"Successfully uploaded {fileName} to blob storage");

            this.logger.LogInformation("Notifying event hub");
            await this.eventhubClient.NotifyEventHubWithRetry(blob.Uri.ToString(), this.sasToken).ConfigureAwait(false);
            this.logger.LogInformation("Successfully notified event hub");
        }

        /// <summary>
        /// Fetches a new token pair unless a cached one exists and neither of its tokens has
        /// expired. A failure is logged with its cause and rethrown as a FlushException that
        /// carries only a message, so UploadFile stops before any upload.
        /// </summary>
        private async Task RequestSasToken()
        {
            this.logger.LogInformation("Requesting SAS tokens");
            // If sasToken is null, short-circuiting skips both expiry checks. Only the event hub
            // token is sanitized before it is checked.
            if (this.sasToken != null &&
                !this.sasTokenValidator.HasSasTokenExpired(this.sasToken.StorageSasToken, Common.Enums.SasTokenType.StorageSasToken) &&
                !this.sasTokenValidator.HasSasTokenExpired(this.SanitizeSaSToken(this.sasToken.EventHubSasToken), Common.Enums.SasTokenType.EventHubSasToken))
            {
                this.logger.LogInformation("SAS tokens are still valid and not expired");
                return;
            }

            try
            {
                this.logger.LogInformation("SAS tokens have expired. Requesting new SAS tokens");
                // If this throws, the field keeps the previous token.
                this.sasToken = await this.sasTokenService.RequestSasTokenWithRetry().ConfigureAwait(false);
                this.logger.LogInformation("Successfully requested new SAS tokens");
            }
            catch (Exception ex)
            {
                this.logger.LogError(ex, "Failed to request a SAS token.");
                throw new Common.Exceptions.FlushException("Failed to request a SAS token.");
            }
        }

        /// <summary>
        /// Reads the stream line by line and decrypts each line on its own. Each result must parse
        /// as a JSON object, and the objects are collected into one JSON array string. If a stream
        /// holds three lines and the second fails to decrypt, the array holds two objects and
        /// lineNo ends at 4. An empty stream gives "[]". Disposing the reader also closes the
        /// caller's stream.
        /// </summary>
        private string CreateStringContent(Stream stream)
        {
            this.logger.LogDebug("Creating content string from file stream");
            var array = new JArray();

            var lineNo = 1;
            using (var reader = new StreamReader(stream))
            {
                while (!reader.EndOfStream)
                {
                    var line = reader.ReadLine();
                    this.logger.LogDebug($"Line {lineNo:00}: Processing a new encrypted line from stream");

                    try
                    {
                        this.logger.LogDebug($"Line {lineNo:00}: Decrypting the line");
                        var eventData = this.encryptionService.Decrypt(line);
                        this.logger.LogInformation($"Line {lineNo:00}: Successfully decrypted the line");

                        var jObject = JObject.Parse(eventData);
                        array.Add(jObject);
                        // lineNo goes up in both the success branch and the handled-failure
                        // branch, so the numbers in the log follow the position in the stream.
                        lineNo++;
                    }
                    catch (Exception ex) when (ex is CryptographicException ||
                                               ex is OutOfMemoryException ||
                                               ex is JsonReaderException)
                    {
                        // A line that fails decryption or JSON parsing is logged and left out, and
                        // reading goes on with the next line.
                        this.logger.LogError(ex, $"Line {lineNo:00}: Decryption or Json parsing failed for line: {line}");
                        lineNo++;
                    }
                    catch (Exception ex)
                    {
                        this.logger.LogError(ex, $"Line {lineNo:00}: Unexpected error occurred decrypting line: {line}");
                        // Any other exception ends the whole read, so nothing is compressed or
                        // uploaded.
                        throw;
                    }
                }

                var content = JsonConvert.SerializeObject(array);
                this.logger.LogDebug("Successfully created content string from file stream");
                return content;
            }
        }

        /// <summary>
        /// In older versions of the talon sdk only a path to the sasToken was provided, e.g. /nebula/talon/rel1.0
        /// This has been updates so that the whole url will be provided, e.g. https://test.blob.core.windows.net/talon/rel1.0
        /// This method handles both cases so that both are supported.
        /// </summary>
        /// <param name="sasToken">The sas token to sanitize.</param>
        /// <returns>A sanitized version of the sastoken.</returns>
        private string SanitizeSaSToken(string sasToken)
        {
            // Null or whitespace gives null. Text with no "http" in it, such as
            // "/nebula/talon/rel1.0", comes back unchanged. Otherwise everything before the first
            // "http" is cut off.
            this.logger.LogDebug("Sanitizing SAS token");
            if (string.IsNullOrWhiteSpace(sasToken))
            {
                return null;
            }

            var startIndex = sasToken.IndexOf("http");
            if (startIndex < 0)
            {
                return sasToken;
            }

            return sasToken.Substring(startIndex);
        }
    }
}
