/*
 * Holds the name string Machine for X.509 certificate templates.
 */
namespace FoxCentral.Domain.Constants
{
    public class X509TemplateNames
    {
        public const string Machine = "Machine";
    }
}
