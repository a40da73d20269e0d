/*
 * Custom .NET date and time format strings.
 */
namespace FoxCentral.Web.Constants
{
    public class DateTimeFormats
    {
        public const string FullDateWithTime = "d MMM yyyy - HH:mm tt";
        public const string JustDate = "d MMM yyyy";
        /// <summary>
        /// T and Z are literal characters, and fff gives milliseconds.
        /// </summary>
        public const string IsoDateTime = "yyyy-MM-ddTHH:mm:ss.fffZ";
    }
}
