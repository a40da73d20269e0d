/*
 * Work item event data by ids plus the data row, without project JSON; the job instance and
 * botflow ids place the item.
 */
using System;

namespace FoxCentral.Integration.Models {
    public class WorkItemReceivedIdsEventArgs : EventArgs
    {
        public int WorkItemId { get; set; }
        public int JobInstanceId { get; set; }
        public int JobBotflowId { get; set; }
        public CRecord[] DataRow{ get; set; }
    }
}
