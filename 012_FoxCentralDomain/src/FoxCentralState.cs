/*
 * Snapshot of system counts: five bot groupings, each with bot, user and machine totals, plus
 * unsigned totals for jobs, data files, projects, active instances, schedules, users and admins.
 */
namespace FoxCentral.Domain
{
    public class FoxCentralState
    {        
        public BotConnectionCounts Bots { get; set; }
        public BotConnectionCounts ConnectedBots { get; set; }
        public BotConnectionCounts EnabledBots { get; set; }
        public BotConnectionCounts EnabledConnectedBots { get; set; }        
        public BotConnectionCounts RunningBots { get; set; }
        
        public uint SavedJobs { get; set; }
        public uint DataFiles { get; set; }
        public uint Projects { get; set; }
        public uint ActiveJobInstances { get; set; }
        public uint Schedules { get; set; }
        public uint FoxCentralUsers { get; set; }
        public uint FoxCentralAdmins { get; set; }
    }
}
