/*
 * Collects what was added to the central state: one bot list per bot category, and integer
 * increments for jobs, data files, projects, active job instances, schedules, users and admin
 * users.
 */
using System.Collections.Generic;
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;

namespace FoxCentral.Web.Models
{
    public class FoxCentralStateDelta
    {
        /// <summary>
        /// Each list starts empty rather than null, so a fresh delta can be appended to or counted
        /// without null checks.
        /// </summary>
        public IList<Bot> AddedTotalBots { get; set; } = new List<Bot>();
        public IList<Bot> AddedEnabledBots { get; set; } = new List<Bot>();
        public IList<Bot> AddedConnectedBots { get; set; } = new List<Bot>();
        public IList<Bot> AddedConnectedEnabledBots { get; set; } = new List<Bot>();
        public IList<Bot> AddedRunningBots { get; set; } = new List<Bot>();
        public int AddedSavedJobs { get; set; }
        public int AddedDataFiles { get; set; }
        public int AddedProjects { get; set; }
        public int AddedActiveJobInstances { get; set; }
        public int AddedSchedules { get; set; }
        public int AddedUsers { get; set; }

        public int AddedAdminUsers { get; set; }
    }
}
