using FoxCentral.Web.Analytics.Storage;
using Microsoft.Extensions.DependencyInjection;
using Cytemex.Analytics.Services.Common.Contracts;

namespace FoxCentral.Web.Analytics.Configuration
{
    /// <summary>
    /// Registers analytics storage provider services with DI from the web server.
    /// </summary>
    public static class ServiceCollectionAnalyticsExtensions
    {
        /// <summary>
        /// Adds analytics services.
        /// </summary>
        /// <param name="services"></param>
        public static void AddAnalytics(this IServiceCollection services)
        {
            // Registered as transient, so each resolve gets a fresh provider, while all of them
            // share the same registry location.
            services.AddTransient<IStorageProvider, EncryptedStorageProvider>();
        }

        /// <summary>
        /// Register analytics services for development purposes, keeping analytics storage in memory.
        /// </summary>
        /// <param name="services"></param>
        public static void AddDevelopmentAnalytics(this IServiceCollection services)
        {
            // Transient here means each resolve gets a separate empty store, so values do not
            // persist between instances.
            services.AddTransient<IStorageProvider, InMemoryStorageProvider>();
        }
    }
}
