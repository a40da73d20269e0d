using FoxCentral.Infrastructure.Common.Settings;
using FoxCentral.Infrastructure.Common.Wrappers;
using FoxCentral.Infrastructure.Common.Providers;
using FoxCentral.Domain;
using System;

namespace FoxCentral.Infrastructure.Common.Helpers
{
    /// <summary>
    /// Reads and writes the SQL configuration choice as an int value under a fixed registry path.
    /// </summary>
    public class RegistryHelper : IRegistryHelper
    {
        private const string SqlConfigKeyValueName = "sqlConfig";
        /// <summary>
        /// The path is always under WOW6432Node, so reads and writes use the same 32-bit view
        /// location.
        /// </summary>
        private const string Wow6432Node = @"Software\WOW6432Node";
        private readonly RpaRegistryPathConfiguration registryPathConfig;
        private readonly IRegistryWrapper registryWrapper;
        private readonly IProductKeyProvider productKeyProvider;

        /// <summary>
        /// This class is responsible for logic dealing with registry key.
        /// </summary>
        /// <param name="registryPathConfig">FoxCentral Registry Configuration.</param>
        /// <param name="registryWrapper">Wrapper around the static class <see cref="Registry"/>.</param>
        /// <param name="productKeyProvider">Class for saving and reading product key.</param>
        public RegistryHelper(RpaRegistryPathConfiguration registryPathConfig,
            IRegistryWrapper registryWrapper,
            IProductKeyProvider productKeyProvider)
        {
            this.registryPathConfig = registryPathConfig ?? throw new ArgumentNullException(nameof(registryPathConfig));
            this.registryWrapper = registryWrapper ?? throw new ArgumentNullException(nameof(registryWrapper));
            this.productKeyProvider = productKeyProvider ?? throw new ArgumentNullException(nameof(productKeyProvider));
        }

        /// <summary>
        /// Decides which <see cref="SqlConfiguration"/> we should use based on the presense of ProductKey entry in registry key and sqlConfig entry.
        /// If productKey is present and sqlConfig entry is not, we will use Basic SQL configuration.
        /// If productKey is present and sqlConfig entry has SQL configuration we get from the entry.
        /// If productKey is not present, we use the SQL configuration from the sqlConfig entry.
        /// </summary>
        /// <returns>SQL configuration to use.</returns>
        public SqlConfiguration GetSqlConfiguration()
        {
            // The product key is read even when the registry value is set. It only matters when
            // the registry value is NotSet.
            var productKey = this.productKeyProvider.GetProductKey();
            var fromRegistry = GetSqlConfigurationFromRegistry();

            // A product key with no saved choice means Basic. An explicit registry value always
            // wins over the key.
            if (fromRegistry == SqlConfiguration.NotSet && !string.IsNullOrWhiteSpace(productKey))
            {
                fromRegistry = SqlConfiguration.Basic;
            }

            return fromRegistry;
        }

        /// <inheritdoc/>
        public bool IsSqlConfigSet()
        {
            // Ignores the product key. It reports only whether an explicit choice was saved.
            return GetSqlConfigurationFromRegistry() != SqlConfiguration.NotSet;
        }

        /// <inheritdoc/>
        public void SaveSqlConfig(SqlConfiguration sqlConfiguration)
        {
            // Must match the path built in GetSqlConfigurationFromRegistry, or saved values are
            // never read back.
            var registryPath = $@"{Wow6432Node}\{this.registryPathConfig.Manufacturer}\{this.registryPathConfig.AppName}";
            this.registryWrapper.SetIntValueToIntKey(registryPath, SqlConfigKeyValueName, (int)sqlConfiguration);
        }

        private SqlConfiguration GetSqlConfigurationFromRegistry()
        {
            var registryPath = $@"{Wow6432Node}\{this.registryPathConfig.Manufacturer}\{this.registryPathConfig.AppName}";

            // The stored int is cast without a range check, so any number becomes a
            // SqlConfiguration value.
            return (SqlConfiguration)this.registryWrapper.GetIntKeyValue(registryPath, SqlConfigKeyValueName);
        }
    }
}
