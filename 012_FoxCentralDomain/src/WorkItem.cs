/*
 * Represents one unit of work in a job instance. Its row data is kept as CRecord JSON through
 * AddCRecords and GetCRecords, in the same way as ResultData. Its WorkEvents history decides
 * whether the work item specifications count it as active.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel;
using FoxCentral.Integration.Models;
using Newtonsoft.Json;

namespace FoxCentral.Domain
{
    public class WorkItem
    {
        public int Id { get; set; }

        public JobInstance JobInstance { get; set; }

        public int JobInstanceId { get; set; }

        /// <summary>
        /// Starts as an empty list, so a new item has no events rather than null;
        /// WorkItemIsActiveSpecification counts an item with no events as active.
        /// </summary>
        [DisplayName("Work events")]
        public ICollection<WorkEvent> WorkEvents { get; set; } = new List<WorkEvent>();

        public int? DataFileRowId { get; set; }

        public string RowDataJson { get; set; }

        public int? BotId { get; set; }

        public void AddCRecords(IEnumerable<CRecord> cRecords)
        {
            if (cRecords == null)
            {
                throw new ArgumentNullException(nameof(cRecords));
            }
            RowDataJson = JsonConvert.SerializeObject(cRecords);
        }

        public CRecord[] GetCRecords()
        {
            if (string.IsNullOrWhiteSpace(RowDataJson))
            {
                throw new InvalidOperationException(
                    "The RowDataJson property has not been set correctly to return a CRecord object. Ensure that AddCRecord method has been called with a valid CRecord.");
            }

            return JsonConvert.DeserializeObject<CRecord[]>(RowDataJson);
        }
    }
}
