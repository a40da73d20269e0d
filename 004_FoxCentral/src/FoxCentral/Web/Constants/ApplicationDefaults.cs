/*
 * Default host name for the application.
 */
namespace FoxCentral.Web.Constants
{
    public class ApplicationDefaults
    {
        public const string DefaultUrl = "localhost";
    }
}
