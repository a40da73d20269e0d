/*
 * Decides whether log data should go to a new file or to the current one. Three thresholds are
 * checked in order: the file's age in seconds, the size of the incoming data, then the current
 * file's size on disk. Sizes are compared in megabytes as given by the injected calculator. A null
 * current file always needs a new file. The defaults are 0.01 MB and 90 seconds, and the
 * constructor rejects negative values. The file and thresholds are readonly, so tracking a
 * different file takes a new instance.
 */
namespace Cytemex.Analytics.Services.Client.Strategies.LogFiles
{
    using System;
    using System.IO;
    using System.Text;
    using Common.Contracts;
    using Microsoft.Extensions.Logging;
    using Cytemex.Analytics.Services.Client.Validators;

    /// <inheritdoc />
    public class BatchedNewLogFileRequiredStrategy : INewLogFileRequiredStrategy
    {
        private readonly double maxFileSizeInMB;
        private readonly int fileLifeTimeThresholdInSeconds;
        private readonly FileInfo currentFile;
        private readonly IFileSizeCalculatorService fileSizeCalculatorService;
        private readonly ISystemClockService systemClock;
        private ILogger<BatchedNewLogFileRequiredStrategy> logger;

        public BatchedNewLogFileRequiredStrategy(FileInfo currentFile, IFileSizeCalculatorService fileSizeCalculatorService, ISystemClockService systemClock, ILoggerFactory loggerFactory, double maxFileSizeInMB = 0.01, int fileLifeTimeThresholdInSeconds = 90)
        {
            Guard.ArgumentNotNull(nameof(fileSizeCalculatorService), fileSizeCalculatorService);
            Guard.ArgumentNotNull(nameof(systemClock), systemClock);

            Guard.ArgumentIsNotNegative(nameof(maxFileSizeInMB), maxFileSizeInMB);
            Guard.ArgumentIsNotNegative(nameof(fileLifeTimeThresholdInSeconds), fileLifeTimeThresholdInSeconds);

            this.currentFile = currentFile;
            this.fileSizeCalculatorService = fileSizeCalculatorService;
            this.systemClock = systemClock;
            this.maxFileSizeInMB = maxFileSizeInMB;
            this.fileLifeTimeThresholdInSeconds = fileLifeTimeThresholdInSeconds;
            this.logger = loggerFactory.CreateLogger<BatchedNewLogFileRequiredStrategy>();
        }

        /// <inheritdoc />
        public bool IsNewLogFileRequired(string logData)
        {
            this.logger.LogInformation("Checking if a new log file is required.");

            // Check if there is a current file in use
            if (this.currentFile == null)
            {
                this.logger.LogInformation("Current file is null. New log file is required.");
                return true;
            }

            this.logger.LogInformation("Collecting current file meta data.");
            DateTime creationDate = this.currentFile?.CreationTime ?? this.systemClock.UtcNow.Date;
            // Refresh re-reads the file's metadata so that Exists and Length reflect writes made
            // since the FileInfo was last read; without it the size check would use cached values.
            this.currentFile?.Refresh();
            // A file deleted after construction counts as 0 MB instead of throwing.
            double currentFileSizeInMB = this.currentFile != null && this.currentFile.Exists
                ? this.fileSizeCalculatorService.SizeInMB((int)this.currentFile.Length)
                : 0;
            TimeSpan timeFromLastCreatedFile = this.systemClock.UtcNow - creationDate;
            // logData must not be null, because its Length is read. Empty data counts as 0 MB.
            // Otherwise the UTF-8 byte count is measured, not the character count, so multibyte
            // characters add more.
            double incomingDataSizeInMB = logData.Length == 0 ? 0 : this.fileSizeCalculatorService.SizeInMB(Encoding.UTF8.GetByteCount(logData));

            string metaDataCollected = $"Successfully collected current file meta data.\n Creation date: {creationDate:yyyy-MM-dd hh:mm:ss}.";
            metaDataCollected += $"\n Size in MB: {currentFileSizeInMB}.";
            metaDataCollected += $"\n File life time in seconds: {timeFromLastCreatedFile.TotalSeconds}.";
            metaDataCollected += $"\n Event data size in MB: {incomingDataSizeInMB}";

            this.logger.LogInformation(metaDataCollected);

            // Check if files has been in use more than x seconds
            if (timeFromLastCreatedFile.TotalSeconds > this.fileLifeTimeThresholdInSeconds)
            {
                // Age is checked first, so an old file triggers a new one even when the data is
                // small. The test is strictly greater: with the 90-second default, 90 seconds
                // returns false and 91 returns true.
                this.logger.LogInformation($"File life time exceeds threshold ({this.fileLifeTimeThresholdInSeconds}). New log file is required.");
                return true;
            }

            // Check if the incoming data is greater than x threshold
            if (incomingDataSizeInMB > this.maxFileSizeInMB)
            {
                // Incoming data larger than the threshold forces a new file even when the current
                // one is empty. With the 0.01 MB default, a payload of 0.02 MB returns true.
                this.logger.LogInformation($"Event data size in MB exceeds threshold ({this.maxFileSizeInMB}). New log file is required.");
                return true;
            }

            // Check if the file size is greater than x threshold
            if (currentFileSizeInMB > this.maxFileSizeInMB)
            {
                // The file size is compared on its own, without adding the incoming size. A 0.009
                // MB file receiving 0.009 MB of data still returns false.
                this.logger.LogInformation($"File size in MB exceeds threshold ({this.maxFileSizeInMB}). New log file is required.");
                return true;
            }

            this.logger.LogInformation("New log file is not required.");
            return false;
        }
    }
}
