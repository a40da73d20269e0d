/*
 * Parses command-line arguments into service-manager steps, plus old and new startup settings for
 * an HTTPS certificate change, and ToString turns them back into an argument string. The
 * constructor reads the restart and certificate-update flags and the name-value pairs. It fills
 * NewConfiguration, OldConfiguration and LicenseKeyType only when the certificate-update flag is
 * set. ToString writes the non-empty values first and the flags last.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace FoxCentral.Infrastructure.Configuration
{
    public partial class ServiceRestartConfiguration : IServiceRestartConfiguration
    {
        /// <summary>
        /// Leaves the step list empty and both configurations at the values of a new
        /// RpaStartupConfiguration.
        /// </summary>
        public ServiceRestartConfiguration()
        {

        }

        public ServiceRestartConfiguration(string[] args)
        {
            var flags = GetFlags(args, new[] { "--restartapp", "--updatehttpscert" });

            // Only names followed by another argument end up in values.
            var values = GetValues(args, "--newthumbprint", "--newserviceport", "--newserviceuri", "--oldthumbprint", "--oldserviceport", "--oldserviceipaddress", "--licensekeytype", "--newserviceipaddress", "--oldserviceuri");

            if (flags["--restartapp"])
            {
                ServiceManagerSteps.Add(ServiceManagerStep.RestartService);
            }

            if (flags["--updatehttpscert"])
            {
                // Four new settings and the old port and IP address are required, and each missing
                // one throws ArgumentNullException named after its flag. The old thumbprint, old
                // URI and license key type are optional and become null.
                ServiceManagerSteps.Add(ServiceManagerStep.UpdateHttpsHosting);

                // New settings
                if (!values.TryGetValue("--newthumbprint", out string newThumbprint)) throw new ArgumentNullException("--newthumbprint");
                NewConfiguration.HttpsCertificateThumbprint = newThumbprint;

                if (!values.TryGetValue("--newserviceport", out string newServicePort)) throw new ArgumentNullException("--newserviceport");
                // int.Parse throws FormatException on a non-numeric port such as "abc".
                NewConfiguration.ServicePort = int.Parse(newServicePort);

                if (!values.TryGetValue("--newserviceipaddress", out string newServiceIpAddress)) throw new ArgumentNullException("--newserviceipaddress");
                NewConfiguration.ServiceIpAddress = newServiceIpAddress;

                if (!values.TryGetValue("--newserviceuri", out string newServiceUri)) throw new ArgumentNullException("--newserviceuri");
                NewConfiguration.ServiceUrl = newServiceUri;

                // Old settings
                OldConfiguration.HttpsCertificateThumbprint = values.TryGetValue("--oldthumbprint", out string oldThumbprint) ? oldThumbprint : null;
                OldConfiguration.ServiceUrl = values.TryGetValue("--oldserviceuri", out string oldServiceUri) ? oldServiceUri : null;
                if (!values.TryGetValue("--oldserviceport", out string oldServicePort)) throw new ArgumentNullException("--oldserviceport");
                OldConfiguration.ServicePort = int.Parse(oldServicePort);
                if (!values.TryGetValue("--oldserviceipaddress", out string oldServiceIpAddress)) throw new ArgumentNullException("--oldserviceipaddress");
                OldConfiguration.ServiceIpAddress = oldServiceIpAddress;

                LicenseKeyType = values.TryGetValue("--licensekeytype", out string licenseKeyType) ? licenseKeyType : null;
            }
        }

        public override string ToString()
        {
            var sb = new StringBuilder();

            // An IP of "0" or a port of -1 becomes an empty string, which TryAddArg skips. For
            // example, ServicePort -1 adds no --newserviceport pair.
            TryAddArg(sb, "--newserviceipaddress", NewConfiguration.ServiceIpAddress != "0" ? NewConfiguration.ServiceIpAddress : "");
            TryAddArg(sb, "--newthumbprint", NewConfiguration.HttpsCertificateThumbprint);
            TryAddArg(sb, "--newserviceport", NewConfiguration.ServicePort != -1 ? NewConfiguration.ServicePort.ToString() : "");
            TryAddArg(sb, "--newserviceuri", NewConfiguration.ServiceUrl);

            TryAddArg(sb, "--oldthumbprint", OldConfiguration.HttpsCertificateThumbprint);
            TryAddArg(sb, "--oldserviceuri", OldConfiguration.ServiceUrl);
            TryAddArg(sb, "--oldserviceport", OldConfiguration.ServicePort != -1 ? OldConfiguration.ServicePort.ToString() : "");
            TryAddArg(sb, "--oldserviceipaddress", OldConfiguration.ServiceIpAddress != "0" ? OldConfiguration.ServiceIpAddress : "");
            TryAddArg(sb, "--licensekeytype", LicenseKeyType);

            // Each flag is written at most once, whatever order or repeats the step list holds.
            if (ServiceManagerSteps.Contains(ServiceManagerStep.RestartService)) sb.Append(" --restartapp");
            if (ServiceManagerSteps.Contains(ServiceManagerStep.UpdateHttpsHosting)) sb.Append(" --updatehttpscert");

            return sb.ToString();
        }

        /// <summary>
        /// Appends " name value" only when both parts are non-empty, and returns the same builder
        /// for chaining.
        /// </summary>
        private StringBuilder TryAddArg(StringBuilder builder, string argName, string argValue)
        {
            if (!string.IsNullOrEmpty(argName) && !string.IsNullOrEmpty(argValue))
            {
                builder.Append(" ");
                builder.Append(argName);
                builder.Append(" ");
                builder.Append(argValue);
            }

            return builder;
        }

        /// <summary>
        /// For each requested name, takes the element after its first occurrence as the value, even
        /// if that element is itself a flag. For example, ["--newserviceport", "--restartapp"] maps
        /// the port to "--restartapp". A name listed twice in requiredArgs would make Add throw
        /// ArgumentException.
        /// </summary>
        private Dictionary<string, string> GetValues(string[] args, params string[] requiredArgs)
        {
            var values = new Dictionary<string, string>();
            foreach (var requiredArg in requiredArgs)
            {
                for (int i = 0; i < args.Length; i++)
                {
                    if (args[i] != requiredArg) continue;
                    // A name in the last position has no following element, so it is dropped
                    // rather than read past the array.
                    if (args.Length < (i + 2)) break;
                    values.Add(requiredArg, args[i + 1]);
                    break;
                }
            }

            return values;
        }

        public string LicenseKeyType { get; set; } = null;
        public RpaStartupConfiguration OldConfiguration { get; set; } = new RpaStartupConfiguration();
        public RpaStartupConfiguration NewConfiguration { get; set; } = new RpaStartupConfiguration();
        /// <summary>
        /// The constructor adds RestartService before UpdateHttpsHosting when both flags are
        /// present.
        /// </summary>
        public List<ServiceManagerStep> ServiceManagerSteps { get; set; } = new List<ServiceManagerStep>();
    }
}
