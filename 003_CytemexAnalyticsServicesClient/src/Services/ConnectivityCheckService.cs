/*
 * Runs one connectivity check by starting three probes at once, for the NAS API through the NAS
 * SDK client, blob storage and event hub, then awaiting all of them and gathering their boolean
 * answers into a single CheckConnectivityResults that is logged and returned. The constructor
 * rejects null for any of the three clients and for the logger factory. The clients are kept for
 * the life of the service. Only the NAS API probe receives the request id, isolation id and client
 * id; the other two probes take no arguments.
 */
namespace Cytemex.Analytics.Services.Client.Services
{
    using System;
    using System.Threading.Tasks;
    using Common.Contracts;
    using Common.Models;
    using Microsoft.Extensions.Logging;
    using Validators;

    /// <inheritdoc />
    public class ConnectivityCheckService : IConnectivityCheckService
    {
        private readonly IEventHubHttpClient eventHubHttpClient;
        private readonly IBlobStorageHttpClient blobStorageHttpClient;
        private readonly INasSdkHttpClient nasSdkHttpClient;

        /// <summary>
        ///  Initializes an instance of <see cref="ConnectivityCheckService"/>.
        /// </summary>
        /// <param name="eventHubHttpClient"><see cref="IEventHubHttpClient"/> instance.</param>
        /// <param name="blobStorageHttpClient"><see cref="IBlobStorageHttpClient"/> instance.</param>
        /// <param name="nasSdkHttpClient"><see cref="INasSdkHttpClient"/> instance.</param>
        /// <param name="loggerFactory"><see cref="ILoggerFactory"/> instance.</param>
        public ConnectivityCheckService(IEventHubHttpClient eventHubHttpClient, IBlobStorageHttpClient blobStorageHttpClient, INasSdkHttpClient nasSdkHttpClient, ILoggerFactory loggerFactory)
        {
            Guard.ArgumentNotNull(nameof(eventHubHttpClient), eventHubHttpClient);
            Guard.ArgumentNotNull(nameof(blobStorageHttpClient), blobStorageHttpClient);
            Guard.ArgumentNotNull(nameof(nasSdkHttpClient), nasSdkHttpClient);
            Guard.ArgumentNotNull(nameof(loggerFactory), loggerFactory);

            this.eventHubHttpClient = eventHubHttpClient;
            this.blobStorageHttpClient = blobStorageHttpClient;
            this.nasSdkHttpClient = nasSdkHttpClient;

            this.LoggerFactory = loggerFactory;
            this.Log = loggerFactory.CreateLogger<ConnectivityCheckService>();
        }

        /// <summary>
        /// Gets or sets <see cref="ILogger{ConnectivityCheckService}"/> in use.
        /// </summary>
        internal ILogger<ConnectivityCheckService> Log { get; set; }

        /// <summary>
        /// Gets or sets <see cref="ILoggerFactory"/> in use.
        /// </summary>
        internal ILoggerFactory LoggerFactory { get; set; }

        /// <inheritdoc />
        public async Task<CheckConnectivityResults> CheckConnectivity(Guid requestId, Guid? isolationId = null, string clientId = null)
        {
            // Guard.ArgumentNotEmptyGuid rejects Guid.Empty before any logging or network call
            // starts.
            Guard.ArgumentNotEmptyGuid(nameof(requestId), requestId);

            this.Log.LogInformation("Starting connectivity check '{0}'", requestId.ToString("D"));
            // All three tasks are started before any is awaited, so the probes overlap and the
            // total wait is roughly that of the slowest probe, not the sum of all three.
            Task<bool> nasApiConnectivityTask = this.nasSdkHttpClient.CheckNasApiConnectivity(requestId, isolationId, clientId);
            Task<bool> blobStorageConnectivityTask = this.blobStorageHttpClient.CheckBlobStorageConnectivity();
            Task<bool> eventHubConnectivityTask = this.eventHubHttpClient.CheckEventHubConnectivity();

            // If any probe faults, awaiting WhenAll rethrows here and no result object is built or
            // logged.
            await Task.WhenAll(nasApiConnectivityTask, blobStorageConnectivityTask, eventHubConnectivityTask).ConfigureAwait(false);

            // Reading Result cannot block at this point, because WhenAll has already completed
            // every task.
            var nasApiConnectivity = nasApiConnectivityTask.Result;
            var blobStorageConnectivity = blobStorageConnectivityTask.Result;
            var eventHubConnectivity = eventHubConnectivityTask.Result;
            var connectivityResult = new CheckConnectivityResults
            {
                NasApiConnected = nasApiConnectivity,
                BlobStorageConnected = blobStorageConnectivity,
                EventHubConnected = eventHubConnectivity
            };

            this.Log.LogInformation("Connectivity check '{0}'. Result: {1}", requestId, connectivityResult);
            return connectivityResult;
        }
    }
}
