/*
 * Records one run of a job with its work items, events, input and output variables, callback
 * details and bots. FailedCount and TerminatedCount serve as concurrency tokens.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.DataAnnotations;

namespace FoxCentral.Domain
{
    public class JobInstance
    {
        public int Id { get; set; }

        public string Name { get; set; }

        public Job Job { get; set; }
        public int JobId { get; set; }

        [DisplayName("Initiated")]
        public DateTimeOffset CreatedTimestamp { get; set; }

        public ICollection<WorkItem> WorkItems { get; set; }

        [DisplayName("Job instance events")]
        public ICollection<JobInstanceEvent> JobInstanceEvents { get; set; }

        public IList<InputVariable> InputVariables { get; set; }
        public IList<OutputVariable> OutputVariables { get; set; }

        public string NwcCallbackUri { get; set; }
        public string NwcCorrelationId { get; set; }
        public bool IsDeleted { get; set; }
        public IList<NwcCallbackEvent> NwcCallbackEvents { get; set; }
        public DateTimeOffset? JobPublishedTimestamp { get; set; }
        public ICollection<JobInstanceBot> JobInstanceBots { get; set; }

        public bool HasDataset { get; set; }

        /// <summary>
        /// Under Entity Framework, ConcurrencyCheck puts the loaded value in the update's WHERE
        /// clause. If two writers change this count at once, the second gets a concurrency
        /// exception instead of silently overwriting the first.
        /// </summary>
        [ConcurrencyCheck]
        public int FailedCount { get; set; }

        [ConcurrencyCheck]
        public int TerminatedCount { get; set; }

        public string Originator { get; set; }
    }
}
