/*
 * Records the SQL setup as 0 not configured, 1 SqlExpress or 2 SqlServer, each with alias names.
 */
namespace FoxCentral.Domain
{
    public enum SqlConfiguration
    {
        NotConfigured,
        SqlExpress,
        SqlServer,
        NotSet = NotConfigured,
        Basic = SqlExpress,
        Express = SqlExpress,
        LocalDB = SqlExpress,
        Advanced = SqlServer,
        BuiltIn = SqlServer,
    }
}
