/*
 * Converts between strings and gzip bytes. Compress writes the text through a StreamWriter into a
 * GZipStream over a MemoryStream and returns that buffer. Decompress reverses this by inflating
 * the bytes into a second MemoryStream and decoding them as UTF-8. The writer's default UTF-8
 * encoding is the same encoding Decompress reads with.
 */
namespace Cytemex.Analytics.Services.Client.Services
{
    using System;
    using System.IO;
    using System.IO.Compression;
    using System.Text;
    using System.Threading.Tasks;
    using Microsoft.Extensions.Logging;
    using Cytemex.Analytics.Services.Client.Validators;
    using Cytemex.Analytics.Services.Common.Contracts;

    /// <summary>
    /// Compression service that uses Gzip to compress and decompress contents.
    /// </summary>
    public class GzipService : ICompressionService
    {
        private ILogger<GzipService> logger;

        public GzipService(ILoggerFactory loggerFactory)
        {
            this.logger = loggerFactory.CreateLogger<GzipService>();
        }

        /// <summary>
        /// Compress the string.
        /// </summary>
        /// <param name="stringToCompress">The string to compress.</param>
        /// <returns>The compressed bytes.</returns>
        public async Task<byte[]> Compress(string stringToCompress)
        {
            this.logger.LogDebug("GZip compressing text");
            Guard.ArgumentNotNull(nameof(stringToCompress), stringToCompress);

            using (var outputStream = new MemoryStream())
            {
                using (var compressedStream = new GZipStream(outputStream, CompressionMode.Compress))
                using (var compressedStreamWriter = new StreamWriter(compressedStream))
                {
                    this.logger.LogDebug("Compressing text to stream");
                    await compressedStreamWriter.WriteAsync(stringToCompress).ConfigureAwait(false);
                    // Closing the writer flushes it and closes the GZipStream, which writes the
                    // gzip footer into outputStream. Without this, ToArray would return truncated
                    // bytes. The MemoryStream still allows ToArray after it is closed.
                    compressedStreamWriter.Close();
                    var value = outputStream.ToArray();
                    this.logger.LogDebug("Successfully GZip compressed text");
                    return value;
                }
            }
        }

        /// <summary>
        /// Decompress the bytes.
        /// </summary>
        /// <param name="bytes">The compressed bytes.</param>
        /// <returns>Decompressed string.</returns>
        public string Decompress(byte[] bytes)
        {
            this.logger.LogInformation("GZip decompressing bytes");
            Guard.ArgumentNotNull(nameof(bytes), bytes);
            using (var byteStream = new MemoryStream(bytes))
            {
                using (var value = new MemoryStream())
                {
                    // Input that is not valid gzip data causes an error when it is read during the
                    // copy below.
                    using (GZipStream decompressionStream = new GZipStream(byteStream, CompressionMode.Decompress))
                    {
                        this.logger.LogInformation("Decompressing bytes to stream");
                        decompressionStream.CopyTo(value);
                        // The whole inflated buffer is decoded in a single step.
                        var decompressedValue = Encoding.UTF8.GetString(value.ToArray());
                        this.logger.LogInformation("Successfully GZip decompressed bytes");
                        return decompressedValue;
                    }
                }
            }
        }
    }
}
