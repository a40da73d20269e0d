/*
 * Accepts analytics events, buffers them through the file writer service, and later uploads the
 * written files. Every typed RecordEvent overload checks its arguments, turns any attachment into
 * a JSON string and builds a TalonData. That TalonData gets the contract version and the
 * configured isolation and client ids, and it must pass validation. It is then serialized and
 * wrapped with the attachment in an envelope for the writer's buffer. Flush runs under a
 * process-wide lock and flushes the writer. It then uploads each unlocked ".nas" file in the event
 * data folder, deletes it on success and reports how many files were flushed and how many remain.
 */
using Cytemex.Analytics.Services.Common.Contracts;
using Cytemex.Analytics.Services.Common.Models;
using Cytemex.Analytics.Services.Client.Validators;
using static Cytemex.Analytics.Services.Common.Constants;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Cytemex.Analytics.Services.Client.Extensions;
using Microsoft.Extensions.Logging;
using System.Threading;

namespace Cytemex.Analytics.Services.Client.Clients
{
    public class WelbeVoServicesClient: IWelbeVoServicesClient
    {
        // We are not disposing due to this should only ever be one instance of the PERSISTENCE CLIENT in the entire service
        // therefore any locks requested should be unresolved until end of lifecycle
        // Using a semaphore will hopefully cause a lower collision for our file system
        private static readonly SemaphoreSlim FlushLock = new SemaphoreSlim(1);

        private readonly ILogger<WelbeVoServicesClient> logger;
        /// <summary>
        /// Each dependency is checked for null before it is stored, so a bad registration fails
        /// here rather than on first use.
        /// </summary>
        public WelbeVoServicesClient(
            ITalonConfiguration configuration,
            IEventDataFileWriterService eventDataFileService,
            IEventDataUploadService eventDataUploadService,
            IEventDataLocationProvider eventDataLocationProvider,
            ILoggerFactory loggerFactory)
        {
            Guard.ArgumentNotNull(nameof(configuration), configuration);
            Guard.ArgumentNotNull(nameof(eventDataFileService), eventDataFileService);
            Guard.ArgumentNotNull(nameof(eventDataUploadService), eventDataUploadService);
            Guard.ArgumentNotNull(nameof(eventDataLocationProvider), eventDataLocationProvider);
            Guard.ArgumentNotNull(nameof(loggerFactory), loggerFactory);

            Configuration = configuration;
            EventDataFileService = eventDataFileService;
            EventDataUploadService = eventDataUploadService;
            EventDataLocationProvider = eventDataLocationProvider;
            logger = loggerFactory.CreateLogger<WelbeVoServicesClient>();
        }

        internal ITalonConfiguration Configuration { get; }

        internal IEventDataFileWriterService EventDataFileService { get; }

        internal IEventDataUploadService EventDataUploadService { get; }

        internal IEventDataLocationProvider EventDataLocationProvider { get; }

        /// <inheritdoc/>
        public TalonData RecordEvent(AnalyticsEventData eventData)
        {
            logger.LogInformation("Record event with AnalyticsEventData");
            return RecordEventData(eventData);
        }

        /// <inheritdoc/>
        public TalonData RecordEvent(AnalyticsEventData eventData, object attachmentObject)
        {
            logger.LogInformation("Record event with AnalyticsEventData and object attachment");
            Guard.ArgumentNotNull(nameof(eventData), eventData);
            Guard.ArgumentNotNull(nameof(attachmentObject), attachmentObject);

            // This uses the default Newtonsoft settings; the resulting string is buffered exactly
            // as produced.
            var attachmentJson = JsonConvert.SerializeObject(attachmentObject);
            return RecordEventData(eventData, attachmentJson);
        }

        /// <inheritdoc/>
        public TalonData RecordEvent(AnalyticsEventData eventData, JObject attachmentObject)
        {
            logger.LogInformation("Record event with AnalyticsEventData and JObject attachment");

            Guard.ArgumentNotNull(nameof(eventData), eventData);
            Guard.ArgumentNotNull(nameof(attachmentObject), attachmentObject);

            // Formatting.None gives compact single-line JSON for the attachment.
            return RecordEventData(eventData, attachmentObject.ToString(Formatting.None));
        }

        /// <inheritdoc/>
        public TalonData RecordEvent(AnalyticsEventData eventData, string attachmentJson)
        {
            logger.LogInformation("Record event with AnalyticsEventData and json attachment");
            Guard.ArgumentNotNull(nameof(eventData), eventData);
            // Unlike the object overloads, this also rejects an empty or whitespace attachment,
            // but it does not parse the JSON.
            Guard.ArgumentNotNullOrWhiteSpace(nameof(attachmentJson), attachmentJson);

            return RecordEventData(eventData, attachmentJson);
        }

        /// <inheritdoc/>
        public void RecordEvent(string eventDataJson, string attachmentJson)
        {
            logger.LogInformation("Record event with json event and json attachment");
            // This overload builds and validates no TalonData: the raw event string goes straight
            // to the buffer, the attachment may be null, and nothing is returned.
            Guard.ArgumentNotNullOrWhiteSpace(nameof(eventDataJson), eventDataJson);
            BufferDataForWrite(eventDataJson, attachmentJson);
        }

        /// <inheritdoc/>
        public async Task<FlushResult> Flush()
        {
            logger.LogInformation("Starting event data flush");
            var result = new FlushResult();
            try
            {
                logger.LogInformation("SDK Acquiring flush lock");
                await FlushLock.WaitAsync().ConfigureAwait(false);

                // The writer flush is awaited before the folder is listed, so anything it writes
                // out is in place before files are picked up.
                await EventDataFileService.Flush().ConfigureAwait(false);

                logger.LogInformation("Get folder location");
                // The provider returns a URI string; LocalPath turns it into a file-system path
                // for DirectoryInfo.
                var folderLocation = new Uri(EventDataLocationProvider.GetFolderLocation(true)).LocalPath;
                var directory = new DirectoryInfo(folderLocation);
                if (!directory.Exists)
                {
                    logger.LogDebug($"Directory {folderLocation} did not exist, creating...");
                    directory.Create();
                    logger.LogInformation($"Created directory: {directory.FullName}");
                }

                logger.LogInformation($"Processing event data files in folder, {directory.FullName}");

                var files = GetNasFiles(directory);
                foreach (var file in files)
                {
                    logger.LogInformation($"Trying to upload {file.FullName}");
                    // Files removed since listing, or held open by another process, are left alone
                    // and counted as remaining.
                    if (!file.Exists || IsFileInUse(file.FullName))
                    {
                        logger.LogInformation($"Skipping {file.FullName} because it doesn't exist or it is in use.");
                        continue;
                    }

                    try
                    {
                        var fileName = Path.GetFileName(file.FullName);
                        using (var stream = File.OpenRead(file.FullName))
                        {
                            // Only the bare file name is passed as the upload name, without the
                            // folder path.
                            await EventDataUploadService.UploadFile(fileName, stream).ConfigureAwait(false);
                            logger.LogInformation($"{file.FullName} successfully uploaded");
                        }
                    }
                    catch (Exception ex)
                    {
                        logger.LogError(ex, $"Failed to upload {file.FullName}");
                        continue;
                    }

                    logger.LogInformation($"File {file.FullName} successfully flushed.");
                    // The read stream is already disposed here, so this process's own handle does
                    // not block the delete; a file is deleted only after its upload succeeds.
                    file.Delete();
                    result.FlushedFileCount++;
                    logger.LogInformation($"{file.FullName} successfully deleted");
                }

                // The directory is read again, so skipped files, failed files and any files
                // created meanwhile all count. For example, with 5 files, 1 locked and 1 failed
                // upload, the result is 3 flushed and 2 remaining.
                result.RemainingFileCount = GetNasFiles(directory).Count();
            }
            finally
            {
                logger.LogInformation($"Finished flushing event data files. Successfully flushed {result.FlushedFileCount} files. {result.RemainingFileCount} files remain to be flushed.");
                FlushLock.Release();
                logger.LogInformation("SDK Released flush lock");
            }

            logger.LogInformation($"Flush finished. RemainingFileCount: {result.RemainingFileCount}, FlushedFileCount: {result.FlushedFileCount}");

            return result;
        }

        private IEnumerable<FileInfo> GetNasFiles(DirectoryInfo directory)
        {
            logger.LogInformation($"Getting NAS files in {directory.FullName}");
            // Where is lazy, so the Count below and the caller's loop each re-enumerate the
            // directory. The extension match ignores case, so ".NAS" also qualifies.
            var files = directory.EnumerateFiles().Where(f => f.Extension.Equals(".nas", StringComparison.InvariantCultureIgnoreCase));
            logger.LogInformation($"Got {files.Count()} NAS files in {directory.FullName}");
            return files;
        }

        private bool IsFileInUse(string filePath)
        {
            logger.LogInformation($"Checking if {filePath} is in use");
            try
            {
                // The file is opened read-write with FileShare.None and closed at once. Any
                // failure to get exclusive access, including a permission error or a deleted file,
                // is reported as in use.
                using (new FileStream(filePath, FileMode.Open, FileAccess.ReadWrite, FileShare.None))
                {
                    logger.LogInformation($"{filePath} is not in use");
                    return false;
                }
            }
            catch (Exception ex)
            {
                logger.LogWarning(ex, $"{filePath} is in use");
                return true;
            }
        }

        private TalonData RecordEventData(AnalyticsEventData eventData, string attachment = null)
        {
            // RecordEvent(eventData) has no guard of its own, so this check is what rejects a null
            // there.
            if (eventData == null)
            {
                var errorMessage = "Event data not set.";
                logger.LogError(errorMessage);
                throw new ArgumentNullException(nameof(eventData), errorMessage);
            }
            
            // The payload is stamped with the contract version and with the isolation and client
            // ids from the configured client settings.
            var data = new TalonData(eventData)
            {
                ContractVersion = Schemas.Nebula.Version1,
                IsolationId = Configuration.ClientSettings.IsolationId,
                CustomerId = Configuration.ClientSettings.ClientId,
            };

            if (!data.IsValid(out var validationResults))
            {
                // Trailing periods are trimmed before joining, so "A is required." and "B is
                // required." become "Missing required data. A is required, B is required".
                var errorMessage = $"Missing required data. {string.Join(", ", validationResults.Select(r => r.ErrorMessage.TrimEnd('.')))}";
                logger.LogError(errorMessage);
                throw new ArgumentException(errorMessage, nameof(eventData));
            }

            // The returned object is the same instance that was serialized into the buffer.
            BufferDataForWrite(data.ToJson(), attachment);
            return data;
        }

        private void BufferDataForWrite(string eventData, string attachment = null)
        {
            logger.LogInformation("Buffering data for write");
            // The envelope carries the event JSON and the attachment, which may be null, as
            // separate strings for the writer service.
            var dataEnvelope = new TalonDataEnvelope
            {
                Payload = eventData,
                Attachment = attachment
            };

            EventDataFileService.BufferDataForWrite(dataEnvelope);
            logger.LogInformation("Successfully buffered event data for write");
        }
    }
}
