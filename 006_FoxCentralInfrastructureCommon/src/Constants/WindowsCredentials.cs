/*
 * Holds target name and user name pairs for entries in the Windows credential store: a product
 * key, a license API key, two database connection strings, and a database server name, user name
 * and password.
 */
namespace FoxCentral.Infrastructure.Common.Constants
{
    /// <summary>
    /// Important - those appear to the user in Windows Creditial Manager.
    /// So please only alter text for target names and users.
    /// </summary>
    public static class WindowsCredentials
    {
        /// <summary>
        /// Each Target constant goes with the Username constant just below it, and the two together
        /// name one stored credential.
        /// </summary>
        public const string ProductKeyTarget = "Cytemex.RPA.RPACentral.ProductKey";
        public const string ProductKeyUsername = "ProductKey";

        public const string LicenseApiKeyTarget = "Cytemex.RPA.RPACentral.LicenseApiKey";
        public const string ApiKeyUserName = "LicenseApiKey";

        public const string RPACentralWebConnectionStringTarget = "Cytemex.RPA.RPACentral.RPACentralWebConnectionString";
        public const string RPACentralWebConnectionStringUsername = "RPACentralWebConnectionString";

        public const string RPACentralKeysConnectionStringTarget = "Cytemex.RPA.RPACentral.RPACentralKeysConnectionString";
        public const string RPACentralKeysConnectionStringUsername = "RPACentralKeysConnectionString";

        /// <summary>
        /// The server name, user name and password are kept as three separate entries rather than
        /// as one combined string.
        /// </summary>
        public const string RpacDbServerNameTarget = "Cytemex.RPA.RPACentral.RpacDbServerName";
        public const string RpacDbServerNameUsername = "RpacDbServerName";

        public const string RpacDbUsernameTarget = "Cytemex.RPA.RPACentral.RpacDbUsername";
        public const string RpacDbUsernameUsername = "RpacDbUsername";

        public const string RpacDbPasswordTarget = "Cytemex.RPA.RPACentral.RpacDbPassword";
        public const string RpacDbPasswordUsername = "RpacDbPassword";
    }
}
