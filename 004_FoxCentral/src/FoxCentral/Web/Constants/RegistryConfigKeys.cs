/*
 * Registry value names for settings.
 */
namespace FoxCentral.Web.Constants
{
    public class RegistryConfigKeys
    {
        public const string ProxyServerAddress = "proxyServerAddress";
        public const string ProxyServerBypassProxyOnLocal = "proxyServerBypassProxyOnLocal";
        public const string BotVpnIpAddress = "botVpnIpAddress";
        public const string BotflowPermissionSetLimit = "botflowPermissionSetLimit";
        public const string InstancePageSize = "instancePageSize";

        /// <summary>
        /// A verbatim string for the registry path that Windows uses for the 32-bit registry view.
        /// </summary>
        public const string Wow6432Node = @"Software\WOW6432Node";
    }
}
