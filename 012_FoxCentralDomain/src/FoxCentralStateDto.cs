/*
 * Signed form of FoxCentralState that converts itself field by field, turning each int into a uint
 * and each nested BotConnectionCountsDto through its own conversion.
 */
using System;

namespace FoxCentral.Domain
{
    public class FoxCentralStateDto
    {
        public BotConnectionCountsDto Bots { get; set; }
        public BotConnectionCountsDto ConnectedBots { get; set; }
        public BotConnectionCountsDto EnabledBots { get; set; }
        public BotConnectionCountsDto EnabledConnectedBots { get; set; }
        public BotConnectionCountsDto RunningBots { get; set; }

        public int SavedJobs { get; set; }
        public int DataFiles { get; set; }
        public int Projects { get; set; }
        public int ActiveJobInstances { get; set; }
        public int Schedules { get; set; }
        public int FoxCentralUsers { get; set; }
        public int FoxCentralAdmins { get; set; }

        /// <summary>
        /// All five nested DTOs must be set, since each one is dereferenced. Every count must be
        /// non-negative, because Convert.ToUInt32 throws OverflowException below zero. Example:
        /// Schedules 3 becomes 3u, while Schedules -1 aborts the whole conversion.
        /// </summary>
        public FoxCentralState ConvertToFoxCentralState()
        {
            return new FoxCentralState()
            {
                ActiveJobInstances = Convert.ToUInt32(ActiveJobInstances),
                Bots = Bots.ConvertToBotConnectionCounts(),
                ConnectedBots = ConnectedBots.ConvertToBotConnectionCounts(),
                DataFiles = Convert.ToUInt32(DataFiles),
                EnabledBots = EnabledBots.ConvertToBotConnectionCounts(),
                EnabledConnectedBots = EnabledConnectedBots.ConvertToBotConnectionCounts(),
                FoxCentralAdmins = Convert.ToUInt32(FoxCentralAdmins),
                FoxCentralUsers = Convert.ToUInt32(FoxCentralUsers),
                Projects = Convert.ToUInt32(Projects),
                RunningBots = RunningBots.ConvertToBotConnectionCounts(),
                SavedJobs = Convert.ToUInt32(SavedJobs),
                Schedules = Convert.ToUInt32(Schedules)
            };
        }
    }
}
