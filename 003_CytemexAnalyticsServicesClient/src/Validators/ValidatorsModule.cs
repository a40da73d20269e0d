/*
 * Registers SasTokenValidator for ISasTokenValidator with Ninject's default transient scope, so
 * each resolution creates a new instance.
 */
namespace Cytemex.Analytics.Services.Client.Validators
{
    using Common.Contracts;
    using Ninject.Modules;

    /// <inheritdoc />
    public class ValidatorsModule : NinjectModule
    {
        /// <inheritdoc />
        public override void Load()
        {
            this.Bind<ISasTokenValidator>().To<SasTokenValidator>();
        }
    }
}
