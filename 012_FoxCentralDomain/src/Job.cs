/*
 * Defines a saved job: its project, optional data set, schedules, assigned bots and machines,
 * access flags and audit fields. EnsureBotIds keeps the BotJob links in line with a given set of
 * bot ids.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace FoxCentral.Domain
{
    public class Job
    {
        public int Id { get; set; }

        public string Name { get; set; }

        public List<BotJob> Bots { get; set; }
        public List<BotMachine> BotMachines { get; set; }

        public List<Schedule> Schedules { get; set; }

        public int ProjectId { get; set; }
        [DisplayName("Project")]
        public Project Project { get; set; }
        [DisplayName("Allow manual start")]
        [DefaultValue(true)]
        public bool AllowManualStart { get; set; } = true;
        public int? DataSetId { get; set; }
        [DisplayName("Data")]
        public JobData Data { get; set; }
        [DisplayName("Parallel job")]
        public bool ParallelJob { get; set; }

        public IEnumerable<JobInstance> Instances { get; set; }
        public bool IsDeleted { get; set; }

        public string Description { get; set; }

        public string EditedBy { get; set; }

        public DateTimeOffset LastEdited { get; set; }

        public int CreatedBy { get; set; }

        public DateTimeOffset CreatedDate { get; set; }
        [DefaultValue(true)]
        public bool CreatedInRazorAndNeedsToBeUpdated { get; set; } = true;

        public bool NameUpdated { get; set; }
        public string DatasetFilePath { get; set; }

        // Restrict jobs to specific designers
        public bool AllDesignersAllowed { get; set; }
        // Restrict jobs to specific users
        public bool AllParticipantsAllowed { get; set; }
        public List<JobBotflowUser> JobBotflowUsers { get; set; }

        /// <summary>
        /// Makes Bots match botIds exactly. Ids not yet linked get a new BotJob carrying this job's
        /// Id, and links whose ids are absent are removed. Except works as a set difference, so
        /// duplicate input ids add only one link. Example: current bots 1 and 2 with input 2, 3, 3
        /// adds bot 3, removes bot 1 and leaves bot 2 untouched. A null input throws
        /// ArgumentNullException, and a null Bots list starts empty.
        /// </summary>
        public void EnsureBotIds(IEnumerable<int> botIds)
        {
            if (botIds == null) throw new ArgumentNullException(nameof(botIds));
            if (Bots == null) Bots = new List<BotJob>();

            IQueryable<int> botsToAdd = botIds.AsQueryable();
            IQueryable<int> currentBotIds = Bots.Select(x => x.BotId).AsQueryable();
            IQueryable<BotJob> toAdd = botsToAdd.Except(currentBotIds).Select(x => new BotJob
            {
                JobId = Id,
                BotId = x
            });
            IQueryable<int> botsToRemove = currentBotIds.Except(botsToAdd);

            Bots.AddRange(toAdd);
            Bots.RemoveAll(x => botsToRemove.Contains(x.BotId));
        }
    }
}
