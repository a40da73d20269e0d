/*
 * Holds fixed error texts for checking the RPACentralWeb and RPACentralKeys connection strings:
 * whether each is present, its format, whether the server names match, and the required database
 * names.
 */
namespace FoxCentral.Domain.Constants
{
    /// <summary>
    /// Being const, these strings are copied into calling assemblies at compile time, so editing
    /// them means rebuilding those callers.
    /// </summary>
    public class DatabaseValidationErrors
    {
        public const string RpacWebConnectionStringNotProvidedError =
            "RPACentralWeb connection string is missing.";

        public const string RpacKeysConnectionStringNotProvidedError =
            "RPACentralKeys connection string is missing.";

        public const string RpacWebConnectionInvalidFormatError =
            "RPACentralWeb connection string is not in the correct format.";

        public const string RpacKeysConnectionInvalidFormatError =
            "RPACentralKeys connection string is not in the correct format.";

        /// <summary>
        /// Reported when the two connection strings name different servers.
        /// </summary>
        public const string ServerNameMismatchError =
            "Server name on RPACentralWeb connection string and RPACentralKeys connection string must match.";

        public const string ServerNameNotProvidedError =
            "Server name is missing.";

        public const string RpacWebDBNameIncorrectError =
            "You must define RPACentralWeb as the database name in the RPACentralWeb connection string.";
        
        public const string RpacKeysDBNameIncorrectError =
            "You must define RPACentralKeys as the database name in the RPACentralKeys connection string.";
    }
}
