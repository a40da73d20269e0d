/*
 * Stores one result row for a work item and job instance, keeping its CRecord list as a JSON
 * string in RowDataJson. AddCRecords writes that string and GetCRecords reads it back, so
 * RowDataJson must be set, by AddCRecords or directly, before GetCRecords is called.
 */
using System;
using System.Collections.Generic;
using FoxCentral.Integration.Models;
using Newtonsoft.Json;

namespace FoxCentral.Domain
{
    public class ResultData
    {
        public int Id { get; set; }

        public int WorkItemId { get; set; }

        public int JobInstanceId { get; set; }

        public string RowDataJson { get; set; }

        public int? DataFileRowId { get; set; }

        public void AddCRecords(IEnumerable<CRecord> cRecords)
        {
            if (cRecords == null)
            {
                throw new ArgumentNullException(nameof(cRecords));
            }
            // An empty collection serializes to "[]", which is not blank, so GetCRecords later
            // returns an empty array instead of throwing.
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
