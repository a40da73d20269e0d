/*
 * Registers the service contracts with Ninject. Most bindings use the default transient scope, so
 * each resolution builds a new instance, and per-instance state such as EventDataUploadService's
 * cached SAS token lasts only as long as that instance. The RSA provider and the system clock are
 * singletons.
 */
namespace Cytemex.Analytics.Services.Client.Services
{
    using System.Security.Cryptography;
    using Ninject.Modules;
    using Cytemex.Analytics.Services.Common.Contracts;

    /// <summary>
    /// The IoC container module.
    /// </summary>
    public class ServicesModule : NinjectModule
    {
        /// <summary>
        /// Load method that registers the services and related dependencies.
        /// </summary>
        public override void Load()
        {
            // With InSingletonScope the factory runs once, so every consumer shares the same
            // provider and its keys.
            this.Bind<RSACryptoServiceProvider>().ToMethod((context) => new RSACryptoServiceProvider()).InSingletonScope();
            this.Bind<IConnectivityCheckService>().To<ConnectivityCheckService>();
            this.Bind<ICryptoService>().To<CryptoService>();
            this.Bind<IEventDataEncryptionService>().To<EventDataEncryptionService>();
            this.Bind<IEventDataFileWriterService>().To<EventDataFileWriterService>();
            // Transient, so the SAS token cache is not shared between resolved instances.
            this.Bind<IEventDataUploadService>().To<EventDataUploadService>();
            this.Bind<IFileSizeCalculatorService>().To<FileSizeCalculatorService>();
            this.Bind<ICompressionService>().To<GzipService>();
            this.Bind<IRegistrationService>().To<RegistrationService>();
            this.Bind<ISasTokenService>().To<SasTokenService>();
            this.Bind<ISystemClockService>().To<SystemClockService>().InSingletonScope();
        }
    }
}
