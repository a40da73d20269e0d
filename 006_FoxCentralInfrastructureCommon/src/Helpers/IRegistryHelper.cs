using FoxCentral.Domain;

namespace FoxCentral.Infrastructure.Common.Helpers
{
    /// <summary>
    /// Access to the saved Basic or Advanced SQL choice.
    /// </summary>
    public interface IRegistryHelper
    {
        /// <summary>
        /// Saves the SQL configuration to registry.
        /// </summary>
        /// <param name="sqlConfiguration">The SQL Configuration to save.</param>
        public void SaveSqlConfig(SqlConfiguration sqlConfiguration);

        /// <summary>
        /// Decides how the SQL config should be determined based on the product key (if it is set) and presence of sqlConfig entry.
        /// </summary>
        /// <returns>SQL configuration to use.</returns>
        public SqlConfiguration GetSqlConfiguration();

        /// <summary>
        /// Retrieves boolean given entries exists in the registry.
        /// </summary>
        /// <returns>Whether the Sql config entry is set in the registry.</returns>
        public bool IsSqlConfigSet();
    }
}
