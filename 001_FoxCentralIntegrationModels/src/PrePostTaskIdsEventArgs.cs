/*
 * Pre- or post-task event data carrying only ids, with no project JSON or data row.
 */
using System;

namespace FoxCentral.Integration.Models
{
    public class PrePostTaskIdsEventArgs : EventArgs
    {
        public int BotflowId { get; set; }
        public int JobInstanceId { get; set; }
        public int BotflowContentId { get; set; }
    }
}
