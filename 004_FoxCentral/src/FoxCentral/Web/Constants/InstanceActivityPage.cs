/*
 * Sort direction keys and column keys for the instance activity page.
 */
namespace FoxCentral.Web.Constants
{
    public class InstanceActivityPage
    {
        public const string AscendingSort = "asc";
        public const string DescendingSort = "desc";

        public const string Message = "message";
        /// <summary>
        /// The key is "recordNumber", not "record".
        /// </summary>
        public const string Record = "recordNumber";
        public const string Bot = "bot";
        public const string Status = "status";
        public const string DateInitiated = "dateInitiated";
        public const string DateCompleted = "dateCompleted";
    }
}
