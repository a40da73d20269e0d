/*
 * Supplies the PowerShell executable path from the application's configuration.
 */
using FoxCentral.Infrastructure.Configuration;
using Microsoft.Extensions.Configuration;

namespace FoxCentral.Web.Configuration
{
    public class RpaCentralConfigurationProvider : IPowershellConfigurationProvider
    {
        private readonly IConfiguration config;

        public RpaCentralConfigurationProvider(
            IConfiguration config)
        {
            this.config = config;
        }

        public string GetPowershellExePath()
        {
            // Returns null when the key is absent.
            return this.config.GetSection("PowershellExePath").Get<string>();
        }
    }
}
