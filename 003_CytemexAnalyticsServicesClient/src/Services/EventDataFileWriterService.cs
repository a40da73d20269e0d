/*
 * Buffers event envelopes in a thread-safe FIFO queue and writes them, encrypted one per line, to
 * files from a background task. Callers add envelopes through BufferDataForWrite, and the
 * constructor starts two endless loops. One loop waits for a full buffer, a timeout or a Flush
 * request, then drains the whole queue. The other turns bursts of additions into a delayed timeout
 * signal. They coordinate only through TaskCompletionSource fields that are completed once and
 * then replaced, so each fired signal leads to at most one write.
 */
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using Cytemex.Analytics.Services.Client.Extensions;
using Cytemex.Analytics.Services.Client.Services;
using Cytemex.Analytics.Services.Client.Strategies.LogFiles;
using Cytemex.Analytics.Services.Client.Validators;
using Cytemex.Analytics.Services.Common.Contracts;
using Cytemex.Analytics.Services.Common.Models;

namespace Cytemex.Analytics.Services.Client.Services
{
    public class EventDataFileWriterService : IEventDataFileWriterService
    {
        private const string EventDataFileExtension = "nas";

        private readonly Cytemex.Analytics.Services.Common.Contracts.IEventDataLocationProvider eventDataLocationProvider;

        private readonly Cytemex.Analytics.Services.Common.Contracts.IEventDataEncryptionService eventDataEncryptionService;

        private readonly Cytemex.Analytics.Services.Common.Contracts.ISystemClockService systemClock;

        private readonly Cytemex.Analytics.Services.Common.Contracts.IFileSizeCalculatorService fileSizeCalculatorService;

        private readonly Microsoft.Extensions.Logging.ILoggerFactory loggerFactory;
        /// <summary>
        /// Read again on each HandleTimeout and log-file check, so the buffer period and file size
        /// come from the configuration as it stands then, unlike the buffer size and ignore period,
        /// which are captured once.
        /// </summary>
        internal readonly Cytemex.Analytics.Services.Common.Contracts.ITalonConfiguration TalonConfiguration;

        private readonly int writeQueueBufferSize;
        private Microsoft.Extensions.Logging.ILogger<EventDataFileWriterService> logger;

        /// <summary>
        /// Lets one Flush at a time swap in its own queue-written signal and wait on it; a second
        /// caller waits until the first releases the lock.
        /// </summary>
        private readonly SemaphoreSlim flushLock = new SemaphoreSlim(1);
        private TaskCompletionSource<object> bufferFullCompletionSource;
        private TaskCompletionSource<object> inactivityTimeoutCompletionSource;
        private TaskCompletionSource<object> delayWriteRequestCompletionSource;
        private TaskCompletionSource<object> forceWriteCompletionSource;
        private TaskCompletionSource<object> queueWrittenCompletionSource;

        private Task backgroundWriter;
        private Task delayWriter;

        public EventDataFileWriterService(ITalonConfiguration talonConfiguration, IEventDataLocationProvider dataLocationProvider, IEventDataEncryptionService eventDataEncryptionService, ISystemClockService systemClock, IFileSizeCalculatorService fileSizeCalculatorService, ILoggerFactory loggerFactory)
        {
            Guard.ArgumentNotNull(nameof(talonConfiguration), talonConfiguration);
            Guard.ArgumentNotNull(nameof(dataLocationProvider), dataLocationProvider);
            Guard.ArgumentNotNull(nameof(eventDataEncryptionService), eventDataEncryptionService);
            Guard.ArgumentNotNull(nameof(systemClock), systemClock);
            Guard.ArgumentNotNull(nameof(fileSizeCalculatorService), fileSizeCalculatorService);
            Guard.ArgumentNotNull(nameof(loggerFactory), loggerFactory);
            this.TalonConfiguration = talonConfiguration;
            this.eventDataLocationProvider = dataLocationProvider;
            this.eventDataEncryptionService = eventDataEncryptionService;
            this.systemClock = systemClock;
            this.fileSizeCalculatorService = fileSizeCalculatorService;
            this.writeQueueBufferSize = talonConfiguration.SdkSettings.FileWriteBufferSize;
            this.loggerFactory = loggerFactory;
            logger = loggerFactory.CreateLogger<EventDataFileWriterService>();
            WriteQueue = new BlockingCollection<TalonDataEnvelope>(new ConcurrentQueue<TalonDataEnvelope>());
            bufferFullCompletionSource = new TaskCompletionSource<object>();
            inactivityTimeoutCompletionSource = new TaskCompletionSource<object>();
            delayWriteRequestCompletionSource = new TaskCompletionSource<object>();
            forceWriteCompletionSource = new TaskCompletionSource<object>();
            queueWrittenCompletionSource = new TaskCompletionSource<object>();
            backgroundWriter = StartBackgroundProcessing();
            delayWriter = StartDelayBackgroundProcessing();
        }

        public int EventQueueSize
        {
            get { return WriteQueue.Count; }
        }

        internal BlockingCollection<TalonDataEnvelope> WriteQueue { get; }

        public void BufferDataForWrite(TalonDataEnvelope groupedData)
        {
            logger.LogInformation("Buffering data for write");

            Guard.ArgumentNotNull(nameof(groupedData), groupedData);
            Guard.ArgumentNotNullOrWhiteSpace(nameof(groupedData.Payload), groupedData.Payload);

            this.logger.LogInformation("Added grouped data to queue");
            // Example: with FileWriteBufferSize 100, the 100th queued envelope completes the
            // buffer-full signal. Further adds before the write only retry a signal that has
            // already completed.
            WriteQueue.Add(groupedData);
            if (WriteQueue.Count >= writeQueueBufferSize)
            {
                this.logger.LogInformation("Queue count greater or equal to the queue buffer size. ");
                bufferFullCompletionSource.TrySetResult(null);
            }

            // Every add, including one that fills the buffer, also wakes the delay loop so that a
            // timed write is scheduled.
            inactivityTimeoutCompletionSource.TrySetResult(null);
        }

        public async Task Flush()
        {
            this.logger.LogInformation("Flushing files in queue");
            try
            {
                this.logger.LogInformation("Event Writer Acquiring flush lock");
                await flushLock.WaitAsync().ConfigureAwait(false);
                // Replaced before the write is signalled, so an earlier write can't complete it.
                queueWrittenCompletionSource = new TaskCompletionSource<object>();
                forceWriteCompletionSource.TrySetResult(null);
                // Waits for the loop iteration that picks up this signal; that iteration captures
                // the source created above and completes it after WriteEventData returns or
                // throws.
                await queueWrittenCompletionSource.Task.ConfigureAwait(false);
            }
            finally
            {
                flushLock.Release();
                this.logger.LogInformation("Event Writer Released flush lock");
            }
        }

        private async Task StartBackgroundProcessing()
        {
            this.logger.LogInformation("Start background processing");
            while (true)
            {
                var timeoutTask = delayWriteRequestCompletionSource.Task;
                var bufferTask = bufferFullCompletionSource.Task;
                var forceTask = forceWriteCompletionSource.Task;
                // WhenAny reports just one signal, but all three are replaced below, so signals
                // that fired together lead to a single write of the whole queue.
                var task = await Task.WhenAny(bufferTask, timeoutTask, forceTask).ConfigureAwait(false);
                var message = task == timeoutTask ? "Timeout task triggered"
                    : task == bufferTask ? "Buffer full task triggered"
                    : "Force task triggered";
                this.logger.LogDebug(message);

                // Signals are replaced before the write, so a signal set during the write starts
                // the next one; the Flush waiting now is woken by this write.
                bufferFullCompletionSource = new TaskCompletionSource<object>();
                delayWriteRequestCompletionSource = new TaskCompletionSource<object>();
                forceWriteCompletionSource = new TaskCompletionSource<object>();
                // Captured before the write so that a Flush replacing the field during the write
                // receives its own, later completion instead of this one.
                var queueWritten = queueWrittenCompletionSource;

                this.logger.LogInformation("Writing event data");
                try
                {
                    WriteEventData();
                    this.logger.LogInformation("Successfully wrote event data");
                }
                catch (Exception ex)
                {
                    // A failed write ends neither this loop nor the Flush waiting on it.
                    this.logger.LogError(ex, "Failed to write event data");
                }
                queueWritten.TrySetResult(null);
            }
        }

        private async Task StartDelayBackgroundProcessing()
        {
            this.logger.LogInformation("Start delay background processing");
            CancellationTokenSource timeoutHandlerCancellationToken = null;
            // Read once at startup: the ignore period after each accepted activity signal, during
            // which further adds do not move the timeout.
            int waitSeconds = this.TalonConfiguration.SdkSettings.FileWriteSubsequentRequestIgnorePeriodSeconds;
            while (true)
            {
                await inactivityTimeoutCompletionSource.Task.ConfigureAwait(false);
                // Cancelling the previous handler restarts the write time from this activity.
                // Example with a 30 s buffer period and a 5 s ignore period: adds at t=0 and t=3
                // schedule one write at t=30. A later add at t=10 cancels it and schedules the
                // write for t=40.
                timeoutHandlerCancellationToken?.Cancel();
                timeoutHandlerCancellationToken = new CancellationTokenSource();
                // Started without await so the loop can move straight on to its ignore-period
                // delay while the handler counts down.
                HandleTimeout(systemClock.Now, timeoutHandlerCancellationToken.Token);
                this.logger.LogInformation($"Waiting for {waitSeconds} seconds");
                await systemClock.Delay(TimeSpan.FromSeconds(waitSeconds)).ConfigureAwait(false);
                // Replaced only after the delay. Adds during the ignore period complete the old,
                // already completed source, so they are dropped rather than kept as a new signal.
                inactivityTimeoutCompletionSource = new TaskCompletionSource<object>();
            }
        }

        private async Task HandleTimeout(DateTimeOffset lastRequest, CancellationToken token)
        {
            this.logger.LogInformation($"Handling timeout with lastRequest: {lastRequest:yyyy-MM-dd hh:mm:ss}");
            var waitPeriod = TimeSpan.FromSeconds(TalonConfiguration.SdkSettings.FileWriteBufferPeriodSeconds);
            // Example: with FileWriteBufferPeriodSeconds 30 and lastRequest taken from the clock
            // just before the call, expectedEndTime is lastRequest plus 30 s, and waitTime is
            // about 30 s minus the few milliseconds spent so far.
            var expectedEndTime = lastRequest + waitPeriod;
            var waitTime = expectedEndTime - systemClock.Now;
            await systemClock.Delay(waitTime, token).ConfigureAwait(false);
            // A handler replaced by newer activity stops here, so only the most recent one can
            // request the timed write.
            if (token.IsCancellationRequested)
            {
                this.logger.LogInformation("Handle timeout has been canceled");
                return;
            }
            // Reads the field at this moment and completes the source the writer loop currently
            // waits on; if that source already fired, this call is a no-op.
            delayWriteRequestCompletionSource.TrySetResult(null);
        }

        private void WriteEventData()
        {
            this.logger.LogDebug("Writing event data");
            FileInfo file = null;
            StreamWriter fileStream = null;

            try
            {
                // TryTake does not block, so the loop ends as soon as the queue is empty.
                // Envelopes added during the drain are written in the same pass.
                while (WriteQueue.TryTake(out TalonDataEnvelope envelope))
                {
                    this.logger.LogDebug("Encrypting queued data");
                    string encryptedJson = eventDataEncryptionService.Encrypt(envelope.ToJson());

                    // A file is opened for the first envelope of each pass and again whenever the
                    // strategy reports that a new file is required, so one pass can span several
                    // files.
                    if (this.IsNewLogFileRequired(file, encryptedJson) || file == null)
                    {
                        // The previous writer is disposed before switching so that its handle is
                        // released; the finally block below disposes only the last one.
                        fileStream?.Dispose();

                        string folderLocation = this.eventDataLocationProvider
                                        .GetFolderLocation(createIfNotExists: true);
                        file = this.CreateNewFile(folderLocation);

                        this.logger.LogDebug("Creating new file: {0}", file.Name);
                        // AppendText creates the file if it does not exist and writes at its end;
                        // AutoFlush then pushes each line out as soon as it is written.
                        fileStream = file.AppendText();

                        this.logger.LogDebug("Writing text to '{0}'", file.Name);
                        fileStream.AutoFlush = true;
                    }

                    fileStream.WriteLine(encryptedJson);
                    this.logger.LogDebug("Writen encrypted queued data to stream");
                }
            }
            finally
            {
                fileStream?.Dispose();
            }
        }

        /// <summary>
        /// Returns true when a new file must be started, based on the configured size in MB and a
        /// batch limit of 90.
        /// </summary>
        private bool IsNewLogFileRequired(FileInfo currentFile, string data)
        {
            this.logger.LogDebug("Checking if log file is available");
            // A fresh strategy is built for every envelope. It is given the current file, which is
            // null on the first envelope of a pass, and the envelope's encrypted line.
            INewLogFileRequiredStrategy logFileStrategy = new BatchedNewLogFileRequiredStrategy(currentFile, this.fileSizeCalculatorService, this.systemClock, this.loggerFactory, this.TalonConfiguration.SdkSettings.LogFileSizeInMB, 90);
            bool isNewLogFileRequired = logFileStrategy
                .IsNewLogFileRequired(data);
            this.logger.LogDebug($"Is log file available: {isNewLogFileRequired}");
            return isNewLogFileRequired;
        }

        private FileInfo CreateNewFile(string folderPath)
        {
            this.logger.LogDebug("Creating new file in " + folderPath);
            return new FileInfo(folderPath.GetRandomFileLocation(extension: EventDataFileExtension));
        }
    }
}
