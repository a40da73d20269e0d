/*
 * Names of the two CORS policies.
 */
namespace FoxCentral.Web.Constants
{
    public class CorsPolicy
    {
        public const string Ping = "PingPolicy";
        public const string Spa = "SpaPolicy";
    }
}
