/*
 * Event data for a received work item: its id, project JSON and CRecord data row.
 */
using System;

namespace FoxCentral.Integration.Models
{
    public class WorkItemReceivedEventArgs : EventArgs
    {
        public int WorkItemId { get; set; }
        public string ProjectFileJson { get; set; }
        public CRecord[] DataRow { get; set; }
    }
}
