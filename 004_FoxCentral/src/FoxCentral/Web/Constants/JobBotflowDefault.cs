/*
 * Default name and minimum length for a new botflow.
 */
namespace FoxCentral.Web.Constants
{
    public class JobBotflowDefault
    {
        public const string Name = "New botflow";
        public const int BotflowMinLength = 2000;
    }
}
