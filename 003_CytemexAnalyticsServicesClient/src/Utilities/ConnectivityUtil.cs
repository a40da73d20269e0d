namespace Cytemex.Analytics.Services.Client.Utilities
{
    using System;
    using System.Threading.Tasks;
    using Client.Configuration;
    using Common.Contracts;
    using Common.Models;
    using Microsoft.Extensions.Logging;
    using Ninject;
    using Cytemex.Analytics.Services.Client.Providers.Keys;
    using Cytemex.Analytics.Services.Client.Validators;

    /// <summary>
    ///      Checks if the CLIENT (a.k.a integrator client) has connection to Cytemex's Blob Storage and Cytemex Analytics API.
    /// </summary>
    public class ConnectivityUtil
    {
        /// <summary>
        ///  Initializes an instance of <see cref="ConnectivityUtil"/>.
        /// </summary>
        /// <param name="loggerFactory">Logger Factory.</param>
        public ConnectivityUtil(ILoggerFactory loggerFactory = null)
            : this()
        {
            // Without a factory a plain LoggerFactory is used, so Log is never null after this
            // constructor.
            this.LoggerFactory = loggerFactory ?? new LoggerFactory();
            this.Log = this.LoggerFactory.CreateLogger<ConnectivityUtil>();

            // Bind ILoggerFactory to Logger Factory in use
            this.Container.Bind<ILoggerFactory>().ToMethod(context => this.LoggerFactory).InSingletonScope();
        }

        /// <summary>
        /// Builds the container and binds an empty key, so a connectivity check needs no stored
        /// signing keys.
        /// </summary>
        private ConnectivityUtil()
        {
            this.Container = new ContainerBuilder().Create();

            // Bind an empty nas key
            this.Container.Bind<NASInMemoryKey>().ToMethod(context => NASInMemoryKey.Empty).InSingletonScope();
        }

        /// <summary>
        /// Gets in use <see cref="ILoggerFactory"/> instance.
        /// </summary>
        internal ILoggerFactory LoggerFactory { get; }

        /// <summary>
        /// Gets in use <see cref="ILogger{ConnectivityUtil}"/> instance.
        /// </summary>
        internal ILogger<ConnectivityUtil> Log { get; }

        /// <summary>
        /// Gets in use <see cref="IKernel"/> instance.
        /// </summary>
        internal IKernel Container { get; }

        /// <summary>
        /// Check if service is able connect to Cytemex Analytics Services
        /// When you have finished integrating the SDK and you wish to confirm that your back-end server and network is
        /// able to send data to Cytemex Analytics, you can use CheckConnectivity to confirm this. This will try sending a
        /// bad request to the Cytemex Analytics API and also confirm if there is connectivity with the Blob Storage Account.
        /// </summary>
        /// <param name="connectivityUtilityConfiguration">Connectivity utility configuration</param>
        /// <returns>Connectivity Results</returns>
        public async Task<CheckConnectivityResults> CheckConnectivity(ConnectivityUtilityConfiguration connectivityUtilityConfiguration)
        {
            Guard.ArgumentNotNull(nameof(connectivityUtilityConfiguration), connectivityUtilityConfiguration);
            this.Log?.LogInformation("Configure settings");

            var config = new TalonConfiguration
            {
                SdkSettings = new SdkSettings
                {
                    ApiUrl = connectivityUtilityConfiguration.ApiServer,
                    ProxySettings = connectivityUtilityConfiguration.ProxySettings
                }
            };

            // A null or empty IsolationId leaves the default from ClientSettings in place.
            if (connectivityUtilityConfiguration.IsolationId != null && connectivityUtilityConfiguration.IsolationId != Guid.Empty)
            {
                config.ClientSettings.IsolationId = (Guid)connectivityUtilityConfiguration.IsolationId;
                this.Log?.LogInformation("Set IsolationId: '{0}'", config.ClientSettings.IsolationId.ToString("D"));
            }

            // An empty ClientId likewise leaves the default ClientId in place.
            if (!string.IsNullOrEmpty(connectivityUtilityConfiguration.ClientId))
            {
                config.ClientSettings.ClientId = connectivityUtilityConfiguration.ClientId;
                this.Log?.LogInformation("Set ClientId : '{0}'", config.ClientSettings.ClientId);
            }

            // Bind our configuration
            this.Log?.LogInformation("Binding configuration");
            // This binding has no scope, so each resolution calls the lambda and returns this same
            // config object.
            this.Container.Rebind<ITalonConfiguration>().ToMethod(context => config);

            // Connectivity check
            this.Log?.LogInformation("Retrieving ConnectivityCheckService instance");
            // Resolved only after the configuration binding so its dependencies get the settings
            // built above.
            var connectivity = this.Container.Get<IConnectivityCheckService>();

            // A new id each call lets the log lines of a single check be matched up.
            Guid requestId = Guid.NewGuid();
            return await connectivity.CheckConnectivity(requestId, connectivityUtilityConfiguration.IsolationId, connectivityUtilityConfiguration.ClientId).ConfigureAwait(false);
        }
    }
}
