/*
 * Turns failures into short messages for production display and registers that provider with
 * Autofac as IErrorMessageProvider. Exceptions are matched by type, with null and unmatched types
 * falling back to a generic text; error codes work the same way.
 */
using System.DirectoryServices.ActiveDirectory;
using Autofac;
using FoxCentral.Web.Exceptions;

namespace FoxCentral.Web.Providers
{
    public class RpaCentralErrorMessageProvider : IErrorMessageProvider
    {
        /// <summary>
        /// The is checks also match subclasses, so a derived exception gets its base type's
        /// message.
        /// </summary>
        public string GetProductionErrorMessage(Exception error)
        {
            if (error == null)
            {
                return "An unknown error has occurred.";
            }

            if (error is ActiveDirectoryObjectNotFoundException)
            {
                return "You must be connected to a domain to use RPA Central.";
            }

            if (error is RpaUserConflictException)
            {
                return "A duplicate user already exists in RPA Central";
            }

            return "An unknown error has occurred.";
        }

        public string GetProductionErrorMessage(Constants.RpaErrorCode rpaErrorCode)
        {
            // This text contains an HTML anchor, so it shows as a link only where the message is
            // rendered as markup.
            if (rpaErrorCode == Constants.RpaErrorCode.CertificateBindingFailed)
            {
                return "The configured certificate was invalid for binding RPA Central https traffic. Please select a different, valid, certificate. For more information, please see the certificate documentation <a href='https://help.vendor.example/en-us/rpa/Central/Licenses.htm#HTTPS_certificate_configuration'>here</a>.";
            }

            return "An unknown error has occurred.";
        }
    }

    public class RpaProvidersModule : Autofac.Module
    {
        protected override void Load(ContainerBuilder builder)
        {
            // Autofac's default lifetime gives each resolve a new instance, which costs little
            // because the class holds no state.
            builder.RegisterType<RpaCentralErrorMessageProvider>().As<IErrorMessageProvider>();
        }
    }
}
