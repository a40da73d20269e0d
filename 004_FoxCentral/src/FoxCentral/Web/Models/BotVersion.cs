/*
 * Holds a three-part version number as major, minor and revision integers.
 */
namespace FoxCentral.Web.Models
{
    public class BotVersion
    {
        public int VerMajor { get; set; }
        public int VerMinor { get; set; }
        public int VerRev { get; set; }
    }
}
