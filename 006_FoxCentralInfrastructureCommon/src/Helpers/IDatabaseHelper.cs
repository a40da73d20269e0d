using System.Threading.Tasks;
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;

namespace FoxCentral.Infrastructure.Common.Helpers
{
    /// <summary>
    /// Validation, construction and selection of the web and keys database connection strings.
    /// </summary>
    public interface IDatabaseHelper
    {
        /// <summary>
        /// Validates SQL Connection Strings. Assumes at least one string is not empty.
        /// </summary>
        /// <param name="rpacWebConnectionString">Connection string for RPACentralWeb DB.</param>
        /// <param name="rpacKeysConnectionString">Connection string for RPACentralKeys DB.</param>
        /// <returns>Validation result.</returns>
        public SqlConnectionTestResultDto ValidateConnectionStrings(string rpacWebConnectionString, string rpacKeysConnectionString);

        /// <summary>
        /// Builds new Sql connection string.
        /// </summary>
        /// <param name="serverName">SQL Server name.</param>
        /// <param name="dbName">SQL Database name.</param>
        /// <param name="username">SQL User name.</param>
        /// <param name="password">SQL Password.</param>
        /// <returns>SQL connection string.</returns>
        public string BuildConnectionString(string serverName, string dbName, string username, string password);

        /// <summary>
        /// Validates Sql connection string.
        /// </summary>
        /// <param name="connectionString">Connection string to validate.</param>
        /// <returns><see cref="DatabaseValidationResult"/>.</returns>
        public Task<DatabaseValidationResult> ValidateSqlConnection(string connectionString);

        /// <summary>
        /// Determines the connection string. If advanced SQL config then uses ConnectionStringName
        /// to figure out the user-selected connection string to the database.
        /// For Basic configuration we return default connection string.
        /// Throws <see cref="InvalidOperationException"/> if the advanced sql config is set but connection string name
        /// is not FoxCentralDb or FoxCentralKeysDb.
        /// </summary>
        /// <param name="connectionStringName">ConnectionStringName.</param>
        /// <param name="defaultConnectionString">Default Connection String.</param>
        /// <returns>Connection string.</returns>
        public string GetDbConnectionString(string connectionStringName, string defaultConnectionString);
    }
}
