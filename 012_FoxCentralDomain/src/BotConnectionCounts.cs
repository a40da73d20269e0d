/*
 * Holds unsigned totals of bots, users and machines for one grouping.
 */
namespace FoxCentral.Domain
{
    public class BotConnectionCounts
    {        
        public uint TotalBots { get; set; }
        public uint TotalUsers { get; set; }
        public uint TotalMachines { get; set; }
    }
}
