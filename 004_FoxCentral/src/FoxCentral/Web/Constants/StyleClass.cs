/*
 * CSS class names for error and plain text.
 */
namespace FoxCentral.Web.Constants
{
    public class StyleClass
    {
        public const string Error = "text-danger";
        public const string None = "text-none";
    }
}
