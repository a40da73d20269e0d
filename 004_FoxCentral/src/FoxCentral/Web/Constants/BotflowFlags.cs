/*
 * Flags marking a botflow for deletion or unpublishing.
 */
namespace FoxCentral.Web.Constants
{
    public class BotflowFlags
    {
        public const string Delete = nameof(Delete);
        public const string Unpublish = nameof(Unpublish);
    }
}
