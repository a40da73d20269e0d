/*
 * Holds a support email address and a help link, bound from configuration.
 */
namespace FoxCentral.Infrastructure.Settings
{
    public class CytemexSupportSettings
    {
        public string Email { get; set; }
        public string RpaCentralHelpLink { get; set; }
    }
}
