/*
 * A static entry point that initializes the analytics client and then hands out the client and
 * access tokens. InitializeAsync runs under a lock in a fixed order: logging, argument checks,
 * storage, key pair, container bindings, then either a new isolation registration or an update of
 * the stored one, and finally it saves the result and builds the client. The isolation id, region,
 * API server and access token are kept in the supplied storage provider rather than in fields, so
 * they persist between runs. The token refresh re-reads that storage to detect writes by other
 * processes. GetClient and the token methods throw until initialization has completed.
 */
using Cytemex.Analytics.Services.Client.Configuration;
using Cytemex.Analytics.Services.Client.Providers.Keys;
using Cytemex.Analytics.Services.Client.Providers;
using Cytemex.Analytics.Services.Client.Utilities;
using Cytemex.Analytics.Services.Client.Validators;
using static Cytemex.Analytics.Services.Common.Constants;
using Cytemex.Analytics.Services.Common.Contracts;
using Cytemex.Analytics.Services.Common.Exceptions;
using Cytemex.Analytics.Services.Common.Models;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using Ninject;
using System;
using System.Threading;
using System.Threading.Tasks;

namespace Cytemex.Analytics.Services.Client
{
    public class WelbeVoServices
    {
        /// <summary>
        /// Bounds, in milliseconds, of the random pause that WaitMilliseconds takes between reads
        /// of the stored token.
        /// </summary>
        private const int ReadDelayMinMilliseconds = 500;
        private const int ReadDelayMaxMilliseconds = 5000;

        /// <summary>
        /// Both semaphores are created with a count of 1, so each acts as a mutex.
        /// InitializationLock serializes InitializeAsync calls, and AccessTokenLock serializes
        /// token reads and refreshes within this process.
        /// </summary>
        private static readonly SemaphoreSlim InitializationLock;
        private static readonly SemaphoreSlim AccessTokenLock;

        static WelbeVoServices()
        {
            InitializationLock = new SemaphoreSlim(1);
            AccessTokenLock = new SemaphoreSlim(1);
            // The container is created once for the type's lifetime. Later steps only Rebind
            // entries on it, so a repeated InitializeAsync replaces bindings rather than building
            // a new container.
            Container = new ContainerBuilder().Create();
        }

        /// <summary>
        /// Read from storage on every access. A missing, unparsable or unreadable value, including
        /// when StorageProvider is not yet set, gives Guid.Empty, which InitializeAsync treats as
        /// not registered.
        /// </summary>
        public static Guid IsolationId
        {
            get
            {
                try
                {
                    var unparsedIsolationId = StorageProvider.GetValue(StorageKeys.IsolationId);
                    return Guid.TryParse(unparsedIsolationId, out var parsedIsoId) ? parsedIsoId : Guid.Empty;
                }
                catch
                {
                    return Guid.Empty;
                }
            }
            internal set
            {
                // Rejecting Guid.Empty keeps the stored value a real id. The "D" format writes the
                // hyphenated form that Guid.TryParse in the getter reads back.
                Guard.ArgumentNotEmptyGuid(nameof(value), value);
                StorageProvider.SetValue(StorageKeys.IsolationId, value.ToString("D"));
            }
        }

        /// <summary>
        /// Any storage failure reads as an empty string. ShouldReRegister compares this value with
        /// the product's RegionId.
        /// </summary>
        public static string Region
        {
            get
            {
                try
                {
                    return StorageProvider.GetValue(StorageKeys.Region);
                }
                catch
                {
                    return string.Empty;
                }
            }
            internal set
            {
                Guard.ArgumentNotNullOrWhiteSpace(nameof(value), value);
                StorageProvider.SetValue(StorageKeys.Region, value);
            }
        }

        /// <summary>
        /// The server used for the last saved registration. A different configuration.ApiServer
        /// forces a new registration.
        /// </summary>
        public static string ApiServer
        {
            get
            {
                try
                {
                    return StorageProvider.GetValue(StorageKeys.ApiServer);
                }
                catch
                {
                    return string.Empty;
                }
            }

            internal set
            {
                Guard.ArgumentNotNullOrWhiteSpace(nameof(value), value);
                StorageProvider.SetValue(StorageKeys.ApiServer, value);
            }
        }

        /// <summary>
        /// Set only by CompleteInitialization, at the end of a successful InitializeAsync. Nothing
        /// here sets it back to false, including Reset.
        /// </summary>
        internal static bool IsInitialized { get; set; }

        internal static IStorageProvider StorageProvider { get; set; }

        internal static ILoggerFactory LoggerFactory { get; set; }

        internal static ILogger<WelbeVoServices> Log { get; set; }

        internal static IKernel Container { get; set; }

        /// <summary>
        /// Stored as JSON through the storage provider. An empty, unreadable or undeserializable
        /// value reads as null, which the token methods treat as no token yet.
        /// </summary>
        internal static NebulaAccessToken NebulaAccessToken
        {
            get
            {
                try
                {
                    var unparsedNebulaAccessToken = StorageProvider.GetValue(StorageKeys.NebulaAccessToken);
                    return string.IsNullOrEmpty(unparsedNebulaAccessToken) ? null : JsonConvert.DeserializeObject<NebulaAccessToken>(unparsedNebulaAccessToken);
                }
                catch
                {
                    return null;
                }
            }
            set
            {
                Guard.ArgumentNotNull(nameof(value), value);

                var serializedNebulaAccessToken = JsonConvert.SerializeObject(value);

                StorageProvider.SetValue(StorageKeys.NebulaAccessToken, serializedNebulaAccessToken);
            }
        }

        internal static NASInMemoryKey Certificate { get; set; }

        internal static IWelbeVoServicesClient Client { get; set; }

        /// <summary>
        /// Blocks until InitializeAsync finishes. GetAwaiter().GetResult() rethrows the original
        /// exception rather than an AggregateException.
        /// </summary>
        public static TalonInfo Initialize(ProductInformation productInformation, IStorageProvider storageProvider, WelbeVoServicesConfiguration configuration, ILoggerFactory loggerFactory = null, bool forceRegister = false)
        {
            return InitializeAsync(productInformation, storageProvider, configuration, loggerFactory, forceRegister).GetAwaiter().GetResult();
        }

        public static async Task<TalonInfo> InitializeAsync(ProductInformation productInformation, IStorageProvider storageProvider, WelbeVoServicesConfiguration configuration, ILoggerFactory loggerFactory = null, bool forceRegister = false)
        {
            try
            {
                // Concurrent callers queue here, so the sequence below runs for one caller at a
                // time. The finally block releases the lock even when a step throws.
                await InitializationLock.WaitAsync().ConfigureAwait(false);

                // Runs first because SetupStorage and Setup call Log without a null check.
                SetupInitializationLogging(loggerFactory);

                Log?.LogInformation("Checking parameters");
                CheckArguments(productInformation, configuration, storageProvider);

                Log?.LogInformation("Setting Storage");
                // Must precede Setup and the IsolationId check, both of which read through
                // StorageProvider.
                SetupStorage(storageProvider);

                Log?.LogInformation("Checking for TLS 1.2");
                CheckSecurityProtocol();

                Log?.LogInformation("Configuring Services");
                // Creates the key pair and binds the configuration. The registration calls below
                // resolve the NASInMemoryKey bound here, so this step must come first.
                Setup(productInformation, configuration, storageProvider);

                TalonInfo isolation;

                // A stored id with the same region and API server updates the existing
                // registration. An empty id, a different RegionId or ApiServer (ignoring case), or
                // forceRegister true registers afresh.
                if (IsolationId == Guid.Empty || ShouldReRegister(productInformation, configuration, forceRegister))
                {
                    Log?.LogInformation("Registering for new isolation id");
                    isolation = await RegisterForIsolationId(productInformation.ProductType, productInformation.ProductLicense, productInformation.ClientId, productInformation.RegionId).ConfigureAwait(false);
                }
                else
                {
                    Log?.LogInformation("Updating isolation id info");
                    isolation = await UpdateRegistration(IsolationId, productInformation.ProductType, productInformation.ProductLicense, productInformation.ClientId).ConfigureAwait(false);
                }

                Log?.LogInformation("Storing isolation id");
                SetupClient(isolation, configuration, productInformation);

                Log?.LogInformation("Setting up services");
                // Reached only when every step above succeeded. A throw earlier leaves
                // IsInitialized at whatever value it already had.
                CompleteInitialization();
                Log?.LogInformation("Successfully initialized");

                return isolation;
            }
            finally
            {
                InitializationLock.Release();
            }
        }

        /// <summary>
        /// Deletes every known key from the given provider, which need not be the one set during
        /// initialization. IsInitialized, the client and the in-memory certificate are left
        /// unchanged.
        /// </summary>
        public static void Reset(IStorageProvider storageProvider)
        {
            Log?.LogWarning("Deleting storage keys");

            foreach (var key in StorageKeys.AllKeyNames)
            {
                storageProvider.DeleteValue(key);
            }
        }

        /// <summary>
        /// Same as the overload above, but uses the provider stored by a previous initialization.
        /// </summary>
        public static void Reset()
        {
            Log?.LogWarning("Deleting storage keys");

            foreach (var key in StorageKeys.AllKeyNames)
            {
                StorageProvider.DeleteValue(key);
            }
        }

        public static IWelbeVoServicesClient GetClient()
        {
            EnsureInitialized();
            
            return Client;
        }

        /// <summary>
        /// Returns the stored token when it belongs to the current isolation id and otherwise
        /// requests a new one, holding AccessTokenLock throughout. Every exception thrown inside
        /// the try, including ConcurrentUpdateException and the AccessTokenException below, leaves
        /// wrapped in an AccessTokenException.
        /// </summary>
        public static async Task<NebulaAccessToken> GetNebulaAccessCode()
        {
            EnsureInitialized();

            try
            {
                NebulaAccessToken accessToken;

                await AccessTokenLock.WaitAsync().ConfigureAwait(false);
                // A token kept from an earlier isolation, for example after re-registration, fails
                // the id check below and is replaced.
                accessToken = NebulaAccessToken ?? await RequestNewAccessToken().ConfigureAwait(false);
                if (accessToken.IsolationId != IsolationId)
                {
                    accessToken = await RequestNewAccessToken().ConfigureAwait(false);
                }

                if (accessToken == null)
                {
                    throw new AccessTokenException($"Unable to get new access token", null);
                }

                // Returns a new object holding only the isolation id and access token.
                return new NebulaAccessToken(accessToken.IsolationId, accessToken.AccessToken);
            }
            catch(Exception exception)
            {
                throw new AccessTokenException($"Unable to get new access token", exception);
            }
            finally
            {
                AccessTokenLock.Release();
            }
        }

        /// <summary>
        /// Requests a new token even when a valid one is stored, under the same lock and error
        /// wrapping as GetNebulaAccessCode.
        /// </summary>
        public static async Task<NebulaAccessToken> RequestNewNebulaAccessCode()
        {
            EnsureInitialized();

            try
            {
                await AccessTokenLock.WaitAsync().ConfigureAwait(false);
                var newAccessToken = await RequestNewAccessToken().ConfigureAwait(false);

                return new NebulaAccessToken(newAccessToken.IsolationId, newAccessToken.AccessToken);
            }
            catch (Exception exception)
            {
                throw new AccessTokenException($"Unable to get new access token", exception);
            }
            finally
            {
                AccessTokenLock.Release();
            }
        }

        /// <summary>
        /// Each binding reads its static property through ToMethod. In singleton scope the value
        /// present at first resolution is kept until the next Rebind.
        /// </summary>
        private static void ConfigureContainer(WelbeVoServicesConfiguration configuration, ProductInformation productInformation)
        {
            Container.Rebind<ILoggerFactory>().ToMethod(context => LoggerFactory).InSingletonScope();
            Container.Rebind<IStorageProvider>().ToMethod(context => StorageProvider).InSingletonScope();
            Container.Rebind<NASInMemoryKey>().ToMethod(context => Certificate).InSingletonScope();

            var registrationSettings = MapSettings(configuration, productInformation);
            // Validating here makes an invalid mapping fail InitializeAsync with an
            // ArgumentException before any registration request is sent.
            Guard.ArgumentIsValid(nameof(registrationSettings), registrationSettings);
            Container.Rebind<ITalonConfiguration>().ToMethod(context => registrationSettings).InSingletonScope();
        }

        /// <summary>
        /// Copies configuration values into the nested settings. IsolationId is left unset until
        /// BuildClient fills it in once registration returns it.
        /// </summary>
        private static TalonConfiguration MapSettings(WelbeVoServicesConfiguration configuration, ProductInformation productInformation)
        {
            return new TalonConfiguration
            {
                SdkSettings =
                {
                    ApiUrl = configuration.ApiServer,
                    FileWriteBufferSize = configuration.EventBufferSize,
                    FileWriteSubsequentRequestIgnorePeriodSeconds = configuration.DelayWriteIntervalInSeconds,
                    ProxySettings = configuration.ProxySettings,
                    LogFileSizeInMB = configuration.LogFileSizeInMB
                },
                ClientSettings =
                {
                    ClientId = productInformation.ClientId
                }
            };
        }

        /// <summary>
        /// Takes the settings instance bound in ConfigureContainer, sets the registered id on it,
        /// validates it again and rebinds it. The client resolved afterwards is therefore built
        /// with that id.
        /// </summary>
        private static void BuildClient(WelbeVoServicesConfiguration configuration, ProductInformation productInformation, Guid isolationId)
        {
            var settings = Container.Get<ITalonConfiguration>();
            settings.ClientSettings.IsolationId = isolationId;

            Guard.ArgumentIsValid(nameof(settings), settings);
            Container.Rebind<ITalonConfiguration>().ToMethod(context => settings).InSingletonScope();
            
            Client = Container.Get<IWelbeVoServicesClient>();
        }

        /// <summary>
        /// Compares incoming values with those saved by the last registration, ignoring case. For
        /// example, RegionId "EU" against a stored "eu" keeps the registration, while "US" forces a
        /// new one.
        /// </summary>
        private static bool ShouldReRegister(ProductInformation productInformation, WelbeVoServicesConfiguration configuration, bool force)
        {
            return force || !productInformation.RegionId.Equals(Region, StringComparison.OrdinalIgnoreCase) ||
                   !configuration.ApiServer.Equals(ApiServer, StringComparison.OrdinalIgnoreCase);
        }

        private static void SetupStorage(IStorageProvider storageProvider)
        {
            // Calls Log without a null check, so SetupInitializationLogging must run first. The
            // same applies to Setup.
            Log.LogInformation("Setting Storage Provider");
            StorageProvider = storageProvider;
        }

        private static void Setup(ProductInformation productInformation, WelbeVoServicesConfiguration configuration, IStorageProvider storageProvider)
        {
            Log.LogInformation("Ensure Certificate");
            EnsureCertificate();

            Log?.LogInformation("Configuring IoC container");
            ConfigureContainer(configuration, productInformation);
        }

        private static void EnsureCertificate()
        {
            var random = Container.Get<IRandomNumberProvider>();
            // EnsureKeys is awaited synchronously because Setup is synchronous. The returned pair
            // is wrapped in memory so the container can bind it.
            var naskey = CertificateUtil.EnsureKeys(StorageProvider, random, LoggerFactory).GetAwaiter().GetResult();
            Certificate = new NASInMemoryKey(naskey.PrivateKey, naskey.PublicKey);
        }

        private static void EnsureInitialized()
        {
            if (!IsInitialized)
            {
                throw new NotInitializedException("The Cytemex analytics services client has not been initialized.");
            }
        }

        private static void SetupClient(TalonInfo isolation, WelbeVoServicesConfiguration configuration, ProductInformation productInformation)
        {
            SaveConfiguration(isolation, configuration);
            BuildClient(configuration, productInformation, isolation.IsolationId);
        }

        private static void SaveConfiguration(TalonInfo isolation, WelbeVoServicesConfiguration configuration)
        {
            // The setter guards reject an empty id or a blank region or server. A registration
            // result missing any of these throws here, before the client is built and before
            // IsInitialized is set.
            IsolationId = isolation.IsolationId;
            Region = isolation.Region;
            ApiServer = configuration.ApiServer;
        }

        /// <summary>
        /// Before asking the service, re-reads the stored token a random number of times,
        /// GenerateRandomNumber(2, 5), with random pauses between reads. If the stored token
        /// changes during that window, it throws ConcurrentUpdateException instead of requesting
        /// another. For example, three reads that all match the starting token let the request go
        /// ahead, and the new token is then stored.
        /// </summary>
        private static async Task<NebulaAccessToken> RequestNewAccessToken()
        {
            var registrationService = Container.Get<IRegistrationService>();
            var randomNumberGenerator = Container.Get<IRandomNumberProvider>();

            var numberOfConsistentReads = randomNumberGenerator.GenerateRandomNumber(2, 5);
            var previousRead = NebulaAccessToken;
            NebulaAccessToken currentRead = null;

            for (var i = 0; i < numberOfConsistentReads; i++)
            {
                await WaitMilliseconds().ConfigureAwait(false);
                currentRead = NebulaAccessToken;

                // A null read, meaning nothing stored or unreadable, is not counted as a change.
                if (currentRead != null)
                {
                    if (previousRead.AccessToken != currentRead?.AccessToken)
                    {
                        throw new ConcurrentUpdateException("access token has been updated by another process.");
                    }
                }
            }

            var newToken = await registrationService.RequestAccessToken().ConfigureAwait(false);
            // Persisting the token lets later calls, and other processes sharing the storage,
            // reuse it instead of requesting again.
            NebulaAccessToken = newToken;

            return newToken;
        }

        private static void CheckSecurityProtocol()
        {
        }

        /// <summary>
        /// The null checks come before ArgumentIsValid because ValidationContext cannot take null.
        /// From the configuration, only ApiServer is checked here.
        /// </summary>
        private static void CheckArguments(ProductInformation productInformation, WelbeVoServicesConfiguration servicesConfiguration, IStorageProvider storageProvider)
        {
            Guard.ArgumentNotNull(nameof(productInformation), productInformation);
            Guard.ArgumentNotNull(nameof(servicesConfiguration), servicesConfiguration);
            Guard.ArgumentNotNull(nameof(storageProvider), storageProvider);
            Guard.ArgumentIsValid(nameof(productInformation), productInformation);
            Guard.ArgumentNotNullOrWhiteSpace(nameof(servicesConfiguration.ApiServer), servicesConfiguration.ApiServer);
        }

        private static void CompleteInitialization()
        {
            IsInitialized = true;
        }

        private static void SetupInitializationLogging(ILoggerFactory loggerFactory)
        {
            // Without a supplied factory, a default LoggerFactory with no providers is used, so
            // logging calls run but produce no output.
            LoggerFactory = loggerFactory ?? new LoggerFactory();
            Log = LoggerFactory.CreateLogger<WelbeVoServices>();
            // Bound immediately so that services resolved in EnsureCertificate, before
            // ConfigureContainer rebinds it, can get the factory.
            Container.Rebind<ILoggerFactory>().ToMethod(context => LoggerFactory).InSingletonScope();
        }

        /// <summary>
        /// Sends the container-bound public key along with the license. Both failure types are
        /// wrapped in IsolationRegistrationException, with a different message when the service
        /// throws IsolationRequestException.
        /// </summary>
        private static async Task<TalonInfo> RegisterForIsolationId(string productType, byte[] license, string clientId, string region)
        {
            try
            {
                var service = Container.Get<IRegistrationService>();
                var naskey = Container.Get<NASInMemoryKey>();
                return await service.RegisterIsolationId(productType, license, clientId, naskey.PublicKey, region).ConfigureAwait(false);
            }
            catch (IsolationRequestException isolationRequestException)
            {
                throw new IsolationRegistrationException("Something went wrong registering for an isolation id, retry fails", isolationRequestException);
            }
            catch (Exception exception)
            {
                throw new IsolationRegistrationException("Something went wrong registering for an isolation id", exception);
            }
        }

        private static async Task<TalonInfo> UpdateRegistration(Guid isolationId, string productType, byte[] license, string clientId)
        {
            // Unlike RegisterForIsolationId, the service and key are resolved outside the try, so
            // a resolution failure propagates unwrapped.
            var service = Container.Get<IRegistrationService>();
            var nasKey = Container.Get<NASInMemoryKey>();

            try
            {
                return await service.UpdateIsolationId(isolationId, productType, license, clientId, nasKey.PublicKey).ConfigureAwait(false);
            }
            catch (IsolationRequestException isolationRequestException)
            {
                throw new IsolationRegistrationException("Something went wrong updating isolation, retry failed", isolationRequestException);
            }
            catch (Exception exception)
            {
                throw new IsolationRegistrationException("Something went wrong updating isolation.", exception);
            }
        }

        private static async Task WaitMilliseconds()
        {
            // Draws a new delay between 500 and 5000 on every call.
            var delay = Container.Get<IRandomNumberProvider>().GenerateRandomNumber(ReadDelayMinMilliseconds, ReadDelayMaxMilliseconds);
            await Task.Delay(TimeSpan.FromMilliseconds(delay)).ConfigureAwait(false);
        }
    }
}
