/*
 * Adapts the static WelbeVoServices API to the IAnalyticsServicesClient interface. Identity,
 * region, access codes and initialization go straight to the static type. Recording and flushing
 * go through the library client returned by the injected delegate, fetched again on each call. The
 * wrapper holds no analytics state of its own, so every instance sees the same library state.
 */
using System;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;
using Cytemex.Analytics.Services.Client;
using Cytemex.Analytics.Services.Client.Utilities;
using Cytemex.Analytics.Services.Common.Contracts;
using Cytemex.Analytics.Services.Common.Models;

namespace FoxCentral.Web.Analytics
{
    /// <inheritdoc />
    public class AnalyticsServicesClient : IAnalyticsServicesClient
    {
        private readonly ILoggerFactory loggerFactory;
        /// <summary>
        /// Invoked for each RecordEvent and Flush rather than cached, so those calls reach whatever
        /// client the library returns at that moment.
        /// </summary>
        private readonly Func<IWelbeVoServicesClient> nasClientFunc;

        public AnalyticsServicesClient(Func<IWelbeVoServicesClient> nasClientFunc, ILoggerFactory loggerFactory)
        {
            this.nasClientFunc = nasClientFunc ?? throw new ArgumentNullException(nameof(nasClientFunc));
            this.loggerFactory = loggerFactory ?? throw new ArgumentNullException(nameof(loggerFactory));
        }

        /// <inheritdoc />
        public Guid IsolationId => WelbeVoServices.IsolationId;

        /// <inheritdoc />
        public string Region => WelbeVoServices.Region;

        /// <inheritdoc />
        public Task<CheckConnectivityResults> CheckConnectivity()
        {
            // Tests connectivity against the API server the static library currently holds, using
            // a new utility instance each time.
            var connectivityUtil = new ConnectivityUtil(this.loggerFactory);

            var apiServer = WelbeVoServices.ApiServer;
            var configuration = new ConnectivityUtilityConfiguration(apiServer);

            return connectivityUtil.CheckConnectivity(configuration);
        }

        /// <inheritdoc />
        public Task<NebulaAccessToken> GetNebulaAccessCode()
        {
            return WelbeVoServices.GetNebulaAccessCode();
        }

        /// <inheritdoc />
        public TalonInfo Initialize(
            ProductInformation productInformation,
            IStorageProvider storageProvider,
            WelbeVoServicesConfiguration configuration,
            ILoggerFactory loggerFactory)
        {
            productInformation = productInformation ?? throw new ArgumentNullException(nameof(productInformation));
            storageProvider = storageProvider ?? throw new ArgumentNullException(nameof(storageProvider));
            configuration = configuration ?? throw new ArgumentNullException(nameof(configuration));
            // A null logger factory from the caller is replaced with the one given to this
            // wrapper; the other three arguments are mandatory.
            loggerFactory = loggerFactory ?? this.loggerFactory;

            return WelbeVoServices.Initialize(
                productInformation,
                storageProvider,
                configuration,
                loggerFactory,
                false
            );
        }

        /// <inheritdoc />
        public TalonData RecordEvent(AnalyticsEventData eventData)
        {
            // Null event data fails here, before a library client is fetched.
            eventData = eventData ?? throw new ArgumentNullException(nameof(eventData));

            var client = this.nasClientFunc();
            return client.RecordEvent(eventData);
        }

        /// <inheritdoc />
        public Task<NebulaAccessToken> RequestNewNebulaAccessCode() => WelbeVoServices.RequestNewNebulaAccessCode();

        /// <inheritdoc />
        public Task<FlushResult> Flush()
        {
            var client = this.nasClientFunc();
            return client.Flush();
        }
    }
}
