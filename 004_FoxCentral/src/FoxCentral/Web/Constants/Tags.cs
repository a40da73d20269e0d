/*
 * Short tags that mark the start and end of tasks and work items.
 */
namespace FoxCentral.Web.Constants
{
    public class Tags
    {
        /// <summary>
        /// Tags come in S/C pairs for start and completion.
        /// </summary>
        public const string PRE_TASK_STARTED = "PreT-S";
        public const string PRE_TASK_COMPLETED = "PreT-C";
        public const string POST_TASK_STARTED = "Post-S";
        public const string POST_TASK_COMPLETED = "Post-C";
        public const string WORK_ITEM_STARTED = "WI-S";
        public const string WORK_ITEM_COMPLETED = "WI-C";
    }
}
