using System;

namespace FoxCentral.Infrastructure.Common.Providers
{
    /// <summary>
    /// Holds Advanced-mode SQL settings in the credential manager, either as full connection
    /// strings or as server info.
    /// </summary>
    public interface ISqlConfigurationProvider
    {
        /// <summary>
        /// Validates the input and sets the RPAC connection strings.
        /// </summary>
        /// <param name="rpacWebDbConnectionString">Connection String to FoxCentralDB.</param>
        /// <param name="rpacKeysDbConnectionString">Connection String to FoxCentralKeysDB.</param>
        public void SetRpacConnectionStrings(string rpacWebDbConnectionString, string rpacKeysDbConnectionString);

        /// <summary>
        /// Validates the input and sets the server info.
        /// </summary>
        /// <param name="serverName">SQL Server Name.</param>
        /// <param name="username">SQL User Name.</param>
        /// <param name="password">SQL Password.</param>
        public void SetRpacDbServerInfo(string serverName, string username, string password);

        /// <summary>
        /// Gets the RPAC connection strings from the credential manager.
        /// </summary>
        /// <returns>Tuple containing FoxCentralDB and FoxCentralKeysDB connection strings.</returns>
        /// <exception cref="ArgumentException">Connection string is empty.</exception>
        public (string rpacWebConnectionString, string rpacKeysConnectionString) GetRpacDbConnectionStrings();

        /// <summary>
        /// Gets the RPAC Db server info from the credential manager.
        /// </summary>
        /// <returns>Tuple containing ServerName, Username and Password.</returns>
        /// <exception cref="ArgumentException">Server name or username or password is empty.</exception>
        public (string serverName, string username, string password) GetRpacDbServerInfo();

        /// <summary>
        /// Validates that both connection strings are both set in the credential manager.
        /// </summary>
        /// <returns>Whether the connection strings are both set in the credential manager.</returns>
        public bool IsRpacDbConnectionStringsSet();

        /// <summary>
        /// Validates that the server info is set.
        /// </summary>
        /// <returns>Whether the RPAC Db server name and username are set.</returns>
        public bool IsRpacDbServerInfoSet();

        /// <summary>
        /// Removes the RPAC connection strings from the credential manager.
        /// </summary>
        public void ClearRpacDbConnectionStrings();

        /// <summary>
        /// Clears the server name, username and password from credential manager.
        /// </summary>
        public void ClearRpacDbServerInfo();

        /// <summary>
        /// Checks that the user has valid configuration to use Advanced SQL config.
        /// Used to determine whether we can move from Basic to Advanced configuration.
        /// </summary>
        /// <returns>Whether user has valid configuration values.</returns>
        public bool IsAdvancedSqlConfigured();
    }
}
