/*
 * Groups a localhost host name with two port numbers, 443 and 8080.
 */
namespace FoxCentral.Domain.Constants
{
    public class Certificates
    {
        public const string LocalHost = "localhost";
        public const int OverflowPortMin = 8080;
        public const int DefaultPort = 443;
    }
}
