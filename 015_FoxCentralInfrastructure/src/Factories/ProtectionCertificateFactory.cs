/*
 * Builds, by direct construction, the chain of clients, mappers and repositories needed to fetch
 * protection certificates from the licensing server, then records and stores those certificates
 * locally. The constructor creates one HttpClient, routed through a configured proxy when an
 * address is set, and GetCertificate reuses that client for the license service client. Each
 * GetCertificate call reads its settings from configuration sections, fetches certificates through
 * the management service, records the key-protect certificate and reconciles the decryption
 * certificates before returning them. Dispose releases the client and any proxy handler that was
 * created.
 */
using FoxCentral.Infrastructure.Clients;
using FoxCentral.Infrastructure.Common.Providers;
using FoxCentral.Infrastructure.Common.Wrappers;
using FoxCentral.Infrastructure.Common.Helpers;
using FoxCentral.Infrastructure.Common.Settings;
using FoxCentral.Infrastructure.DTOs.LicenseApi.EncryptionCertificates;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Infrastructure.Models;
using FoxCentral.Infrastructure.Providers;
using FoxCentral.Infrastructure.Repositories.ProtectionCertificate;
using FoxCentral.Infrastructure.Services.ProtectionCertificates;
using FoxCentral.Infrastructure.Settings;
using FoxCentral.Infrastructure.Strategies.Resilience.HttpClient;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging;
using System;
using System.Diagnostics.CodeAnalysis;
using System.Net.Http;
using System.Threading.Tasks;

namespace FoxCentral.Infrastructure.Factories
{
    [ExcludeFromCodeCoverage]
    public class ProtectionCertificateFactory : IDisposable
    {
        private readonly IConfiguration config;
        /// <summary>
        /// Set only when a proxy address is configured; otherwise it stays null and Dispose skips
        /// it.
        /// </summary>
        private HttpClientHandler httpClientHandler;

        /// <summary>
        /// Created once in the constructor, shared by every GetCertificate call and released by
        /// Dispose.
        /// </summary>
        public HttpClient HttpClient { get; }

        public ProtectionCertificateFactory(IConfiguration config)
        {
            this.config = config;
            // BuildHttpClient reads config, so config has to be assigned before this call.
            HttpClient = BuildHttpClient();
        }

        /// <summary>
        /// The caller supplies the logger factory on each call, and every component built here logs
        /// through it.
        /// </summary>
        public async Task<ProtectionCertificates> GetCertificate(ILoggerFactory loggerFactory)
        {
            var logger = loggerFactory.CreateLogger<ProtectionCertificateFactory>();

            try
            {
                // Get<T> returns null when a section is missing, so these settings can reach the
                // constructors below as null.
                LicensingApiSettings licensingApiSettings = config.GetSection("LicensingApiSettings").Get<LicensingApiSettings>();
                BuildSettings buildSettings = config.GetSection("BuildSettings").Get<BuildSettings>();
                var rpaRegistryPathConfiguration = config.GetSection("RpaRegistryPathConfiguration").Get<RpaRegistryPathConfiguration>();

                var licenseApiKeyProvider = new LicenseAPIKeyProvider();

                // Wraps the shared HttpClient and uses a startup retry strategy factory for its
                // HTTP calls.
                var licenseServiceClient = new LicenseServiceClient(HttpClient, licensingApiSettings, buildSettings, loggerFactory, new StartupHttpRetryStrategyFactory());
                IEncryptionCertificateMapper<EncryptionCertificates, ProtectionCertificates> encryptionMapper = new EncryptionCertificatesMapper(new EncryptionCertificateToX509CertificateMapper());

                var databaseHelper = new DatabaseHelper(
                    new SqlConfigurationProvider(),
                    new RegistryHelper(rpaRegistryPathConfiguration, new RegistryWrapper(), new ProductKeyProvider()),
                    loggerFactory,
                    config);

                var remoteRepository = new LicensingServerKeyProtectionCertificateRepository(
                    licenseApiKeyProvider,
                    licenseServiceClient,
                    encryptionMapper,
                    config,
                    databaseHelper,
                    loggerFactory);

                var localRepository = new LocalStoreKeyProtectionCertificateRepository();

                // Combines the licensing server repository with the local store repository behind
                // a single service.
                IProtectionCertificateManagementService managementService =
                    new ProtectionCertificateManagementService(remoteRepository, localRepository);

                // The key-protect certificate recorded next comes from this result, so fetching
                // has to happen first, and storing and reconciling comes last.
                var certs = await managementService.GetProtectionCertificates();
                managementService.RecordCurrentCertificate(certs.KeyProtectCertificate);
                await managementService.StoreAndReconcileDecryptionCertificates();

                return certs;
            }
            catch (NullReferenceException)
            {
                // Only a NullReferenceException is logged here, as critical, and then rethrown
                // unchanged; every other exception propagates without this log entry.
                logger.LogCritical("Unable to retrieve managed certificate from server");
                throw;
            }
        }

        public void Dispose()
        {
            // Both are null-checked, and the handler is null whenever no proxy was configured.
            HttpClient?.Dispose();
            httpClientHandler?.Dispose();
        }

        /// <summary>
        /// Returns a direct client when no proxy address is set, and otherwise returns one that
        /// routes through the configured proxy.
        /// </summary>
        private HttpClient BuildHttpClient()
        {
            ProxyServerSettings proxySettings = null;
            // Any exception thrown while binding the proxy section is swallowed, and the result is
            // treated as no proxy configured.
            try
            {
                proxySettings = config.GetSection("ProxyServerSettings")
                                   .Get<ProxyServerSettings>();
            }
            catch
            {
            }

            // A missing section or a blank address, such as one made of whitespace only, selects
            // the direct client.
            if (proxySettings == null || string.IsNullOrWhiteSpace(proxySettings.Address))
            {
                return HttpClientFactory.Create(Array.Empty<DelegatingHandler>());
            }

            // Kept in the field so that Dispose can release it, and default credentials are not
            // sent automatically.
            httpClientHandler = new HttpClientHandler()
            {
                UseDefaultCredentials = false,
                Proxy = new System.Net.WebProxy(proxySettings.Address, proxySettings.BypassProxyOnLocal.GetValueOrDefault()),
                UseProxy = true,
            };

            return HttpClientFactory.Create(httpClientHandler, Array.Empty<DelegatingHandler>());
        }
    }
}
