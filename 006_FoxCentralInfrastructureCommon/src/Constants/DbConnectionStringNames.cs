/*
 * Connection string names GetDbConnectionString accepts in advanced mode; other names throw.
 */
namespace FoxCentral.Infrastructure.Common.Constants
{
    public class DbConnectionStringNames
    {
        public const string FoxCentralDb = "FoxCentralDb";
        public const string FoxCentralKeysDb = "FoxCentralKeysDb";
    }
}
