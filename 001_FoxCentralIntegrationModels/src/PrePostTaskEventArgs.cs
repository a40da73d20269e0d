/*
 * Event data for a pre- or post-task step: job, instance and botflow ids, project JSON, a CRecord
 * data row and input variables. Every member is settable and starts as null or zero.
 */
using System;
using System.Collections.Generic;
using NorroVex;

namespace FoxCentral.Integration.Models
{
    public class PrePostTaskEventArgs : EventArgs
    {
        public int JobId { get; set; }
        public int JobInstanceId { get; set; }
        public int BotflowId { get; set; }
        public string ProjectFileJson { get; set; }
        public CRecord[] DataRow { get; set; }
        public List<CVar> InputVariables { get; set; }
    }
}
