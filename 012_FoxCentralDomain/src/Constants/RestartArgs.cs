/*
 * Defines command-line switch names for a restart, covering old and new certificate thumbprints,
 * service address and port, license key type and two flags.
 */
namespace FoxCentral.Domain.Constants
{
    /// <summary>
    /// The values are consts compiled into callers, so renaming a switch requires rebuilding them.
    /// </summary>
    public class RestartArgs
    {
        public const string NewCertificateThumbprintArg = "--newthumbprint";
        public const string NewServiceUriArg = "--newserviceuri";
        public const string NewServiceIpAddressArg = "--newserviceipaddress";
        public const string NewServicePortArg = "--newserviceport";
        public const string OldCertificateThumbprintArg = "--oldthumbprint";
        public const string OldServiceIpAddressArg = "--oldserviceipaddress";
        public const string OldServicePortArg = "--oldserviceport";
        public const string LicenseKeyTypeArg = "--licensekeytype";
        public const string ShouldRestartAppFlag = "--restartapp";
        public const string ShouldUpdateHttpsCertificateFlag = "--updatehttpscert";
    }
}
