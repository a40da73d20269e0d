/*
 * Messages recorded when an instance cannot be created or processed.
 */
namespace FoxCentral.Web.Constants
{
    public class EventMessages
    {
        /// <summary>
        /// Used when none of the assigned bots were enabled at creation.
        /// </summary>
        public const string NoEnabledBotsOnCreation = "None of the assigned bots were enabled, instance canceled on creation.";
        public const string NoDatasetFilePathOrBotflowContentOnCreation = "Dataset file path or botflow content is null or empty.";
        public const string FailedToProcessDatasetRecords = "Failed to process dataset records.";
        public const string BotflowNoLongerExists = "Botflow no longer exists.";
    }
}
