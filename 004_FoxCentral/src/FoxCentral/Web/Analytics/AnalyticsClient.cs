/*
 * Wraps the analytics services library behind opt-in checks and one-time initialization, so
 * callers can record botflow events, flush cached data, fetch access codes and change the data
 * region. The constructor reads environment, opt-in and region from IAnalyticsService and runs
 * InitializeAnalytics. Under InitializeLock and only when opted in, that calls InitializeClient,
 * whose success sets a static flag shared by every instance. Each public member except
 * UpdateRegion takes the static UpdateLock, re-reads opt-in and checks that flag, and otherwise
 * returns Guid.Empty, null or nothing. Every call obtains a fresh IAnalyticsServicesClient from
 * the factory rather than holding one.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using FoxCentral.Infrastructure.Authentication;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Web.Analytics.Metrics;
using Microsoft.Extensions.Logging;
using Cytemex.Analytics.Services.Client;
using Cytemex.Analytics.Services.Common;
using Cytemex.Analytics.Services.Common.Contracts;
using Cytemex.Analytics.Services.Common.Enums;
using Cytemex.Analytics.Services.Common.Models;

namespace FoxCentral.Web.Analytics
{
    /// <inheritdoc />
    public class AnalyticsClient : IAnalyticsClient
    {
        /// <summary>
        /// Warning text logged whenever a member finds the static initialized flag false;
        /// IsolationId also logs it when analytics is opted out.
        /// </summary>
        private const string NotInitialized = "Cytemex Analytics Services Client has not been initialized.";

        /// <summary>
        /// Lock for a one time initialization per application life cycle.
        /// </summary>
        private static readonly SemaphoreSlim InitializeLock = new SemaphoreSlim(1);

        /// <summary>
        /// <see langword="true"/> if <see cref="InitializeClient"/> has completed.
        /// </summary>
        private static bool initialized;

        /// <summary>
        /// Lock for using or changing the analytics client.
        /// </summary>
        private static readonly SemaphoreSlim UpdateLock = new SemaphoreSlim(1);

        private readonly IAnalyticsService analyticsService;
        private readonly ILicenseAPIKeyProvider apiKeyProvider;
        private readonly IDomain domain;
        private readonly EnvironmentType environment;
        private readonly ILogger<AnalyticsClient> logger;
        private readonly ILoggerFactory loggerFactory;
        /// <summary>
        /// Yields a new wrapper on each GetClient call; the wrappers forward to the static
        /// WelbeVoServices type, so initialization done through one wrapper is visible through the
        /// next.
        /// </summary>
        private readonly IAnalyticsServicesClientFactory nasClientFactory;
        private readonly IStorageProvider storageProvider;

        /// <summary>
        /// Initializes a new instance of the <see cref="AnalyticsClient"/> class.
        /// </summary>
        /// <param name="analyticsService">The service used to retrieve analytics configuration.</param>
        /// <param name="nasClientFactory">Used to create instances of <see cref="IAnalyticsServicesClient"/>.</param>
        /// <param name="licenseApiKeyProvider">Used to get the license api key.</param>
        /// <param name="storageProvider">The storage provider used by the analytics client</param>
        /// <param name="domain">Used to get domain information (used in product info).</param>
        /// <param name="loggerFactory">The factory used to create loggers.</param>
        /// <exception cref="ArgumentNullException"></exception>
        public AnalyticsClient(IAnalyticsService analyticsService,
            IAnalyticsServicesClientFactory nasClientFactory,
            ILicenseAPIKeyProvider licenseApiKeyProvider,
            IStorageProvider storageProvider,
            IDomain domain,
            ILoggerFactory loggerFactory)
        {
            this.analyticsService = analyticsService ?? throw new ArgumentNullException(nameof(analyticsService));
            this.nasClientFactory = nasClientFactory ?? throw new ArgumentNullException(nameof(nasClientFactory));
            this.apiKeyProvider = licenseApiKeyProvider ?? throw new ArgumentNullException(nameof(licenseApiKeyProvider));
            this.storageProvider = storageProvider ?? throw new ArgumentNullException(nameof(storageProvider));
            this.domain = domain ?? throw new ArgumentNullException(nameof(domain));
            this.loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
            this.logger = this.loggerFactory.CreateLogger<AnalyticsClient>();

            // Read once per instance and used by InitializeClient to pick the API server,
            // including when UpdateRegion reinitializes.
            this.environment = this.analyticsService.GetEnvironment();

            // We are going to call it here to ensure it is always called before any of the properties or data recording methods are used.
            this.InitializeAnalytics(this.analyticsService.GetOptIn(), this.analyticsService.GetRegion());
        }

        private IAnalyticsServicesClient GetClient() => this.nasClientFactory.GetClient();

        /// <inheritdoc />
        public Guid IsolationId
        {
            get
            {
                try
                {
                    // UpdateLock is static, so reads, event recording, flushes and region changes
                    // from every instance run one at a time, and none of them interleaves with a
                    // region switch.
                    UpdateLock.Wait();

                    // Opt-in is re-read on every call, so turning it off stops reporting at once;
                    // turning it on does not initialize the library by itself, only a later
                    // construction or UpdateRegion does.
                    if (!this.analyticsService.GetOptIn() || !this.EnsureInitialized())
                    {
                        this.logger.LogWarning(NotInitialized);
                        return Guid.Empty;
                    }

                    var nasClient = this.GetClient();
                    return nasClient.IsolationId;
                }
                finally
                {
                    UpdateLock.Release();
                }
            }
        }

        /// <inheritdoc />
        public string Region
        {
            get
            {
                try
                {
                    UpdateLock.Wait();

                    // An opted-out or uninitialized state yields null rather than an exception.
                    if (!this.analyticsService.GetOptIn() || !this.EnsureInitialized())
                    {
                        return null;
                    }

                    var nasClient = this.GetClient();
                    return nasClient.Region;
                }
                finally
                {
                    UpdateLock.Release();
                }
            }
        }

        public void BotflowStartEvent(int jobInstanceId, int botId, int botflowId)
        {
            try
            {
                UpdateLock.Wait();

                if (!this.analyticsService.GetOptIn() || !this.EnsureInitialized())
                {
                    return;
                }

                // Ids are sent as strings, with the botflow id doubling as the entity id:
                // botflowId 42, botId 7 and jobInstanceId 1001 give EntityId and BotflowId "42",
                // BotId "7" and InstanceId "1001". Started is the local time with offset at the
                // moment this method runs.
                var evt = new BotflowStartEvent()
                {
                    EntityId = botflowId.ToString(),
                    BotflowId = botflowId.ToString(),
                    BotId = botId.ToString(),
                    InstanceId = jobInstanceId.ToString(),
                    Started = DateTimeOffset.Now
                };

                var client = this.GetClient();
                // The returned TalonData is discarded; the wrapper fetches the current library
                // client and hands the event to it.
                client.RecordEvent(evt);
            }
            finally
            {
                UpdateLock.Release();
            }
        }

        /// <summary>
        /// Check that the client has been initialized and logs if it is not.
        /// </summary>
        /// <returns></returns>
        private bool EnsureInitialized()
        {
            // Reads the static flag without InitializeLock; the flag is only ever assigned true,
            // in InitializeClient, so once seen true it stays true.
            if (!initialized)
            {
                this.logger.LogWarning(NotInitialized);
            }

            return initialized;
        }

        /// <inheritdoc />
        public async Task<FlushResult> Flush()
        {
            try
            {
                // Lock request until the update is finished but don't block a thread.
                await UpdateLock.WaitAsync();

                if (!this.analyticsService.GetOptIn() || !this.EnsureInitialized())
                {
                    return null;
                }

                var nasClient = this.GetClient();
                // Passes the library's FlushResult through; FlushAnalyticsJob calls this on its
                // schedule and gets null when opted out or uninitialized.
                var result = await nasClient.Flush();

                return result;
            }
            finally
            {
                UpdateLock.Release();
            }
        }

        /// <inheritdoc />
        public async Task<string> GetNebulaAccessCode()
        {
            try
            {
                await UpdateLock.WaitAsync();

                if (!this.analyticsService.GetOptIn() || !this.EnsureInitialized())
                {
                    return null;
                }

                var nasClient = this.GetClient();
                var token = await nasClient.GetNebulaAccessCode();
                // Only the AccessToken string of the returned token leaves this class.
                return token.AccessToken;
            }
            finally
            {
                UpdateLock.Release();
            }
        }

        private string GetServerName()
        {
            var fqdn = domain.GetComputerDomain();
            // Builds the client id for product information: machine HOST1 in domain corp.example
            // gives "HOST1.corp.example".
            return Environment.MachineName + "." + fqdn;
        }

        private void InitializeAnalytics(bool optIn, string region)
        {
            // Runs before the try block, so a blank region from GetRegion escapes the constructor
            // as ArgumentException even when opted out. That happens when the stored value and the
            // configured DefaultRegion are both blank.
            if (string.IsNullOrWhiteSpace(region))
            {
                throw new ArgumentException("region cannot be empty.", nameof(region));
            }

            try
            {
                // Serializes construction-time initialization, so concurrent constructions do not
                // both run InitializeClient; once one succeeds the rest return at the flag check.
                InitializeLock.Wait();

                if (!optIn || initialized)
                {
                    return;
                }

                this.logger.LogDebug("Initializing analytics client");
                this.logger.LogDebug($"Analytics environment: {this.environment}");

                this.InitializeClient(region);

            }
            #pragma warning disable CA1031 // Do not catch general exception types
            catch (Exception ex)
            #pragma warning restore CA1031 // Do not catch general exception types
            {
                // Any initialization failure is logged and swallowed, leaving the flag false.
                // Every later member call then returns its empty result after a warning, until a
                // later construction or UpdateRegion succeeds.
                this.logger.LogCritical(ex, "Unable to initialize Cytemex analytics services.");
            }
            finally
            {
                InitializeLock.Release();
            }
        }

        private void InitializeClient(string region)
        {
            // RpaProductInformation Base64-decodes the license key from the provider, so a key
            // that is not valid Base64 throws FormatException here.
            var productInformation = new RpaProductInformation(
                this.apiKeyProvider.GetAPIKey(),
                this.GetServerName(),
                region
            );

            var apiServer = WellKnown.GetApiServer(this.environment);
            var configuration = new WelbeVoServicesConfiguration(apiServer);

            // Called on a fresh wrapper that forwards to the static library, so later wrappers
            // from GetClient share this initialization.
            var talonInfo = this.GetClient().Initialize(
                productInformation,
                this.storageProvider,
                configuration,
                this.loggerFactory
            );

            // Set only after Initialize returns without throwing.
            initialized = true;

            this.logger.LogInformation(@"Successfully initialized analytics client");
            this.logger.LogDebug($@"Persisted Isolation Info {{""isolationId"":""{talonInfo.IsolationId}"",""region"":""{talonInfo.Region}""}} to storage.");
        }

        /// <inheritdoc />
        public async Task<string> RequestNewNebulaAccessCode()
        {
            try
            {
                await UpdateLock.WaitAsync();

                if (!this.analyticsService.GetOptIn() || !this.EnsureInitialized())
                {
                    return null;
                }

                var nasClient = this.GetClient();
                var token = await nasClient.RequestNewNebulaAccessCode();
                return token.AccessToken;
            }
            finally
            {
                UpdateLock.Release();
            }
        }

        /// <inheritdoc />
        public async Task UpdateRegion(string region)
        {
            try
            {
                // Holds UpdateLock for the whole flush-and-reinitialize sequence, so no other
                // member observes the client between regions.
                UpdateLock.Wait();

                // Opt-in is not consulted here; when the flag is false the method goes straight to
                // InitializeClient with the new region.
                if (initialized)
                {
                    var analyticsClient = this.GetClient();
                    // Captured before flushing so the log messages name the region the queued data
                    // belonged to.
                    var oldRegion = analyticsClient.Region;

                    this.logger.LogInformation(
                        "Flushing log files for NAS Data Region: " + oldRegion
                    );

                    FlushResult flushResult;
                    // Repeats until the library reports nothing left, so data cached for the old
                    // region is sent before switching. A first Flush returning 5 flushed and 3
                    // remaining loops again; a second returning 3 and 0 ends it.
                    do
                    {
                        flushResult = await analyticsClient.Flush();

                        this.logger.LogDebug(
                            $"Flushed {flushResult.FlushedFileCount} log files for the {oldRegion} region client. {flushResult.RemainingFileCount} files remaining."
                        );
                    }
                    while (flushResult.RemainingFileCount > 0);
                }

                this.logger.LogInformation(
                    "Changing NAS Data Region to: " + region
                );

                // Unlike the constructor path, exceptions from InitializeClient are not caught
                // here and reach the caller, with the lock still released by finally.
                this.InitializeClient(region);
            }
            finally
            {
                UpdateLock.Release();
            }
        }
    }
}
