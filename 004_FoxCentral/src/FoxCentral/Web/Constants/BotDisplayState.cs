/*
 * Text shown for a bot's overall state; nameof gives the member name as the value.
 */
namespace FoxCentral.Web.Constants
{
    public class BotDisplayState
    {
        public const string Disabled = nameof(Disabled);
        public const string Ok = nameof(Ok);
        public const string ResetRequired = "Error encountered - reset required";
    }
}
