/*
 * Nonstandard HTTP status codes returned for connection and domain failures.
 */
namespace FoxCentral.Web.Constants
{
    public class CustomStatusCodes
    {
        public const int RpaApiConnectionError = 527;
        public const int MachineNotOnDomainError = 528;
        public const int ActiveDirectoryConnectionError = 529;
    }
}
