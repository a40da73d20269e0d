/*
 * Column names for dataset records.
 */
namespace FoxCentral.Web.Constants
{
    public class DatasetRecordFields
    {
        public const string RecordNumber = "RECORDNMBR";
        public const string Processed = "PROCESSED";
        public const string BotError = "BOT_ERRORMSG";
    }
}
