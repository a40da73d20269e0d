/*
 * Sort direction keys and column keys for the instance list page.
 */
namespace FoxCentral.Web.Constants
{
    public class InstancePage
    {
        public const string AscendingSort = "asc";
        public const string DescendingSort = "desc";

        public const string Name = "name";
        public const string Status = "status";
        public const string DateInitiated = "dateInitiated";
        public const string DateCompleted = "dateCompleted";
    }
}
